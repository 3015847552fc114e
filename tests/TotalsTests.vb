''' <summary>
''' Opens case 310, with visa lines of 10000 and 5000, and presses Add, expecting a 10,000 total and
''' department D01; after 4,000 goes into the first line and Save, the total reads 4,000.
''' </summary>
Public Class TotalsTests
    <Fact>
    Public Sub ShowsTheLinesTotalAndTheBudgetDepartment()
        AddCase(310)
        AddVisa(310, 1, 10000)
        AddVisa(310, 2, 5000)
        Dim objPage As WebForm = OpenCase(310)
        objPage.Click("BtnAdd")
        Assert.Equal("10,000", objPage.Value("LBTotalAcvMoney"))
        Assert.Equal("D01", objPage.Value("LBBgtDep"))

        objPage.TypeInto(objPage.FindAll("TBdlAcvMoney")(0), "4,000")
        objPage.Click("BtnSave")
        Assert.Equal("", objPage.Alert)
        Assert.Equal("4,000", objPage.Value("LBTotalAcvMoney"))
    End Sub
End Class
