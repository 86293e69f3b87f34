Imports System.Configuration
Imports System.Runtime.CompilerServices
Imports System.Text.RegularExpressions

Namespace Global.MySessionTools
    ''' <summary>登入時存入 Session 的使用者預設值</summary>
    Public Class SessionManager
        Public Shared ReadOnly Property Default_Year As Integer
            Get
                ' Session keys are filled elsewhere at login. Appending "" turns a missing value
                ' into "", and Val("") gives 0, so an absent year reads as 0.
                Return Val(HttpContext.Current.Session("Default_Year") & "")
            End Get
        End Property

        Public Shared ReadOnly Property Default_Month As Integer
            Get
                Return Val(HttpContext.Current.Session("Default_Month") & "")
            End Get
        End Property

        Public Shared ReadOnly Property Default_UnitNo As String
            Get
                ' String properties return "" rather than Nothing when the key is missing.
                Return HttpContext.Current.Session("Default_UnitNo") & ""
            End Get
        End Property

        Public Shared ReadOnly Property Default_UserName As String
            Get
                Return HttpContext.Current.Session("Default_UserName") & ""
            End Get
        End Property

        Public Shared ReadOnly Property Default_TeamNo As String
            Get
                Return HttpContext.Current.Session("Default_TeamNo") & ""
            End Get
        End Property

        Public Shared ReadOnly Property Login_UserName As String
            Get
                ' Same session key that MyBasePage.OnLoad tests to decide whether to redirect to
                ' sign-in.
                Return HttpContext.Current.Session("Login_UserName") & ""
            End Get
        End Property
    End Class
End Namespace

Namespace Global.MyDBTools
    Public Class DBSQLTool
        Public Shared ReadOnly Property ConnectionString As String
            Get
                Return ConfigurationManager.ConnectionStrings("ActMix").ConnectionString
            End Get
        End Property

        '連線上進行中的交易，讓只拿到連線的命令也能帶上交易
        Private Shared ReadOnly PendingTrans As New ConditionalWeakTable(Of SqlConnection, SqlTransaction)

        ''' <summary>True：開了新連線與交易，由呼叫者 Commit；False：沿用呼叫者的交易</summary>
        Public Shared Function CheckConnection(ByRef parCm As SqlCommand, ByRef parTrans As SqlTransaction, ByRef parCn As SqlConnection) As Boolean
            ' With no transaction from the caller, the method opens a new connection, begins a
            ' transaction and registers it. It then returns True so the caller knows it owns
            ' Commit and CloseCn.
            Dim bolNew As Boolean = parTrans Is Nothing
            If bolNew Then
                parCn = New SqlConnection(ConnectionString)
                parCn.Open()
                parTrans = parCn.BeginTransaction()
                PendingTrans.Add(parCn, parTrans)
            End If
            ' Even when reusing a transaction, parCn is overwritten with that transaction's
            ' connection, so a connection the caller passed in is ignored.
            parCn = parTrans.Connection
            ' A command is created only when none was passed in, and it is bound to both the
            ' connection and the transaction.
            If parCm Is Nothing Then parCm = New SqlCommand("", parCn, parTrans)
            Return bolNew
        End Function

        Public Shared Function CheckConnection(ByRef parTrans As SqlTransaction, ByRef parCn As SqlConnection) As Boolean
            ' The command built for the literal Nothing lands in a temporary and is not handed
            ' back to the caller.
            Return CheckConnection(Nothing, parTrans, parCn)
        End Function

        ''' <summary>
        ''' Each argument may be Nothing. Disposing a SqlTransaction that was never committed rolls
        ''' it back, so Commit must come before this call.
        ''' </summary>
        Public Shared Sub CloseCn(parCn As SqlConnection, parCm As SqlCommand, parTrans As SqlTransaction)
            If parCm IsNot Nothing Then parCm.Dispose()
            If parTrans IsNot Nothing Then parTrans.Dispose()
            If parCn IsNot Nothing Then parCn.Close()
        End Sub

        Friend Shared Function GetPendingTrans(parCn As SqlConnection) As SqlTransaction
            Dim objTrans As SqlTransaction = Nothing
            ' A committed or rolled-back SqlTransaction reports Connection as Nothing, so a
            ' finished transaction is never handed to new commands.
            If PendingTrans.TryGetValue(parCn, objTrans) AndAlso objTrans.Connection Is Nothing Then objTrans = Nothing
            Return objTrans
        End Function
    End Class
End Namespace

Namespace Global.MyWebTools
    Public Class WebMsgBox
        ''' <summary>回傳的頁面上以 alert 顯示訊息</summary>
        Public Shared Sub Show(parMsg As String)
            ' The current handler must be a Page, which means this works only while a page request
            ' is being processed.
            Dim objPage As Page = HttpContext.Current.Handler
            ' Passing True adds surrounding quotes, so the message becomes a safely escaped
            ' JavaScript string literal.
            Dim strScript As String = "alert(" & HttpUtility.JavaScriptStringEncode(parMsg, True) & ");"
            ' The key comes from the script's hash, so different messages each register. The same
            ' message shown twice in one request registers only once.
            objPage.ClientScript.RegisterStartupScript(objPage.GetType(), "msg" & strScript.GetHashCode(), strScript, True)
        End Sub
    End Class

    Public Class ObjCtrlTool
        Public Shared Function GetCtrlVal(parContainer As Control, parID As String) As Object
            ' Anything that is not found, or that has no Text, yields Nothing rather than an
            ' error.
            Dim objCtrl As ITextControl = TryCast(parContainer.FindControl(parID), ITextControl)
            Return If(objCtrl Is Nothing, Nothing, objCtrl.Text)
        End Function
    End Class
End Namespace

Namespace Global.ToolsFun
    Public Class WebMsgFun
        Public Shared Sub Show(parMsg As String)
            MyWebTools.WebMsgBox.Show(parMsg)
        End Sub
    End Class

    Public Class WebDDListFun
        ''' <summary>以 DataTable 第一欄為值、第二欄為文字填入清單</summary>
        Public Shared Sub SetItems(parDDL As ListControl, parDT As DataTable, parFirstText As String, parFirstValue As String, parShowValue As Boolean, parClear As Boolean)
            If parClear Then parDDL.Items.Clear()
            ' The optional leading entry, such as "please choose", is added only when parFirstText
            ' is given. A Nothing value becomes "".
            If parFirstText IsNot Nothing Then parDDL.Items.Add(New ListItem(parFirstText, If(parFirstValue, "")))
            For Each dr As DataRow In parDT.Rows
                ' Column 0 is the value and column 1 the text. With parShowValue, a row ("A01",
                ' "Admin") shows as "A01 Admin".
                parDDL.Items.Add(New ListItem(If(parShowValue, dr(0) & " ", "") & dr(1), dr(0) & ""))
            Next
        End Sub

        Public Shared Function FindIdx(parItems As ListItemCollection, parValue As String, parByText As Boolean) As Integer
            For intIdx As Integer = 0 To parItems.Count - 1
                ' Compares either Text or Value for equality and returns the first match, or -1
                ' when no item matches.
                If If(parByText, parItems(intIdx).Text, parItems(intIdx).Value) = parValue Then Return intIdx
            Next
            Return -1
        End Function
    End Class
End Namespace

Namespace Global.MyExtensionsTools
    Public Module ExtenNum
        <Extension>
        Public Function ToMyInteger(parValue As String) As Integer
            ' Val reads only the leading number, so "12ab" gives 12 and "" gives 0. CInt then
            ' rounds, so "3.5" gives 4.
            Return CInt(Val(parValue))
        End Function
    End Module

    ''' <summary>民國年日期(115/12/14)與西元日期互轉，空白傳回空白</summary>
    Public Module ExtenDate
        <Extension>
        Public Function ToMyChineseDate(parValue As String) As String
            ' Any string that is not a date gives "" instead of an error.
            Return If(IsDate(parValue), CDate(parValue).ToMyChineseDate(), "")
        End Function

        <Extension>
        Public Function ToMyChineseDate(parValue As Date) As String
            ' Subtracts 1911 from the year, so 14 Dec 2026 becomes "115/12/14".
            Return String.Format("{0}/{1:00}/{2:00}", parValue.Year - 1911, parValue.Month, parValue.Day)
        End Function

        <Extension>
        Public Function ToMyWesternDate(parValue As String) As String
            ' Appending "" makes Nothing safe; it then splits into a single part and is rejected
            ' below.
            Dim aryPart() As String = (parValue & "").Split("/"c)
            ' Requires exactly three numeric parts, so "115/12" or "115/1a/14" returns "".
            If aryPart.Length <> 3 OrElse Not aryPart.All(Function(s) IsNumeric(s)) Then Return ""
            ' Adds 1911 to the year, so "115/12/14" becomes "2026/12/14".
            Return String.Format("{0}/{1:00}/{2:00}", Val(aryPart(0)) + 1911, Val(aryPart(1)), Val(aryPart(2)))
        End Function
    End Module

    Public Module ExtenBoolean
        <Extension>
        Public Function ToMyBoolean(parValue As String) As Boolean
            ' Accepts "1" or "True" in any letter case; every other value, including Nothing, is
            ' False.
            Return parValue = "1" OrElse String.Equals(parValue, "True", StringComparison.OrdinalIgnoreCase)
        End Function
    End Module
End Namespace

Namespace Global.InformationSecurityDefense
    Public Class Defense_XSS
        Public Shared Function XSSHtmlEncode(parValue As String) As String
            ' Encodes every HTML-special character, including quotes and ampersands.
            Return HttpUtility.HtmlEncode(parValue)
        End Function

        ''' <summary>只擋 HTML 標籤開頭，保留 SQL 條件的引號與運算子</summary>
        Public Shared Function XSSHtmlEncodeV1(parValue As String) As String
            ' Only a "<" followed by a letter, "/", "!" or "?" is encoded. So "a<b" becomes
            ' "a&lt;b", while "x<5" and "a < b" stay unchanged.
            Return Regex.Replace(parValue & "", "<(?=[a-zA-Z/!?])", "&lt;")
        End Function
    End Class
End Namespace
