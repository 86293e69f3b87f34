Imports System.Data.SqlClient
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls

Imports System.Xml
Imports Microsoft.VisualBasic
Imports MyCoreTools
Imports MySessionTools.SessionManager
Imports MyDBTools
Imports MyDBTools.DBBaseTool
Imports MyWebTools
Imports MyWebTools.WebMsgBox
Imports MyCoreTools.EnumFun
Imports MyWebTools.ObjCtrlTool
Imports MyExtensionsTools.ExtenDate
Imports MyExtensionsTools.ExtenNum
Imports MyExtensionsTools.ExtenBoolean
Imports MyEnumTools.EnumDate
Imports ToolsFun
Imports ToolsFun.PromptMsg
Imports ToolsFun.WebMsgFun
Imports ToolsFun.WebHtmlFun
Imports ToolsFun.WebDDListFun

Imports InformationSecurityDefense.Defense_XSS

Imports DB.BaseSql.DBBase.SqlFun
Imports DB.BaseSql.DAT

Imports DB.DALRIVIKTrl.DAT


Imports UI.ActMixPay.UC
Imports UI.TrlMixPay.UC

Partial Public Class FrmTrlPayForeignV1
    Inherits MyCoreTools.MyBasePage
    ''' <summary>
    ''' Year and month come from the session defaults on every request. The year is used as both the
    ''' accounting year and the payment year in every load, save and delete call. The month is used
    ''' directly as an item index into DDLSortMonth on first load.
    ''' </summary>
    Dim intDefYear As Int32
    Dim intDefMonth As Int32
    ''' <summary>
    ''' Set by BindGrid1Data after it assigns a DataSource. PreRender then runs DataBind once and
    ''' clears the flag, so several BindGrid1Data calls in one request still produce a single bind
    ''' against the final filters.
    ''' </summary>
    Dim BindFlag As Boolean = False
    ''' <summary>
    ''' Parsed with Val after encoding. Text that does not start with digits yields 0; for example
    ''' "12x" gives 12.
    ''' </summary>
    Dim intDefAcpPayNo As Int32 '[傳入]目前帳務編號
    ''' <summary>
    ''' Only used when strAcmWordNum is not empty. A value above 0 then makes LoadGrid1Data keep
    ''' only rows whose sub number equals it.
    ''' </summary>
    Dim intDefAcmNo1 As Int32 '[傳入]目前會計流水號

    Dim strMenuID As String
    ''' <summary>
    ''' A non-empty value puts LoadGrid1Data into single-number mode. That mode clears the month
    ''' filter, selects the last pass-flag item, and in modes "2" and "3" drops both unit filters
    ''' and the department selection.
    ''' </summary>
    Dim strAcmWordNum As String '編號
    ''' <summary>
    ''' Set after a successful save to the saved record's word number. LoadGrid1Data appends an Or
    ''' condition for it so the saved record can still be returned when the current filters would
    ''' exclude it. Page fields are rebuilt on each request, so the value lasts only for the save
    ''' postback.
    ''' </summary>
    Dim strLoadAddMe As String = "" '要載入但被過濾的資料
    ''' <summary>
    ''' Keys of the record just saved. PreRender uses a non-zero intAddAcmNo to move the grid onto
    ''' that record through MoveToCurrentData, then resets the value to 0 so the move happens once.
    ''' </summary>
    Dim intAddAcmNo As Int32 '新增到榜單時主會計流水號
    Dim intAddAcmNo1 As Int32 '新增到榜單時副會計流水號
    Dim intAddAcmYear As Int32 '新增到榜單時的會計年度

    ''' <summary>
    ''' Consumed by SetAllCtrlVariable, which calls SetUCData on the payment-number control only
    ''' while this is True and then clears it. Row changes, searches, clears and grid binds set it
    ''' so the control re-reads the payment number for the newly selected row.
    ''' </summary>
    Dim bolReLoadAcpPayNoPrv As Boolean = False '是否重新設定帳務編號

    ''' <summary>
    ''' Typed references to the page's user controls, assigned in Page_Load. They must be set before
    ''' SetAllCtrlVariable, the PreRender steps or any click handler touch them.
    ''' </summary>
    Dim objUCAcpPayNoPrv As UCAcpPayNoPrv
    Dim objUCAcmWordNum As UCActWordNum
    Dim objUCActPay As ActMixPay.UC.UCActPayMix
    Dim objUCActPayVisaMix As ActMixPay.UC.UCActPayVisaMix

    Dim objUCActPayTrl As UCActPayTrl
    Dim objUCActPayTrlDtl As UCActPayTrlDtl
    ''' <summary>
    ''' Refreshed from the parameter box's mode on every load.
    ''' </summary>
    Public strModFlag As String

    ''' <summary>
    ''' These base-page switches are set during Init, so they are in place before Load and the event
    ''' handlers run.
    ''' </summary>
    Private Sub FrmTrlPayForeign_Init(sender As Object, e As EventArgs) Handles Me.Init
        CheckAuthentication = True
        CheckSession = True
        AddMetaNoCache = True
    End Sub

    Private Sub FrmTrlPayForeign_InitComplete(sender As Object, e As EventArgs) Handles Me.InitComplete
    End Sub

    Private Sub FrmTrlPayForeign_PreInit(sender As Object, e As EventArgs) Handles Me.PreInit
    End Sub


    ''' <summary>
    ''' Query-string values are read on every request. The control references are assigned before
    ''' the event handler is attached and before SetAllCtrlVariable runs at the end. As a result,
    ''' each user control receives the selected row's keys before its own postback events fire.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        strAcmWordNum = XSSHtmlEncode(Request.QueryString("acmwordnum")) '編號
        intDefAcmNo1 = Val(XSSHtmlEncode(Request.QueryString("acmno1"))) '[傳入]目前會計流水號
        intDefAcpPayNo = Val(XSSHtmlEncode(Request.QueryString("acppayno"))) '[傳入]目前帳務編號

        intDefYear = MySessionTools.SessionManager.Default_Year
        intDefMonth = MySessionTools.SessionManager.Default_Month

        objUCAcpPayNoPrv = UCAcpPayNoPrv1
        objUCAcmWordNum = UCActWordNum1
        objUCActPay = UCActPayMix1
        objUCActPayVisaMix = UCActPayVisaMix1

        objUCActPayTrl = UCActPayTrl1
        objUCActPayTrlDtl = UCActPayTrlDtl1
        strModFlag = objParamBox.Get_Mode
        '加入UC事件
        AddHandler objUCActPayTrlDtl.GetAcpTrlNo, AddressOf SetAcpTrlNo
        If Not IsPostBack Then

            ' The month number is used as the list index, so month 3 selects the fourth item in
            ' DDLSortMonth.
            DDLSortMonth.SelectedIndex = intDefMonth
            ' Deletion posts back only if the user accepts both confirm boxes. Returning false
            ' from either box cancels the postback.
            BtnDelete.Attributes.Add("onclick", "if(confirm('是否確定刪除本筆資料?')) return confirm('確定要永久刪除本筆資料?'); else return false;") '刪除按紐
            BtnSearch.Attributes.Add("onclick", "fnCallSearchDialog();")
            ' The save click runs DisableAfterSubmit first. The postback reference then raises
            ' BtnSave's server Click event from script.
            BtnSave.Attributes.Add("onclick", "DisableAfterSubmit();" & GetPostBackEventReference(BtnSave) & ";")
            Dim strMode As String = "'mod=" & objParamBox.Get_Mode & "'"
            btnChooseTrlData.Attributes.Add("onclick", "fnOpenTrlDataChoose(" & strMode & ");")

            ' In modes "2" and "3" the list holds every department with a placeholder item, and
            ' the user's own unit is preselected. In other modes only the user's unit is loaded
            ' and there is no placeholder.
            If objParamBox.Get_Mode = "2" OrElse objParamBox.Get_Mode = "3" Then
                WebDDListFun.SetItems(DDLSortDep, DB.BasicData.DAT.BasicDataDT.GetDepDT(Nothing, Nothing, Nothing, Today, 0, False, Nothing, Nothing), "......", Nothing, False, True)
                DDLSortDep.SelectedIndex = WebDDListFun.FindIdx(DDLSortDep.Items, MySessionTools.SessionManager.Default_UnitNo, False)
            Else
                WebDDListFun.SetItems(DDLSortDep, DB.BasicData.DAT.BasicDataDT.GetDepDT(Nothing, MySessionTools.SessionManager.Default_UnitNo, Nothing, Today, 0, False, Nothing, Nothing), Nothing, Nothing, False, True)
            End If

            ' First load starts in browse state. BindGrid1Data only sets the data source; the
            ' actual bind and row selection happen in PreRender.
            BtnSaveStatus()
            BindGrid1Data() '格線BIND
        End If
        ' Runs on every request so the user controls always hold the current row's keys and page
        ' action, including on postbacks.
        SetAllCtrlVariable()
    End Sub

    ''' <summary>
    ''' PreRender decides what the grid shows after all click handlers have run. A pending bind is
    ''' applied first. Then PageAction picks one of three paths: search, waiting during add or edit,
    ''' or browse. SetAllCtrlVariable is called again because this method can change the selected
    ''' row. Pass data and the absence number are reloaded from the database only outside add and
    ''' edit.
    ''' </summary>
    Private Sub FrmTrlPayForeignV1_PreRender(sender As Object, e As EventArgs) Handles Me.PreRender
        If BindFlag Then
            DataGrid1.DataBind()
            BindFlag = False
            ' A fresh bind may leave a different record selected, so the payment number is re-read
            ' on the next SetAllCtrlVariable.
            bolReLoadAcpPayNoPrv = True '載入帳務編號
        End If

        If PageAction = EnumFun.PageAction.Search Then
            ' The search path binds directly, because the BindFlag check above has already run for
            ' this request.
            BindGrid1Data(,,,,,,, TBFindSql.Value)
            ViewState("strWorkStatus") = ""
            DataGrid1.DataBind()
            If DataGrid1.Items.Count > 0 Then
                Dim LBdgAcmWordNum As Label,
                    LBdgAcmNo, LBdgAcmNo1 As Label,
                    intAcmNo, intAcmNo1 As Int32,
                    strAcmWordNum As String = ""
                ' After ClearGrid1Index the selection is -1, which this clamps to 0. A search
                ' therefore lands on the first row of the first page.
                CheckGrid1IndexValide()
                With DataGrid1.Items(DataGrid1.SelectedIndex)
                    LBdgAcmNo = .FindControl("LBdgAcmNo")
                    If LBdgAcmNo IsNot Nothing Then
                        ' This uses implicit string-to-integer conversion, so label text that is
                        ' not numeric raises a conversion exception here.
                        intAcmNo = LBdgAcmNo.Text
                    End If
                    LBdgAcmNo1 = .FindControl("LBdgAcmNo1")
                    If LBdgAcmNo1 IsNot Nothing Then
                        intAcmNo1 = LBdgAcmNo1.Text
                    End If
                    LBdgAcmWordNum = .FindControl("LBdgAcmWordNum")
                    If LBdgAcmWordNum IsNot Nothing Then
                        strAcmWordNum = LBdgAcmWordNum.Text
                    End If
                End With
                ' Stores the page and row in ViewState and flags the payment-number reload. The
                ' row's data itself reaches the controls through SetAllCtrlVariable.
                GetCurrentData(intAcmNo, intAcmNo1, strAcmWordNum)
                ' DataBind recreates the grid items, so the "V" marker on the selected row must be
                ' written after binding.
                DataGrid1.Items(DataGrid1.SelectedIndex).Cells(0).Text = "V"
            Else '查無資料，清空所有資料
                TxtClear()
            End If
            ' Resetting to Nothing makes the later steps in this method, and SetAllCtrlVariable,
            ' treat the page as browsing.
            PageAction = EnumFun.PageAction.Nothing
        ElseIf PageAction = EnumFun.PageAction.AddWaiting OrElse PageAction = EnumFun.PageAction.EditWaiting Then
            If DataGrid1.Items.Count > 0 Then
                CheckGrid1IndexValide()
                DataGrid1.Items(DataGrid1.SelectedIndex).Cells(0).Text = "V"
            End If
        Else
            If DataGrid1.Items.Count > 0 Then
                Dim LBdgAcmWordNum As Label,
                    LBdgAcmNo, LBdgAcmNo1 As Label,
                    intAcmNo, intAcmNo1 As Int32,
                    strAcmWordNum As String = ""
                CheckGrid1IndexValide()
                ' A non-zero value means a save happened in this request. MoveToCurrentData finds
                ' that record in freshly loaded data and sets both the page and the row.
                If intAddAcmNo <> 0 Then
                    MoveToCurrentData(intAddAcmNo, , , , intAddAcmNo1)
                    intAddAcmNo = 0
                Else
                    With DataGrid1.Items(DataGrid1.SelectedIndex)
                        LBdgAcmNo = .FindControl("LBdgAcmNo")
                        If LBdgAcmNo IsNot Nothing Then
                            intAcmNo = LBdgAcmNo.Text
                        End If
                        LBdgAcmNo1 = .FindControl("LBdgAcmNo1")
                        If LBdgAcmNo1 IsNot Nothing Then
                            intAcmNo1 = LBdgAcmNo1.Text
                        End If
                        LBdgAcmWordNum = .FindControl("LBdgAcmWordNum")
                        If LBdgAcmWordNum IsNot Nothing Then
                            strAcmWordNum = LBdgAcmWordNum.Text
                        End If
                    End With
                    GetCurrentData(intAcmNo, intAcmNo1, strAcmWordNum)
                End If
                DataGrid1.Items(DataGrid1.SelectedIndex).Cells(0).Text = "V"
            Else '查無資料，清空所有資料
                TxtClear()
            End If
            PageAction = EnumFun.PageAction.Nothing
        End If

        ' The selected row may have changed above, so the controls are refreshed with its keys and
        ' any pending payment-number reload is applied before rendering.
        SetAllCtrlVariable()

        ' Reading the pass fields and absence number during add or edit would overwrite values the
        ' user is changing.
        If PageAction <> EnumFun.PageAction.AddWaiting AndAlso PageAction <> EnumFun.PageAction.EditWaiting Then
            LoadPassData()
            LoadAbsenceNo()
        End If

    End Sub

    ''' <summary>
    ''' Runs after PreRender, so the report parameters reflect the final selection and the payment
    ''' number loaded for it. For example, a selected row with acmNo 15 and acmNo1 0 yields
    ''' "&amp;acmYear=&lt;year&gt;&amp;acmNo=15&amp;...&amp;acmNo1=0&amp;...", and that string is
    ''' handed to fnCallReportMenu.
    ''' </summary>
    Private Sub FrmTrlPayForeignV1_PreRenderComplete(sender As Object, e As EventArgs) Handles Me.PreRenderComplete
        Dim strAcceptParams As String,
            intAcmNo As Integer = 0,
            intAcmNo1 As Integer = 0

        If DataGrid1.Items.Count > 0 Then
            intAcmNo = CType(ObjCtrlTool.GetCtrlVal(DataGrid1.Items(DataGrid1.SelectedIndex), "LBdgAcmNo"), String).ToMyInteger()
            intAcmNo1 = CType(ObjCtrlTool.GetCtrlVal(DataGrid1.Items(DataGrid1.SelectedIndex), "LBdgAcmNo1"), String).ToMyInteger()
        End If
        strAcceptParams = "&acmYear=" & intDefYear.ToString() _
                 & "&acmNo=" & intAcmNo.ToString() _
                 & "&acmwordnum=" & objUCAcmWordNum.AcmWordNum _
                 & "&acmNo1=" & intAcmNo1.ToString() _
                 & "&acpPayYear=" & intDefYear.ToString() _
                 & "&acpPayNo=" & objUCAcpPayNoPrv.acpPayNoPrv.ToString() _
                 & "&acmkidnum=" & objParamBox.Get_AcmKidNum _
                 & "&PageDataQty=" & objParamBox.Item("PageDataQty").ToString()

        BtnPrint.Attributes.Add("onclick", "fnCallReportMenu('" & strAcceptParams & "');")

        If PageAction <> EnumFun.PageAction.AddWaiting AndAlso PageAction <> EnumFun.PageAction.EditWaiting Then
            ' A payment number of 0 or less is treated as no payment record for the row, so Edit,
            ' Delete and Print are locked. Add stays as set elsewhere.
            If objUCAcpPayNoPrv.acpPayNoPrv <= 0 Then
                BtnEdit.Enabled = False
                BtnDelete.Enabled = False
                BtnPrint.Disabled = True
            Else
                BtnEdit.Enabled = True
                BtnDelete.Enabled = True
                BtnPrint.Disabled = False
            End If
        End If

        ' An empty grid has no row to attach data to, so Add, Edit and Delete are disabled
        ' whatever the branch above set.
        If DataGrid1.Items.Count = 0 Then
            BtnAdd.Enabled = False
            BtnEdit.Enabled = False
            BtnDelete.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' Handles the detail control's GetAcpTrlNo event by writing values back through the ByRef
    ''' parameters. Both years take the session year, the accounting keys come from the payment
    ''' control, and the travel number comes from the header control.
    ''' </summary>
    Private Sub SetAcpTrlNo(ByRef parAcmYear As Integer, ByRef parAcmNo As Integer, ByRef parAcmNo1 As Integer, ByRef parAcpPayYear As Integer, ByRef parAcpTrlNo As Integer)
        parAcmYear = MySessionTools.SessionManager.Default_Year
        parAcmNo = objUCActPay.AcmNo
        parAcmNo1 = objUCActPay.AcmNo1
        parAcpPayYear = MySessionTools.SessionManager.Default_Year
        parAcpTrlNo = objUCActPayTrl.AcpTrlNo

    End Sub

    ''' <summary>
    ''' Pushes the selected row's keys, the session year and the page action into every user
    ''' control. Order matters: the payment-number control is set, and possibly reloaded through
    ''' SetUCData, before the other controls read its acpPayNoPrv. The last step turns Add and Edit
    ''' into their waiting states, so each control's AddData or EditData runs once per button click,
    ''' not again when PreRender calls this method.
    ''' </summary>
    Private Sub SetAllCtrlVariable()
        Dim intAcmNo As Integer = 0,
            intAcmNo1 As Integer = 0

        If DataGrid1.Items.Count > 0 Then
            ' With no rows both keys stay 0. The controls are then fed year plus 0/0.
            intAcmNo = CType(ObjCtrlTool.GetCtrlVal(DataGrid1.Items(DataGrid1.SelectedIndex), "LBdgAcmNo"), String).ToMyInteger()
            intAcmNo1 = CType(ObjCtrlTool.GetCtrlVal(DataGrid1.Items(DataGrid1.SelectedIndex), "LBdgAcmNo1"), String).ToMyInteger()
        End If

        '由於此表單有UC，因此再傳入會計資料後，必須先SaveInit帳務編號
        '>C帳務編號(SetUCData)>動支主檔(SetAcmMainUCData)>D1,2...

        '會計'基本資料
        With objUCAcmWordNum
            .PageParamsBox = objParamBox
            .PageAction = PageAction
            .AcmYear = MySessionTools.SessionManager.Default_Year
            .AcmNo = intAcmNo
            .AcmNo1 = intAcmNo1

            '設定以上資料才設定帳務編號
        End With

        '帳務編號
        With objUCAcpPayNoPrv
            .PageParamsBox = objParamBox
            .PageAction = PageAction
            .AcmYear = MySessionTools.SessionManager.Default_Year
            .AcmNo = intAcmNo
            .AcmNo1 = intAcmNo1

            If bolReLoadAcpPayNoPrv Then
                .SetUCData() '此部份要由會計資料連接二級帳，因此有加入重新讀取，可針對搜尋時載入為第一筆時可觸發讀取
                bolReLoadAcpPayNoPrv = False
            End If

            Select Case PageAction
                Case EnumFun.PageAction.Add
                    .AddData()
                Case EnumFun.PageAction.Edit
                    .EditData()
            End Select
        End With

        '往來單位
        With objUCActPay
            .PageParamsBox = objParamBox
            .PageAction = PageAction
            .AcmYear = MySessionTools.SessionManager.Default_Year
            .AcmNo = intAcmNo
            .AcmNo1 = intAcmNo1
            .acpPayYear = MySessionTools.SessionManager.Default_Year
            ' Only the payment control maps a missing payment number to -1. For example, 0 becomes
            ' -1 and 7 stays 7. The visa, header and detail controls receive the raw value,
            ' including 0.
            .acpPayNoPrv = IIf(objUCAcpPayNoPrv.acpPayNoPrv = 0, -1, objUCAcpPayNoPrv.acpPayNoPrv)

            Select Case PageAction
                Case EnumFun.PageAction.Add
                    .AddData()
                Case EnumFun.PageAction.Edit
                    .EditData()
            End Select
        End With

        '旅費簽證付款資料-國外
        With objUCActPayVisaMix
            .PageParamsBox = objParamBox
            .PageAction = PageAction
            .AcmYear = MySessionTools.SessionManager.Default_Year
            .AcmNo = intAcmNo
            .AcmNo1 = intAcmNo1
            .acpPayYear = MySessionTools.SessionManager.Default_Year
            .acpPayNoPrv = objUCAcpPayNoPrv.acpPayNoPrv

            Select Case PageAction
                Case EnumFun.PageAction.Add
                    .AddData()
                Case EnumFun.PageAction.Edit
                    .EditData()
            End Select
        End With

        '出差旅費單頭
        With objUCActPayTrl
            .PageParamsBox = objParamBox
            .PageAction = PageAction
            .AcmYear = MySessionTools.SessionManager.Default_Year
            .AcmNo = intAcmNo
            .AcmNo1 = intAcmNo1
            .acpPayYear = MySessionTools.SessionManager.Default_Year
            .acpPayNoPrv = objUCAcpPayNoPrv.acpPayNoPrv

            Select Case PageAction
                Case EnumFun.PageAction.Add
                    .AddData()
                Case EnumFun.PageAction.Edit
                    .EditData()
            End Select
        End With

        '出差旅費單身
        With objUCActPayTrlDtl
            .PageParamsBox = objParamBox
            .PageAction = PageAction
            .AcmYear = MySessionTools.SessionManager.Default_Year
            .AcmNo = intAcmNo
            .AcmNo1 = intAcmNo1
            .acpPayYear = MySessionTools.SessionManager.Default_Year
            .acpPayNoPrv = objUCAcpPayNoPrv.acpPayNoPrv

            Select Case PageAction
                Case EnumFun.PageAction.Add
                    .AddData()
                Case EnumFun.PageAction.Edit
                    .EditData()
            End Select
        End With

        ' Later calls in the same or following requests see AddWaiting or EditWaiting. They
        ' therefore skip the AddData and EditData calls above and keep the edit layout.
        Select Case PageAction
            Case EnumFun.PageAction.Add
                PageAction = EnumFun.PageAction.AddWaiting
            Case EnumFun.PageAction.Edit
                PageAction = EnumFun.PageAction.EditWaiting
        End Select
    End Sub

    ''' <summary>
    ''' The key and filter parameters do not drive a query here. The method saves the grid position,
    ''' which SelectedIndexChanged restores during editing, and asks SetAllCtrlVariable to reload
    ''' the payment number.
    ''' </summary>
    Private Sub GetCurrentData(Optional ByVal parAcmNo As Int32 = -1, Optional ByVal parAcmNo1 As Int32 = 0, Optional ByVal parAcmWordNum As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing)
        GetCurrentIndex() '記住目前頁次與列，新增修改時維持選取
        bolReLoadAcpPayNoPrv = True '載入所示動支的帳務編號
    End Sub

    ''' <summary>
    ''' Reloads the grid data with the current department and find text, then locates a record by
    ''' number or by word number. It binds the grid directly to the sorted view so the position
    ''' found maps onto pages in the same order. If the record is not found, the user is told the
    ''' source data is filtered out.
    ''' </summary>
    Private Sub MoveToCurrentData(Optional ByVal parAcmNo As Int32 = -1, Optional ByVal parAcmWordNum As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing, Optional parAcmNo1 As Int32 = 0)
        Dim int1Pos As Int32 = -1
        Dim dtTemp As DataTable
        ' Flag "0" passes the department as the work unit; any other value passes it as the budget
        ' unit.
        If objParamBox.Get_LoadSortDepFlag = "0" Then
            dtTemp = LoadGrid1Data(, , , , XSSHtmlEncodeV1(DDLSortDep.SelectedValue), , , XSSHtmlEncodeV1(TBFindSql.Value))
        Else
            dtTemp = LoadGrid1Data(, , , , , XSSHtmlEncodeV1(DDLSortDep.SelectedValue), , XSSHtmlEncodeV1(TBFindSql.Value))
        End If

        With dtTemp
            If .Rows.Count > 0 Then
                If parAcmNo > 0 Then
                    If parAcmNo1 > 0 Then
                        Dim aryVCode(1) As String
                        aryVCode(0) = parAcmNo
                        aryVCode(1) = parAcmNo1
                        ' DataView.Find needs the view sorted on exactly the searched columns in
                        ' the same order as the key values.
                        .DefaultView.Sort = "acmNo Desc, acmNo1 Desc"
                        int1Pos = .DefaultView.Find(aryVCode)
                    Else
                        .DefaultView.Sort = "acmNo Desc"
                        int1Pos = .DefaultView.Find(parAcmNo)
                    End If
                ElseIf parAcmWordNum <> Nothing Then
                    Dim aryVCode() As String
                    ' Word-number text is split on "-". "A12" gives one part and is found by word
                    ' number alone. "A12-3" gives two parts and is found by word number and sub
                    ' number. Text with two or more hyphens matches no case, so the position stays
                    ' -1 and the filtered-out message is shown.
                    aryVCode = parAcmWordNum.Split("-")
                    Select Case UBound(aryVCode)
                        Case 0
                            .DefaultView.Sort = "acmWordNum Desc "
                            int1Pos = .DefaultView.Find(aryVCode)
                        Case 1
                            .DefaultView.Sort = "acmWordNum Desc, acmNo1 Desc "
                            int1Pos = .DefaultView.Find(aryVCode)
                    End Select
                End If
            End If
        End With

        If int1Pos > -1 Then
            With DataGrid1
                .DataSource = dtTemp.DefaultView
                ' The position in the whole view is split into page and row. With PageSize 10,
                ' position 23 gives page 2 and row 3.
                .SelectedIndex = int1Pos Mod DataGrid1.PageSize
                .CurrentPageIndex = int1Pos \ DataGrid1.PageSize
                .DataBind()
                ShowGridSelectData(dtTemp.DefaultView.Item(int1Pos).Row())
            End With
        Else
            WebMsgFun.Show("來源資料被過濾，無法移到該筆資料。")
        End If
    End Sub

    Private Sub ShowGridSelectData(ByVal parRow As DataRow)
        ' Appending "" turns a DBNull word number into an empty string before it is passed as a
        ' String.
        GetCurrentData(parRow("acmNo"), parRow("acmNo1"), parRow("acmWordNum") & "")
    End Sub

    ''' <summary>
    ''' Handles the quick word-number search box. "A12-3" searches word number A12 with sub number
    ''' 3, "A12-x" uses -1 so nothing matches, and "A12" keeps 0. On "OK" the filters are aligned to
    ''' the values the check left in the sort variables, then the grid moves to the record. Any
    ''' other result text is shown to the user.
    ''' </summary>
    Protected Sub TBSearchSql_TextChanged(sender As Object, e As EventArgs) Handles TBSearchSql.TextChanged
        Dim aryField As String(), strAcmWordNum As String, intAcmNo1 As Int32
        Dim strResult As String
        Dim strSortDep As String = ""
        Dim intSMonth As Int32 = 0
        Dim strSortPassFlag As String = ""
        If Trim(TBSearchSql.Text) <> "" Then
            ' A search always returns the page to browse-state buttons first.
            BtnSaveStatus()
            aryField = Trim(TBSearchSql.Text).Split("-") '去除前後空格
            strAcmWordNum = aryField(0)
            If Not UBound(aryField) < 1 Then
                If Not Int32.TryParse(aryField(1), intAcmNo1) Then intAcmNo1 = -1 '副號非數字：查無此動支編號
            End If

            strResult = CoreFun.ChkSearchAcmWordNumP(intDefYear, strAcmWordNum, intAcmNo1, objParamBox.Get_Mode, MySessionTools.SessionManager.Default_UnitNo, objParamBox.Get_AcmKidNum, "", "M", objParamBox.Get_LoadSortDepFlag, objParamBox.Get_ShowNotUnitPassData, strSortDep, intSMonth, strSortPassFlag)
            If strResult = "OK" Then '有搜尋到資料
                TBFindSql.Value = "" '清空
                ' Clearing each selection first means a value FindIdx cannot locate leaves the
                ' list unselected rather than on its old item.
                DDLSortDep.SelectedIndex = -1
                DDLSortMonth.SelectedIndex = -1
                DDLSortPassFlag.SelectedIndex = -1
                DDLSortDep.SelectedIndex = WebDDListFun.FindIdx(DDLSortDep.Items, If(strSortDep, ""), False)
                DDLSortMonth.SelectedIndex = WebDDListFun.FindIdx(DDLSortMonth.Items, intSMonth, False)
                DDLSortPassFlag.SelectedIndex = WebDDListFun.FindIdx(DDLSortPassFlag.Items, strSortPassFlag, False)
                MoveToCurrentData(, TBSearchSql.Text, TBFindSql.Value)
                bolReLoadAcpPayNoPrv = True '載入帳務編號
            Else
                WebMsgFun.Show(strResult)
            End If
        End If
        ' Resetting to the fixed prompt text means the next typed value differs from the stored
        ' one, so TextChanged fires again even if the same number is searched twice.
        TBSearchSql.Text = "尋找動支編號"
    End Sub

    ''' <summary>
    ''' Reads the mixed-payment row for the selected record and current payment number. It fills the
    ''' pass date, the pass checkbox, and a tooltip of pass time and pass user joined by "│". When
    ''' no row exists, all three are cleared.
    ''' </summary>
    Private Sub LoadPassData()
        Dim tmpAcmNo As Integer = 0,
            tmpAcmNo1 As Integer = 0

        If DataGrid1.Items.Count > 0 Then
            tmpAcmNo = CType(ObjCtrlTool.GetCtrlVal(DataGrid1.Items(DataGrid1.SelectedIndex), "LBdgAcmNo"), String).ToMyInteger()
            tmpAcmNo1 = CType(ObjCtrlTool.GetCtrlVal(DataGrid1.Items(DataGrid1.SelectedIndex), "LBdgAcmNo1"), String).ToMyInteger()
        End If

        Dim dtData As DataTable = DB.ActMixPay.DAT.DAL.actPayMix.GetSelectDT(MySessionTools.SessionManager.Default_Year, tmpAcmNo, tmpAcmNo1, MySessionTools.SessionManager.Default_Year, objUCAcpPayNoPrv.acpPayNoPrv, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        With dtData
            If .Rows.Count > 0 Then
                TBAcmPassDate.Text = .Rows(0)("acpPassDate").ToString().ToMyChineseDate()
                CBAccPassFlag.Checked = .Rows(0)("acpPassFlag").ToString().ToMyBoolean()

                CBAccPassFlag.ToolTip = .Rows(0)("acpPassDTime") & "│" & .Rows(0)("acpPassUser")
            Else
                TBAcmPassDate.Text = ""
                CBAccPassFlag.Checked = False
                CBAccPassFlag.ToolTip = ""
            End If
        End With
    End Sub

    ''' <summary>
    ''' Fetches the absence number linked to the selected record and payment number into the hidden
    ''' field. Save, delete and btnChooseTrlData_Click all read it from there.
    ''' </summary>
    Private Sub LoadAbsenceNo()
        Dim tmpAcmNo As Integer = 0,
            tmpAcmNo1 As Integer = 0,
            strAbsenceNo As String

        If DataGrid1.Items.Count > 0 Then
            tmpAcmNo = CType(ObjCtrlTool.GetCtrlVal(DataGrid1.Items(DataGrid1.SelectedIndex), "LBdgAcmNo"), String).ToMyInteger()
            tmpAcmNo1 = CType(ObjCtrlTool.GetCtrlVal(DataGrid1.Items(DataGrid1.SelectedIndex), "LBdgAcmNo1"), String).ToMyInteger()
        End If

        strAbsenceNo = DB.DALRIVIKTrl.DAT.relActTrlDataFun.GetAbsenceNo(intDefYear, tmpAcmNo, tmpAcmNo1, MySessionTools.SessionManager.Default_Year, 0, objUCAcpPayNoPrv.acpPayNoPrv, Nothing, Nothing)
        TBAbsenceNo.Value = strAbsenceNo
    End Sub

    ''' <summary>
    ''' Loads grid data with the department as work unit or budget unit, depending on the
    ''' sort-department flag. The end month is parEMonth when it is non-zero, otherwise the selected
    ''' month. Find and order text always come from TBFindSql and TBOrderTxt. Binding is deferred to
    ''' PreRender through BindFlag.
    ''' </summary>
    Private Sub BindGrid1Data(Optional ByVal parAcmNo As Int32 = -1, Optional ByVal parAcmWordNum As String = Nothing, Optional ByVal parSMonth As Int32 = 0, Optional ByVal parEMonth As Int32 = 0, Optional ByVal parWorkUnitNo As String = Nothing, Optional parBgtUnitNo As String = Nothing, Optional ByVal parField As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing)
        Dim dt As DataTable
        If objParamBox.Get_LoadSortDepFlag = 0 Then
            ' IIf returns Object, so the dropdown's month text is converted to Int32 on the way
            ' into LoadGrid1Data. For example, parEMonth 0 with "5" selected gives 5.
            dt = LoadGrid1Data(parAcmNo, parAcmWordNum, parSMonth, IIf(parEMonth <> 0, parEMonth, XSSHtmlEncodeV1(DDLSortMonth.SelectedValue)), XSSHtmlEncodeV1(DDLSortDep.SelectedValue), , parField, XSSHtmlEncodeV1(TBFindSql.Value), XSSHtmlEncodeV1(TBOrderTxt.Value))
        Else
            dt = LoadGrid1Data(parAcmNo, parAcmWordNum, parSMonth, IIf(parEMonth <> 0, parEMonth, XSSHtmlEncodeV1(DDLSortMonth.SelectedValue)), , XSSHtmlEncodeV1(DDLSortDep.SelectedValue), parField, XSSHtmlEncodeV1(TBFindSql.Value), XSSHtmlEncodeV1(TBOrderTxt.Value))
        End If
        LBRecordCnt.Text = dt.Rows.Count
        DataGrid1.DataSource = dt
        BindFlag = True
    End Sub

    ''' <summary>
    ''' Builds the extra SQL condition text from the session user, unit, team, the parameter-box
    ''' settings and the pass-flag dropdown. It adds the word-number and saved-record conditions,
    ''' then calls GetAllActMainDT. The free find text is passed separately rather than
    ''' concatenated.
    ''' </summary>
    Private Function LoadGrid1Data(Optional ByVal parAcmNo As Int32 = -1, Optional ByVal parAcmWordNum As String = Nothing, Optional ByVal parSMonth As Int32 = 0, Optional ByVal parEMonth As Int32 = 0, Optional ByVal parWorkUnitNo As String = Nothing, Optional parBgtUnitNo As String = Nothing, Optional ByVal parField As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing) As DataTable
        Dim dt As DataTable
        Dim strTemp As String = ""
        ' Single-number mode resets the month and pass-flag filters so the requested record is not
        ' hidden by them.
        If strAcmWordNum <> "" Then
            DDLSortMonth.SelectedIndex = -1
            DDLSortPassFlag.SelectedIndex = DDLSortPassFlag.Items.Count - 1
            parSMonth = 0
            parEMonth = 0
            If objParamBox.Get_Mode = "2" OrElse objParamBox.Get_Mode = "3" Then
                parWorkUnitNo = Nothing
                parBgtUnitNo = Nothing
                DDLSortDep.SelectedIndex = -1
            End If
        End If
        ' If() turns a Nothing flag into "" so Select Case can compare it.
        Select Case If(objParamBox.Get_HisListFlag, "")
            Case "9" '他人資料查詢
                ' In list flag "9" the work-unit argument is cleared, and unit and user matching
                ' is done inside the clause below. A row qualifies when the user is its worker in
                ' the session unit, or has a matching assignment row in actMain1Ass.
                parWorkUnitNo = ""
                strTemp &= " AND ( ( ISNULL(M1.acmWorkUserNo, M.acmWorkUserNo)= '" & MySessionTools.SessionManager.Default_UserName & "' And IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo) = '" & MySessionTools.SessionManager.Default_UnitNo & "')  " & vbCrLf &
                       "       OR " & vbCrLf &
                       "       (SELECT COUNT(*) " & vbCrLf &
                       "               FROM actMain1Ass MA " & vbCrLf &
                       "                   WHERE MA.acmYear = M.acmYear And MA.acmNo = M.acmNo And MA.acmNo1 = ISNULL(M1.acmNo1, 0)" & vbCrLf &
                       "                       AND IsNull(MA.assWorkUnitNo, '" & MySessionTools.SessionManager.Default_UnitNo & "')='" & MySessionTools.SessionManager.Default_UnitNo & "' AND MA.assWorkUserNo='" & MySessionTools.SessionManager.Default_UserName & "'" & vbCrLf &
                       "       ) > 0" & vbCrLf &
                       "    )     " & vbCrLf

            Case "2"
                strTemp &= " And M.acmTeaCode='" & MySessionTools.SessionManager.Default_TeamNo & "'"
            Case Else

        End Select

        ' Doubling single quotes keeps the value inside the SQL literal; for example O'K becomes
        ' O''K. The kid-number condition is added in every case.
        strTemp &= " And IsNull(M.acmKidNum,'') ='" & Replace(objParamBox.Get_AcmKidNum, "'", "''") & "' " & vbCrLf

        ' In mode "2" only unit-passed rows are listed, unless the parameter box allows showing
        ' data that has not passed the unit.
        If objParamBox.Get_Mode = "2" AndAlso objParamBox.Get_ShowNotUnitPassData = False Then
            strTemp &= "  And IsNull(M.acmUnitPassFlag,'0')='1' "
        End If

        If objParamBox.Item("acmActKind").ToString() <> "" Then
            strTemp &= " And IsNull(M.acmActKind, '')='" & Replace(objParamBox.Item("acmActKind").ToString, "'", "''") & "'" & vbCrLf
        End If

        ' Only pass-flag values "1" and "0" add a condition. Any other selection, such as an "all"
        ' item, leaves rows unfiltered by pass flag.
        Select Case XSSHtmlEncodeV1(DDLSortPassFlag.SelectedValue) '排序經費(進度)種類
            Case "1"
                strTemp &= " And dbo.fn_GetSortPassFlagByMixPay(IsNull(M1.acmYear, M.acmYear), IsNull(M1.acmNo, M.acmNo),IsNull(M1.acmNo1,0),'" & XSSHtmlEncodeV1(DDLSortPassFlag.SelectedValue) & "') ='" & XSSHtmlEncodeV1(DDLSortPassFlag.SelectedValue) & "'"
            Case "0"
                strTemp &= " And dbo.fn_GetSortPassFlagByMixPay(IsNull(M1.acmYear, M.acmYear), IsNull(M1.acmNo, M.acmNo),IsNull(M1.acmNo1,0),'" & XSSHtmlEncodeV1(DDLSortPassFlag.SelectedValue) & "') ='" & XSSHtmlEncodeV1(DDLSortPassFlag.SelectedValue) & "'"
        End Select

        Dim strFindTxt As String = parWhereTxt '呼叫端傳入的搜尋事由(TBFindSql)不併入語法，以參數查詢
        parWhereTxt = strTemp

        ' The record matches when its top, source or own word number equals the requested one,
        ' checked in that order of preference through the nested IsNull calls.
        If strAcmWordNum <> "" Then
            parWhereTxt &= " And IsNull(IsNull(M.acmTopWordNum, M.acmSourWordNum), M.acmWordNum) ='" & Replace(strAcmWordNum, "'", "''") & "'" & vbCrLf
            If intDefAcmNo1 > 0 Then
                parWhereTxt &= " And IsNull(M1.acmNo1, 0) =" & intDefAcmNo1
            End If
        End If

        ' The extra Or is skipped when the saved number equals strAcmWordNum, because that number
        ' is already matched.
        If strLoadAddMe <> "" Then
            If strLoadAddMe <> strAcmWordNum Then
                parWhereTxt &= " Or IsNull(IsNull(M.acmTopWordNum, M.acmSourWordNum), M.acmWordNum) ='" & Replace(strLoadAddMe, "'", "''") & "'" & vbCrLf
            End If
        End If

        ' The month after parSMonth is always the current DDLSortMonth value.
        dt = DB.ActMixPay.DAT.ActMixPayFun.GetAllActMainDT(MySessionTools.SessionManager.Default_Year, objParamBox.Get_AcmKidNum, 0, parAcmNo, parAcmWordNum, "1", parSMonth, XSSHtmlEncodeV1(DDLSortMonth.SelectedValue), Nothing, parWorkUnitNo, parBgtUnitNo, -1, 0, 0, -1, parField, parWhereTxt, parOrderTxt, strFindTxt, 2, Nothing, Nothing, "1", "0")

        Return dt
    End Function

    Private Sub DataGrid1_ItemCreated(sender As Object, e As DataGridItemEventArgs) Handles DataGrid1.ItemCreated
        If e.Item.ItemType = ListItemType.Pager Then
            ' The pager row has a single cell, which is stretched across the grid's columns.
            CType(e.Item.Controls(0), TableCell).Attributes.Add("colspan", 10)
        End If
    End Sub


    Protected Sub DataGrid1_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles DataGrid1.ItemDataBound
        '資料績效日期轉成民國年
        If e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.SelectedItem Then
            e.Item.Cells(3).Text = DB.Base.BIZ.BaseBiz.WDateToCDate(XSSHtmlEncodeV1(e.Item.Cells(3).Text))
        End If
    End Sub

    Protected Sub DataGrid1_SelectedIndexChanged(sender As Object, e As EventArgs) Handles DataGrid1.SelectedIndexChanged
        ' During add, edit or search the selection is forced back to the row index saved by
        ' GetCurrentIndex, so the user cannot switch records mid-edit. For example, editing row 4
        ' and clicking row 6 leaves row 4 selected. A missing ViewState entry converts to 0.
        If Not (PageAction <> EnumFun.PageAction.AddWaiting AndAlso PageAction <> EnumFun.PageAction.EditWaiting) OrElse PageAction = EnumFun.PageAction.Search Then
            DataGrid1.SelectedIndex = ViewState("intRecNo")
        Else
            bolReLoadAcpPayNoPrv = True '載入帳務編號
        End If

    End Sub

    Protected Sub DataGrid1_PageIndexChanged(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridPageChangedEventArgs) Handles DataGrid1.PageIndexChanged
        ' Paging is ignored during add, edit and search. Otherwise the grid is rebound at once so
        ' PageCount reflects current data, and the new index is clamped. With PageCount 3, a
        ' request for page 5 lands on page 2, the last page.
        If PageAction <> EnumFun.PageAction.AddWaiting AndAlso PageAction <> EnumFun.PageAction.EditWaiting AndAlso PageAction <> EnumFun.PageAction.Search Then
            BindGrid1Data()
            DataGrid1.DataBind()

            If DataGrid1.PageCount - 1 < e.NewPageIndex Then
                DataGrid1.CurrentPageIndex = DataGrid1.PageCount - 1
            Else
                DataGrid1.CurrentPageIndex = e.NewPageIndex
            End If
        End If

    End Sub

    ''' <summary>
    ''' Toggles sort direction on repeated clicks of the same column. An empty order, or a different
    ''' column, gives ASC; the same column whose stored order contains "ASC" flips to DESC. For
    ''' example, "acmNo ASC" becomes "acmNo DESC", then "acmNo ASC" again. Arrows are stripped from
    ''' every header and re-added only to the clicked column.
    ''' </summary>
    Private Sub DataGrid1_SortCommand(source As Object, e As DataGridSortCommandEventArgs) Handles DataGrid1.SortCommand
        Dim intIndex As Int32,
            strOrderTxt As String,
            strHeaderText As String

        If TBOrderTxt.Value = "" Then
            strOrderTxt = e.SortExpression & " ASC"
            strHeaderText = "▲"
        Else
            If TBOrderTxt.Value.IndexOf(e.SortExpression) >= 0 Then
                If TBOrderTxt.Value.IndexOf("ASC") > 0 Then
                    strOrderTxt = e.SortExpression & " DESC"
                    strHeaderText = "▼"
                Else
                    strOrderTxt = e.SortExpression & " ASC"
                    strHeaderText = "▲"
                End If
            Else
                strOrderTxt = e.SortExpression & " ASC"
                strHeaderText = "▲"
            End If
        End If

        For intIndex = 0 To DataGrid1.Columns.Count - 1
            DataGrid1.Columns(intIndex).HeaderText = Replace(DataGrid1.Columns(intIndex).HeaderText, "▼", "")
            DataGrid1.Columns(intIndex).HeaderText = Replace(DataGrid1.Columns(intIndex).HeaderText, "▲", "")

            If DataGrid1.Columns(intIndex).SortExpression = e.SortExpression Then
                DataGrid1.Columns(intIndex).HeaderText &= strHeaderText
            End If
        Next

        ' The order is kept in a hidden field so BindGrid1Data, and later postbacks, apply the
        ' same sort.
        TBOrderTxt.Value = strOrderTxt
        BindGrid1Data()
    End Sub

    ''' <summary>
    ''' Saved so SelectedIndexChanged can restore the row during add or edit.
    ''' </summary>
    Private Sub GetCurrentIndex()
        ViewState("intPageNo") = DataGrid1.CurrentPageIndex
        ViewState("intRecNo") = DataGrid1.SelectedIndex
    End Sub

    ''' <summary>
    ''' A selection of -1 is later clamped to 0 by CheckGrid1IndexValide, so the first row of page 1
    ''' becomes current.
    ''' </summary>
    Private Sub ClearGrid1Index()
        DataGrid1.CurrentPageIndex = 0
        DataGrid1.SelectedIndex = -1
    End Sub

    ''' <summary>
    ''' Select links in column 0 are enabled only in browse state. Each cell's first control must be
    ''' a LinkButton, or the cast throws.
    ''' </summary>
    Private Sub DisableGrid1LinkBtn()
        Dim intIndex As Integer
        With DataGrid1
            Dim bolFlag As Boolean = False
            If PageAction <> EnumFun.PageAction.AddWaiting AndAlso PageAction <> EnumFun.PageAction.EditWaiting AndAlso PageAction <> EnumFun.PageAction.Search Then
                bolFlag = True
            Else
                bolFlag = False
            End If

            For intIndex = 0 To .Items.Count - 1
                CType(.Items(intIndex).Cells(0).Controls(0), LinkButton).Enabled = bolFlag
            Next
        End With
    End Sub

    ''' <summary>
    ''' Walks the cells of the grid's row at Controls(0).Controls(1) from parBColIndex onward and
    ''' disables the first control of each as a LinkButton. Cells without such a control are skipped
    ''' by the empty Catch. BtnAddStatus passes 2, which locks sorting from the third column on.
    ''' </summary>
    Private Sub DisableGrid1Caption(ByVal parStatus As Boolean, Optional ByVal parBColIndex As Integer = 1)
        Dim intIndex As Integer
        '第一欄是D，第二欄是數字
        With DataGrid1
            With .Controls(0).Controls(1)
                For intIndex = parBColIndex To .Controls.Count - 1
                    Try
                        CType(.Controls(intIndex).Controls(0), LinkButton).Enabled = False
                    Catch ex As Exception
                    End Try
                Next
            End With
        End With
    End Sub

    ''' <summary>
    ''' Keeps SelectedIndex inside the rows on the current page. With 5 items, 7 becomes 4 and -1
    ''' becomes 0. Callers only use it when the grid has rows.
    ''' </summary>
    Private Sub CheckGrid1IndexValide()
        If DataGrid1.SelectedIndex > DataGrid1.Items.Count - 1 Then
            DataGrid1.SelectedIndex = DataGrid1.Items.Count - 1
        ElseIf DataGrid1.SelectedIndex < 0 Then
            DataGrid1.SelectedIndex = 0
        End If
    End Sub

    ''' <summary>
    ''' Edit-state layout: only Save, Cancel and the travel-data chooser are usable, and the
    ''' filters, search box and header sorting are locked. Mode "2" unlocks the pass checkbox and
    ''' date, and ticks the checkbox when AutoPassByModify is set. Mode "5" unlocks the unit-pass
    ''' checkbox. The grid position is saved last so a row click can be undone.
    ''' </summary>
    Private Sub BtnAddStatus()
        BtnAdd.Enabled = False
        BtnEdit.Enabled = False
        BtnDelete.Enabled = False
        BtnSave.Enabled = True
        BtnCancel.Enabled = True
        BtnSearch.Enabled = False
        BtnPrint.Disabled = True
        btnChooseTrlData.Enabled = True '選擇出差旅費資料'按鈕

        ' FindControl returns Nothing when the page has no such button, so the lock is applied
        ' only if it exists.
        Dim tmpBtnPayDtlData As HtmlInputButton = CType(FindControl("BtnPayDtlData"), HtmlInputButton)
        If tmpBtnPayDtlData IsNot Nothing Then
            tmpBtnPayDtlData.Disabled = True '單頭編輯與單身可斷行(預算編號編輯)不一樣，因此鎖住
        End If

        If objParamBox.Get_Mode = "2" Then
            CBAccPassFlag.Enabled = True
            CBSecrearyFlag.Enabled = False
            CBAcpUnitPassFlag.Enabled = False
            If objParamBox.Get_AutoPassByModify Then
                CBAccPassFlag.Checked = True
            End If
            TBAcmPassDate.Enabled = True

        ElseIf objParamBox.Get_Mode = "3" Then
            CBAccPassFlag.Enabled = False
            CBAcpUnitPassFlag.Enabled = True
            CBAcpUnitPassFlag.Enabled = False
            TBAcmPassDate.Enabled = False

        ElseIf objParamBox.Get_Mode = "5" Then
            CBAccPassFlag.Enabled = False
            CBSecrearyFlag.Enabled = False
            CBAcpUnitPassFlag.Enabled = True
            TBAcmPassDate.Enabled = False
        Else
            CBAccPassFlag.Enabled = False
            CBSecrearyFlag.Enabled = False
            CBAcpUnitPassFlag.Enabled = False
            TBAcmPassDate.Enabled = False
        End If

        DDLSortMonth.Enabled = False
        DDLSortDep.Enabled = False
        DDLSortPassFlag.Enabled = False
        TBSearchSql.Enabled = False
        DisableGrid1Caption(False, 2)
        GetCurrentIndex()
    End Sub

    ''' <summary>
    ''' Browse-state layout. In modes "2", "3" and "5" exactly one checkbox is enabled with
    ''' AutoPostBack, so ticking it posts back straight away. In mode "2" that postback is handled
    ''' by CBAccPassFlag_CheckedChanged.
    ''' </summary>
    Private Sub BtnSaveStatus()
        BtnAdd.Enabled = True
        BtnEdit.Enabled = True
        BtnDelete.Enabled = True
        BtnSave.Enabled = False
        BtnCancel.Enabled = False
        BtnSearch.Enabled = True
        BtnPrint.Disabled = False
        btnChooseTrlData.Enabled = False '選擇出差旅費資料'按鈕

        If objParamBox.Get_Mode = "2" Then
            CBAccPassFlag.Enabled = True
            CBSecrearyFlag.Enabled = False
            CBAcpUnitPassFlag.Enabled = False
            CBAccPassFlag.AutoPostBack = True
            TBAcmPassDate.Enabled = True
        ElseIf objParamBox.Get_Mode = "3" Then
            CBAccPassFlag.Enabled = False
            CBSecrearyFlag.Enabled = True
            CBAcpUnitPassFlag.Enabled = False
            CBSecrearyFlag.AutoPostBack = True
            TBAcmPassDate.Enabled = False

        ElseIf objParamBox.Get_Mode = "5" Then
            CBAccPassFlag.Enabled = False
            CBSecrearyFlag.Enabled = False
            CBAcpUnitPassFlag.Enabled = True
            CBAcpUnitPassFlag.AutoPostBack = True
            TBAcmPassDate.Enabled = False
        Else
            CBAccPassFlag.Enabled = False
            CBSecrearyFlag.Enabled = False
            CBAcpUnitPassFlag.Enabled = False
            TBAcmPassDate.Enabled = False
        End If

        DDLSortMonth.Enabled = True
        DDLSortDep.Enabled = True
        DDLSortPassFlag.Enabled = True
        TBSearchSql.Enabled = True
    End Sub

    ''' <summary>
    ''' Clears the pass and absence fields and requests a payment-number reload, so the
    ''' payment-number control is refreshed with the cleared row keys.
    ''' </summary>
    Private Sub TxtClear(Optional parReSetFlag As Boolean = False)
        TBAcmPassDate.Text = ""
        CBAccPassFlag.Checked = False
        CBSecrearyFlag.Checked = False
        CBAcpUnitPassFlag.Checked = False
        TBAbsenceNo.Value = ""
        bolReLoadAcpPayNoPrv = True '無資料時清空帳務編號
    End Sub

    Private Sub ClearMasterData()
    End Sub

    ''' <summary>
    ''' Before adding, the selected record must pass CheckPlanApprovalData; otherwise the user is
    ''' asked to supply the approved change document and nothing changes. Setting Add and then
    ''' calling SetAllCtrlVariable makes each control run AddData once and leaves the page in
    ''' AddWaiting. The checkboxes are then preset per mode so the saved pass flags match the
    ''' editing mode.
    ''' </summary>
    Private Sub BtnAdd_Click(sender As Object, e As EventArgs) Handles BtnAdd.Click
        Dim intAcmYear As Integer = 0,
            intAcmNo As Integer = 0,
            intAcmNo1 As Integer = 0

        If DataGrid1.Items.Count > 0 Then
            intAcmYear = MySessionTools.SessionManager.Default_Year
            intAcmNo = CType(ObjCtrlTool.GetCtrlVal(DataGrid1.Items(DataGrid1.SelectedIndex), "LBdgAcmNo"), String).ToMyInteger()
            intAcmNo1 = CType(ObjCtrlTool.GetCtrlVal(DataGrid1.Items(DataGrid1.SelectedIndex), "LBdgAcmNo1"), String).ToMyInteger()

            If DB.TrlPlan.DAT.actPlanApproval.CheckPlanApprovalData(intAcmYear, intAcmNo, intAcmNo1) = False Then
                WebMsgFun.Show("請提供出國變更核定簽影本至主計室")
                Exit Sub
            End If
        End If

        PageAction = EnumFun.PageAction.Add
        BtnAddStatus()
        SetAllCtrlVariable()

        If objParamBox.Get_Mode = "2" Then
            CBAccPassFlag.Checked = True
            CBSecrearyFlag.Checked = False
            CBAcpUnitPassFlag.Checked = False
        ElseIf objParamBox.Get_Mode = "3" Then
            CBAccPassFlag.Checked = False
            CBSecrearyFlag.Checked = True
            CBAcpUnitPassFlag.Checked = False
        ElseIf objParamBox.Get_Mode = "5" Then
            CBAccPassFlag.Checked = False
            CBSecrearyFlag.Checked = False
            CBAcpUnitPassFlag.Checked = True
        Else
            CBAccPassFlag.Checked = False
            CBSecrearyFlag.Checked = False
            CBAcpUnitPassFlag.Checked = False
        End If

    End Sub

    ''' <summary>
    ''' Requires a selected row on the current page. BtnAddStatus saves the position before
    ''' PageAction becomes Edit. SetAllCtrlVariable then runs each control's EditData once and
    ''' switches to EditWaiting.
    ''' </summary>
    Private Sub BtnEdit_Click(sender As Object, e As EventArgs) Handles BtnEdit.Click

        If DataGrid1.Items.Count > 0 Then
            If DataGrid1.SelectedIndex < 0 Or DataGrid1.SelectedIndex > DataGrid1.Items.Count - 1 Then
                WebMsgFun.Show("請點選一筆資料。")
                Exit Sub
            End If
            Dim strResult As String = "OK"
            If strResult <> "OK" Then
                WebMsgFun.Show(strResult)
            Else
                BtnAddStatus()
                DisableGrid1LinkBtn()
                PageAction = EnumFun.PageAction.Edit
                SetAllCtrlVariable()
            End If
        Else
            WebMsgFun.Show("請點選一筆資料。")
        End If
    End Sub

    ''' <summary>
    ''' The Cancel action falls into PreRender's browse branch, which re-reads the selected row and
    ''' discards in-progress input.
    ''' </summary>
    Private Sub BtnCancel_Click(sender As Object, e As EventArgs) Handles BtnCancel.Click
        PageAction = EnumFun.PageAction.Cancel
        DisableGrid1LinkBtn()
        BindGrid1Data() 'BIND GRID
        BtnSaveStatus()
    End Sub

    ''' <summary>
    ''' The selected row's keys are read before saving. A failed update returns "N" and exits,
    ''' leaving the page in its waiting state so the user can retry. On success, the saved record's
    ''' word number and keys are kept so PreRender reloads the grid and moves back onto that record.
    ''' An add also resets the grid to page 1.
    ''' </summary>
    Private Sub BtnSave_Click(sender As Object, e As EventArgs) Handles BtnSave.Click
        Dim strResult As String
        Dim intAcmNo As Integer,
            intAcmNo1 As Integer

        DisableGrid1LinkBtn()
        intAcmNo = CType(ObjCtrlTool.GetCtrlVal(DataGrid1.Items(DataGrid1.SelectedIndex), "LBdgAcmNo"), String).ToMyInteger()
        intAcmNo1 = CType(ObjCtrlTool.GetCtrlVal(DataGrid1.Items(DataGrid1.SelectedIndex), "LBdgAcmNo1"), String).ToMyInteger()
        strResult = CheckAllInputData() '全單身資料檢查
        If strResult = "OK" Then
            If PageAction = EnumFun.PageAction.EditWaiting Then
                If UpdateEditData() = "N" Then Exit Sub
                strLoadAddMe = objUCAcmWordNum.AcmWordNum
                intAddAcmYear = intDefYear
                intAddAcmNo = intAcmNo
                intAddAcmNo1 = intAcmNo1
            ElseIf PageAction = EnumFun.PageAction.AddWaiting Then
                If UpdateAddData() = "N" Then Exit Sub
                strLoadAddMe = objUCAcmWordNum.AcmWordNum
                intAddAcmYear = intDefYear
                intAddAcmNo = intAcmNo
                intAddAcmNo1 = intAcmNo1
                ClearGrid1Index()
            End If

            ' The Save action makes PreRender take its browse branch, where the pending
            ' intAddAcmNo is consumed.
            PageAction = EnumFun.PageAction.Save
            BindGrid1Data() 'BIND GRID
            BtnSaveStatus()
        Else
            WebMsgFun.Show(strResult)
        End If
    End Sub

    ''' <summary>
    ''' After deleting the only row on a page other than page 1, the grid steps back one page so it
    ''' does not show an empty page. For example, deleting the last row on page 3 moves to page 2.
    ''' </summary>
    Private Sub BtnDelete_Click(sender As Object, e As EventArgs) Handles BtnDelete.Click
        If DataGrid1.Items.Count > 0 Then
            Dim strResult As String = "OK"
            If strResult <> "OK" Then
                WebMsgFun.Show(strResult)
            Else
                UpdateDeleteData()
                If DataGrid1.CurrentPageIndex <> 0 And DataGrid1.Items.Count = 1 Then
                    DataGrid1.CurrentPageIndex -= 1
                End If
                BindGrid1Data() 'BIND GRID
            End If
        Else
            WebMsgFun.Show("無資料可刪除")
        End If
    End Sub

    ''' <summary>
    ''' When find text is present, the department and month filters go to their first item and the
    ''' pass flag to its last, before the search is applied. The search itself runs in PreRender,
    ''' starting at the first row of page 1.
    ''' </summary>
    Private Sub BtnSearch_Click(sender As Object, e As EventArgs) Handles BtnSearch.Click
        If TBFindSql.Value <> "" Then
            DDLSortDep.SelectedIndex = 0
            DDLSortMonth.SelectedIndex = 0
            DDLSortPassFlag.SelectedIndex = DDLSortPassFlag.Items.Count - 1
        End If

        PageAction = EnumFun.PageAction.Search
        ClearGrid1Index()
    End Sub

    ''' <summary>
    ''' Any filter dropdown change returns to page 1 and reloads the grid. The month is passed as
    ''' the end month and the department goes in as work unit or budget unit according to the
    ''' sort-department flag.
    ''' </summary>
    Private Sub LoadSortData()
        ClearGrid1Index()
        If objParamBox.Get_LoadSortDepFlag = 0 Then
            BindGrid1Data(, , , DDLSortMonth.SelectedValue, DDLSortDep.SelectedValue)
        Else
            BindGrid1Data(, , , DDLSortMonth.SelectedValue, , DDLSortDep.SelectedValue)
        End If
    End Sub

    Protected Sub DDLSortDep_SelectedIndexChanged(sender As Object, e As EventArgs) Handles DDLSortDep.SelectedIndexChanged
        LoadSortData()
    End Sub

    Protected Sub DDLSortMonth_SelectedIndexChanged(sender As Object, e As EventArgs) Handles DDLSortMonth.SelectedIndexChanged
        LoadSortData()
    End Sub

    Protected Sub DDLSortPassFlag_SelectedIndexChanged(sender As Object, e As EventArgs) Handles DDLSortPassFlag.SelectedIndexChanged
        LoadSortData()
    End Sub

    Private Function CheckAllInputData()
        '資料檢查
        Dim strResult As String = "OK"
        If strResult = "" Then
            strResult = "OK"
        End If

        Return strResult
    End Function

    Private Sub UpdateDeleteData()
        Dim sqlCn As SqlConnection = Nothing,
            sqlCm As SqlCommand = Nothing,
            sqlTrans As SqlTransaction = Nothing
        ' CheckConnection opens a connection and transaction when none is supplied. The True
        ' result then means this method owns them and must commit, roll back and close.
        Dim bolTrans As Boolean = DBSQLTool.CheckConnection(sqlCm, sqlTrans, sqlCn)

        Try
            Dim intAcmNo As Int32 = CType(ObjCtrlTool.GetCtrlVal(DataGrid1.Items(DataGrid1.SelectedIndex), "LBdgAcmNo"), Int32), '傳入 
                intAcmNo1 As Int32 = CType(ObjCtrlTool.GetCtrlVal(DataGrid1.Items(DataGrid1.SelectedIndex), "LBdgAcmNo1"), Int32), '傳入
                intAcpPayNoPrv As Int32 = objUCAcpPayNoPrv.acpPayNoPrv
            ' The visa-payment rows are captured before deletion because they are gone afterwards.
            ' The budget check below runs over the distinct union of the before and after
            ' snapshots.
            Dim dtLock1 As DataTable = BL.ActBudgetCheck.Biz.ActDataFun.GetActPayVisaMixDT(intDefYear, intAcmNo, intDefYear, intAcpPayNoPrv, sqlCn, sqlTrans)
            ' The travel relation row is updated with False before the payment data is removed.
            relActTrlDataFun.UpdateRelActTrlData(intDefYear, intAcmNo, intAcmNo1, intDefYear, 0, intAcpPayNoPrv, TBAbsenceNo.Value, False, sqlCn, sqlTrans)
            ' Deletion order is visa payment, travel detail, travel header, then the payment
            ' itself, all in one transaction.
            objUCActPayVisaMix.DeleteData(sqlTrans) '刪除現有撥款資料
            objUCActPayTrlDtl.DeleteData(sqlTrans)
            objUCActPayTrl.DeleteData(sqlTrans)
            objUCActPay.DeleteData(sqlTrans)

            Dim dtLock2 As DataTable = BL.ActBudgetCheck.Biz.ActDataFun.GetActPayVisaMixDT(intDefYear, intAcmNo, intDefYear, intAcpPayNoPrv, sqlCn, sqlTrans)
            dtLock1.Merge(dtLock2)
            dtLock1 = BL.ActBudgetCheck.Biz.DataTableFun.GetDistinctDT(dtLock1)

            '檢查超撥(不檢查數值)
            BL.ActBudgetCheck.Biz.ActCheckBudget.CheckOverBudget(dtLock1, BL.ActBudgetCheck.Biz.EnumFun.ActBudgetCheckType.Pass, sqlCn, Nothing, sqlTrans)
            '更新編號資料
            BasePayMDL.UpdateMyFinalFlag(intDefYear, objUCAcmWordNum.AcmWordNum, IIf(CBAccPassFlag.Checked, "1", "0"), TBAcmPassDate.Text, Nothing, "12", sqlCm, sqlCn, sqlTrans)

            ' UpdateFinalFlag runs after the commit and opens its own transaction, so it sees the
            ' committed deletion.
            If bolTrans Then
                sqlTrans.Commit()
            End If

            '處理最終確定旗號
            UpdateFinalFlag()

        Catch ex As Exception
            ' In its own transaction the error is shown and the work rolled back. When the
            ' transaction belongs to a caller, the error is rethrown so the caller decides.
            If bolTrans Then
                sqlTrans.Rollback()
                WebMsgBox.Show(ex.Message)
            Else
                Throw ex
            End If
        Finally
            If bolTrans Then
                DBSQLTool.CloseCn(sqlCn, sqlCm, sqlTrans)
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Saves an edited payment in one transaction and returns "Y" or "N". The visa control saves
    ''' first because the payment control then takes its two visa tables. The detail control takes
    ''' the header control's travel number. Balances, the travel relation, the over-budget check and
    ''' the final flag follow, then commit. Pass and ready flags are written afterwards in their own
    ''' transactions.
    ''' </summary>
    Private Function UpdateEditData() As String
        Dim sqlCn As SqlConnection = Nothing,
            sqlCm As SqlCommand = Nothing,
            sqlTrans As SqlTransaction = Nothing
        Dim bolTrans As Boolean = DBSQLTool.CheckConnection(sqlCm, sqlTrans, sqlCn)

        Try
            Dim intAcmNo As Int32 = CType(ObjCtrlTool.GetCtrlVal(DataGrid1.Items(DataGrid1.SelectedIndex), "LBdgAcmNo"), Int32), '傳入 
                intAcmNo1 As Int32 = CType(ObjCtrlTool.GetCtrlVal(DataGrid1.Items(DataGrid1.SelectedIndex), "LBdgAcmNo1"), Int32), '傳入
                intAcpPayNoPrv As Int32 = objUCAcpPayNoPrv.acpPayNoPrv,
                intAcpPayNo As Int32 = objUCAcpPayNoPrv.acpPayNo

            Dim dtLock1 As DataTable = BL.ActBudgetCheck.Biz.ActDataFun.GetActPayVisaMixDT(intDefYear, intAcmNo, intDefYear, intAcpPayNoPrv, sqlCn, sqlTrans)

            '更新動支主檔的時候，必須更新訂帳務資料
            With objUCActPayVisaMix '表單要先載入UC進行表單編輯
                .acpPayNoPrv = intAcpPayNoPrv
                ' The visa and payment controls receive both the current payment number and the
                ' number read from the payment-number control's acpPayNo.
                .acpPayNoNew = intAcpPayNo
                .SaveData(sqlTrans) '設定過
            End With

            '單身

            With objUCActPayTrlDtl
                .acpPayNoPrv = intAcpPayNoPrv
                .acpPayYear = MySessionTools.SessionManager.Default_Year
                .AcpTrlNo = objUCActPayTrl.AcpTrlNo
                .SaveData(sqlTrans)
            End With

            '單頭

            With objUCActPayTrl
                .acpPayNoPrv = intAcpPayNoPrv
                .acpPayYear = MySessionTools.SessionManager.Default_Year
                .SaveData(sqlTrans)
            End With

            With objUCActPay
                .acpPayNoPrv = intAcpPayNoPrv
                .acpPayYear = MySessionTools.SessionManager.Default_Year '呼叫該方法時一定會連結至主旅備，因此本年即可
                .acpPayNoNew = intAcpPayNo
                .actPayVisaDT = objUCActPayVisaMix.actPayVisaDT
                .actPayVisa1DT = objUCActPayVisaMix.actPayVisa1DT
                .SaveData(sqlTrans) '更新資料，並同時載入帳務資料
            End With

            '更新餘額(呼叫BIZ,解決死結問題)
            BL.DALRIVIKTrl.Biz.CheckTrlData.UpdateMainTableMoneyTrl2(MySessionTools.SessionManager.Default_Year, intAcmNo, intAcmNo1, MySessionTools.SessionManager.Default_Year, intAcpPayNoPrv, sqlCn, sqlTrans)

            relActTrlDataFun.UpdateRelActTrlData(intDefYear, intAcmNo, intAcmNo1, intDefYear, 0, intAcpPayNoPrv, TBAbsenceNo.Value, True, sqlCn, sqlTrans)

            Dim dtLock2 As DataTable = BL.ActBudgetCheck.Biz.ActDataFun.GetActPayVisaMixDT(intDefYear, intAcmNo, intDefYear, intAcpPayNoPrv, sqlCn, sqlTrans)
            dtLock1.Merge(dtLock2)
            dtLock1 = BL.ActBudgetCheck.Biz.DataTableFun.GetDistinctDT(dtLock1)

            '檢查超撥(不檢查數值)
            BL.ActBudgetCheck.Biz.ActCheckBudget.CheckOverBudget(dtLock1, BL.ActBudgetCheck.Biz.EnumFun.ActBudgetCheckType.Pass, sqlCn, Nothing, sqlTrans)

            '更新編號資料
            BasePayMDL.UpdateMyFinalFlag(intDefYear, objUCAcmWordNum.AcmWordNum, IIf(CBAccPassFlag.Checked, "1", "0"), TBAcmPassDate.Text, Nothing, "12", sqlCm, sqlCn, sqlTrans)

            If bolTrans Then
                sqlTrans.Commit()
            End If

            '處理最終確定旗號
            AccPassProcess()
            ' Both run after the commit with no connection passed, so each opens and commits its
            ' own transaction against the saved data.
            UpdateAcmReadyFlag()

            UpdateEditData = "Y"
        Catch ex As Exception
            ' On failure the controls return to edit layout and "N" is returned, which makes
            ' BtnSave_Click stop without leaving edit mode.
            objUCActPay.BtnAddStatus()
            objUCActPayVisaMix.BtnAddStatus()
            objUCActPayTrl.BtnAddStatus()
            objUCActPayTrlDtl.BtnAddStatus()
            If bolTrans Then
                sqlTrans.Rollback()
                WebMsgBox.Show(ex.Message)
            End If
            UpdateEditData = "N"
        Finally
            If bolTrans Then
                DBSQLTool.CloseCn(sqlCn, sqlCm, sqlTrans)
            End If
        End Try
    End Function

    ''' <summary>
    ''' Same save sequence as an edit, but with new payment numbers. GetNewAcpPayNoPrv is called on
    ''' the open connection and GetNewAcpPayNoMix without one, both before any row is written.
    ''' </summary>
    Private Function UpdateAddData() As String
        Dim sqlCn As SqlConnection = Nothing,
            sqlCm As SqlCommand = Nothing,
            sqlTrans As SqlTransaction = Nothing
        Dim bolTrans As Boolean = DBSQLTool.CheckConnection(sqlCm, sqlTrans, sqlCn)

        Try
            Dim intAcmNo As Int32 = CType(ObjCtrlTool.GetCtrlVal(DataGrid1.Items(DataGrid1.SelectedIndex), "LBdgAcmNo"), Int32), '傳入 
                intAcmNo1 As Int32 = CType(ObjCtrlTool.GetCtrlVal(DataGrid1.Items(DataGrid1.SelectedIndex), "LBdgAcmNo1"), Int32), '傳入
                intAcpPayNoPrv As Int32 = DB.ActMixPay.DAT.DAL.actPayMix.GetNewAcpPayNoPrv(MySessionTools.SessionManager.Default_Year, intAcmNo, intAcmNo1, sqlCn),
                intAcpPayNo As Int32 = DB.ActMixPay.DAT.DAL.actPayMix.GetNewAcpPayNoMix(MySessionTools.SessionManager.Default_Year, intAcmNo, Nothing, Nothing)

            Dim dtLock1 As DataTable = BL.ActBudgetCheck.Biz.ActDataFun.GetActPayVisaMixDT(intDefYear, intAcmNo, intDefYear, intAcpPayNoPrv, sqlCn, sqlTrans)

            ' The payment-number control takes the new number so the later pass-flag update and
            ' the PreRender reload use it.
            With objUCAcpPayNoPrv
                .acpPayNoPrv = intAcpPayNoPrv
            End With

            With objUCActPayVisaMix '表單要先載入UC進行表單編輯
                .acpPayNoPrv = intAcpPayNoPrv
                .acpPayNoNew = intAcpPayNo
                .SaveData(sqlTrans) '設定過
            End With

            '單身

            With objUCActPayTrlDtl
                .acpPayNoPrv = intAcpPayNoPrv
                .acpPayYear = MySessionTools.SessionManager.Default_Year
                .AcpTrlNo = objUCActPayTrl.AcpTrlNo
                .SaveData(sqlTrans)
            End With

            '單頭

            With objUCActPayTrl
                .acpPayNoPrv = intAcpPayNoPrv
                .acpPayYear = MySessionTools.SessionManager.Default_Year
                .SaveData(sqlTrans)
            End With

            With objUCActPay
                .acpPayNoPrv = intAcpPayNoPrv
                .acpPayYear = MySessionTools.SessionManager.Default_Year '呼叫該方法時一定會連結至主旅備，因此本年即可
                .acpPayNoNew = intAcpPayNo
                .actPayVisaDT = objUCActPayVisaMix.actPayVisaDT
                .actPayVisa1DT = objUCActPayVisaMix.actPayVisa1DT
                .SaveData(sqlTrans) '更新資料，並同時載入帳務資料
            End With

            '更新餘額(呼叫BIZ,解決死結問題)
            BL.DALRIVIKTrl.Biz.CheckTrlData.UpdateMainTableMoneyTrl2(MySessionTools.SessionManager.Default_Year, intAcmNo, intAcmNo1, MySessionTools.SessionManager.Default_Year, intAcpPayNoPrv, sqlCn, sqlTrans)

            relActTrlDataFun.UpdateRelActTrlData(intDefYear, intAcmNo, intAcmNo1, intDefYear, 0, intAcpPayNoPrv, TBAbsenceNo.Value, True, sqlCn, sqlTrans)

            Dim dtLock2 As DataTable = BL.ActBudgetCheck.Biz.ActDataFun.GetActPayVisaMixDT(intDefYear, intAcmNo, intDefYear, intAcpPayNoPrv, sqlCn, sqlTrans)
            dtLock1.Merge(dtLock2)
            dtLock1 = BL.ActBudgetCheck.Biz.DataTableFun.GetDistinctDT(dtLock1)

            '檢查超撥(不檢查數值)
            BL.ActBudgetCheck.Biz.ActCheckBudget.CheckOverBudget(dtLock1, BL.ActBudgetCheck.Biz.EnumFun.ActBudgetCheckType.Pass, sqlCn, Nothing, sqlTrans)
            '更新編號資料
            BasePayMDL.UpdateMyFinalFlag(intDefYear, objUCAcmWordNum.AcmWordNum, IIf(CBAccPassFlag.Checked, "1", "0"), TBAcmPassDate.Text, Nothing, "12", sqlCm, sqlCn, sqlTrans)


            If bolTrans Then
                sqlTrans.Commit()
            End If

            '處理最終確定旗號
            AccPassProcess()
            UpdateAcmReadyFlag()

            UpdateAddData = "Y"
        Catch ex As Exception
            objUCActPay.BtnAddStatus()
            objUCActPayVisaMix.BtnAddStatus()
            objUCActPayTrl.BtnAddStatus()
            objUCActPayTrlDtl.BtnAddStatus()

            If bolTrans Then
                sqlTrans.Rollback()
                WebMsgBox.Show(ex.Message)
            End If
            UpdateAddData = "N"
        Finally
            If bolTrans Then
                DBSQLTool.CloseCn(sqlCn, sqlCm, sqlTrans)
            End If
        End Try

    End Function

    ''' <summary>
    ''' Only acts in browse state, and only when this checkbox itself caused the postback. A
    ''' CheckedChanged raised during another postback therefore writes nothing.
    ''' </summary>
    Protected Sub CBAccPassFlag_CheckedChanged(sender As Object, e As EventArgs) Handles CBAccPassFlag.CheckedChanged
        If PageAction <> EnumFun.PageAction.AddWaiting AndAlso PageAction <> EnumFun.PageAction.EditWaiting Then
            If CBAccPassFlag.Enabled AndAlso Request.Form("__EVENTTARGET") = CBAccPassFlag.UniqueID Then
                AccPassProcess()
                UpdateAcmReadyFlag()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Writes the accounting pass flag for the selected record and payment number. When ticked, the
    ''' pass date is the entered date converted by ToMyWesternDate, or today as "yyyy/MM/dd" if
    ''' empty; when unticked, the date is empty. The same date then feeds UpdateFinalFlag inside the
    ''' same transaction.
    ''' </summary>
    Private Sub AccPassProcess(Optional ByVal parSqlCm As SqlCommand = Nothing, Optional ByVal parSqlCn As SqlConnection = Nothing, Optional ByVal parSqlTrans As SqlTransaction = Nothing)

        Dim intAcmNo As Integer = 0
        Dim intAcmNo1 As Integer = 0

        If DataGrid1.Items.Count > 0 Then
            intAcmNo = CType(ObjCtrlTool.GetCtrlVal(DataGrid1.Items(DataGrid1.SelectedIndex), "LBdgAcmNo"), String).ToMyInteger()
            intAcmNo1 = CType(ObjCtrlTool.GetCtrlVal(DataGrid1.Items(DataGrid1.SelectedIndex), "LBdgAcmNo1"), String).ToMyInteger()
        End If

        Dim bolTrans As Boolean = DBSQLTool.CheckConnection(parSqlCm, parSqlTrans, parSqlCn)
        Try
            '---記錄審核資料---
            Dim strAcpPassDate As String = ""
            If CBAccPassFlag.Checked Then
                strAcpPassDate = TBAcmPassDate.Text.ToMyWesternDate()
                If strAcpPassDate = "" Then
                    strAcpPassDate = Now.Date().ToString("yyyy/MM/dd")
                End If
            Else
                strAcpPassDate = ""
            End If
            ' The pass timestamp always uses the current time to the second, separate from the
            ' pass date.
            Dim strPassDTime As String = Format(Now(), "yyyy/MM/dd HH:mm:ss")
            DB.ActMixPay.DAT.ActMixPayFun.UpdateAccPassFlag(MySessionTools.SessionManager.Default_Year, intAcmNo, intAcmNo1, MySessionTools.SessionManager.Default_Year, objUCAcpPayNoPrv.acpPayNoPrv, IIf(CBAccPassFlag.Checked, "1", "0"), strAcpPassDate, MySessionTools.SessionManager.Login_UserName, strPassDTime, parSqlCm, parSqlCn, parSqlTrans)

            '處理最終確定旗號
            UpdateFinalFlag(strAcpPassDate, parSqlCn, parSqlTrans) '處理最終確定旗號
            If bolTrans Then
                parSqlTrans.Commit()
            End If
        Catch ex As Exception
            If bolTrans Then

                parSqlTrans.Rollback()
                WebMsgFun.Show(ex.Message)
            Else
                Throw ex
            End If
        Finally
            If bolTrans Then
                DBSQLTool.CloseCn(parSqlCn, parSqlCm, parSqlTrans)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' An empty or non-date parModifyDTime is replaced with the current time. Unticking the pass
    ''' flag in AccPassProcess therefore stamps the final flag with the current time.
    ''' </summary>
    Private Sub UpdateFinalFlag(Optional parModifyDTime As String = Nothing, Optional ByVal parSqlCn As SqlConnection = Nothing, Optional ByVal parSqlTrans As SqlTransaction = Nothing)
        Dim intAcmNo As Integer = 0
        Dim intAcmNo1 As Integer = 0

        If DataGrid1.Items.Count > 0 Then
            intAcmNo = CType(ObjCtrlTool.GetCtrlVal(DataGrid1.Items(DataGrid1.SelectedIndex), "LBdgAcmNo"), String).ToMyInteger()
            intAcmNo1 = CType(ObjCtrlTool.GetCtrlVal(DataGrid1.Items(DataGrid1.SelectedIndex), "LBdgAcmNo1"), String).ToMyInteger()
        End If

        If Not IsDate(parModifyDTime) Then
            parModifyDTime = Format(Now(), "yyyy/MM/dd HH:mm:ss")
        End If
        ' sqlCm starts unassigned and is passed to CheckConnection, which may supply it before
        ' UpdateMyFinalFlag uses it.
        Dim sqlCm As SqlCommand,
            bolTrans As Boolean = DBSQLTool.CheckConnection(sqlCm, parSqlTrans, parSqlCn)
        Try

            BasePayMDL.UpdateMyFinalFlag(intDefYear, objUCAcmWordNum.AcmWordNum, IIf(CBAccPassFlag.Checked, "1", "0"), parModifyDTime, Nothing, "12", sqlCm, parSqlCn, parSqlTrans)
            If bolTrans Then
                parSqlTrans.Commit()
            End If
        Catch ex As Exception

            If bolTrans Then
                parSqlTrans.Rollback()
                WebMsgBox.Show(ex.Message)
            Else
                Throw ex
            End If
        Finally
            If bolTrans Then
                DBSQLTool.CloseCn(parSqlCn, sqlCm, parSqlTrans)
            End If
        End Try

    End Sub

    ''' <summary>
    ''' 更新帳務流水號對應的請購單，於按下審核時
    ''' </summary>
    ''' <param name="parsqlCn"></param>
    ''' <param name="parSqlTrans"></param>
    Private Sub UpdateAcmReadyFlag(Optional ByVal parsqlCn As SqlConnection = Nothing, Optional ByVal parSqlTrans As SqlTransaction = Nothing)
        '取當筆資料的批號
        Dim intAcmNo As Integer = 0
        ' Marks the ready flag on the mixed-payment records for the selected record. It follows
        ' the same ownership rule: commit, roll back and close only when CheckConnection opened
        ' the transaction here.
        Dim intAcmNo1 As Integer = 0

        If DataGrid1.Items.Count > 0 Then
            intAcmNo = CType(ObjCtrlTool.GetCtrlVal(DataGrid1.Items(DataGrid1.SelectedIndex), "LBdgAcmNo"), String).ToMyInteger()
            intAcmNo1 = CType(ObjCtrlTool.GetCtrlVal(DataGrid1.Items(DataGrid1.SelectedIndex), "LBdgAcmNo1"), String).ToMyInteger()
        End If

        Dim bolTrans As Boolean = DBSQLTool.CheckConnection(parSqlTrans, parsqlCn)

        Try
            ' The payment number comes from the payment control, which holds -1 instead of 0 when
            ' no payment number is loaded.
            DB.ActMixPay.DAT.ActMixPayFun.UpdatePayMixReadyFlag(MySessionTools.SessionManager.Default_Year, intAcmNo, intAcmNo1, MySessionTools.SessionManager.Default_Year, objUCActPay.acpPayNoPrv, parsqlCn, Nothing, parSqlTrans)

            If bolTrans Then
                parSqlTrans.Commit()
            End If
        Catch ex As Exception
            If bolTrans Then
                parSqlTrans.Rollback()
                WebMsgBox.Show(ex.Message)
            Else
                Throw ex
            End If
        Finally
            If bolTrans Then
                DBSQLTool.CloseCn(parsqlCn, Nothing, parSqlTrans)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Builds unsaved travel data from the absence records for the number in the hidden field. One
    ''' header row is filled from the first absence record. Each absence record adds one detail row
    ''' per calendar day from its start to its end date inclusive. The tables go only into the
    ''' header and detail controls and reach the database on Save.
    ''' </summary>
    Protected Sub btnChooseTrlData_Click(sender As Object, e As EventArgs) Handles btnChooseTrlData.Click
        If TBAbsenceNo.Value.Trim() <> "" Then

            Dim dtAbsValue As DataTable = DB.DALRIVIKAtd.DAT.CDCATD.GetSelectDT(TBAbsenceNo.Value, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

            If dtAbsValue.Rows.Count > 0 Then

                Dim tmpAcmNo As Integer = 0,
                    tmpAcmNo1 As Integer = 0

                If DataGrid1.Items.Count > 0 Then
                    tmpAcmNo = CType(ObjCtrlTool.GetCtrlVal(DataGrid1.Items(DataGrid1.SelectedIndex), "LBdgAcmNo"), String).ToMyInteger()
                    tmpAcmNo1 = CType(ObjCtrlTool.GetCtrlVal(DataGrid1.Items(DataGrid1.SelectedIndex), "LBdgAcmNo1"), String).ToMyInteger()
                End If

                Dim datAcmTrl As DataTable = DB.DALRIVIKTrl.DAT.DAL.ActPayTrl.GetEmptyDT()
                Dim datAcmTrlDtl As DataTable = DB.DALRIVIKTrl.DAT.DAL.ActPayDtlTrl.GetEmptyDT()

                With datAcmTrl
                    Dim drNewRow As DataRow = .NewRow()

                    drNewRow("acmYear") = MySessionTools.SessionManager.Default_Year
                    drNewRow("acmNo") = tmpAcmNo
                    drNewRow("acmNo1") = tmpAcmNo1
                    drNewRow("acmTrlNo") = 0

                    ' The travel number comes from the header control and acmTrlNo is 0. The
                    ' payment number comes from the payment control, so it is -1 when none is
                    ' loaded.
                    drNewRow("acpTrlNo") = objUCActPayTrl.AcpTrlNo

                    drNewRow("acpPayYear") = MySessionTools.SessionManager.Default_Year
                    drNewRow("acpPayNoPrv") = objUCActPay.acpPayNoPrv


                    drNewRow("acpTrlDepName") = dtAbsValue.Rows(0)("部門名稱")
                    drNewRow("acpTrlEmpName") = dtAbsValue.Rows(0)("員工姓名")
                    drNewRow("acpTrlEmpCode") = dtAbsValue.Rows(0)("員工代碼")
                    drNewRow("acpTrlRankLevelName") = dtAbsValue.Rows(0)("職等名稱")
                    drNewRow("acpTrlRankName") = dtAbsValue.Rows(0)("職稱名稱")
                    drNewRow("acpTrlMemo") = dtAbsValue.Rows(0)("出差事由")
                    drNewRow("acpTrlDateMemo") = dtAbsValue.Rows(0)("出差天數備註")

                    .Rows.Add(drNewRow)

                    Dim i As Integer = 0
                    For Each dr As DataRow In dtAbsValue.Rows

                        Dim dtStartDate As Date
                        Dim dtEndDate As Date

                        ' Appending "" turns DBNull into an empty string before the emptiness
                        ' test.
                        If dr("出差起始日") & "" <> "" Then dtStartDate = CDate(dr("出差起始日").ToString())
                        ' A missing end date is copied from the start date into the fetched row,
                        ' which yields a single detail row.
                        If dr("出差結束日") & "" = "" Then dr("出差結束日") = dr("出差起始日")
                        If dr("出差結束日") & "" <> "" Then dtEndDate = CDate(dr("出差結束日").ToString())

                        ' Days counts whole days between the dates, and the loop includes both
                        ' ends. A start on the 1st and end on the 3rd gives Days 2 and three rows.
                        ' An end before the start gives a negative count and no rows.
                        Dim spDate As TimeSpan = New TimeSpan(dtEndDate.Ticks - dtStartDate.Ticks)
                        Dim spdays As Integer = spDate.Days
                        For intIdx As Integer = 0 To spdays

                            drNewRow = datAcmTrlDtl.NewRow()


                            i += 1

                            drNewRow("acmYear") = MySessionTools.SessionManager.Default_Year
                            drNewRow("acmNo") = tmpAcmNo
                            drNewRow("acmNo1") = tmpAcmNo1
                            drNewRow("acmTrlNo") = 0

                            drNewRow("acpTrlNo") = objUCActPayTrl.AcpTrlNo

                            drNewRow("acpPayYear") = MySessionTools.SessionManager.Default_Year
                            drNewRow("acpPayNoPrv") = objUCActPay.acpPayNoPrv
                            ' acdNo keeps counting across all absence records. For example, a
                            ' first record of 3 days and a second of 2 days give numbers 1 to 5.
                            drNewRow("acdNo") = i

                            drNewRow("acdTrlDate") = dtStartDate.AddDays(intIdx)
                            drNewRow("acdTrlAddrS") = dr("出差起點")
                            drNewRow("acdTrlAddrE") = dr("出差訖點")
                            datAcmTrlDtl.Rows.Add(drNewRow)

                        Next

                    Next

                End With
                ' The header table goes through SetUCDataSource while the detail table is assigned
                ' to DataSource.
                objUCActPayTrl.SetUCDataSource(datAcmTrl)
                objUCActPayTrlDtl.DataSource = datAcmTrlDtl

            End If

        End If


    End Sub
End Class
