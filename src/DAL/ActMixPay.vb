Imports DB.BaseSql.DAT
Imports MyExtensionsTools.ExtenDate
Imports System.Text.RegularExpressions

Namespace Global.DB.ActMixPay.DAT
    Public Class ActMixPayFun
        ''' <summary>
        ''' 年度的動支資料(主檔 M，副號 M1)，依種類、月份(起月為 0 時只取迄月，迄月為 0 時全年)、單位、事由含 parFindTxt，再加上呼叫者的條件與排序(欄名 ASC/DESC)。
        ''' parOption1..4 與 parOptions 為呼叫端傳入的其他選項，此頁不使用。
        ''' </summary>
        Public Shared Function GetAllActMainDT(parAcmYear As Integer, parAcmKidNum As String, parAcmNo1 As Integer, parAcmNo As Integer, parAcmWordNum As String,
                                               parStatus As String, parSMonth As Integer, parEMonth As String, parWorkUserNo As String, parWorkUnitNo As String,
                                               parBgtUnitNo As String, parOption1 As Integer, parOption2 As Integer, parOption3 As Integer, parOption4 As Integer,
                                               parField As String, parWhereTxt As String, parOrderTxt As String, parFindTxt As String, ParamArray parOptions() As Object) As DataTable
            ' Years are stored as ROC years, so 1911 is added to get a calendar year. With start 0
            ' and end "3", the range is 1 Mar to 1 Apr. With start 2 and end 5, it is 1 Feb to 1
            ' Jun. End 12 asks DateSerial for month 13, which rolls over to 1 Jan of the next
            ' year.
            Dim intEMonth As Integer = Val(parEMonth & ""),
                intSMonth As Integer = If(parSMonth > 0, parSMonth, intEMonth),
                dtmFrom As Date = DateSerial(parAcmYear + 1911, Math.Max(intSMonth, 1), 1),
                dtmTo As Date = DateSerial(parAcmYear + 1911, Math.Max(intEMonth, 1) + 1, 1)
            ' The LEFT JOIN makes each sub number a separate row and keeps main records without
            ' subs as one row with acmNo1 0. Sub values override the main record's through IsNull.
            ' @eMonth 0 switches the date filter off. parWhereTxt lands inside the closing
            ' parenthesis, so it must begin with AND or OR. parOrderTxt is used only when it is
            ' one "column ASC" or "column DESC"; otherwise the default order applies.
            Return DBFun.GetDT(
                "SELECT M.acmYear, M.acmNo, IsNull(M1.acmNo1, 0) AS acmNo1, M.acmWordNum, IsNull(M1.acmMemo, M.acmMemo) AS acmMemo, M.acmDate, " &
                "D.depName, IsNull(M1.acmMoney, M.acmMoney) AS acmMoney, IsNull(M1.acmPayMoney, M.acmPayMoney) AS acmPayMoney, " &
                "IsNull(M1.acmMoney, M.acmMoney) - IsNull(M1.acmPayMoney, M.acmPayMoney) AS acmBalance, M.acmUnitPassFlag, " &
                "dbo.fn_GetSortPassFlagByMixPay(M.acmYear, M.acmNo, IsNull(M1.acmNo1, 0), '1') AS acpPassFlag " &
                "FROM actMain M LEFT JOIN actMain1 M1 ON M1.acmYear = M.acmYear AND M1.acmNo = M.acmNo " &
                "LEFT JOIN basDep D ON D.depNo = IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo) " &
                "WHERE M.acmYear = @year AND (IsNull(M.acmKidNum, '') = @kid AND (@acmNo <= 0 OR M.acmNo = @acmNo) " &
                "AND (@wordNum = '' OR M.acmWordNum = @wordNum) AND (@eMonth = 0 OR (M.acmDate >= @from AND M.acmDate < @to)) " &
                "AND (@workUnit = '' OR IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo) = @workUnit) AND (@bgtUnit = '' OR M.acmBgtUnitNo = @bgtUnit) " &
                "AND (@find = '' OR IsNull(M1.acmMemo, M.acmMemo) LIKE @find) " &
                parWhereTxt & ") ORDER BY " & If(Regex.IsMatch(parOrderTxt & "", "^\w+ (ASC|DESC)$"), parOrderTxt, "acmNo DESC, acmNo1 DESC"),
                Nothing, Nothing, "@year", parAcmYear, "@kid", parAcmKidNum & "", "@acmNo", parAcmNo, "@wordNum", parAcmWordNum & "",
                "@eMonth", intEMonth, "@from", dtmFrom, "@to", dtmTo, "@workUnit", parWorkUnitNo & "", "@bgtUnit", parBgtUnitNo & "", "@find", If(parFindTxt <> "", "%" & parFindTxt & "%", ""))
        End Function

        ''' <summary>記錄主計審核</summary>
        Public Shared Sub UpdateAccPassFlag(parAcmYear As Integer, parAcmNo As Integer, parAcmNo1 As Integer, parAcpPayYear As Integer, parAcpPayNoPrv As Integer,
                                            parPassFlag As String, parPassDate As String, parPassUser As String, parPassDTime As String,
                                            parCm As SqlCommand, parCn As SqlConnection, parTrans As SqlTransaction)
            ' A parPassDate that is not a valid date is sent as Nothing, which NewCommand turns
            ' into a database NULL.
            DBFun.Exec("UPDATE actPayMix SET acpPassFlag = @flag, acpPassDate = @date, acpPassUser = @user, acpPassDTime = @dtime " &
                       "WHERE acmYear = @year AND acmNo = @acmNo AND acmNo1 = @acmNo1 AND acpPayYear = @payYear AND acpPayNoPrv = @payNoPrv",
                       parCn, parTrans, "@flag", parPassFlag, "@date", If(IsDate(parPassDate), CObj(CDate(parPassDate)), Nothing), "@user", parPassUser,
                       "@dtime", parPassDTime, "@year", parAcmYear, "@acmNo", parAcmNo, "@acmNo1", parAcmNo1, "@payYear", parAcpPayYear, "@payNoPrv", parAcpPayNoPrv)
        End Sub

        ''' <summary>帳務依審核狀態設為可/不可出帳</summary>
        Public Shared Sub UpdatePayMixReadyFlag(parAcmYear As Integer, parAcmNo As Integer, parAcmNo1 As Integer, parAcpPayYear As Integer, parAcpPayNoPrv As Integer,
                                                parCn As SqlConnection, parCm As SqlCommand, parTrans As SqlTransaction)
            ' The ready flag copies the current pass flag, with NULL treated as '0'. Run after
            ' UpdateAccPassFlag in the same transaction, it reflects the newly saved flag.
            DBFun.Exec("UPDATE actPayMix SET acpReadyFlag = IsNull(acpPassFlag, '0') " &
                       "WHERE acmYear = @year AND acmNo = @acmNo AND acmNo1 = @acmNo1 AND acpPayYear = @payYear AND acpPayNoPrv = @payNoPrv",
                       parCn, parTrans, "@year", parAcmYear, "@acmNo", parAcmNo, "@acmNo1", parAcmNo1, "@payYear", parAcpPayYear, "@payNoPrv", parAcpPayNoPrv)
        End Sub
    End Class
End Namespace

Namespace Global.DB.ActMixPay.DAT.DAL
    Public Class actPayMix
        ''' <summary>一筆動支的帳務(帳務編號為 Nothing 時全部)；其餘條件此頁不使用</summary>
        Public Shared Function GetSelectDT(parAcmYear As Integer, parAcmNo As Integer, parAcmNo1 As Integer, parAcpPayYear As Integer, parAcpPayNoPrv As Object,
                                           ParamArray parOptions() As Object) As DataTable
            ' A Nothing parAcpPayNoPrv becomes NULL, and IsNull then compares the column with
            ' itself, so every pay number for that record and pay year matches.
            Return DBFun.GetDT("SELECT * FROM actPayMix WHERE acmYear = @year AND acmNo = @acmNo AND acmNo1 = @acmNo1 AND acpPayYear = @payYear " &
                               "AND acpPayNoPrv = IsNull(@payNoPrv, acpPayNoPrv) ORDER BY acpPayNoPrv",
                               Nothing, Nothing, "@year", parAcmYear, "@acmNo", parAcmNo, "@acmNo1", parAcmNo1, "@payYear", parAcpPayYear, "@payNoPrv", parAcpPayNoPrv)
        End Function

        ''' <summary>動支的下一個帳務編號</summary>
        Public Shared Function GetNewAcpPayNoPrv(parAcmYear As Integer, parAcmNo As Integer, parAcmNo1 As Integer, parCn As SqlConnection) As Integer
            ' The next number is the highest existing value plus 1, or 1 when none exist. No
            ' transaction is passed, so NewCommand uses the one CheckConnection registered on
            ' parCn, if any.
            Return DBFun.GetDT("SELECT IsNull(MAX(acpPayNoPrv), 0) + 1 FROM actPayMix WHERE acmYear = @year AND acmNo = @acmNo AND acmNo1 = @acmNo1",
                               parCn, Nothing, "@year", parAcmYear, "@acmNo", parAcmNo, "@acmNo1", parAcmNo1).Rows(0)(0)
        End Function

        ''' <summary>年度的下一個批號</summary>
        Public Shared Function GetNewAcpPayNoMix(parAcpPayYear As Integer, parAcmNo As Integer, parCn As SqlConnection, parTrans As SqlTransaction) As Integer
            ' Counts across every row of the pay year, not just this record. For example, if the
            ' highest acpPayNo in that year is 7, the result is 8.
            Return DBFun.GetDT("SELECT IsNull(MAX(acpPayNo), 0) + 1 FROM actPayMix WHERE acpPayYear = @payYear",
                               parCn, parTrans, "@payYear", parAcpPayYear).Rows(0)(0)
        End Function
    End Class
End Namespace

Namespace Global.DB.BasicData.DAT
    Public Class BasicDataDT
        ''' <summary>該日有效的單位(全部或指定單位)</summary>
        Public Shared Function GetDepDT(parDepKind As String, parDepNo As String, parDepName As String, parDate As Date, parLevel As Integer,
                                        parShowAll As Boolean, parOrder As String, parWhere As String) As DataTable
            ' A NULL start or end date leaves that side of the range open. Only parDate and
            ' parDepNo filter; an empty parDepNo lists every unit valid on that date.
            Return DBFun.GetDT("SELECT depNo, depName FROM basDep WHERE (depSDate IS NULL OR depSDate <= @date) AND (depEDate IS NULL OR depEDate >= @date) " &
                               "AND (@depNo = '' OR depNo = @depNo) ORDER BY depNo", Nothing, Nothing, "@date", parDate, "@depNo", parDepNo & "")
        End Function
    End Class
End Namespace

Namespace Global.DB.Base.BIZ
    Public Class BaseBiz
        Public Shared Function WDateToCDate(parDate As String) As String
            ' Any string that is not a date converts to "".
            Return parDate.ToMyChineseDate()
        End Function
    End Class
End Namespace

Namespace Global.DB.TrlPlan.DAT
    Public Class actPlanApproval
        ''' <summary>出國計畫變更尚未提供核定簽影本時為 False</summary>
        Public Shared Function CheckPlanApprovalData(parAcmYear As Integer, parAcmNo As Integer, parAcmNo1 As Integer) As Boolean
            ' True when no row is missing its copy flag, which includes the case where the record
            ' has no approval rows at all.
            Return DBFun.GetDT("SELECT 1 FROM actPlanApproval WHERE acmYear = @year AND acmNo = @acmNo AND acmNo1 = @acmNo1 AND IsNull(apaCopyFlag, '0') <> '1'",
                               Nothing, Nothing, "@year", parAcmYear, "@acmNo", parAcmNo, "@acmNo1", parAcmNo1).Rows.Count = 0
        End Function
    End Class
End Namespace
