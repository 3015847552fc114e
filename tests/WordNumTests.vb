''' <summary>
''' Opens case 300 with kid numbers B02,A01 and expects its word number, date and money; with B02
''' alone, the word number is empty.
''' </summary>
Public Class WordNumTests
    <Fact>
    Public Sub ShowsTheCaseOfTheMenusKidNumbers()
        AddCase(300)
        Dim objPage As WebForm = OpenCase(300, "&AcmKidNum=B02,A01")
        Assert.Equal("府授字第300號", objPage.Value("ctl_AcmWordNum"))
        Assert.Equal("115/03/05", objPage.Value("ctl_AcmMarkDate"))
        Assert.Equal("15000", objPage.Value("ctl_AcmMoney"))

        objPage = OpenCase(300, "&AcmKidNum=B02")
        Assert.Equal("", objPage.Value("ctl_AcmWordNum"))
    End Sub
End Class
