''' <summary>The line grid UCActPayVisaMix (jobs 7-10): its rows and lines, Add and split, the save checks, edit, delete, cancel.</summary>
Public Class LineGridTests
    ''' <summary>Opens the case, adds a round with the first lines' amounts and saves it: the page then shows the round.</summary>
    Private Shared Function SaveRound(ByVal parAcmNo As Integer, ByVal ParamArray parLines() As String) As WebForm
        Dim objPage As WebForm = OpenCase(parAcmNo)
        StartRound(objPage, "115/03/05", parLines)
        objPage.Click("BtnSave")
        Assert.Equal("", objPage.Alert)
        Return objPage
    End Function

    ''' <summary>What the page shows in the boxes whose name holds the text, in page order, joined by "|".</summary>
    Private Shared Function Values(ByVal parPage As WebForm, ByVal parNamePart As String) As String
        Return String.Join("|", parPage.FindAll(parNamePart).Select(Function(e) WebForm.ValueOf(e)))
    End Function

    ''' <summary>The rows of the query, each as its values joined by ",", joined by "|".</summary>
    Private Shared Function Saved(ByVal parSQL As String, ByVal parAcmNo As Integer) As String
        Return String.Join("|", Db.Rows(parSQL, parAcmNo).Select(Function(r) String.Join(",", r.Values)))
    End Function

    ''' <summary>The ids of the elements (labels and images have no name) whose id holds the text.</summary>
    Private Shared Function Ids(ByVal parPage As WebForm, ByVal parIdPart As String) As String
        Return String.Join("|", parPage.Document.All.Where(Function(e) (e.Id & "").Contains(parIdPart)).Select(Function(e) e.Id))
    End Function

    <Fact>
    Public Sub GridShowsMoneyLeftAndTheChosenRoundsLines()
        AddCase(200)
        AddVisa(200, 1, 10000)
        AddVisa(200, 2, 5000, parPrePay:=True)
        Dim objPage As WebForm = OpenCase(200)
        Assert.Equal("10,000|5,000", Values(objPage, "TBdgAcvMoney"))
        Assert.Equal("UCActPayVisaMix1_DataGrid2_ctl02_IMdAcvPrePayFlag_1", Ids(objPage, "IMdAcvPrePayFlag"))

        objPage = SaveRound(200, "4000", "0")
        objPage.Choose("DDLAcpPayNoPrv", "")
        Assert.Equal("6,000|5,000", Values(objPage, "TBdgAcvMoney"))
        objPage.Choose("DDLAcpPayNoPrv", "1")
        Assert.Equal("4,000", Values(objPage, "ctl01$DataList1$ctl00$TBdlAcvMoney"))
        Assert.Equal("4,000", Values(objPage, "TBdlAcvMoney"))
    End Sub

    ''' <summary>Round 1 pays the prepay line; round 2, added straight after, shows that paid line as its own row
    ''' (pay number 1 in its key) and saves the return typed under it to actPayVisa1; deleting round 2 removes
    ''' the return and keeps round 1's line. Both lines keep the name of the outlay chosen from the list.</summary>
    <Fact>
    Public Sub PaidPrepayLineTakesReturnsInALaterRound()
        AddCase(201)
        AddVisa(201, 1, 5000, parPrePay:=True)
        Insert("codDepPlanOutlay", "codCodeVer", Year, "codDepCode", "D01", "codPlanCode", "P01", "oulOutlayCode", "5101", "oulOutlayName", "租金")
        Dim objPage As WebForm = SaveRound(201)
        objPage.Click("BtnAdd")
        Assert.Equal("115:201:1:0:0:0:0:115:1:1:201", objPage.Find("LBdgAcvNo_0").GetAttribute("title"))
        Assert.Equal("5,000", Values(objPage, "TBdgAcvMoney"))
        Assert.Equal("5,000", Values(objPage, "TBdlAcvMoney"))
        objPage.TypeInto(objPage.FindAll("TBdlAcvMoney")(0), "1000")
        objPage.Type("ctl_AcpMarkDate", "115/03/05")
        objPage.Click("BtnSave")
        Assert.Equal("", objPage.Alert)
        Assert.Equal("1,1,2,1,2,1000,租金", Saved("SELECT acpPayNo, acvSubNo, acpPayNo1, acvSubNo1, acpPayNoPrv, acvMoney, OulName FROM actPayVisa1 WHERE acmNo=@acmNo", 201))

        objPage.Click("BtnDelete")
        Assert.Equal("", Saved("SELECT * FROM actPayVisa1 WHERE acmNo=@acmNo", 201))
        Assert.Equal("1,5000,租金", Saved("SELECT acpPayNoPrv, acvMoney, OulName FROM actPayVisa WHERE acmNo=@acmNo", 201))
    End Sub

    ''' <summary>A saved line with a detail number, seen when the case opens on its round.</summary>
    <Fact>
    Public Sub DetailNumberShownOnlyWithTheMenuSetting()
        AddCase(202)
        AddVisa(202, 1, 10000)
        SaveRound(202)
        Db.Rows("UPDATE actPayVisa SET FK_DetailNo=77 WHERE acmNo=@acmNo", 202)
        Assert.Equal("77", OpenCase(202, "&showFundAccDetailNo=1").Find("LBdlPKDetailNo_0").TextContent)
        Assert.Equal("", Ids(OpenCase(202), "PKDetailNo"))
    End Sub

    ''' <summary>While editing, a line taken by an exchange is read-only; the lines after it stay open.</summary>
    <Fact>
    Public Sub OnlyTheExchangedLineIsReadOnlyWhileEditing()
        AddCase(203)
        AddVisa(203, 1, 10000)
        AddVisa(203, 2, 5000)
        SaveRound(203, "1000", "2000")
        Db.Rows("UPDATE actPayVisa SET acvExchNo='X1' WHERE acmNo=@acmNo AND acvNo=1", 203)
        Dim objPage As WebForm = OpenCase(203)
        objPage.Click("BtnEdit")
        Assert.Equal({False, True}, objPage.FindAll("TBdlAcvMoney").Select(Function(e) Not e.HasAttribute("disabled")))
    End Sub

    ''' <summary>Add gives every row with money left one line, only the first prefilled with its amount; a ticked
    ''' line is not saved.</summary>
    <Fact>
    Public Sub AddGivesEachRowALineAndATickedLineIsNotSaved()
        AddCase(210)
        AddVisa(210, 1, 10000)
        AddVisa(210, 2, 5000)
        Dim objPage As WebForm = OpenCase(210)
        StartRound(objPage, "115/03/05")
        Assert.Equal("10,000|0", Values(objPage, "TBdlAcvMoney"))
        objPage.TypeInto(objPage.FindAll("TBdlAcvMoney")(1), "5000")
        objPage.TypeInto(objPage.FindAll("CBdlDel")(1), "True")
        objPage.Click("BtnSave")
        Assert.Equal("", objPage.Alert)
        Assert.Equal("1,10000", Saved("SELECT acvNo, acvMoney FROM actPayVisa WHERE acmNo=@acmNo", 210))
    End Sub

    ''' <summary>While adding in mode 2, a line's outlay list holds the outlay codes of its row's department and plan.</summary>
    <Fact>
    Public Sub OutlayListHoldsTheCodesOfTheRowsPlan()
        AddCase(212)
        AddVisa(212, 1, 10000, parPlanCode:="P09")
        For Each c In {("P09", "5101"), ("P09", "5102"), ("P08", "5103")}
            Insert("codDepPlanOutlay", "codCodeVer", Year, "codDepCode", "D01", "codPlanCode", c.Item1, "oulOutlayCode", c.Item2, "oulOutlayName", "科目")
        Next
        Dim objPage As WebForm = OpenCase(212)
        objPage.Click("BtnAdd")
        Assert.Equal({"115:5101", "115:5102"}, objPage.Find("DDLdlOulName").QuerySelectorAll("option").Select(Function(o) o.GetAttribute("value")))
    End Sub

    ''' <summary>Split is enabled while the lines are below the row amount; it adds what the
    ''' typed lines leave, and the typed amount survives its postback.</summary>
    <Fact>
    Public Sub SplitAddsWhatTheTypedLinesLeave()
        AddCase(211)
        AddVisa(211, 1, 10000)
        Dim objPage As WebForm = SaveRound(211, "2000")
        objPage.Click("BtnEdit")
        Assert.True(objPage.Enabled("ctl01$BtnSplit"))
        objPage.TypeInto(objPage.FindAll("TBdlAcvMoney")(0), "7000")
        objPage.Click("ctl01$BtnSplit")
        Assert.Equal("7,000|3,000", Values(objPage, "TBdlAcvMoney"))
        Assert.False(objPage.Enabled("ctl01$BtnSplit"))
    End Sub

    ''' <summary>Both checks, numbered by grid row and joined by CRLF, save nothing; corrected, the round's lines
    ''' are written with the new pay number (an earlier round was paid as number 3) and the new round, the
    ''' adjustment and final kind on the row's last line only.</summary>
    <Fact>
    Public Sub SaveChecksTheRowsThenWritesTheLines()
        AddCase(220)
        AddVisa(220, 1, 10000)
        AddVisa(220, 2, 5000)
        Insert("actPay", "acmYear", Year, "acmNo", 220, "acmNo1", 0, "acpPayYear", Year, "acpPayNo", 3, "acpPayNoPrv", 1)
        Dim objPage As WebForm = OpenCase(220)
        StartRound(objPage, "115/03/05", "6000", "5000")
        objPage.TypeInto(objPage.FindAll("TBdgAdjustMoney")(0), "-1")
        objPage.TypeInto(objPage.FindAll("TBdgAdjustMoney")(1), "1")
        objPage.Click("BtnSave")
        Assert.Equal("第1筆調整數不得為負數。" & vbCrLf & "第2筆預算超出原動支剩餘金額。", objPage.Alert)
        Assert.Equal("", Saved("SELECT * FROM actPayVisa WHERE acmNo=@acmNo", 220))

        objPage.Click("ctl01$BtnSplit")
        Assert.Equal("6,000|4,000|5,000", Values(objPage, "TBdlAcvMoney"))
        objPage.TypeInto(objPage.FindAll("TBdlAcvMoney")(1), "3000")
        objPage.TypeInto(objPage.FindAll("TBdgAdjustMoney")(0), "1000")
        objPage.Type("ctl01$CBdgClose", "True")
        objPage.TypeInto(objPage.FindAll("TBdgAdjustMoney")(1), "0")
        objPage.Click("BtnSave")
        Assert.Equal("", objPage.Alert)
        Assert.Equal("1,4,2,6000,,|1,4,2,3000,1000,1|2,4,2,5000,0,0",
                     Saved("SELECT acvNo, acpPayNo, acpPayNoPrv, acvMoney, acvAdjustMoney, acvFinalKind FROM actPayVisa WHERE acmNo=@acmNo ORDER BY acvNo, acvSubNo", 220))
    End Sub

    ''' <summary>修改 shows the row amount this round may pay and replaces the round's lines on 存檔; 取消 goes back
    ''' to the saved lines; 刪除 removes them.</summary>
    <Fact>
    Public Sub EditReplacesTheLinesCancelRestoresDeleteRemoves()
        AddCase(230)
        AddVisa(230, 1, 10000)
        Dim objPage As WebForm = SaveRound(230, "6000")
        objPage.Click("BtnEdit")
        Assert.Equal("10,000", Values(objPage, "TBdgAcvMoney"))
        objPage.TypeInto(objPage.FindAll("TBdlAcvMoney")(0), "8000")
        objPage.Click("BtnSave")
        Assert.Equal("", objPage.Alert)
        Assert.Equal("1,1,8000", Saved("SELECT acpPayNo, acpPayNoPrv, acvMoney FROM actPayVisa WHERE acmNo=@acmNo", 230))

        objPage.Click("BtnEdit")
        objPage.TypeInto(objPage.FindAll("TBdlAcvMoney")(0), "1")
        objPage.Click("BtnCancel")
        Assert.Equal("8,000", Values(objPage, "TBdlAcvMoney"))
        objPage.Click("BtnDelete")
        Assert.Equal("", Saved("SELECT * FROM actPayVisa WHERE acmNo=@acmNo", 230))
    End Sub
End Class
