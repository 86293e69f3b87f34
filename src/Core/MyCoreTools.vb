Imports System.Collections.Specialized

Namespace Global.MyCoreTools

    Public Class EnumFun
        Public Enum PageAction
            [Nothing]
            Search
            Add
            AddWaiting
            Edit
            EditWaiting
            Cancel
            Save
        End Enum
    End Class

    ''' <summary>頁面參數(由網址取得)</summary>
    Public Class PageParamBox
        ''' <summary>
        ''' Query collection passed to the constructor. Every property below reads from it and never
        ''' writes to it.
        ''' </summary>
        Private ReadOnly objQuery As NameValueCollection

        Public Sub New(parQuery As NameValueCollection)
            objQuery = parQuery
        End Sub

        Default Public ReadOnly Property Item(parName As String) As Object
            Get
                ' A missing key gives "" instead of Nothing, so tests such as Item("autopass") =
                ' "1" are simply False when the parameter is absent.
                Return If(objQuery(parName), "")
            End Get
        End Property

        '2 主計、3 秘書、5 單位
        Public ReadOnly Property Get_Mode As String
            Get
                ' CoreFun.ChkSearchAcmWordNumP acts on "5" by limiting results to the caller's
                ' unit and on "2" by requiring unit approval; other values pass neither check.
                Return Item("mod")
            End Get
        End Property

        Public ReadOnly Property Get_AcmKidNum As String
            Get
                Return Item("acmkidnum")
            End Get
        End Property

        Public ReadOnly Property Get_LoadSortDepFlag As String
            Get
                ' Defaults to "0", which ChkSearchAcmWordNumP reads as "use the work unit". Any
                ' other value, for example "1", selects the budget unit instead.
                Return If(objQuery("sortdepflag"), "0")
            End Get
        End Property

        Public ReadOnly Property Get_ShowNotUnitPassData As Boolean
            Get
                Return Item("shownotunitpass") = "1"
            End Get
        End Property

        Public ReadOnly Property Get_HisListFlag As String
            Get
                ' Unlike the other properties, this reads the collection directly, so a missing
                ' key returns Nothing rather than "".
                Return objQuery("hislistflag")
            End Get
        End Property

        Public ReadOnly Property Get_AutoPassByModify As Boolean
            Get
                Return Item("autopass") = "1"
            End Get
        End Property
    End Class

    Public Class MyBasePage
        Inherits Page

        Public CheckAuthentication As Boolean
        Public CheckSession As Boolean
        Public AddMetaNoCache As Boolean
        Private objPageParamBox As PageParamBox

        Public ReadOnly Property objParamBox As PageParamBox
            Get
                ' Built lazily from Request.QueryString on first access and reused for the rest of
                ' the request.
                If objPageParamBox Is Nothing Then objPageParamBox = New PageParamBox(Request.QueryString)
                Return objPageParamBox
            End Get
        End Property

        Public Property PageAction As EnumFun.PageAction
            Get
                ' ViewState keeps the action across postbacks. Before anything is set, the
                ' property returns the [Nothing] member.
                Return If(ViewState("PageAction"), EnumFun.PageAction.Nothing)
            End Get
            Set(value As EnumFun.PageAction)
                ViewState("PageAction") = value
            End Set
        End Property

        Protected Overrides Sub OnLoad(e As EventArgs)
            If AddMetaNoCache Then
                Response.Cache.SetCacheability(HttpCacheability.NoCache)
                Response.Cache.SetNoStore()
            End If
            ' Either flag forces the check. When the session has no login user name, the request
            ' is sent to sign-in before the base OnLoad runs.
            If (CheckAuthentication OrElse CheckSession) AndAlso Session("Login_UserName") Is Nothing Then
                ' The encoded raw URL travels as ReturnUrl, so the user can be sent back to the
                ' same page and query after signing in.
                Response.Redirect("SignIn.axd?ReturnUrl=" & Server.UrlEncode(Request.RawUrl))
            End If
            MyBase.OnLoad(e)
        End Sub
    End Class

    ''' <summary>頁面上的UC共用屬性</summary>
    Public Class MyBaseUC
        Inherits UserControl

        ''' <summary>
        ''' Supplied by the host page; the control never builds it itself.
        ''' </summary>
        Public Property PageParamsBox As PageParamBox
        Public Property PageAction As EnumFun.PageAction
        Public Property AcmYear As Integer
        Public Property AcmNo As Integer
        Public Property AcmNo1 As Integer
        Public Overridable Property acpPayYear As Integer
        Public Overridable Property acpPayNoPrv As Integer

        ''' <summary>新增或修改中</summary>
        Protected ReadOnly Property IsEditing As Boolean
            Get
                ' Only the four add/edit states count as editing. Search, Save, Cancel and
                ' [Nothing] all leave the inputs locked.
                Return PageAction = EnumFun.PageAction.Add OrElse PageAction = EnumFun.PageAction.AddWaiting OrElse
                       PageAction = EnumFun.PageAction.Edit OrElse PageAction = EnumFun.PageAction.EditWaiting
            End Get
        End Property

        ''' <summary>顯示已存的資料(新增、修改中保留輸入)</summary>
        Protected Overridable Sub ShowData()
        End Sub

        ''' <summary>存檔失敗後回到編輯</summary>
        Public Sub BtnAddStatus()
            ' OnPreRender runs later in the same request and sets the inputs again from IsEditing,
            ' so the final state still follows PageAction.
            SetInputsEnabled(True)
        End Sub

        Protected Overrides Sub OnPreRender(e As EventArgs)
            ' Saved data is reloaded only when not editing, so text typed during add or edit
            ' survives the postback.
            If Not IsEditing Then ShowData()
            SetInputsEnabled(IsEditing)
            MyBase.OnPreRender(e)
        End Sub

        ''' <summary>開放或鎖住 UC 內所有輸入欄</summary>
        Protected Sub SetInputsEnabled(parEnabled As Boolean, Optional parContainer As Control = Nothing)
            ' Recurses through the whole control tree, starting at this control when no container
            ' is given. Only TextBox controls change; other inputs keep their Enabled value.
            For Each objCtrl As Control In If(parContainer, Me).Controls
                If TypeOf objCtrl Is TextBox Then CType(objCtrl, TextBox).Enabled = parEnabled
                SetInputsEnabled(parEnabled, objCtrl)
            Next
        End Sub

        ''' <summary>單身輸入時在資料後加上空白列</summary>
        Protected Shared Function WithBlankRows(parDT As DataTable, parCount As Integer) As DataTable
            ' Appends to the caller's own table rather than to a copy. For example, 2 data rows
            ' with parCount 3 return the same table holding 5 rows; zero or a negative count adds
            ' none.
            For intIdx As Integer = 1 To parCount
                parDT.Rows.Add(parDT.NewRow())
            Next
            Return parDT
        End Function

        Protected ReadOnly Property PayKeys As Object()
            Get
                ' Name/value pairs in the order DBFun expects. The names match the parameters in
                ' PayKeyWhere.
                Return {"@year", AcmYear, "@acmNo", AcmNo, "@acmNo1", AcmNo1, "@payYear", acpPayYear, "@payNoPrv", acpPayNoPrv}
            End Get
        End Property

        ''' <summary>刪除此帳務在該資料表的資料列</summary>
        Protected Sub DeletePayRows(parTable As String, parTrans As SqlTransaction)
            ' Runs on the transaction's own connection, so the delete commits or rolls back with
            ' the caller's other work.
            DB.BaseSql.DAT.DBFun.Exec("DELETE FROM " & parTable & PayKeyWhere, parTrans.Connection, parTrans, PayKeys)
        End Sub

        Protected Const PayKeyWhere As String = " WHERE acmYear = @year AND acmNo = @acmNo AND acmNo1 = @acmNo1 AND acpPayYear = @payYear AND acpPayNoPrv = @payNoPrv"
    End Class

    Public Class CoreFun
        ''' <summary>檢查動支編號可否查詢，OK 時傳回其單位、月份與審核狀態</summary>
        Public Shared Function ChkSearchAcmWordNumP(parAcmYear As Integer, parAcmWordNum As String, parAcmNo1 As Integer, parMode As String,
                                                    parUnitNo As String, parAcmKidNum As String, parUserNo As String, parTableKind As String,
                                                    parLoadSortDepFlag As String, parShowNotUnitPassData As Boolean,
                                                    ByRef parSortDep As String, ByRef parSMonth As Integer, ByRef parSortPassFlag As String) As String
            ' A null acmKidNum is matched as "". When parAcmNo1 is 0 only the main record is
            ' needed; for example, with parAcmNo1 = 2 a matching actMain1 row with acmNo1 2 must
            ' also exist.
            Dim dt As DataTable = DB.BaseSql.DAT.DBFun.GetDT(
                "SELECT M.acmWorkUnitNo, M.acmBgtUnitNo, M.acmDate, M.acmUnitPassFlag, " &
                "dbo.fn_GetSortPassFlagByMixPay(M.acmYear, M.acmNo, @acmNo1, '1') AS passFlag FROM actMain M " &
                "WHERE M.acmYear = @year AND M.acmWordNum = @wordNum AND IsNull(M.acmKidNum, '') = @kid " &
                "AND (@acmNo1 = 0 OR EXISTS (SELECT 1 FROM actMain1 M1 WHERE M1.acmYear = M.acmYear AND M1.acmNo = M.acmNo AND M1.acmNo1 = @acmNo1))",
                Nothing, Nothing, "@year", parAcmYear, "@wordNum", parAcmWordNum, "@kid", parAcmKidNum, "@acmNo1", parAcmNo1)
            ' For example, word number "A10" with parAcmNo1 3 gives the message ending in "A10-3".
            If dt.Rows.Count = 0 Then Return "查無此動支編號：" & parAcmWordNum & If(parAcmNo1 > 0, "-" & parAcmNo1, "")
            With dt.Rows(0)
                ' The ByRef outputs are assigned only after both checks pass, so on a rejection
                ' they keep whatever the caller passed in.
                If parMode = "5" AndAlso .Item("acmWorkUnitNo") & "" <> parUnitNo Then Return "此動支編號不屬於本單位：" & parAcmWordNum
                If parMode = "2" AndAlso Not parShowNotUnitPassData AndAlso .Item("acmUnitPassFlag") & "" <> "1" Then Return "此動支編號單位尚未審核：" & parAcmWordNum
                parSortDep = If(parLoadSortDepFlag = "0", .Item("acmWorkUnitNo"), .Item("acmBgtUnitNo")) & ""
                ' acmDate must convert to a date; only its month is kept.
                parSMonth = CDate(.Item("acmDate")).Month
                parSortPassFlag = .Item("passFlag") & ""
            End With
            ' "OK" is the success sentinel. Every other return value is a message meant for the
            ' user.
            Return "OK"
        End Function
    End Class

End Namespace
