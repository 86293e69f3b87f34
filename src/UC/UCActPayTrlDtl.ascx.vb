Imports DB.BaseSql.DAT
Imports MyExtensionsTools.ExtenDate

Namespace Global.UI.TrlMixPay.UC
    ''' <summary>出差旅費單身：每天一列(日期、起點、訖點、金額)</summary>
    Public Class UCActPayTrlDtl
        Inherits MyCoreTools.MyBaseUC

        Protected WithEvents RPTrlDtl As Repeater
        Protected WithEvents LBTotal As Label

        ''' <summary>向頁面取得單頭的鍵值與旅費編號</summary>
        Public Event GetAcpTrlNo(ByRef parAcmYear As Integer, ByRef parAcmNo As Integer, ByRef parAcmNo1 As Integer, ByRef parAcpPayYear As Integer, ByRef parAcpTrlNo As Integer)

        ''' <summary>
        ''' This is not kept in ViewState, so it must be set on each request before SaveData uses
        ''' it.
        ''' </summary>
        Public Property AcpTrlNo As Integer

        Public WriteOnly Property DataSource As DataTable
            Set(value As DataTable)
                RPTrlDtl.DataSource = value
                RPTrlDtl.DataBind()
                ' Val counts blank amounts as 0; an empty table gives a total of 0.
                LBTotal.Text = String.Format("{0:N0}", value.AsEnumerable().Sum(Function(dr) Val(dr("acdTrlMoney") & "")))
            End Set
        End Property

        Private Function GetSavedDT() As DataTable
            Return DBFun.GetDT("SELECT * FROM actPayDtlTrl" & PayKeyWhere & " ORDER BY acdNo", Nothing, Nothing, PayKeys)
        End Function

        Public Sub AddData()
            DataSource = WithBlankRows(GetSavedDT().Clone(), 3)
        End Sub

        Public Sub EditData()
            ' Editing keeps the saved rows and passes 2 to WithBlankRows, while adding passes 3 on
            ' an empty copy of the columns.
            DataSource = WithBlankRows(GetSavedDT(), 2)
        End Sub

        Public Sub SaveData(parTrans As SqlTransaction)
            DeleteData(parTrans)
            Dim dt As DataTable = GetSavedDT().Clone()
            For Each objItem As RepeaterItem In RPTrlDtl.Items
                Dim aryText() As String = {"TBAcdTrlDate", "TBAcdTrlAddrS", "TBAcdTrlAddrE", "TBAcdTrlMoney"}.Select(Function(s) CType(objItem.FindControl(s), TextBox).Text.Trim()).ToArray()
                ' Rows with all four boxes blank are skipped and acdNo is renumbered from 1, so if
                ' only the second and third of three rows are filled they are saved as 1 and 2.
                If String.Concat(aryText) <> "" Then
                    ' When the conversion gives no date, the column is stored as null.
                    Dim strDate As String = aryText(0).ToMyWesternDate()
                    dt.Rows.Add(AcmYear, AcmNo, AcmNo1, 0, AcpTrlNo, acpPayYear, acpPayNoPrv, dt.Rows.Count + 1,
                                If(strDate = "", DBNull.Value, CDate(strDate)), aryText(1), aryText(2), Val(aryText(3)))
                End If
            Next
            DBFun.InsertRows("actPayDtlTrl", dt, parTrans.Connection, parTrans)
        End Sub

        Public Sub DeleteData(parTrans As SqlTransaction)
            DeletePayRows("actPayDtlTrl", parTrans)
        End Sub

        Protected Overrides Sub ShowData()
            Dim intTrlNo As Integer = AcpTrlNo
            RaiseEvent GetAcpTrlNo(AcmYear, AcmNo, AcmNo1, acpPayYear, intTrlNo)
            AcpTrlNo = intTrlNo
            DataSource = GetSavedDT()
        End Sub
    End Class
End Namespace
