<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="FrmTrlPayForeignPrint.aspx.vb" Inherits="UI.ActMixPay.Web.FrmTrlPayForeignPrint" %>
<%@ Register Src="UC/UCActWordNum.ascx" TagPrefix="uc" TagName="UCActWordNum" %>
<%@ Register Src="UC/UCActPayMix.ascx" TagPrefix="uc" TagName="UCActPayMix" %>
<%@ Register Src="UC/UCActPayVisaMix.ascx" TagPrefix="uc" TagName="UCActPayVisaMix" %>
<%@ Register Src="UC/UCActPayTrl.ascx" TagPrefix="uc" TagName="UCActPayTrl" %>
<%@ Register Src="UC/UCActPayTrlDtl.ascx" TagPrefix="uc" TagName="UCActPayTrlDtl" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <meta charset="utf-8" />
    <title>國外旅費付款 列印</title>
    <style>body{font-family:sans-serif;font-size:14px} input{border:none;background:none;color:#000} th{text-align:left;font-weight:normal}</style>
</head>
<body>
<form id="form1" runat="server">
    <h3>國外旅費付款</h3>
    <uc:UCActWordNum ID="UCActWordNum1" runat="server" />
    <uc:UCActPayMix ID="UCActPayMix1" runat="server" />
    <uc:UCActPayVisaMix ID="UCActPayVisaMix1" runat="server" />
    <h4>出差旅費</h4>
    <uc:UCActPayTrl ID="UCActPayTrl1" runat="server" />
    <uc:UCActPayTrlDtl ID="UCActPayTrlDtl1" runat="server" />
</form>
</body>
</html>
