<%@ Control Language="vb" AutoEventWireup="false" Inherits="UI.TrlMixPay.UC.UCActPayTrlDtl" %>
<table class="uc">
    <tr><th>日期</th><th>起點</th><th>訖點</th><th>金額</th></tr>
    <asp:Repeater ID="RPTrlDtl" runat="server"><ItemTemplate>
    <tr><td><asp:TextBox ID="TBAcdTrlDate" runat="server" Text='<%# MyExtensionsTools.ExtenDate.ToMyChineseDate(Eval("acdTrlDate") & "") %>' /></td>
        <td><asp:TextBox ID="TBAcdTrlAddrS" runat="server" Text='<%# Eval("acdTrlAddrS") %>' /></td>
        <td><asp:TextBox ID="TBAcdTrlAddrE" runat="server" Text='<%# Eval("acdTrlAddrE") %>' /></td>
        <td><asp:TextBox ID="TBAcdTrlMoney" runat="server" Text='<%# Eval("acdTrlMoney", "{0:0}") %>' /></td></tr>
    </ItemTemplate></asp:Repeater>
    <tr><th colspan="3">合計</th><td><asp:Label ID="LBTotal" runat="server" /></td></tr>
</table>
