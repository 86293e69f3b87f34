Imports System.Net
Imports System.Net.Http
Imports System.Text.RegularExpressions
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Acts as a minimal browser for ASP.NET Web Forms pages. It keeps the last page's Html and Url,
''' and each PostBack rebuilds the form from that Html, so calls must follow the page flow in order.
''' </summary>
Public Class WebFormClient
    ''' <summary>
    ''' The SITE_URL environment variable overrides the default local address.
    ''' </summary>
    Public Shared ReadOnly Site As New Uri(If(Environment.GetEnvironmentVariable("SITE_URL"), "http://127.0.0.1:8080/"))
    Public Const Page As String = "FrmTrlPayForeignV1.aspx?mod=2&acmkidnum=T2"
    ''' <summary>
    ''' One cookie container per client keeps the sign-in session across requests. Redirects are
    ''' followed automatically.
    ''' </summary>
    Private ReadOnly http As New HttpClient(New HttpClientHandler With {.CookieContainer = New CookieContainer(), .AllowAutoRedirect = True})
    Public Html As String = "", Url As Uri

    ''' <summary>
    ''' Getting the page lands on the sign-in form first, and SignIn posts it to get back.
    ''' </summary>
    Public Shared Function SignedIn(Optional query As String = "") As WebFormClient
        Dim c As New WebFormClient()
        c.Get(Page & query)
        c.SignIn()
        Return c
    End Function

    ''' <summary>signed in with that mode and moved to the record by its number</summary>
    Public Shared Function OnRecord(wordNum As String, Optional mode As String = "5") As WebFormClient
        Dim c As New WebFormClient()
        c.Get($"FrmTrlPayForeignV1.aspx?mod={mode}&acmkidnum=T2")
        c.SignIn()
        c.PostBack("TBSearchSql", Nothing, {"TBSearchSql", wordNum})
        ' Fails the test early if the search did not move to that record.
        Assert.Equal(wordNum, c.Value("LBAcmWordNum"))
        Return c
    End Function

    ''' <summary>
    ''' Posts whatever form is currently loaded with these fields added, so it must follow a Get
    ''' that landed on the sign-in page.
    ''' </summary>
    Public Sub SignIn()
        PostBack("", Nothing, {"Default_UserName", "acc01", "Default_UnitNo", "D01", "Default_TeamNo", "T01", "Default_Year", "115", "Default_Month", "12"})
    End Sub

    Public Sub [Get](path As String)
        Send(New HttpRequestMessage(HttpMethod.Get, New Uri(Site, path)))
    End Sub

    ''' <summary>
    ''' Sends enabled, named inputs and selects the way a browser would. Unchecked checkboxes and
    ''' radios are left out, a checked one without a value sends "on", and submit/button inputs are
    ''' skipped.
    ''' </summary>
    Public Sub PostBack(target As String, Optional button As String = Nothing, Optional fields As String() = Nothing)
        Dim form As New List(Of String)
        For Each m As Match In Regex.Matches(Html, "<input\b([^>]*)>")
            Dim a = Attrs(m.Groups(1).Value), type = a.GetValueOrDefault("type", "text")
            If a.ContainsKey("disabled") OrElse Not a.ContainsKey("name") OrElse {"submit", "button"}.Contains(type) Then Continue For
            If a.ContainsKey("checked") OrElse Not {"checkbox", "radio"}.Contains(type) Then form.AddRange({a("name"), a.GetValueOrDefault("value", If(a.ContainsKey("checked"), "on", ""))})
        Next
        For Each m As Match In Regex.Matches(Html, "<select\b([^>]*)>(.*?)</select>", RegexOptions.Singleline)
            Dim a = Attrs(m.Groups(1).Value), sel = Selected(m.Groups(2).Value)
            If Not a.ContainsKey("disabled") AndAlso sel IsNot Nothing Then form.AddRange({a("name"), sel})
        Next
        ' The split is limited to 2 parts so a value containing '=' stays whole.
        If button IsNot Nothing Then form.AddRange(button.Split("="c, 2))
        Dim pairs = {"__EVENTTARGET", target, "__EVENTARGUMENT", ""}.Concat(If(fields, {})).ToArray()
        For i = 0 To pairs.Length - 1 Step 2
            ' Each override replaces a scraped field with the same name in place, or is appended
            ' if absent. For example, {"DDLSortMonth","11"} replaces the month the page had
            ' selected. fields must alternate name and value.
            Dim at = Enumerable.Range(0, form.Count \ 2).FirstOrDefault(Function(k) form(2 * k) = pairs(i), -1)
            If at < 0 Then form.AddRange({pairs(i), pairs(i + 1)}) Else form(2 * at + 1) = pairs(i + 1)
        Next
        ' The action is HTML-decoded because the query string's '&' appears as &amp;. It is
        ' resolved against the current Url, so a relative action works.
        Dim action = WebUtility.HtmlDecode(Regex.Match(Html, "<form\b[^>]*action=""([^""]*)""").Groups(1).Value)
        Send(New HttpRequestMessage(HttpMethod.Post, New Uri(Url, action)) With {.Content = New FormUrlEncodedContent(
             Enumerable.Range(0, form.Count \ 2).Select(Function(i) KeyValuePair.Create(form(2 * i), form(2 * i + 1))))})
    End Sub

    Private Sub Send(req As HttpRequestMessage)
        ' Throws on any non-success status. Url is taken from the final request, after redirects.
        Dim res = http.Send(req).EnsureSuccessStatusCode()
        Url = res.RequestMessage.RequestUri
        Html = res.Content.ReadAsStringAsync().Result
    End Sub

    ''' <summary>
    ''' Matches both name="value" and bare attributes such as disabled, which map to "". Keys are
    ''' lowercased, and the first occurrence of a repeated attribute wins.
    ''' </summary>
    Private Shared Function Attrs(tag As String) As Dictionary(Of String, String)
        Return Regex.Matches(tag, "([\w$:-]+)(?:=""([^""]*)"")?").GroupBy(Function(m) m.Groups(1).Value.ToLower()).
            ToDictionary(Function(g) g.Key, Function(g) WebUtility.HtmlDecode(g.First().Groups(2).Value))
    End Function

    ''' <summary>
    ''' Takes the selected option's value, or the first option's value. Returns Nothing when there
    ''' are no options.
    ''' </summary>
    Private Shared Function Selected(options As String) As String
        Dim opts = Regex.Matches(options, "<option\b([^>]*)>").Select(Function(o) Attrs(o.Groups(1).Value)).ToList()
        Return If(opts.FirstOrDefault(Function(o) o.ContainsKey("selected")), opts.FirstOrDefault())?.GetValueOrDefault("value")
    End Function

    Private Function Tag(id As String) As Match
        ' The \w* prefix lets a short id match ASP.NET client ids such as
        ' UCActPayVisaMix1_ctl00_TBApvMoney. The first match in the page wins. Inputs match
        ' without a closing tag; other elements match up to their own closing tag via \3.
        Return Regex.Match(Html, $"<(input)\b([^>]*\bid=""\w*{id}""[^>]*)>|<(\w+)\b([^>]*\bid=""\w*{id}""[^>]*)>(.*?)</\3>", RegexOptions.Singleline)
    End Function

    Public Function Value(id As String) As String
        Dim m = Tag(id)
        If m.Groups(1).Success Then Return Attrs(m.Groups(2).Value).GetValueOrDefault("value", "")
        ' With no match, group 3 is empty and Text("") gives "".
        Return If(m.Groups(3).Value = "select", If(Selected(m.Groups(5).Value), ""), Text(m.Groups(5).Value))
    End Function

    Public Function Has(id As String, attr As String) As Boolean
        Dim m = Tag(id)
        ' Only one of the two alternatives matches, so concatenating both groups yields that tag's
        ' attributes.
        Return Attrs(m.Groups(2).Value & m.Groups(4).Value).ContainsKey(attr)
    End Function

    Public Function Alerts() As String()
        ' Only double-quoted alert calls are found, and escapes such as \" are unescaped.
        Return Regex.Matches(Html, "alert\(""((?:[^""\\]|\\.)*)""\)").Select(Function(m) Regex.Unescape(m.Groups(1).Value)).ToArray()
    End Function

    Public Function Rows() As String()
        ' The "-1" suffix sits after the span. For example, "A0003</span>-1" yields "A0003-1".
        Return Regex.Matches(Html, "LBdgAcmWordNum"">(\w+)</span>(-\d+)?").Select(Function(m) m.Groups(1).Value & m.Groups(2).Value).ToArray()
    End Function

    Public Function SelectedRow() As String()
        ' The selected grid row is the one whose first cell reads "V". That cell is excluded from
        ' the result.
        Dim tr = Regex.Match(Html, "<tr[^>]*>\s*<td>V</td>(.*?)</tr>", RegexOptions.Singleline).Groups(1).Value
        Return Regex.Matches(tr, "<td[^>]*>(.*?)</td>", RegexOptions.Singleline).Select(Function(m) Text(m.Groups(1).Value)).ToArray()
    End Function

    Public Function Link(textPattern As String) As String
        ' The quotes may be plain or encoded as &#39;. The pattern must match the start of the
        ' anchor's text.
        Dim m = Regex.Match(Html, "__doPostBack\((?:&#39;|')([^&']+)(?:&#39;|'),[^>]*>" & textPattern)
        Assert.True(m.Success, "no link " & textPattern)
        Return m.Groups(1).Value
    End Function

    Private Shared Function Text(s As String) As String
        ' All whitespace is removed, not collapsed, so words separated by spaces come back joined.
        Return Regex.Replace(WebUtility.HtmlDecode(Regex.Replace(s, "<[^>]+>", "")), "\s+", "")
    End Function
End Class
