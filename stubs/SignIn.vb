' Stand-in for the sign-in service: a plain form that takes user, unit, team, year and month,
' stores them in the session for MySessionTools.SessionManager and returns to the page asked for.
Imports System.Web.SessionState

Namespace Global.Stubs
    Public Class SignIn
        Implements IHttpHandler, IRequiresSessionState

        Public ReadOnly Property IsReusable As Boolean Implements IHttpHandler.IsReusable
            Get
                Return True
            End Get
        End Property

        Public Sub ProcessRequest(context As HttpContext) Implements IHttpHandler.ProcessRequest
            Dim strReturn As String = If(context.Request("ReturnUrl"), "")
            If Not strReturn.StartsWith("/") Then strReturn = "/FrmTrlPayForeignV1.aspx"
            If context.Request.HttpMethod = "POST" Then
                For Each strName As String In {"Default_UserName", "Default_UnitNo", "Default_TeamNo", "Default_Year", "Default_Month"}
                    context.Session(strName) = context.Request.Form(strName)
                Next
                context.Session("Login_UserName") = context.Request.Form("Default_UserName")
                context.Response.Redirect(strReturn)
                Return
            End If
            Dim strForm As String = "<form method=""post""><input type=""hidden"" name=""ReturnUrl"" value=""" & HttpUtility.HtmlAttributeEncode(strReturn) & """>"
            For Each aryField In {({"Default_UserName", "使用者", "acc01"}), ({"Default_UnitNo", "單位", "D01"}), ({"Default_TeamNo", "組別", "T01"}),
                                  ({"Default_Year", "年度", (Today.Year - 1911).ToString()}), ({"Default_Month", "月份", Today.Month.ToString()})}
                strForm &= "<p>" & aryField(1) & " <input name=""" & aryField(0) & """ value=""" & aryField(2) & """></p>"
            Next
            context.Response.ContentType = "text/html; charset=utf-8"
            context.Response.Write("<!DOCTYPE html><html><head><title>登入</title></head><body><h1>登入(測試用)</h1>" & strForm & "<button type=""submit"">登入</button></form></body></html>")
        End Sub
    End Class
End Namespace
