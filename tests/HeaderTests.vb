Public Class HeaderTests
    <Fact>
    Public Sub SaveWritesTheRoundHeader()
        AddCase(10)
        AddVisa(10, 1, 10000)
        Dim objPage As WebForm = OpenCase(10)
        objPage.Click("BtnAdd")
        objPage.Type("ctl_AcpMarkDate", "115/03/05")
        objPage.Click("BtnSave")
        Assert.Equal("", objPage.Alert)
        Dim objRow = Db.Rows("SELECT * FROM actPay WHERE acmNo=@acmNo", 10).Single
        Assert.Equal(10000.0, CDbl(objRow("acpMoney")))
        Assert.Equal("2026/3/5", CStr(objRow("acmDate")))
    End Sub
End Class
