Imports DB.BaseSql.DAT

Namespace Global.UI.TrlMixPay.UC
    ''' <summary>出差旅費單頭</summary>
    Public Class UCActPayTrl
        Inherits MyCoreTools.MyBaseUC

        Protected WithEvents TBAcpTrlDepName, TBAcpTrlEmpName, TBAcpTrlEmpCode, TBAcpTrlRankLevelName, TBAcpTrlRankName, TBAcpTrlMemo, TBAcpTrlDateMemo As TextBox
        Protected WithEvents LBAcpTrlMoney As Label
        ''' <summary>
        ''' Each name is both a column of actPayTrl and, after "TB", a TextBox ID; a field added
        ''' here without a matching control makes FindControl return Nothing and the Text access
        ''' throws.
        ''' </summary>
        Private ReadOnly aryField() As String = {"AcpTrlDepName", "AcpTrlEmpName", "AcpTrlEmpCode", "AcpTrlRankLevelName", "AcpTrlRankName", "AcpTrlMemo", "AcpTrlDateMemo"}

        ''' <summary>單頭的旅費編號(新增時為新號)</summary>
        Public Property AcpTrlNo As Integer
            Get
                ' ViewState keeps the number across postbacks; before it is set the value reads 0.
                Return Val(ViewState("AcpTrlNo") & "")
            End Get
            Set(value As Integer)
                ViewState("AcpTrlNo") = value
            End Set
        End Property

        Private Function GetSavedDT() As DataTable
            Return DBFun.GetDT("SELECT * FROM actPayTrl" & PayKeyWhere, Nothing, Nothing, PayKeys)
        End Function

        ''' <summary>以資料列填入各欄(無資料時清空)</summary>
        Public Sub SetUCDataSource(parDT As DataTable)
            For Each strField As String In aryField
                CType(FindControl("TB" & strField), TextBox).Text = If(parDT.Rows.Count > 0, parDT.Rows(0)(strField) & "", "")
            Next
            LBAcpTrlMoney.Text = If(parDT.Rows.Count > 0, String.Format("{0:N0}", parDT.Rows(0)("acpTrlMoney")), "")
        End Sub

        Protected Overrides Sub ShowData()
            Dim dt As DataTable = GetSavedDT()
            SetUCDataSource(dt)
            ' This is 0 when no header is saved, and EditData uses that to start a new one.
            AcpTrlNo = If(dt.Rows.Count > 0, dt.Rows(0)("acpTrlNo"), 0)
        End Sub

        Public Sub AddData()
            SetUCDataSource(GetSavedDT().Clone())
            ' Numbers run per year: e.g. a highest acpTrlNo of 41 for AcmYear gives 42, and a year
            ' with none gives 1.
            AcpTrlNo = DBFun.GetDT("SELECT IsNull(MAX(acpTrlNo), 0) + 1 FROM actPayTrl WHERE acmYear = @year", Nothing, Nothing, "@year", AcmYear).Rows(0)(0)
        End Sub

        Public Sub EditData()
            ShowData()
            If AcpTrlNo = 0 Then AddData()
        End Sub

        Public Sub SaveData(parTrans As SqlTransaction)
            ' Saving replaces the header: the old row is deleted and a new one is inserted inside
            ' the same transaction.
            DeleteData(parTrans)
            Dim dt As DataTable = GetSavedDT().Clone()
            ' Values are positional, so they must follow the column order that SELECT * returns;
            ' the text columns are filled after them.
            Dim dr As DataRow = dt.Rows.Add(AcmYear, AcmNo, AcmNo1, 0, AcpTrlNo, acpPayYear, acpPayNoPrv)
            For Each strField As String In aryField
                dr(strField) = CType(FindControl("TB" & strField), TextBox).Text.Trim()
            Next
            DBFun.InsertRows("actPayTrl", dt, parTrans.Connection, parTrans)
        End Sub

        Public Sub DeleteData(parTrans As SqlTransaction)
            DeletePayRows("actPayTrl", parTrans)
        End Sub
    End Class
End Namespace
