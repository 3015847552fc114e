''' <summary>Job 6: the travel header (UCActPayMixTrl) on a travel case; the header checks of jobs 2-5 run on it too.</summary>
Public Class TravelHeaderTests
    ''' <summary>
    ''' Marks the request as travel and passes kid number Trl01, the same one these tests give
    ''' AddCase.
    ''' </summary>
    Private Const Trl As String = "&trl=1&AcmKidNum=Trl01"

    ''' <summary>
    ''' Turns each link row of the case into year:round:absence, sorted by travel number, so the
    ''' lists compare in a fixed order.
    ''' </summary>
    Private Shared Function Links(ByVal parAcmNo As Integer) As IEnumerable(Of String)
        Return Db.Rows("SELECT * FROM relActTrlData WHERE acmNo=@acmNo ORDER BY trlAbsenceNo", parAcmNo).Select(Function(r) HeaderTests.Cols(r, "acpPayYear", "acpPayNoPrv", "trlAbsenceNo"))
    End Function

    <Fact>
    Public Sub SaveLinksTheTravelNumbersEditKeepsThemDeleteRemovesThem()
        AddCase(150, "Trl01")
        AddVisa(150, 1, 1000)
        ' With kid number A01 instead of Trl01, the travel-number row is hidden even though trl=1
        ' is set.
        Assert.Equal("display:none", OpenCase(150, "&trl=1&AcmKidNum=A01").Find("TBacpTrlAbsenceNo").Closest("tr").GetAttribute("style"))
        Dim objPage As WebForm = OpenCase(150, Trl)
        Assert.Equal("display:black", objPage.Find("TBacpTrlAbsenceNo").Closest("tr").GetAttribute("style"))
        ' The travel button is disabled until a round is started.
        Assert.False(objPage.Enabled("BtnTravel"))
        StartRound(objPage, "115/03/05", "1000")
        Assert.True(objPage.Enabled("BtnTravel"))
        Assert.Equal({"150", HeaderTests.RocToday(), "tester", "研究計畫", "購買文具", "辦公用品"},
                     {"ctl_AcmNo", "ctl_AcpMarkDate", "ctl_AcpMarkUserNo", "TBAcpPayName", "ctl_AcpMemo", "ctl_AcpSubMemo"}.Select(AddressOf objPage.Value))
        ' The two comma-separated numbers are expected to become two link rows for year 115, round
        ' 1.
        objPage.Type("TBacpTrlAbsenceNo", "T001, T002")
        objPage.Click("BtnSave")
        Assert.Equal("", objPage.Alert)
        Dim strLinks() As String = {"115:1:T001", "115:1:T002"}
        Assert.Equal(strLinks, Links(150))
        objPage.Click("BtnEdit")
        objPage.Type("ctl_AcpMemo", "改過的事由")
        objPage.Click("BtnSave")
        Assert.Equal("", objPage.Alert)
        ' Changing only the memo keeps the rest of the header: 1000, month 3, day 5, pay numbers
        ' 1. The date 115/03/05 is stored as 2026/3/5, since 115 + 1911 = 2026.
        Assert.Equal("1000:3:5:2026/3/5:1:1:改過的事由", HeaderTests.Cols(Db.Rows("SELECT * FROM actPay WHERE acmNo=@acmNo", 150).Single,
                     "acpMoney", "acpPayMonth", "acpPayDay", "acmDate", "acpPayNo", "acpPayNoPrv", "acpMemo"))
        ' Saving an edit leaves the links as they were.
        Assert.Equal(strLinks, Links(150))
        objPage.Click("BtnDelete")
        Assert.Equal("", objPage.Alert)
        Assert.Empty(Db.Rows("SELECT * FROM actPay WHERE acmNo=@acmNo", 150))
        ' Delete removes both the header row and its travel links.
        Assert.Empty(Links(150))
    End Sub

    <Fact>
    Public Sub ViewShowsTheChosenRoundsHeaderAndFlags()
        ' Runs the shared round-view check with the travel query and kid number.
        HeaderTests.CheckRoundView(151, Trl, "Trl01")
    End Sub

    <Fact>
    Public Sub SaveNeedsBothMemos()
        ' Runs the shared memo check on the travel page, naming the sub-memo box as the second
        ' memo.
        HeaderTests.CheckMemos(152, Trl, "Trl01", "ctl_AcpSubMemo")
    End Sub

    <Fact>
    Public Sub CardFlagOnAddLeavesOutPlansStartingWithALetter()
        ' plan codes that start with a digit count (P01 starts with a letter)
        HeaderTests.CheckCardFlags(160, Trl, "Trl01", "101")
        ' 5000 counted; the E01 line's 8000 would make 13000, above 10000
        AddCase(170, "Trl01")
        AddVisa(170, 1, 5000, parPlanCode:="101")
        AddVisa(170, 2, 8000, parPlanCode:="E01")
        Dim objPage As WebForm = OpenCase(170, Trl)
        StartRound(objPage, "115/03/05", "5000", "8000")
        objPage.Click("BtnSave")
        Assert.Equal("", objPage.Alert)
        ' acpMoney holds both lines, 5000 + 8000 = 13000, and acpProdVisaKind is still 1.
        Assert.Equal("13000:1", HeaderTests.Cols(Db.Rows("SELECT * FROM actPay WHERE acmNo=@acmNo", 170).Single, "acpMoney", "acpProdVisaKind"))
    End Sub
End Class
