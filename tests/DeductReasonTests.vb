''' <summary>The deduction reason of UCActPayVisaMix (job 11): the menu setting, saved with the round into actPayAttPaidFrom.</summary>
Public Class DeductReasonTests
    <Fact>
    Public Sub PanelShownOnlyWithTheMenuSetting()
        AddCase(240)
        ' Without showDeductReason=1 in the query the page has no chkacpOption6 box at all; with
        ' it there is exactly one.
        Assert.Empty(OpenCase(240).FindAll("chkacpOption6"))
        Assert.Single(OpenCase(240, "&showDeductReason=1").FindAll("chkacpOption6"))
    End Sub

    <Fact>
    Public Sub SavedWithTheRoundShownAgainAndRemovedWhenUnticked()
        Const strSQL As String = "SELECT acpPayNo, acpPayNoPrv, acpOption, acpWho, acpWho2, acpWho3 FROM actPayAttPaidFrom WHERE acmNo=@acmNo"
        AddCase(241)
        AddVisa(241, 1, 10000)
        Dim objPage As WebForm = OpenCase(241, "&showDeductReason=1")
        StartRound(objPage, "115/03/05")
        objPage.Type("chkacpOption6", "True")
        objPage.Type("txtacpWho6", "甲")
        objPage.Type("txtacpWho26", "乙")
        objPage.Type("txtacpWho36", "丙")
        objPage.Click("BtnSave")
        Assert.Equal("", objPage.Alert)
        ' The single saved row holds pay number 1, round 1, option 6 and the three typed names,
        ' read in the SELECT's column order.
        Assert.Equal("1,1,6,甲,乙,丙", String.Join(",", Db.Rows(strSQL, 241).Single.Values))

        ' Choosing the empty entry clears the box, and choosing round 1 again loads the saved
        ' reason back from the row.
        objPage.Choose("DDLAcpPayNoPrv", "")
        Assert.Equal("False", objPage.Value("chkacpOption6"))
        objPage.Choose("DDLAcpPayNoPrv", "1")
        Assert.Equal("True,甲,乙,丙", String.Join(",", {"chkacpOption6", "txtacpWho6", "txtacpWho26", "txtacpWho36"}.Select(Function(s) objPage.Value(s))))

        objPage.Click("BtnEdit")
        objPage.Type("chkacpOption6", "False")
        ' Unticking the box and saving the round again deletes its reason row instead of keeping
        ' it.
        objPage.Click("BtnSave")
        Assert.Equal("", objPage.Alert)
        Assert.Empty(Db.Rows(strSQL, 241))
    End Sub
End Class
