<%@ Control Language="vb" AutoEventWireup="false" Inherits="UI.ActMixPay.UC.UCActPayVisaMix" %>
<table class="uc">
    <tr><th>項次</th><th>動用科目</th><th>金額</th></tr>
    <asp:Repeater ID="RPVisa" runat="server"><ItemTemplate>
    <tr><td><%# Container.ItemIndex + 1 %></td><td><asp:TextBox ID="TBApvSubject" runat="server" Text='<%# Eval("apvSubject") %>' /></td>
        <td><asp:TextBox ID="TBApvMoney" runat="server" Text='<%# Eval("apvMoney", "{0:0}") %>' /></td></tr>
    </ItemTemplate></asp:Repeater>
    <tr><th colspan="2">合計</th><td><asp:Label ID="LBTotal" runat="server" /></td></tr>
</table>
