<%@ Control Language="vb" AutoEventWireup="false" Inherits="UI.ActMixPay.UC.UCActPayMix" %>
往來單位 <asp:TextBox ID="TBAcpPayName" runat="server" /> 付款合計 <asp:Label ID="LBAcpMoney" runat="server" />
