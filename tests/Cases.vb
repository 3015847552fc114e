''' <summary>The tests' cases, put straight into the database, and the example page opened on them.</summary>
Public Module Cases
    Public Const Year As Integer = 115

    Public Sub AddCase(ByVal parAcmNo As Integer, Optional ByVal parKidNum As String = "A01")
        Insert("codLocalAuditName", "calCode", 1, "calName", "發票")
        Insert("codLocalAuditName", "calCode", 2, "calName", "收據")
        Insert("actMain", "acmYear", Year, "acmNo", parAcmNo, "acmNo1", 0, "acmKidNum", parKidNum, "acmWordNum", "府授字第" & parAcmNo & "號",
               "acmMarkDate", "115/03/05", "acmMoney", 15000, "acmPayName", "研究計畫", "acmMemo", "購買文具", "acmSubMemo", "辦公用品",
               "acmMarkUserNo", "tester")
    End Sub

    Public Sub AddVisa(ByVal parAcmNo As Integer, ByVal parAcvNo As Integer, ByVal parMoney As Double,
                       Optional ByVal parPrePay As Boolean = False, Optional ByVal parPlanCode As String = "P01")
        Insert("actVisa", "acmYear", Year, "acmNo", parAcmNo, "acvNo", parAcvNo, "acmNo1", 0, "acvMoney", parMoney,
               "acvPrePayFlag", If(parPrePay, "1", "0"), "acvPrePayMemo", "預付款", "acvBgtYear", Year, "acvBgtMonth", 3,
               "acvAccKind", "1", "AccKindName", "經常門", "acvBgtSourceCode", "10", "orgName", "本府",
               "acvBgtDepCode", "D01", "acvBgtDepName", "秘書處", "acvBizCode", "B01", "BizName", "業務費", "acvOutlayYear", Year,
               "acvPlanCode", parPlanCode, "PlanName", "行政", "acvOutlayCode", "5101", "OulName", "物品", "inspect", 1)
    End Sub

    ''' <summary>The example page on the case: every user's lines (mod 2), the mark date open to edit.</summary>
    Public Function OpenCase(ByVal parAcmNo As Integer, Optional ByVal parQuery As String = "") As WebForm
        Return New WebForm("acmYear=115&acmNo=" & parAcmNo & "&acmNo1=0&mod=2&EnableMarkDate=1" & parQuery)
    End Function

    ''' <summary>Starts a new round on the page (新增) and types the mark date and the lines' amounts in page order;
    ''' the caller presses 存檔.</summary>
    Public Sub StartRound(ByVal parPage As WebForm, ByVal parMarkDate As String, ByVal ParamArray parAmounts() As String)
        parPage.Click("BtnAdd")
        parPage.Type("ctl_AcpMarkDate", parMarkDate)
        Dim lstLines = parPage.FindAll("TBdlAcvMoney")
        For i As Integer = 0 To parAmounts.Length - 1
            parPage.TypeInto(lstLines(i), parAmounts(i))
        Next
    End Sub
End Module
