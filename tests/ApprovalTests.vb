Imports Xunit

''' <summary>
''' Every check reloads the record with OnRecord in mode "2", so each assertion reads what the
''' server stored rather than what the last postback echoed.
''' </summary>
Public Class ApprovalTests
    <Fact> ' mode 2 stores a typed date, an untick, and today for an empty date; other modes only read
    Public Sub AccountingTick_StoresFlagDateAndUntick()
        ' OnRecord defaults to mode "5", the unit view, where a payment can be added but the
        ' accounting checkbox stays disabled.
        Dim c = WebFormClient.OnRecord("A0010")
        PaymentTests.AddPayment(c, "審核", "1000")
        Assert.True(c.Has("CBAccPassFlag", "disabled"))
        c = WebFormClient.OnRecord("A0010", "2")
        c.PostBack("CBAccPassFlag", Nothing, {"CBAccPassFlag", "on", "TBAcmPassDate", "115/12/10"})
        c = WebFormClient.OnRecord("A0010", "2")
        ' The filter dropdown reads "1" for the ticked record, alongside the date typed in.
        Assert.Equal({"115/12/10", "1"}, {c.Value("TBAcmPassDate"), c.Value("DDLSortPassFlag")})
        Assert.True(c.Has("CBAccPassFlag", "checked"))
        ' "acc01" is the user name posted by SignIn, so the page shows who ticked the record.
        Assert.Contains("acc01", c.Html)
        c.PostBack("DDLSortPassFlag", Nothing, {"DDLSortPassFlag", "1"})
        Assert.Contains("A0010", c.Rows())
        ' Passing Nothing replaces the "on" scraped from the ticked checkbox, which posts the
        ' untick.
        c.PostBack("CBAccPassFlag", Nothing, {"CBAccPassFlag", Nothing, "TBAcmPassDate", ""})
        c = WebFormClient.OnRecord("A0010", "2")
        Assert.Equal({"", "0"}, {c.Value("TBAcmPassDate"), c.Value("DDLSortPassFlag")})
        c.PostBack("CBAccPassFlag", Nothing, {"CBAccPassFlag", "on", "TBAcmPassDate", ""})
        c = WebFormClient.OnRecord("A0010", "2")
        ' The expected date is in the 1911-based year, e.g. 2026 gives 115, written as 115/MM/dd.
        ' The escaped slash keeps the separator literal under any culture.
        Assert.Equal($"{Today.Year - 1911}/{Today:MM\/dd}", c.Value("TBAcmPassDate"))
    End Sub
End Class
