''' <summary>Job 1: the round picker (UCAcpPayNoPrv).</summary>
Public Class RoundPickerTests
    ''' <summary>
    ''' Writes one round row with acmYear and acpPayYear both set to Year and acmNo1 fixed at 0;
    ''' when parPayNo1 is left out, If() turns Nothing into DBNull, so acpPayNo1 is stored as a
    ''' database null.
    ''' </summary>
    Private Shared Sub AddRoundRow(ByVal parTable As String, ByVal parAcmNo As Integer, ByVal parNoPrv As Integer, ByVal parPayNo As Integer, Optional ByVal parPayNo1 As Object = Nothing)
        Insert(parTable, "acmYear", Year, "acmNo", parAcmNo, "acmNo1", 0, "acpPayYear", Year, "acpPayNoPrv", parNoPrv, "acpPayNo", parPayNo,
               "acpPayNo1", If(parPayNo1, DBNull.Value))
    End Sub

    <Fact>
    Public Sub ListsTheRoundsAndAChosenRoundGivesItsHighestPayNumber()
        AddCase(100)
        AddRoundRow("actPay", 100, 1, 1)
        AddRoundRow("actPay", 100, 2, 2)
        ' Round 2 gets a row in actPay1 with acpPayNo 1 and acpPayNo1 3, while round 1 has only
        ' its actPay row.
        AddRoundRow("actPay1", 100, 2, 1, 3)
        Dim objPage As WebForm = OpenCase(100)
        ' Each option is compared as value:text, so the list must run newest round first and end
        ' with the empty-valued 未核銷 entry.
        Assert.Equal({"2:第 2 次", "1:第 1 次", ":未核銷"},
                     objPage.Find("DDLAcpPayNoPrv").QuerySelectorAll("option").Select(Function(o) o.GetAttribute("value") & ":" & o.TextContent.Trim))
        ' acpPayNo1 of the return row is the round's highest number
        objPage.Choose("DDLAcpPayNoPrv", "2")
        ' The result is 3, taken from the actPay1 row, not the actPay row's acpPayNo of 2.
        Assert.Equal("3", objPage.Value("ctl_AcpPayNo"))
        ' no return rows: acpPayNo
        objPage.Choose("DDLAcpPayNoPrv", "1")
        Assert.Equal("1", objPage.Value("ctl_AcpPayNo"))
        ' Picking the empty entry leaves the number blank.
        objPage.Choose("DDLAcpPayNoPrv", "")
        Assert.Equal("", objPage.Value("ctl_AcpPayNo"))
    End Sub

    <Fact>
    Public Sub SavedRoundIsSelectedAndTheListIsLockedWhileAddingOrEditing()
        AddCase(101)
        AddVisa(101, 1, 10000)
        Dim objPage As WebForm = OpenCase(101)
        Assert.True(objPage.Enabled("DDLAcpPayNoPrv"))
        StartRound(objPage, "115/03/05", "4000")
        ' The list stays disabled while a round is being started.
        Assert.False(objPage.Enabled("DDLAcpPayNoPrv"))
        objPage.Click("BtnSave")
        Assert.Equal("", objPage.Alert)
        Assert.True(objPage.Enabled("DDLAcpPayNoPrv"))
        ' After the save, the new round 1 is both the posted value and the option marked selected
        ' in the markup.
        Assert.Equal("1", objPage.Value("DDLAcpPayNoPrv"))
        Assert.Equal("第 1 次", objPage.Find("DDLAcpPayNoPrv").QuerySelector("option[selected]").TextContent.Trim)
        objPage.Click("BtnEdit")
        ' Edit locks the list again, and Cancel unlocks it.
        Assert.False(objPage.Enabled("DDLAcpPayNoPrv"))
        objPage.Click("BtnCancel")
        Assert.True(objPage.Enabled("DDLAcpPayNoPrv"))
    End Sub
End Class
