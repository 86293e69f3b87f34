Imports DB.BaseSql.DAT

Namespace Global.DB.DALRIVIKTrl.DAT
    Public Class relActTrlDataFun
        ''' <summary>
        ''' The key includes the travel number acmTrlNo in addition to the usual pay key.
        ''' </summary>
        Private Const KeyWhere As String = " WHERE acmYear = @year AND acmNo = @acmNo AND acmNo1 = @acmNo1 AND acpPayYear = @payYear AND acmTrlNo = @trlNo AND acpPayNoPrv = @payNoPrv"

        ''' <summary>帳務連結的差勤請假單號</summary>
        Public Shared Function GetAbsenceNo(parAcmYear As Integer, parAcmNo As Integer, parAcmNo1 As Integer, parAcpPayYear As Integer, parAcmTrlNo As Integer,
                                            parAcpPayNoPrv As Integer, parCn As SqlConnection, parTrans As SqlTransaction) As String
            Dim dt As DataTable = DBFun.GetDT("SELECT absenceNo FROM relActTrlData" & KeyWhere, parCn, parTrans, "@year", parAcmYear, "@acmNo", parAcmNo,
                                              "@acmNo1", parAcmNo1, "@payYear", parAcpPayYear, "@trlNo", parAcmTrlNo, "@payNoPrv", parAcpPayNoPrv)
            ' Returns the first matching absence number, or "" when no link exists.
            Return If(dt.Rows.Count > 0, dt.Rows(0)(0) & "", "")
        End Function

        ''' <summary>連結(True)或取消連結(False)帳務與請假單號</summary>
        Public Shared Sub UpdateRelActTrlData(parAcmYear As Integer, parAcmNo As Integer, parAcmNo1 As Integer, parAcpPayYear As Integer, parAcmTrlNo As Integer,
                                              parAcpPayNoPrv As Integer, parAbsenceNo As String, parAdd As Boolean, parCn As SqlConnection, parTrans As SqlTransaction)
            Dim aryParams() As Object = {"@year", parAcmYear, "@acmNo", parAcmNo, "@acmNo1", parAcmNo1, "@payYear", parAcpPayYear, "@trlNo", parAcmTrlNo,
                                         "@payNoPrv", parAcpPayNoPrv, "@absenceNo", parAbsenceNo & ""}
            ' Deleting first keeps at most one link per key. When parAdd is False or the number is
            ' blank, the call only removes the link.
            DBFun.Exec("DELETE FROM relActTrlData" & KeyWhere, parCn, parTrans, aryParams)
            If parAdd AndAlso Trim(parAbsenceNo) <> "" Then
                DBFun.Exec("INSERT INTO relActTrlData (acmYear, acmNo, acmNo1, acpPayYear, acmTrlNo, acpPayNoPrv, absenceNo) " &
                           "VALUES (@year, @acmNo, @acmNo1, @payYear, @trlNo, @payNoPrv, @absenceNo)", parCn, parTrans, aryParams)
            End If
        End Sub
    End Class
End Namespace

Namespace Global.DB.DALRIVIKTrl.DAT.DAL
    Public Class ActPayTrl
        Public Shared Function GetEmptyDT() As DataTable
            ' The WHERE 1 = 0 condition returns no rows but the full column schema, giving an
            ' empty table to fill and pass to DBFun.InsertRows.
            Return DBFun.GetDT("SELECT * FROM actPayTrl WHERE 1 = 0", Nothing, Nothing)
        End Function
    End Class

    Public Class ActPayDtlTrl
        Public Shared Function GetEmptyDT() As DataTable
            Return DBFun.GetDT("SELECT * FROM actPayDtlTrl WHERE 1 = 0", Nothing, Nothing)
        End Function
    End Class
End Namespace

Namespace Global.DB.DALRIVIKAtd.DAT
    ''' <summary>差勤系統的出差紀錄</summary>
    Public Class CDCATD
        Public Shared Function GetSelectDT(parAbsenceNo As String, ParamArray parOptions() As Object) As DataTable
            ' Column names are quoted identifiers. The matching travel records come back ordered
            ' by trip start date.
            Return DBFun.GetDT("SELECT * FROM CDCATD WHERE ""請假單號"" = @absenceNo ORDER BY ""出差起始日""", Nothing, Nothing, "@absenceNo", parAbsenceNo)
        End Function
    End Class
End Namespace

Namespace Global.BL.DALRIVIKTrl.Biz
    Public Class CheckTrlData
        ''' <summary>存檔後重算金額：旅費單頭合計＝其單身合計；動支已付＝其所有簽證付款合計</summary>
        Public Shared Sub UpdateMainTableMoneyTrl2(parAcmYear As Integer, parAcmNo As Integer, parAcmNo1 As Integer, parAcpPayYear As Integer, parAcpPayNoPrv As Integer,
                                                   parCn As SqlConnection, parTrans As SqlTransaction)
            Dim aryParams() As Object = {"@year", parAcmYear, "@acmNo", parAcmNo, "@acmNo1", parAcmNo1, "@payYear", parAcpPayYear, "@payNoPrv", parAcpPayNoPrv}
            ' The header total becomes the sum of its detail lines, or 0 when it has none. For
            ' example, details of 300 and 200 set it to 500.
            DBFun.Exec("UPDATE actPayTrl SET acpTrlMoney = (SELECT IsNull(SUM(D.acdTrlMoney), 0) FROM actPayDtlTrl D WHERE D.acmYear = actPayTrl.acmYear " &
                       "AND D.acmNo = actPayTrl.acmNo AND D.acmNo1 = actPayTrl.acmNo1 AND D.acpPayYear = actPayTrl.acpPayYear AND D.acpPayNoPrv = actPayTrl.acpPayNoPrv) " &
                       "WHERE acmYear = @year AND acmNo = @acmNo AND acmNo1 = @acmNo1 AND acpPayYear = @payYear AND acpPayNoPrv = @payNoPrv", parCn, parTrans, aryParams)
            ' With acmNo1 greater than 0, the sub record is updated; otherwise the main record is.
            ' In both cases the paid amount is the total of visa rows carrying that acmNo1, so the
            ' main record sums rows with acmNo1 0.
            DBFun.Exec(If(parAcmNo1 > 0, "UPDATE actMain1 SET", "UPDATE actMain SET") &
                       " acmPayMoney = (SELECT IsNull(SUM(V.apvMoney), 0) FROM actPayVisaMix V WHERE V.acmYear = @year AND V.acmNo = @acmNo AND V.acmNo1 = @acmNo1) " &
                       "WHERE acmYear = @year AND acmNo = @acmNo" & If(parAcmNo1 > 0, " AND acmNo1 = @acmNo1", ""), parCn, parTrans, aryParams)
        End Sub
    End Class
End Namespace

Namespace Global.BL.ActBudgetCheck.Biz
    Public Class EnumFun
        Public Enum ActBudgetCheckType
            Pass
        End Enum
    End Class

    Public Class ActDataFun
        ''' <summary>帳務的簽證付款所動用的動支(預算列)</summary>
        Public Shared Function GetActPayVisaMixDT(parAcmYear As Integer, parAcmNo As Integer, parAcpPayYear As Integer, parAcpPayNoPrv As Integer,
                                                  parCn As SqlConnection, parTrans As SqlTransaction) As DataTable
            ' DISTINCT returns each budget line used by the pay once; the result is the input
            ' CheckOverBudget expects.
            Return DBFun.GetDT("SELECT DISTINCT acmYear, acmNo, acmNo1 FROM actPayVisaMix WHERE acmYear = @year AND acmNo = @acmNo AND acpPayYear = @payYear AND acpPayNoPrv = @payNoPrv",
                               parCn, parTrans, "@year", parAcmYear, "@acmNo", parAcmNo, "@payYear", parAcpPayYear, "@payNoPrv", parAcpPayNoPrv)
        End Function
    End Class

    Public Class DataTableFun
        Public Shared Function GetDistinctDT(parDT As DataTable) As DataTable
            ' Passing True keeps only rows that differ in at least one column of the view.
            Return parDT.DefaultView.ToTable(True)
        End Function
    End Class

    Public Class ActCheckBudget
        ''' <summary>動支的簽證付款合計超過核定金額時丟出例外</summary>
        Public Shared Sub CheckOverBudget(parDT As DataTable, parCheckType As EnumFun.ActBudgetCheckType, parCn As SqlConnection, parCm As SqlCommand, parTrans As SqlTransaction)
            For Each dr As DataRow In parDT.Rows
                ' The approved amount comes from the sub record when one exists, otherwise from
                ' the main record. The paid total sums visa rows for that acmNo1.
                Dim dt As DataTable = DBFun.GetDT(
                    "SELECT M.acmWordNum, IsNull(M1.acmMoney, M.acmMoney) AS acmMoney, (SELECT IsNull(SUM(V.apvMoney), 0) FROM actPayVisaMix V " &
                    "WHERE V.acmYear = M.acmYear AND V.acmNo = M.acmNo AND V.acmNo1 = @acmNo1) AS payMoney FROM actMain M " &
                    "LEFT JOIN actMain1 M1 ON M1.acmYear = M.acmYear AND M1.acmNo = M.acmNo AND M1.acmNo1 = @acmNo1 WHERE M.acmYear = @year AND M.acmNo = @acmNo",
                    parCn, parTrans, "@year", dr("acmYear"), "@acmNo", dr("acmNo"), "@acmNo1", dr("acmNo1"))
                For Each drMoney As DataRow In dt.Rows
                    ' Equal amounts pass. For example, approved 1000 with paid 1200 throws, and
                    ' the exception lets the caller roll back its transaction.
                    If drMoney("payMoney") > drMoney("acmMoney") Then
                        Throw New Exception(String.Format("動支編號 {0} 超撥：付款合計 {1:N0} 超過核定金額 {2:N0}", drMoney("acmWordNum"), drMoney("payMoney"), drMoney("acmMoney")))
                    End If
                Next
            Next
        End Sub
    End Class
End Namespace
