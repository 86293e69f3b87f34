<%@ Control Language="vb" AutoEventWireup="false" Inherits="UI.ActMixPay.UC.UCAcpPayNoPrv" %>
帳務編號 <asp:DropDownList ID="DDLAcpPayNoPrv" runat="server" AutoPostBack="true" />
批號 <asp:Label ID="LBAcpPayNo" runat="server" />
