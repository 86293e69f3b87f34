<%@ Control Language="vb" AutoEventWireup="false" Inherits="UI.ActMixPay.UC.UCActWordNum" %>
<table class="uc">
    <tr><th>動支編號</th><td><asp:Label ID="LBAcmWordNum" runat="server" /></td><th>動支日期</th><td><asp:Label ID="LBAcmDate" runat="server" /></td>
        <th>單位</th><td><asp:Label ID="LBDepName" runat="server" /></td></tr>
    <tr><th>事由</th><td><asp:Label ID="LBAcmMemo" runat="server" /></td><th>核定金額</th><td><asp:Label ID="LBAcmMoney" runat="server" /></td>
        <th>已付金額</th><td><asp:Label ID="LBAcmPayMoney" runat="server" /></td></tr>
</table>
