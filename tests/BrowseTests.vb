Imports Xunit

Public Class BrowseTests
    Private ReadOnly AllD01Dec As String() = {"A0011", "A0010", "A0009", "A0008", "A0007", "A0006", "A0005", "A0004", "A0003-1", "A0002"}

    <Fact> ' unsigned visit goes through the sign-in and back
    Public Sub NotSignedIn_RedirectsToSignIn_ThenBack()
        Dim c As New WebFormClient()
        c.Get(WebFormClient.Page)
        Assert.Equal("/SignIn.axd", c.Url.AbsolutePath)
        Assert.Contains("ReturnUrl", c.Url.Query)
        c.SignIn()
        Assert.Equal("/FrmTrlPayForeignV1.aspx", c.Url.AbsolutePath)
        Assert.Equal("11", c.Value("LBRecordCnt"))
    End Sub

    <Fact> ' first page newest first, then the select link of A0002 shows its unapproved payment
    Public Sub Open_ListsNewestFirst_SelectShowsPayment()
        Dim c = WebFormClient.SignedIn()
        Assert.Equal(AllD01Dec, c.Rows())
        Assert.Equal({"A0011", "出國考察11", "115/12/12"}, c.SelectedRow().Take(3))
        Assert.Equal("A0011", c.Value("LBAcmWordNum"))
        c.PostBack(c.Link("選</a>\s*</td><td>\s*<span[^>]*>A0002<"))
        Assert.Equal("A0002", c.SelectedRow()(0))
        Assert.Equal({"A0002", "1", "2", ""}, {c.Value("LBAcmWordNum"), c.Value("DDLAcpPayNoPrv"), c.Value("LBAcpPayNo"), c.Value("TBAcmPassDate")})
        Assert.False(c.Has("CBAccPassFlag", "checked"))
    End Sub

    <Fact> ' pager page 2 holds A0001 alone, selected with its approved payment
    Public Sub PageTwo_ShowsA0001WithApproval()
        Dim c = WebFormClient.SignedIn()
        c.PostBack(c.Link("2</a>"))
        Assert.Equal({"A0001"}, c.Rows())
        Assert.Equal({"A0001", "1", "1", "115/12/05"}, {c.Value("LBAcmWordNum"), c.Value("DDLAcpPayNoPrv"), c.Value("LBAcpPayNo"), c.Value("TBAcmPassDate")})
        Assert.True(c.Has("CBAccPassFlag", "checked"))
    End Sub

    <Fact> ' month and department dropdowns filter the list
    Public Sub Filter_ByMonthAndDepartment()
        Dim c = WebFormClient.SignedIn()
        c.PostBack("DDLSortMonth", Nothing, {"DDLSortMonth", "11"})
        Assert.Equal({"A0019", "A0017"}, c.Rows())
        c.PostBack("DDLSortDep", Nothing, {"DDLSortMonth", "12", "DDLSortDep", "D02"})
        Assert.Equal({"A0016", "A0015", "A0014", "A0013"}, c.Rows())
    End Sub

    <Fact> ' header click sorts ascending with ▲, again descending with ▼
    Public Sub Sort_ByNumberHeader_TogglesDirection()
        Dim c = WebFormClient.SignedIn()
        c.PostBack(c.Link("動支編號</a>"))
        Assert.Contains("動支編號▲</a>", c.Html)
        Assert.Equal({"A0001", "A0002", "A0003-1"}, c.Rows().Take(3))
        Assert.Equal("A0001", c.Value("LBAcmWordNum"))
        c.PostBack(c.Link("動支編號▲</a>"))
        Assert.Contains("動支編號▼</a>", c.Html)
        Assert.Equal(AllD01Dec, c.Rows())
    End Sub

    <Fact> ' typing a number moves the grid and dropdowns to it, unknown numbers and a non-numeric sub-number alert
    Public Sub FindByNumber_MovesToRecord_OrAlerts()
        Dim c = WebFormClient.SignedIn()
        c.PostBack("TBSearchSql", Nothing, {"TBSearchSql", "A0003-1"})
        Assert.Equal("A0003-1", c.SelectedRow()(0))
        Assert.Equal("A0003-1", c.Value("LBAcmWordNum"))
        c.PostBack("TBSearchSql", Nothing, {"TBSearchSql", "A0019"})
        Assert.Equal({"11", "D01", "A0019"}, {c.Value("DDLSortMonth"), c.Value("DDLSortDep"), c.SelectedRow()(0)})
        c.PostBack("TBSearchSql", Nothing, {"TBSearchSql", "A9999"})
        Assert.Contains(c.Alerts(), Function(a) a.Contains("查無此動支編號"))
        c.PostBack("TBSearchSql", Nothing, {"TBSearchSql", "A0003-x"})
        Assert.Contains(c.Alerts(), Function(a) a.Contains("查無此動支編號"))
    End Sub

    <Fact> ' find by number refuses a record its unit has not passed (accounting mode) or of another unit (unit mode)
    Public Sub FindByNumber_RefusesUnpassedOrOtherUnit()
        Dim c = WebFormClient.SignedIn()
        c.PostBack("TBSearchSql", Nothing, {"TBSearchSql", "A0012"})
        Assert.Contains(c.Alerts(), Function(a) a.Contains("單位尚未審核"))
        c = WebFormClient.OnRecord("A0012")
        c.PostBack("TBSearchSql", Nothing, {"TBSearchSql", "A0013"})
        Assert.Contains(c.Alerts(), Function(a) a.Contains("不屬於本單位"))
    End Sub

    <Fact> ' empty search keeps the view, a memo condition searches all months and units; the shown record's payments follow
    Public Sub Search_EmptyListsAll_ConditionNarrows()
        Dim c = WebFormClient.SignedIn()
        c.PostBack("", "BtnSearch=搜尋", {"TBFindSql", ""})
        Assert.Equal(AllD01Dec, c.Rows())
        c.PostBack(c.Link("選</a>\s*</td><td>\s*<span[^>]*>A0002<"))
        Assert.Equal("1", c.Value("DDLAcpPayNoPrv"))
        c.PostBack("", "BtnSearch=搜尋", {"TBFindSql", "考察 1"})
        Assert.Equal({"A0019", "A0018", "A0017", "A0016", "A0015", "A0014", "A0013", "A0011", "A0010", "A0001"}, c.Rows())
        Assert.Equal({"10", "0", "", "A0019", ""}, {c.Value("LBRecordCnt"), c.Value("DDLSortMonth"), c.Value("DDLSortDep"), c.Value("LBAcmWordNum"), c.Value("DDLAcpPayNoPrv")})
        Assert.True(c.Has("BtnEdit", "disabled") AndAlso c.Has("BtnDelete", "disabled") AndAlso c.Has("BtnPrint", "disabled"))
        c.PostBack("", "BtnSearch=搜尋", {"TBFindSql", "zzz"})
        Assert.Equal({"0", ""}, {c.Value("LBRecordCnt"), c.Value("DDLAcpPayNoPrv")})
        Assert.True(c.Has("BtnPrint", "disabled"))
    End Sub

    <Fact> ' opening with acmwordnum lists only that record
    Public Sub OpenWithWordNum_ListsOnlyIt()
        Dim c = WebFormClient.SignedIn("&acmwordnum=A0005")
        Assert.Equal({"A0005"}, c.Rows())
        Assert.Equal("A0005", c.Value("LBAcmWordNum"))
    End Sub

    <Fact> ' approved filter keeps A0001 and drops the unapproved A0002, then D02 has none: data cleared, buttons disabled
    Public Sub EmptyView_ClearsDataAndDisablesButtons()
        Dim c = WebFormClient.SignedIn()
        c.PostBack("DDLSortPassFlag", Nothing, {"DDLSortPassFlag", "1"})
        Assert.Contains("A0001", c.Rows())
        Assert.DoesNotContain("A0002", c.Rows())
        c.PostBack("DDLSortDep", Nothing, {"DDLSortDep", "D02"})
        Assert.Empty(c.Rows())
        Assert.Equal({"0", "", "", ""}, {c.Value("LBRecordCnt"), c.Value("LBAcmWordNum"), c.Value("TBAcmPassDate"), c.Value("DDLAcpPayNoPrv")})
        Assert.False(c.Has("CBAccPassFlag", "checked"))
        Assert.All({"BtnAdd", "BtnEdit", "BtnDelete"}, Sub(b) Assert.True(c.Has(b, "disabled"), b))
    End Sub
End Class
