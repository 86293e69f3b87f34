Imports DB.BaseSql.DAT

Namespace Global.UI.ActMixPay.UC
    ''' <summary>帳務的簽證付款明細(動用科目、金額)；副號(acmNo1 > 0)的明細放在 actPayVisa1DT</summary>
    Public Class UCActPayVisaMix
        Inherits MyCoreTools.MyBaseUC

        Protected WithEvents RPVisa As Repeater
        Protected WithEvents LBTotal As Label

        Public Property acpPayNoNew As Integer

        Private Function GetSavedDT() As DataTable
            Return DBFun.GetDT("SELECT * FROM actPayVisaMix" & PayKeyWhere & " ORDER BY apvNo", Nothing, Nothing, PayKeys)
        End Function

        ''' <summary>輸入欄的明細(略過空白列)</summary>
        Private Function GetInputDT(parSub As Boolean) As DataTable
            ' WHERE 1 = 0 returns no rows, only the columns, so an empty table of the right shape
            ' comes back when the other kind is asked for.
            Dim dt As DataTable = DBFun.GetDT("SELECT * FROM actPayVisaMix WHERE 1 = 0", Nothing, Nothing)
            ' Only the property that matches AcmNo1 gets rows: for AcmNo1 > 0 actPayVisa1DT holds
            ' them and actPayVisaDT is empty, otherwise the reverse, so summing both counts each
            ' line once.
            If parSub <> (AcmNo1 > 0) Then Return dt
            For Each objItem As RepeaterItem In RPVisa.Items
                Dim strSubject As String = CType(objItem.FindControl("TBApvSubject"), TextBox).Text.Trim(),
                    strMoney As String = CType(objItem.FindControl("TBApvMoney"), TextBox).Text.Trim()
                ' A line is kept if its subject or its money is filled; blank money is stored as 0
                ' through Val.
                If strSubject <> "" OrElse strMoney <> "" Then
                    ' apvNo is renumbered from 1 over the kept lines, closing gaps left by blank
                    ' ones.
                    dt.Rows.Add(AcmYear, AcmNo, AcmNo1, acpPayYear, acpPayNoPrv, dt.Rows.Count + 1, strSubject, Val(strMoney))
                End If
            Next
            Return dt
        End Function

        Public ReadOnly Property actPayVisaDT As DataTable
            Get
                ' The table is built again from the repeater on every read, so it reflects the
                ' current inputs.
                Return GetInputDT(False)
            End Get
        End Property

        Public ReadOnly Property actPayVisa1DT As DataTable
            Get
                Return GetInputDT(True)
            End Get
        End Property

        Private Sub Bind(parDT As DataTable)
            RPVisa.DataSource = parDT
            RPVisa.DataBind()
            LBTotal.Text = String.Format("{0:N0}", parDT.AsEnumerable().Sum(Function(dr) Val(dr("apvMoney") & "")))
        End Sub

        Public Sub AddData()
            Bind(WithBlankRows(GetSavedDT().Clone(), 3))
        End Sub

        Public Sub EditData()
            Bind(WithBlankRows(GetSavedDT(), 2))
        End Sub

        Public Sub SaveData(parTrans As SqlTransaction)
            DeleteData(parTrans)
            ' Only the property that matches AcmNo1 has rows, and the delete before it makes this
            ' a full replace.
            DBFun.InsertRows("actPayVisaMix", If(AcmNo1 > 0, actPayVisa1DT, actPayVisaDT), parTrans.Connection, parTrans)
        End Sub

        Public Sub DeleteData(parTrans As SqlTransaction)
            DeletePayRows("actPayVisaMix", parTrans)
        End Sub

        Protected Overrides Sub ShowData()
            Bind(GetSavedDT())
        End Sub
    End Class
End Namespace
