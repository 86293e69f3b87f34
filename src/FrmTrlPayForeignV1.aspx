<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="FrmTrlPayForeignV1.aspx.vb" Inherits="UI.ActMixPay.Web.FrmTrlPayForeignV1" %>
<%@ Register Src="UC/UCActWordNum.ascx" TagPrefix="uc" TagName="UCActWordNum" %>
<%@ Register Src="UC/UCAcpPayNoPrv.ascx" TagPrefix="uc" TagName="UCAcpPayNoPrv" %>
<%@ Register Src="UC/UCActPayMix.ascx" TagPrefix="uc" TagName="UCActPayMix" %>
<%@ Register Src="UC/UCActPayVisaMix.ascx" TagPrefix="uc" TagName="UCActPayVisaMix" %>
<%@ Register Src="UC/UCActPayTrl.ascx" TagPrefix="uc" TagName="UCActPayTrl" %>
<%@ Register Src="UC/UCActPayTrlDtl.ascx" TagPrefix="uc" TagName="UCActPayTrlDtl" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <meta charset="utf-8" />
    <title>國外旅費付款</title>
    <style>body{font-family:sans-serif;font-size:14px} table.uc th{text-align:left;font-weight:normal;color:#555} fieldset{margin:6px 0}</style>
    <script>
        function fnCallSearchDialog() {
            var s = prompt('搜尋事由(空白為全部)', '');
            if (s === null) return;
            document.getElementById('TBFindSql').value = s.trim();
        }
        function DisableAfterSubmit() {
            document.getElementById('BtnSave').disabled = true;
        }
        function fnOpenTrlDataChoose(mode) {
            var s = prompt('差勤系統請假單號(' + mode + ')', document.getElementById('TBAbsenceNo').value);
            if (s !== null) document.getElementById('TBAbsenceNo').value = s.trim();
        }
        function fnCallReportMenu(params) {
            window.open('FrmTrlPayForeignPrint.aspx?' + params.replace(/^&/, ''), '_blank');
        }
    </script>
</head>
<body>
<form id="form1" runat="server">
    <input type="hidden" id="TBFindSql" runat="server" />
    <input type="hidden" id="TBOrderTxt" runat="server" />
    <input type="hidden" id="TBModFlag" runat="server" />
    <input type="hidden" id="TBAbsenceNo" runat="server" />
    <div>
        月份 <asp:DropDownList ID="DDLSortMonth" runat="server" AutoPostBack="true">
            <asp:ListItem Value="0">全部</asp:ListItem><asp:ListItem Value="1">1月</asp:ListItem><asp:ListItem Value="2">2月</asp:ListItem>
            <asp:ListItem Value="3">3月</asp:ListItem><asp:ListItem Value="4">4月</asp:ListItem><asp:ListItem Value="5">5月</asp:ListItem>
            <asp:ListItem Value="6">6月</asp:ListItem><asp:ListItem Value="7">7月</asp:ListItem><asp:ListItem Value="8">8月</asp:ListItem>
            <asp:ListItem Value="9">9月</asp:ListItem><asp:ListItem Value="10">10月</asp:ListItem><asp:ListItem Value="11">11月</asp:ListItem>
            <asp:ListItem Value="12">12月</asp:ListItem></asp:DropDownList>
        單位 <asp:DropDownList ID="DDLSortDep" runat="server" AutoPostBack="true" />
        審核 <asp:DropDownList ID="DDLSortPassFlag" runat="server" AutoPostBack="true">
            <asp:ListItem Value="0">未審核</asp:ListItem><asp:ListItem Value="1">已審核</asp:ListItem><asp:ListItem Value="" Selected="True">全部</asp:ListItem></asp:DropDownList>
        <asp:TextBox ID="TBSearchSql" runat="server" AutoPostBack="true" Text="尋找動支編號" />
        <asp:Button ID="BtnSearch" runat="server" Text="搜尋" />
        筆數 <asp:Label ID="LBRecordCnt" runat="server" />
    </div>
    <asp:DataGrid ID="DataGrid1" runat="server" AutoGenerateColumns="False" AllowPaging="True" AllowSorting="True" PageSize="10" CellPadding="3">
        <HeaderStyle BackColor="#DDEEFF" />
        <SelectedItemStyle BackColor="#FFE8B0" />
        <PagerStyle Mode="NumericPages" />
        <Columns>
            <asp:ButtonColumn CommandName="Select" Text="選" ButtonType="LinkButton" />
            <asp:TemplateColumn HeaderText="動支編號" SortExpression="acmWordNum"><ItemTemplate>
                <asp:Label ID="LBdgAcmWordNum" runat="server" Text='<%# Eval("acmWordNum") %>' /><%# If(Eval("acmNo1") > 0, "-" & Eval("acmNo1"), "") %>
                <asp:Label ID="LBdgAcmNo" runat="server" Visible="False" Text='<%# Eval("acmNo") %>' />
                <asp:Label ID="LBdgAcmNo1" runat="server" Visible="False" Text='<%# Eval("acmNo1") %>' />
            </ItemTemplate></asp:TemplateColumn>
            <asp:BoundColumn DataField="acmMemo" HeaderText="事由" SortExpression="acmMemo" />
            <asp:BoundColumn DataField="acmDate" HeaderText="動支日期" SortExpression="acmDate" DataFormatString="{0:yyyy/MM/dd}" />
            <asp:BoundColumn DataField="depName" HeaderText="單位" SortExpression="depName" />
            <asp:BoundColumn DataField="acmMoney" HeaderText="核定金額" SortExpression="acmMoney" DataFormatString="{0:N0}" />
            <asp:BoundColumn DataField="acmPayMoney" HeaderText="已付金額" SortExpression="acmPayMoney" DataFormatString="{0:N0}" />
            <asp:BoundColumn DataField="acmBalance" HeaderText="餘額" SortExpression="acmBalance" DataFormatString="{0:N0}" />
            <asp:BoundColumn DataField="acmUnitPassFlag" HeaderText="單位審核" />
            <asp:BoundColumn DataField="acpPassFlag" HeaderText="主計審核" SortExpression="acpPassFlag" />
        </Columns>
    </asp:DataGrid>
    <fieldset><legend>動支</legend><uc:UCActWordNum ID="UCActWordNum1" runat="server" /></fieldset>
    <fieldset><legend>帳務</legend>
        <uc:UCAcpPayNoPrv ID="UCAcpPayNoPrv1" runat="server" />
        <table id="TablePass" runat="server"><tr><td>
            <asp:Label ID="LBPassDate" runat="server" Text="審核日期" /> <asp:TextBox ID="TBAcmPassDate" runat="server" Width="90" />
            <asp:CheckBox ID="CBAcpUnitPassFlag" runat="server" Text="單位審核" />
            <asp:CheckBox ID="CBSecrearyFlag" runat="server" Text="秘書審核" />
            <asp:CheckBox ID="CBAccPassFlag" runat="server" Text="主計審核" />
        </td></tr></table>
        <uc:UCActPayMix ID="UCActPayMix1" runat="server" />
        <uc:UCActPayVisaMix ID="UCActPayVisaMix1" runat="server" />
    </fieldset>
    <fieldset><legend>出差旅費</legend>
        <asp:Button ID="btnChooseTrlData" runat="server" Text="由差勤資料帶入" />
        <uc:UCActPayTrl ID="UCActPayTrl1" runat="server" />
        <uc:UCActPayTrlDtl ID="UCActPayTrlDtl1" runat="server" />
    </fieldset>
    <div>
        <asp:Button ID="BtnAdd" runat="server" Text="新增" />
        <asp:Button ID="BtnEdit" runat="server" Text="修改" />
        <asp:Button ID="BtnDelete" runat="server" Text="刪除" />
        <asp:Button ID="BtnSave" runat="server" Text="存檔" />
        <asp:Button ID="BtnCancel" runat="server" Text="取消" />
        <input type="button" id="BtnPrint" runat="server" value="列印" />
    </div>
</form>
</body>
</html>
