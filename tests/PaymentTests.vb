Imports Xunit

' Payments in unit mode (mod=5), each on a record of its own
Public Class PaymentTests
    Public Const V As String = "UCActPayVisaMix1$RPVisa$", D As String = "UCActPayTrlDtl1$RPTrlDtl$", T As String = "UCActPayTrl1$TBAcpTrl"

    Public Shared Sub AddPayment(c As WebFormClient, payee As String, money As String)
        c.PostBack("", "BtnAdd=新增")
        c.PostBack("BtnSave", Nothing, {"UCActPayMix1$TBAcpPayName", payee, V & "ctl00$TBApvSubject", "機票", V & "ctl00$TBApvMoney", money})
    End Sub

    <Fact> ' Add stores payee, voucher lines, travel header and lines under a new payment; totals follow
    Public Sub Add_StoresPaymentWithTotals()
        Dim c = WebFormClient.OnRecord("A0004")
        c.PostBack("", "BtnAdd=新增")
        Assert.Equal("0", c.Value("DDLAcpPayNoPrv"))
        c.PostBack("BtnSave", Nothing, {"UCActPayMix1$TBAcpPayName", "長榮航空", V & "ctl00$TBApvSubject", "機票", V & "ctl00$TBApvMoney", "20000",
                   V & "ctl01$TBApvSubject", "生活費", V & "ctl01$TBApvMoney", "5000", T & "EmpName", "張三", T & "Memo", "巴黎會議",
                   D & "ctl00$TBAcdTrlDate", "115/12/06", D & "ctl00$TBAcdTrlAddrE", "巴黎", D & "ctl00$TBAcdTrlMoney", "3000",
                   D & "ctl01$TBAcdTrlDate", "115/12/07", D & "ctl01$TBAcdTrlAddrE", "台北", D & "ctl01$TBAcdTrlMoney", "2000"})
        Assert.Empty(c.Alerts())
        c = WebFormClient.OnRecord("A0004")
        Assert.Equal({"1", "長榮航空", "25,000", "25,000", "生活費", "張三", "5,000", "115/12/07", "台北"},
                     {c.Value("DDLAcpPayNoPrv"), c.Value("TBAcpPayName"), c.Value("LBAcpMoney"), c.Value("LBAcmPayMoney"), c.Value("ctl01_TBApvSubject"),
                      c.Value("TBAcpTrlEmpName"), c.Value("LBAcpTrlMoney"), c.Value("ctl01_TBAcdTrlDate"), c.Value("ctl01_TBAcdTrlAddrE")})
    End Sub

    <Fact> ' paying more than approved is refused, nothing stored, inputs stay open until Cancel
    Public Sub Save_OverBudget_RefusedAndStaysOpen()
        Dim c = WebFormClient.OnRecord("A0006")
        AddPayment(c, "超撥", "60000")
        Assert.Contains(c.Alerts(), Function(a) a.Contains("超撥") AndAlso a.Contains("50,000"))
        Assert.Equal("60000", c.Value("ctl00_TBApvMoney"))
        Assert.False(c.Has("BtnSave", "disabled"))
        c.PostBack("", "BtnCancel=取消")
        Assert.Equal({"", "0", ""}, {c.Value("DDLAcpPayNoPrv"), c.Value("LBAcmPayMoney"), c.Value("TBAcpPayName")})
        Assert.True(c.Has("TBAcpPayName", "disabled"))
    End Sub

    <Fact> ' a plan change without the approved copy refuses Add
    Public Sub Add_RefusedWithoutPlanApprovalCopy()
        Dim c = WebFormClient.OnRecord("A0005")
        c.PostBack("", "BtnAdd=新增")
        Assert.Contains("請提供出國變更核定簽影本至主計室", c.Alerts())
        Assert.True(c.Has("BtnSave", "disabled"))
    End Sub

    <Fact> ' Cancel during Edit drops the input; a saved Edit is stored with its totals
    Public Sub Edit_CancelDropsInput_SaveStores()
        Dim c = WebFormClient.OnRecord("A0002")
        c.PostBack("", "BtnEdit=修改")
        c.PostBack("", "BtnCancel=取消", {"UCActPayMix1$TBAcpPayName", "丟棄"})
        Assert.Equal("華航旅行社", c.Value("TBAcpPayName"))
        c.PostBack("", "BtnEdit=修改")
        Assert.Equal("8000", c.Value("ctl00_TBApvMoney"))
        c.PostBack("BtnSave", Nothing, {V & "ctl00$TBApvMoney", "9000", D & "ctl00$TBAcdTrlAddrE", "釜山", D & "ctl00$TBAcdTrlMoney", "9000"})
        c = WebFormClient.OnRecord("A0002")
        Assert.Equal({"9,000", "9,000", "釜山", "9,000"}, {c.Value("LBAcpMoney"), c.Value("LBAcmPayMoney"), c.Value("ctl00_TBAcdTrlAddrE"), c.Value("LBAcpTrlMoney")})
    End Sub

    <Fact> ' Delete removes the payment and its totals; an empty view has nothing to delete
    Public Sub Delete_RemovesPayment_EmptyViewRefuses()
        Dim c = WebFormClient.OnRecord("A0009")
        AddPayment(c, "待刪", "4000")
        Assert.Equal("4,000", c.Value("LBAcmPayMoney"))
        c.PostBack("", "BtnDelete=刪除")
        Assert.Equal({"", "0", ""}, {c.Value("DDLAcpPayNoPrv"), c.Value("LBAcmPayMoney"), c.Value("TBAcpPayName")})
        c.PostBack("DDLSortMonth", Nothing, {"DDLSortMonth", "1"})
        c.PostBack("", "BtnDelete=刪除")
        Assert.Contains("無資料可刪除", c.Alerts())
    End Sub

    <Fact> ' choosing another payment of the record shows its data
    Public Sub SwitchPayment_ShowsChosenOne()
        Dim c = WebFormClient.OnRecord("A0011")
        AddPayment(c, "第一筆", "1000")
        AddPayment(c, "第二筆", "2000")
        Assert.Equal({"2", "第二筆"}, {c.Value("DDLAcpPayNoPrv"), c.Value("TBAcpPayName")})
        c.PostBack("UCAcpPayNoPrv1$DDLAcpPayNoPrv", Nothing, {"UCAcpPayNoPrv1$DDLAcpPayNoPrv", "1"})
        Assert.Equal({"第一筆", "1000"}, {c.Value("TBAcpPayName"), c.Value("ctl00_TBApvMoney")})
    End Sub
End Class
