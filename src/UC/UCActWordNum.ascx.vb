Imports DB.BaseSql.DAT

Namespace Global.UI.ActMixPay.UC
    ''' <summary>動支編號與基本資料</summary>
    Public Class UCActWordNum
        Inherits MyCoreTools.MyBaseUC

        Protected WithEvents LBAcmWordNum As Label
        Protected WithEvents LBAcmDate As Label
        Protected WithEvents LBDepName As Label
        Protected WithEvents LBAcmMemo As Label
        Protected WithEvents LBAcmMoney As Label
        Protected WithEvents LBAcmPayMoney As Label

        Private Function GetActDT() As DataTable
            ' The LEFT JOIN to actMain1 adds the sub record for @acmNo1; IsNull takes its memo,
            ' money, paid money and work unit when a row matches and falls back to the main record
            ' otherwise.
            Return DBFun.GetDT("SELECT M.acmWordNum, M.acmDate, D.depName, IsNull(M1.acmMemo, M.acmMemo) AS acmMemo, IsNull(M1.acmMoney, M.acmMoney) AS acmMoney, " &
                               "IsNull(M1.acmPayMoney, M.acmPayMoney) AS acmPayMoney FROM actMain M " &
                               "LEFT JOIN actMain1 M1 ON M1.acmYear = M.acmYear AND M1.acmNo = M.acmNo AND M1.acmNo1 = @acmNo1 " &
                               "LEFT JOIN basDep D ON D.depNo = IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo) WHERE M.acmYear = @year AND M.acmNo = @acmNo",
                               Nothing, Nothing, "@year", AcmYear, "@acmNo", AcmNo, "@acmNo1", AcmNo1)
        End Function

        Public ReadOnly Property AcmWordNum As String
            Get
                ' The query runs again on each read.
                Dim dt As DataTable = GetActDT()
                Return If(dt.Rows.Count > 0, dt.Rows(0)("acmWordNum") & "", "")
            End Get
        End Property

        Protected Overrides Sub ShowData()
            Dim dt As DataTable = GetActDT()
            ' With no row, a new empty row of the same columns is used, so the labels show
            ' nothing; formatting a null with N0 gives empty text.
            Dim dr As DataRow = If(dt.Rows.Count > 0, dt.Rows(0), dt.NewRow())
            ' The "-" suffix is added only for a sub number on a found record, e.g. AcmNo1 2 shows
            ' acmWordNum followed by -2.
            LBAcmWordNum.Text = dr("acmWordNum") & If(AcmNo1 > 0 AndAlso dt.Rows.Count > 0, "-" & AcmNo1, "")
            LBAcmDate.Text = MyExtensionsTools.ExtenDate.ToMyChineseDate(dr("acmDate") & "")
            LBDepName.Text = dr("depName") & ""
            LBAcmMemo.Text = dr("acmMemo") & ""
            LBAcmMoney.Text = String.Format("{0:N0}", dr("acmMoney"))
            LBAcmPayMoney.Text = String.Format("{0:N0}", dr("acmPayMoney"))
        End Sub
    End Class
End Namespace
