<%@ Control Language="vb" AutoEventWireup="false" Inherits="UI.TrlMixPay.UC.UCActPayTrl" %>
<table class="uc">
    <tr><th>單位</th><td><asp:TextBox ID="TBAcpTrlDepName" runat="server" /></td><th>姓名</th><td><asp:TextBox ID="TBAcpTrlEmpName" runat="server" /></td>
        <th>員工代碼</th><td><asp:TextBox ID="TBAcpTrlEmpCode" runat="server" /></td></tr>
    <tr><th>職等</th><td><asp:TextBox ID="TBAcpTrlRankLevelName" runat="server" /></td><th>職稱</th><td><asp:TextBox ID="TBAcpTrlRankName" runat="server" /></td>
        <th>旅費合計</th><td><asp:Label ID="LBAcpTrlMoney" runat="server" /></td></tr>
    <tr><th>出差事由</th><td colspan="3"><asp:TextBox ID="TBAcpTrlMemo" runat="server" Width="98%" /></td><th>天數備註</th><td><asp:TextBox ID="TBAcpTrlDateMemo" runat="server" /></td></tr>
</table>
