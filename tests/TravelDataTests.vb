Imports Xunit

Public Class TravelDataTests
    <Fact> ' an unknown absence number changes nothing; a three-day trip fills header and lines, saved with its link
    Public Sub ChooseAbsence_FillsTravelData_SavedWithLink()
        ' The default mode "5" is used, where Add opens the travel inputs.
        Dim c = WebFormClient.OnRecord("A0007")
        c.PostBack("", "BtnAdd=新增")
        ' After Add the absence-import button is enabled.
        Assert.False(c.Has("btnChooseTrlData", "disabled"))
        ' The absence number L9999 matches nothing, so the traveller name and the first line's
        ' date stay empty.
        c.PostBack("", "btnChooseTrlData=由差勤資料帶入", {"TBAbsenceNo", "L9999"})
        Assert.Equal({"", ""}, {c.Value("TBAcpTrlEmpName"), c.Value("ctl00_TBAcdTrlDate")})
        c.PostBack("", "btnChooseTrlData=由差勤資料帶入", {"TBAbsenceNo", "L1001"})
        ' L1001 spans three days, filling lines ctl00 to ctl02 with 115/12/10 to 115/12/12, and
        ' the last line also gets the city.
        Assert.Equal({"陳美玲", "七職等", "大阪交流", "115/12/10", "115/12/11", "115/12/12", "大阪"},
                     {c.Value("TBAcpTrlEmpName"), c.Value("TBAcpTrlRankLevelName"), c.Value("TBAcpTrlMemo"), c.Value("ctl00_TBAcdTrlDate"),
                      c.Value("ctl01_TBAcdTrlDate"), c.Value("ctl02_TBAcdTrlDate"), c.Value("ctl02_TBAcdTrlAddrE")})
        ' Only payee and amounts are posted; the imported header and dates ride along from the
        ' scraped form. The voucher's 9000 equals the three 3000 travel lines.
        c.PostBack("BtnSave", Nothing, {"UCActPayMix1$TBAcpPayName", "大阪", PaymentTests.V & "ctl00$TBApvMoney", "9000",
                   PaymentTests.D & "ctl00$TBAcdTrlMoney", "3000", PaymentTests.D & "ctl01$TBAcdTrlMoney", "3000", PaymentTests.D & "ctl02$TBAcdTrlMoney", "3000"})
        c = WebFormClient.OnRecord("A0007")
        ' After reloading, the absence number is still shown, which proves the link was stored.
        ' The travel total is 3 × 3,000 = 9,000.
        Assert.Equal({"L1001", "陳美玲", "115/12/12", "9,000"}, {c.Value("TBAbsenceNo"), c.Value("TBAcpTrlEmpName"), c.Value("ctl02_TBAcdTrlDate"), c.Value("LBAcpTrlMoney")})
    End Sub
End Class
