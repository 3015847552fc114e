Imports System.Configuration
Imports MyCoreTools
Imports MySessionTools
Imports UI.ActMixPay.UC

''' <summary>The host page: does the larger program's part around the five controls. The case and the
''' menu's parameters come from the query string; trl=1 asks for the travel header.</summary>
Public Class DefaultPage
    Inherits Page

    Protected WithEvents UCAcpPayNoPrv1 As UCAcpPayNoPrv
    Protected WithEvents UCActPayVisaMix1 As UCActPayVisaMix
    Protected WithEvents UCActWordNum1 As UCActWordNum
    Protected WithEvents PHHeader As PlaceHolder
    Protected WithEvents LBTotalAcvMoney, LBBgtDep As Label
    Protected WithEvents BtnAdd, BtnEdit, BtnSave, BtnDelete, BtnCancel As Button

    ' UCActPayMix, or UCActPayMixTrl for the travel header: both have the same members.
    Private objHeader As Object
    Private objParams As ParamsBox

    Private Property Action As EnumFun.PageAction
        Get
            Return If(ViewState("Action"), EnumFun.PageAction.QueryData)
        End Get
        Set(ByVal value As EnumFun.PageAction)
            ViewState("Action") = value
        End Set
    End Property

    Private Function QueryVal(ByVal parKey As String) As Integer
        Return Val(Request.QueryString(parKey) & "")
    End Function

    Private Sub Page_Init(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Init
        objParams = New ParamsBox(Request.QueryString)
        ' The larger program's sign-in fills these; here they come from web.config.
        For Each strKey As String In {"Default_Year", "Default_UserName", "Login_UserName"}
            If Session(strKey) Is Nothing Then Session(strKey) = ConfigurationManager.AppSettings(strKey)
        Next
        objHeader = LoadControl(If(Request.QueryString("trl") = "1", "~/UCActPayMixTrl.ascx", "~/UCActPayMix.ascx"))
        objHeader.ID = "UCActPayMix1"
        PHHeader.Controls.Add(objHeader)
    End Sub

    Private Sub Page_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        SetControls()
        ' The picker lists the rounds of the case it was given; the round it then selects goes to the others.
        If Not IsPostBack Then
            UCAcpPayNoPrv1.SetUCData()
            SetControls()
        End If
    End Sub

    ''' <summary>Hands the case, the round and the action to every control; they keep none of it between requests.</summary>
    Private Sub SetControls()
        Dim intPayNoNew As Integer = 0
        If Action = EnumFun.PageAction.Add Then intPayNoNew = NextNumbers()(1)
        If Action = EnumFun.PageAction.Edit Then intPayNoNew = UCAcpPayNoPrv1.acpPayNo
        For Each objCtrl As Object In {UCAcpPayNoPrv1, objHeader, UCActPayVisaMix1, UCActWordNum1}
            objCtrl.PageParamsBox = objParams
            objCtrl.PageAction = Action
            objCtrl.AcmYear = QueryVal("acmYear")
            objCtrl.AcmNo = QueryVal("acmNo")
            objCtrl.AcmNo1 = QueryVal("acmNo1")
        Next
        For Each objCtrl As Object In {objHeader, UCActPayVisaMix1}
            objCtrl.acpPayYear = SessionManager.Default_Year
            objCtrl.acpPayNoPrv = UCAcpPayNoPrv1.acpPayNoPrv
            objCtrl.acpPayNoNew = intPayNoNew
            objCtrl.acmActKind = Request.QueryString("acmActKind")
        Next
        If TypeOf objHeader Is UCActPayMixTrl Then
            CType(objHeader, UCActPayMixTrl).strCtrlAcmKidNum = objParams.Get_AcmKidNum
        Else
            CType(objHeader, UCActPayMix).TrActBuyKindVisible = Request.QueryString("buyKind") = "1"
        End If
        UCActPayVisaMix1.strShowFundAccDetailNo = Request.QueryString("showFundAccDetailNo") & ""
    End Sub

    ''' <summary>The case's next round and next pay number.</summary>
    Private Function NextNumbers() As Integer()
        Dim objDT As DataTable = DB.ActMixPay.DAT.DAL.actPayMix.GetSelectDT(QueryVal("acmYear"), QueryVal("acmNo"), QueryVal("acmNo1"), , ,
            "SELECT Max(IsNull(acpPayNoPrv,0)) AS NoPrv, Max(IsNull(acpPayNo,0)) AS PayNo")
        Return {Val(objDT.Rows(0)("NoPrv") & "") + 1, Val(objDT.Rows(0)("PayNo") & "") + 1}
    End Function

    Private Sub UCActPayVisaMix1_GetAcpPayNoPrv(ByRef parAcpPayNoPrv As Integer) Handles UCActPayVisaMix1.GetAcpPayNoPrv
        If Action = EnumFun.PageAction.Add Then parAcpPayNoPrv = NextNumbers()(0)
    End Sub

    Private Sub BtnAdd_Click(ByVal sender As Object, ByVal e As EventArgs) Handles BtnAdd.Click
        Action = EnumFun.PageAction.Add
        UCAcpPayNoPrv1.AddData()
        SetControls()
        objHeader.AddData()
        UCActPayVisaMix1.AddData()
        UCActWordNum1.AddData()
    End Sub

    Private Sub BtnEdit_Click(ByVal sender As Object, ByVal e As EventArgs) Handles BtnEdit.Click
        Action = EnumFun.PageAction.Edit
        SetControls()
        UCAcpPayNoPrv1.EditData()
        objHeader.EditData()
        UCActPayVisaMix1.EditData()
        UCActWordNum1.EditData()
    End Sub

    ''' <summary>The lines first, then the header with the lines' tables, in one transaction.</summary>
    Private Sub BtnSave_Click(ByVal sender As Object, ByVal e As EventArgs) Handles BtnSave.Click
        SetControls()
        If InTransaction(Sub(parCmd, parTrans)
                             UCActPayVisaMix1.SaveData(parTrans)
                             objHeader.actPayVisaDT = UCActPayVisaMix1.actPayVisaDT
                             objHeader.actPayVisa1DT = UCActPayVisaMix1.actPayVisa1DT
                             objHeader.acpPayNoPrv = UCActPayVisaMix1.acpPayNoPrv
                             objHeader.SaveData(parTrans)
                             UCAcpPayNoPrv1.SaveData(parCmd, parTrans)
                             UCActWordNum1.SaveData(parCmd, parTrans)
                         End Sub) Then ShowRound(UCActPayVisaMix1.acpPayNoPrv)
    End Sub

    Private Sub BtnDelete_Click(ByVal sender As Object, ByVal e As EventArgs) Handles BtnDelete.Click
        SetControls()
        If InTransaction(Sub(parCmd, parTrans)
                             UCActPayVisaMix1.DeleteData(parTrans)
                             objHeader.DeleteData(parTrans)
                             UCAcpPayNoPrv1.DeleteData(parCmd, parTrans)
                             UCActWordNum1.DeleteData(parCmd, parTrans)
                         End Sub) Then ShowRound(0)
    End Sub

    ''' <summary>Runs the work in one transaction and commits it; on an error rolls back and shows the message.</summary>
    Private Function InTransaction(ByVal parWork As Action(Of SqlCommand, SqlTransaction)) As Boolean
        Dim objCn As SqlConnection = Nothing, objCmd As SqlCommand = Nothing, objTrans As SqlTransaction = Nothing
        MyDBTools.DBSQLTool.CheckConnection(objCmd, objTrans, objCn)
        Try
            parWork(objCmd, objTrans)
            objTrans.Commit()
            Return True
        Catch ex As Exception
            objTrans.Rollback()
            MyWebTools.WebMsgBox.Show(ex.Message)
            Return False
        Finally
            MyDBTools.DBSQLTool.CloseCn(objCn, objCmd, objTrans)
        End Try
    End Function

    Private Sub BtnCancel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles BtnCancel.Click
        Action = EnumFun.PageAction.QueryData
        SetControls()
        UCAcpPayNoPrv1.CancelData()
        objHeader.CancelData()
        UCActPayVisaMix1.CancelData()
        UCActWordNum1.CancelData()
    End Sub

    ''' <summary>The lines' total and the first row's budget department, once the grid is bound.</summary>
    Private Sub Page_PreRenderComplete(ByVal sender As Object, ByVal e As EventArgs) Handles Me.PreRenderComplete
        LBTotalAcvMoney.Text = Format(UCActPayVisaMix1.GetTotalAcvMoney, "#,0")
        LBBgtDep.Text = UCActPayVisaMix1.GetBgtDep
    End Sub

    ''' <summary>Back to view mode with the round list reloaded and the round selected (0: the first).</summary>
    Private Sub ShowRound(ByVal parAcpPayNoPrv As Integer)
        Action = EnumFun.PageAction.QueryData
        UCAcpPayNoPrv1.SetUCData()
        If parAcpPayNoPrv > 0 Then UCAcpPayNoPrv1.acpPayNoPrv = parAcpPayNoPrv
        SetControls()
    End Sub
End Class
