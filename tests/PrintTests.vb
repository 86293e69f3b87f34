Imports Xunit

Public Class PrintTests
    <Fact> ' Print opens the chosen payment's view; it is disabled without a payment
    Public Sub Print_ShowsPayment_DisabledWithout()
        Dim c = WebFormClient.OnRecord("A0001", "2")
        ' Entities are decoded first so the quotes match. Group 1 is the query string after the
        ' leading '&' inside fnCallReportMenu('...').
        Dim params = Text.RegularExpressions.Regex.Match(Net.WebUtility.HtmlDecode(c.Html), "fnCallReportMenu\('&([^']*)'\)").Groups(1).Value
        Assert.Contains("acpPayNo=1", params)
        ' The same client is reused, so its cookies keep the print page signed in.
        c.Get("FrmTrlPayForeignPrint.aspx?" & params)
        Assert.Equal({"A0001", "長榮航空", "12,000", "王小明", "115/12/03", "12,000"},
                     {c.Value("LBAcmWordNum"), c.Value("TBAcpPayName"), c.Value("UCActPayVisaMix1_LBTotal"), c.Value("TBAcpTrlEmpName"),
                      c.Value("ctl01_TBAcdTrlDate"), c.Value("UCActPayTrlDtl1_LBTotal")})
        ' A fresh mode-2 client on A0005 checks the disabled Print button.
        Assert.True(WebFormClient.OnRecord("A0005", "2").Has("BtnPrint", "disabled"))
    End Sub
End Class
