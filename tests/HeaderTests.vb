''' <summary>Jobs 2-5: the payment round's header (UCActPayMix). The shared checks also run on the travel header.</summary>
Public Class HeaderTests
    Private Shared Function PayRows(ByVal parTable As String, ByVal parAcmNo As Integer) As List(Of Dictionary(Of String, Object))
        ' The table name goes straight into the SQL text, while the case number is a parameter.
        ' The order by round, then pay number, puts the earliest round at index 0.
        Return Db.Rows("SELECT * FROM " & parTable & " WHERE acmNo=@acmNo ORDER BY acpPayNoPrv, acpPayNo", parAcmNo)
    End Function

    ''' <summary>Today as the page shows it: "yyy/MM/dd" with the ROC year.</summary>
    Friend Shared Function RocToday() As String
        ' The ROC year is the Gregorian year minus 1911, so 2026-03-05 gives "115" & "/03/05" =
        ' "115/03/05". InvariantCulture keeps "/" as the separator whatever the machine's culture
        ' is.
        Return (Today.Year - 1911) & Today.ToString("/MM/dd", Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>The row's values of the columns, joined by ":".</summary>
    Friend Shared Function Cols(ByVal parRow As Dictionary(Of String, Object), ByVal ParamArray parNames() As String) As String
        ' Each name must be a key of the row, or the dictionary lookup throws. A DBNull value
        ' joins as an empty part.
        Return String.Join(":", parNames.Select(Function(n) parRow(n)))
    End Function

    <Fact>
    Public Sub SaveWritesTheRoundHeader()
        AddCase(110)
        AddVisa(110, 1, 10000)
        AddVisa(110, 2, 3000)
        Dim objPage As WebForm = OpenCase(110)
        StartRound(objPage, "115/03/05", "6000", "3000")
        objPage.Click("BtnSave")
        Assert.Equal("", objPage.Alert)
        ' a mark date in a later year than the working year 115 counts as 12/31
        StartRound(objPage, "116/01/02", "4000")
        objPage.Click("BtnSave")
        Assert.Equal("", objPage.Alert)
        Dim lstRows = PayRows("actPay", 110)
        Assert.Equal(2, lstRows.Count)
        ' acmDate is stored in the Gregorian calendar: ROC 115/03/05 becomes 2026/3/5, since 115 +
        ' 1911 = 2026. The memos and the pay name are copied from the case row that AddCase wrote.
        Assert.Equal("9000:3:5:2026/3/5:1:1:購買文具:辦公用品:研究計畫", Cols(lstRows(0), "acpMoney", "acpPayMonth", "acpPayDay", "acmDate", "acpPayNo", "acpPayNoPrv", "acpMemo", "acpSubMemo", "acpPayName"))
        ' The second round's 116/01/02 falls after working year 115, so it reads 12/31 and acmDate
        ' 2026/12/31. Its pay number and round number are both 2.
        Assert.Equal("4000:12:31:2026/12/31:2:2", Cols(lstRows(1), "acpMoney", "acpPayMonth", "acpPayDay", "acmDate", "acpPayNo", "acpPayNoPrv"))
    End Sub

    ''' <summary>Two rounds put in directly: the chosen round's header and flags show, 未核銷 clears the header.</summary>
    Friend Shared Sub CheckRoundView(ByVal parAcmNo As Integer, ByVal parQuery As String, ByVal parKidNum As String)
        AddCase(parAcmNo, parKidNum)
        ' round, acpProdVisaKind, acpEtcPayment, acmAutoPrePayFlag: every pair of flags differs in one round
        Dim lstRounds = {(1, "1", "0", "0"), (2, "0", "1", "0")}
        For Each r In lstRounds
            ' Round n gets money 100n, group Gn, mark date 115/0n/01 and buy kind n-1, so every
            ' shown field tells the two rounds apart.
            Insert("actPay", "acmYear", Year, "acmNo", parAcmNo, "acmNo1", 0, "acpPayYear", Year, "acpPayNo", r.Item1, "acpPayNoPrv", r.Item1,
                   "acpMoney", 100 * r.Item1, "acpGroupNo", "G" & r.Item1, "acpMarkDate", "115/0" & r.Item1 & "/01", "acpMarkUserNo", "user" & r.Item1,
                   "acpMemo", "事由" & r.Item1, "acpSubMemo", "報支" & r.Item1, "acpPayName", "分項" & r.Item1, "actBuyKind", r.Item1 - 1,
                   "acpProdVisaKind", r.Item2, "acpEtcPayment", r.Item3, "acmAutoPrePayFlag", r.Item4)
        Next
        Dim objPage As WebForm = OpenCase(parAcmNo, parQuery)
        For Each r In lstRounds
            objPage.Choose("DDLAcpPayNoPrv", r.Item1)
            ' Choosing a round fills the header boxes from that round's stored row. Appending ""
            ' turns the round number into text so it compares with the box value.
            Assert.Equal({r.Item1 & "", "G" & r.Item1, "115/0" & r.Item1 & "/01", "user" & r.Item1, "事由" & r.Item1, "報支" & r.Item1, "分項" & r.Item1},
                         {"ctl_AcpPayNoPrv", "ctl_AcpGroupNo", "ctl_AcpMarkDate", "ctl_AcpMarkUserNo", "ctl_AcpMemo", "ctl_AcpSubMemo", "TBAcpPayName"}.Select(AddressOf objPage.Value))
            ' A box is ticked exactly where the stored flag is "1"; round 1 gives True, False,
            ' False.
            Assert.Equal({r.Item2 = "1", r.Item3 = "1", r.Item4 = "1"},
                         {"CBAllowanceFlag", "CBEPayment", "CBAutoTempPay"}.Select(Function(c) CBool(objPage.Value(c))))
            ' The buy-kind list exists only when the query turns it on, so it is checked only
            ' then. Round n shows n-1.
            If parQuery.Contains("buyKind=1") Then Assert.Equal(r.Item1 - 1 & "", objPage.Value("ddlactBuyKind"))
        Next
        objPage.Choose("DDLAcpPayNoPrv", "")
        ' The empty entry (未核銷) empties every header box again.
        Assert.Equal({"", "", "", ""}, {"ctl_AcpPayNoPrv", "ctl_AcpMarkDate", "ctl_AcpMemo", "TBAcpPayName"}.Select(AddressOf objPage.Value))
        ' acmActKind 1 hides the row of the pay name
        Assert.Empty(OpenCase(parAcmNo, parQuery & "&acmActKind=1").FindAll("TBAcpPayName"))
    End Sub

    <Fact>
    Public Sub ViewShowsTheChosenRoundsHeaderAndFlags()
        CheckRoundView(111, "&buyKind=1", "A01")
        ' Without buyKind=1 the page has no buy-kind list.
        Assert.Empty(OpenCase(111).FindAll("ddlactBuyKind"))
    End Sub

    <Fact>
    Public Sub AddFillsTheDefaultsFromSessionTodayAndCase()
        AddCase(112)
        AddVisa(112, 1, 1000)
        Dim objPage As WebForm = OpenCase(112)
        ' Before 新增 the memo box is disabled.
        Assert.False(objPage.Enabled("ctl_AcpMemo"))
        objPage.Click("BtnAdd")
        ' After 新增, year and case come from the query, and the mark date is today in ROC form. The
        ' mark user and the pay name and memos match what AddCase stored.
        Assert.Equal({"115", "112", "0", "115", RocToday(), "tester", "研究計畫", "購買文具", "辦公用品"},
                     {"ctl_AcmYear", "ctl_AcmNo", "ctl_AcmNo1", "ctl_AcpPayYear", "ctl_AcpMarkDate", "ctl_AcpMarkUserNo", "TBAcpPayName", "ctl_AcpMemo", "ctl_AcpSubMemo"}.Select(AddressOf objPage.Value))
        ' The mark user stays read-only while the memo, the phrase button and the mark date open
        ' for typing.
        Assert.Equal({True, True, True, False}, {"ctl_AcpMemo", "BtnPhrase", "ctl_AcpMarkDate", "ctl_AcpMarkUserNo"}.Select(AddressOf objPage.Enabled))
        ' The phrase button's script refers to the memo box, which is where a chosen phrase goes.
        Assert.Contains("ctl_AcpMemo", objPage.Find("BtnPhrase").GetAttribute("onclick"))
    End Sub

    ''' <summary>Saving needs both memos: the messages are numbered in order; nothing is saved until both are typed.</summary>
    Friend Shared Sub CheckMemos(ByVal parAcmNo As Integer, ByVal parQuery As String, ByVal parKidNum As String, ByVal parFilled As String)
        AddCase(parAcmNo, parKidNum)
        AddVisa(parAcmNo, 1, 1000)
        Dim objPage As WebForm = OpenCase(parAcmNo, parQuery)
        StartRound(objPage, "115/03/05")
        objPage.Type("ctl_AcpMemo", "")
        objPage.Type("ctl_AcpSubMemo", "")
        objPage.Click("BtnSave")
        ' With both memos empty the two messages come numbered 1 and 2, joined by CRLF.
        Assert.Equal("1.請輸入控帳事由。" & vbCrLf & "2.請輸入報支事由。", objPage.Alert)
        objPage.Type(parFilled, "填了")
        objPage.Click("BtnSave")
        ' With one memo typed, the remaining message is renumbered as 1.
        Assert.Equal(If(parFilled = "ctl_AcpMemo", "1.請輸入報支事由。", "1.請輸入控帳事由。"), objPage.Alert)
        ' While any check fails, neither the header table nor the lines table gets a row.
        Assert.Empty(PayRows("actPay", parAcmNo))
        Assert.Empty(PayRows("actPayVisa", parAcmNo))
        objPage.Type("ctl_AcpMemo", "事由")
        objPage.Type("ctl_AcpSubMemo", "報支")
        objPage.Click("BtnSave")
        Assert.Equal("", objPage.Alert)
        Assert.Equal("事由:報支", Cols(PayRows("actPay", parAcmNo).Single, "acpMemo", "acpSubMemo"))
    End Sub

    <Fact>
    Public Sub SaveNeedsBothMemos()
        ' Case 113 fills the control-account memo first, so the second save still asks for the
        ' other memo.
        CheckMemos(113, "", "A01", "ctl_AcpMemo")
    End Sub

    <Fact>
    Public Sub SaveWritesOneReturnRowPerEarlierPaymentAndEditKeepsThem()
        AddCase(114)
        For i As Integer = 1 To 3
            ' Three prepay lines of 1000, 2000 and 3000.
            AddVisa(114, i, 1000 * i, parPrePay:=True)
        Next
        Dim objPage As WebForm = OpenCase(114)
        ' round 1 (pay 1) pays prepay lines 1 and 3, round 2 (pay 2) line 2; the grid then holds the paid lines that take returns
        StartRound(objPage, "115/03/05", "1000", "0", "3000")
        objPage.Click("BtnSave")
        StartRound(objPage, "115/03/06", "0", "2000", "0")
        objPage.Click("BtnSave")
        ' round 3 returns 100 and 300 under pay 1's lines and 200 under pay 2's line
        StartRound(objPage, "115/03/07", "100", "200", "300")
        objPage.Click("BtnSave")
        Assert.Equal("", objPage.Alert)
        For intPass As Integer = 1 To 2
            Dim lstRows = Db.Rows("SELECT * FROM actPay1 WHERE acmNo=@acmNo ORDER BY acpPayNo", 114)
            ' Each earlier pay gets one actPay1 row under round 3. Pay 1 collects 100 + 300 = 400
            ' and pay 2 collects 200, with acpPayNo1 3 and pay day 7 taken from 115/03/07.
            Assert.Equal({"1:3:400:3:115:7", "2:3:200:3:115:7"}, lstRows.Select(Function(r) Cols(r, "acpPayNo", "acpPayNoPrv", "acpMoney", "acpPayNo1", "acpPayYear1", "acpPayDay")))
            ' Round 3's own header carries money 0, since its lines only return money.
            Assert.Equal("3:3:0", PayRows("actPay", 114).Where(Function(r) CInt(r("acpPayNoPrv")) = 3).Select(Function(r) Cols(r, "acpPayNo", "acpPayNoPrv", "acpMoney")).Single)
            ' The second pass checks the same rows after the edit, so saving again neither doubles
            ' nor drops them.
            If intPass = 2 Then Exit For
            ' edit saves the round again: its rows are deleted, then added
            objPage.Choose("DDLAcpPayNoPrv", "3")
            objPage.Click("BtnEdit")
            objPage.Click("BtnSave")
            Assert.Equal("", objPage.Alert)
        Next
    End Sub

    ''' <summary>The card flag acpProdVisaKind on add, one case each: the case's visa amounts (negative: a prepay line),
    ''' the amounts typed into the lines, the adjustment of the first grid row, CBEPayment and the expected flag.</summary>
    Friend Shared Sub CheckCardFlags(ByVal parFirstAcmNo As Integer, ByVal parQuery As String, ByVal parKidNum As String, ByVal parPlanCode As String)
        ' Neighbouring cases differ in one input. Lines totalling 10000 give flag 1 while 10001
        ' gives 0. A paid prepay line with 500 typed gives 0 and with 0 gives 1. Ticking
        ' CBEPayment gives 0 both with 5000 and with 0 typed.
        Dim lstCases = {
            ({6000.0, 4000}, {"6000", "4000"}, "0", False, "1"),
            ({6000.0, 4001}, {"6000", "4001"}, "0", False, "0"),
            ({5000.0}, {"0"}, "100", False, "0"),
            ({5000.0}, {"1"}, "0", False, "1"),
            ({5000.0}, {"5000"}, "0", True, "0"),
            ({5000.0, -5000}, {"5000", "500"}, "0", False, "0"),
            ({5000.0, -5000}, {"5000", "0"}, "0", False, "1"),
            ({5000.0}, {"0"}, "0", True, "0")}
        For i As Integer = 0 To lstCases.Length - 1
            ' Each case gets its own case number counting up from parFirstAcmNo, so 120 to 127
            ' here.
            Dim c = lstCases(i), intAcmNo As Integer = parFirstAcmNo + i
            AddCase(intAcmNo, parKidNum)
            For j As Integer = 0 To c.Item1.Length - 1
                ' A negative amount in the list stands for a prepay line of its absolute amount.
                AddVisa(intAcmNo, j + 1, Math.Abs(c.Item1(j)), c.Item1(j) < 0, parPlanCode)
            Next
            Dim objPage As WebForm = OpenCase(intAcmNo, parQuery)
            StartRound(objPage, "115/03/05", c.Item2)
            objPage.TypeInto(objPage.FindAll("TBdgAdjustMoney")(0), c.Item3)
            objPage.Type("CBEPayment", c.Item4.ToString)
            objPage.Click("BtnSave")
            Assert.Equal("", objPage.Alert)
            ' Prefixing the case index puts the failing case into the assertion message.
            Assert.Equal("case " & i & ":" & c.Item5, "case " & i & ":" & Cols(PayRows("actPay", intAcmNo).Single, "acpProdVisaKind"))
        Next
    End Sub

    <Fact>
    Public Sub CardFlagOnAdd()
        ' Cases 120 to 127 run on plan P01 with kid number A01.
        CheckCardFlags(120, "", "A01", "P01")
    End Sub

    <Fact>
    Public Sub CancelKeepsNothingEditSavesAgainDeleteRemoves()
        AddCase(115)
        AddVisa(115, 1, 1000)
        Dim objPage As WebForm = OpenCase(115)
        objPage.Click("BtnAdd")
        objPage.Type("ctl_AcpMemo", "取消的事由")
        objPage.Click("BtnCancel")
        ' Cancel writes nothing, then empties the memo and disables it again.
        Assert.Empty(PayRows("actPay", 115))
        Assert.Equal("", objPage.Value("ctl_AcpMemo"))
        Assert.False(objPage.Enabled("ctl_AcpMemo"))
        StartRound(objPage, "115/03/05", "1000")
        objPage.Click("BtnSave")
        ' edit: the header is saved again with what is typed; the flags are the boxes' values, not worked out again
        objPage.Click("BtnEdit")
        Assert.True(objPage.Enabled("ctl_AcpMemo"))
        objPage.Type("ctl_AcpMemo", "改過的事由")
        objPage.Type("CBEPayment", "True")
        objPage.Click("BtnSave")
        Assert.Equal("", objPage.Alert)
        ' acpEtcPayment is 1 because CBEPayment was ticked before this save, and acpProdVisaKind
        ' stays 1 as the box showed.
        Assert.Equal("1:1:1000:改過的事由:1:1", Cols(PayRows("actPay", 115).Single, "acpPayNo", "acpPayNoPrv", "acpMoney", "acpMemo", "acpProdVisaKind", "acpEtcPayment"))
        Assert.Equal("改過的事由", objPage.Value("ctl_AcpMemo"))
        objPage.Click("BtnDelete")
        Assert.Equal("", objPage.Alert)
        Assert.Empty(PayRows("actPay", 115))
        ' After the delete, the round list holds only the empty 未核銷 entry.
        Assert.Equal(":未核銷", String.Join(",", objPage.Find("DDLAcpPayNoPrv").QuerySelectorAll("option").Select(Function(o) o.GetAttribute("value") & ":" & o.TextContent.Trim)))
    End Sub
End Class
