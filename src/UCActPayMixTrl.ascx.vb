' Shows, enables and saves one payment record (actPay) tied to a main account record, plus the
' return rows (actPay1) derived from it. The host page sets the key properties, PageAction,
' PageParamsBox and the two DataTables, then calls AddData, EditData, SaveData, DeleteData or
' CancelData. PreRender reloads the record from the database only when PageAction is neither Add
' nor Edit, so in-progress edits are never overwritten. SaveData validates two memo boxes, then
' Add inserts rows and Edit deletes and re-inserts them under one transaction. A kid number
' starting with "Trl" also updates the travel relation data on every write.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports DB.ActMixPay

Imports DB.BaseSql
Imports DB.BaseSql.DAT
Imports DB.ActMain

Imports DB.ActMixPay.DAT
Imports MyAutoDataCollection
Imports DB.Base.BIZ
Imports DB.ActMixPay.DAT.DAL
Imports DB.ActMain.DAT
Imports MyAutoUpdateDBData
Imports DB.BasicData.DAT
Imports MyLibrary
Imports MyDBTools
Imports MyWebTools

Imports MySessionTools
Imports MyCoreTools
Imports MyCoreTools.EnumFun
Imports MyExtensionsTools
Imports MyEnumTools

Imports DB.CDCTrl.DAT
Imports ToolsFun
Imports MyLibrary.WebControlExt

Partial Public Class UCActPayMixTrl
    Inherits System.Web.UI.UserControl

#Region "UserControl-對外使用"
#Region "變數宣告"
    '動作
    Private objCtrlParamsBox As ParamsBox
    '動作
    Private enuCtrPageAction As PageAction
    ''' <summary>
    ''' Keys of the main record. They are used by the PreRender query, the default-memo lookup in
    ''' AddData, TxtClear(True), the deletes, and every travel relation update.
    ''' </summary>
    Private intCtrlAcmYear As Integer
    Private intCtrlAcmNo As Integer
    Private intCtrlAcmNo1 As Integer
    ''' <summary>
    ''' Payment keys. In PreRender an acpPayNoPrv of 0 is sent to the query as -1. acpPayNoNew
    ''' becomes acpPayNo when there are no request rows, and it becomes acpPayNo1 on every actPay1
    ''' row.
    ''' </summary>
    Private intCtrlAcpPayYear As Integer
    Private intCtrlAcpPayNoPrv As Integer
    Private intCtrlAcpPayNoNew As Integer
    ''' <summary>
    ''' Request rows passed in by the host page. UpdateAddData reads its Rows.Count directly, so it
    ''' must be assigned before SaveData in Add or Edit mode.
    ''' </summary>
    Private objDTPayVisa As DataTable
    ''' <summary>
    ''' Return rows passed in by the host page. UpdateAddData groups them by five key columns and
    ''' overwrites their DefaultView.RowFilter while it sums each group.
    ''' </summary>
    Private objDTPayVisa1 As DataTable
    ''' <summary>
    ''' Page_Load recomputes this on every request. It is "display:none" unless strCtrlAcmKidNum
    ''' begins with Trl in any letter case.
    ''' </summary>
    Public strShowTrlFlag As String = "display:none"
    '關係明細
    Public strCtrlAcmKidNum As String
    ''' <summary>
    ''' The BtnTravel HTML button. It is looked up again with FindControl each time it is used, and
    ''' every step that uses it is skipped when the control is absent.
    ''' </summary>
    Private ctlHBtn As HtmlInputButton
#End Region
#Region "屬性宣告"
#Region "可供其它 Tools 使用"
    ''' <summary>
    ''' BtnAddStatus reads Get_EnableMarkDate and Get_EnableWorkUserName from this box, so it must
    ''' be set before AddData or EditData is called.
    ''' </summary>
    Public Property PageParamsBox() As ParamsBox
        Get
            Return objCtrlParamsBox
        End Get
        Set(ByVal value As ParamsBox)
            objCtrlParamsBox = value
        End Set
    End Property
    ''' <summary>
    ''' Decides three things: whether PreRender reloads from the database, which branch SaveData
    ''' takes, and whether UpdateAddData recomputes the light-case flag.
    ''' </summary>
    Public Property PageAction() As PageAction
        Get
            Return enuCtrPageAction
        End Get
        Set(ByVal value As PageAction)
            enuCtrPageAction = value
        End Set
    End Property
    Public Property AcmYear() As Integer
        Get
            Return intCtrlAcmYear
        End Get
        Set(ByVal value As Integer)
            intCtrlAcmYear = value
        End Set
    End Property
    Public Property AcmNo() As Integer
        Get
            Return intCtrlAcmNo
        End Get
        Set(ByVal value As Integer)
            intCtrlAcmNo = value
        End Set
    End Property
    Public Property AcmNo1() As Integer
        Get
            Return intCtrlAcmNo1
        End Get
        Set(ByVal value As Integer)
            intCtrlAcmNo1 = value
        End Set
    End Property
    Public Property acpPayYear() As Integer
        Get
            Return intCtrlAcpPayYear
        End Get
        Set(ByVal value As Integer)
            intCtrlAcpPayYear = value
        End Set
    End Property
    Public Property acpPayNoPrv() As Integer
        Get
            Return intCtrlAcpPayNoPrv
        End Get
        Set(ByVal value As Integer)
            intCtrlAcpPayNoPrv = value
        End Set
    End Property
    Public Property acpPayNoNew() As Integer
        Get
            Return intCtrlAcpPayNoNew
        End Get
        Set(ByVal value As Integer)
            intCtrlAcpPayNoNew = value
        End Set
    End Property

    ''' <summary>
    ''' 主畫面傳入預支暫付數
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public WriteOnly Property actPayVisaDT() As DataTable
        Set(ByVal value As DataTable)
            objDTPayVisa = value
        End Set
    End Property
    ''' <summary>
    ''' 主畫面傳入預支暫付數-返還清單
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public WriteOnly Property actPayVisa1DT() As DataTable
        Set(ByVal value As DataTable)
            objDTPayVisa1 = value
        End Set
    End Property

    Private _acmActKind As String
    ''' <summary>
    ''' SetControlsVisible hides row trTrl only when this equals "1". Any other value, including
    ''' Nothing, shows the row.
    ''' </summary>
    Public Property acmActKind() As String
        Get
            Return _acmActKind
        End Get
        Set(ByVal value As String)
            _acmActKind = value
        End Set
    End Property

#End Region
#End Region
#End Region

#Region "畫面事件"
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' On first load the fields start disabled. The travel button's onclick gets the MenuID
        ' query value, encoded with JavaScriptStringEncode so that quotes stay inside the
        ' single-quoted argument.
        If IsPostBack = False Then
            '不可編輯
            BtnSaveStatus()

            '出差新增
            Dim strMenuID As String = Request.QueryString("MenuID")
            ctlHBtn = CType(Me.FindControl("BtnTravel"), HtmlInputButton)
            If Not ctlHBtn Is Nothing Then
                ctlHBtn.Attributes.Add("onclick", "fnCallTravelDialog('" & System.Web.HttpUtility.JavaScriptStringEncode(strMenuID) & "')")
            End If
        End If

        '驗證核子號數
        If Left(LCase(strCtrlAcmKidNum), 3) = LCase("Trl") Then
            strShowTrlFlag = "display:black"
        Else
            strShowTrlFlag = "display:none"
        End If

    End Sub
    Private Sub Page_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRender
        ' PreRender runs after the event handlers. In Add or Edit mode the controls keep what the
        ' user typed, and only the visibility step at the end runs.
        If enuCtrPageAction = PageAction.Add OrElse enuCtrPageAction = PageAction.Edit Then
        Else
            With Me
                Dim pAcmYear As Integer = .AcmYear
                Dim pAcmNo As Integer = .AcmNo
                Dim pAcmNo1 As Integer = .AcmNo1
                Dim pAcpPayYear As Integer = .acpPayYear
                ' IIf evaluates both branches and returns Object, which is then converted to
                ' Integer. For example, 0 becomes -1 and 5 stays 5.
                Dim pAcpPayNoPrv As Integer = IIf(Val(.acpPayNoPrv) = 0, -1, Val(.acpPayNoPrv))
                '傳入參數
                Dim dt As DataTable = actPayMix.GetSelectDT(pAcmYear, pAcmNo, pAcmNo1, pAcpPayYear, pAcpPayNoPrv)
                If dt.Rows.Count = 0 Then
                    ' No stored record was found. The controls are cleared against the empty
                    ' schema, and TxtClear() with its default False then blanks the key fields
                    ' too.
                    CollectByAttributes.SingleData.ClearCtrlData(Me, dt)

                    '若為返還憑證，存在table中的checkbox值不同，故在這邊手動設定其值
                    '設定其物件為disable以防止user在Edit模式時更改，修改時仍要傳入正確值到left　table
                    If .acpPayNoPrv > 0 Then
                        Me.Page.SetControlValue("CBAllowanceFlag", "False")
                        Me.Page.SetControlValue("CBEPayment", "False")
                        Me.Page.SetControlValue("CBAutoTempPay", "False")
                    End If
                    TxtClear()
                Else
                    ' Binds the first row. The payment name is set explicitly, and the three
                    ' checkboxes come from acpProdVisaKind, acpEtcPayment and acmAutoPrePayFlag.
                    ' Appending "" turns DBNull into an empty string before GetBoolean.
                    CollectByAttributes.SingleData.SetDataToCtrl(Me, dt.Rows(0))

                    'set控制項值
                    ObjCtrlTool.SetCtrlVal(Me, "TBAcpPayName", dt.Rows(0)("acpPayName"))

                    '72菸酒  旅費
                    '支付運費  其它代支
                    '自動暫付　轉預
                    Me.Page.SetControlValue("CBAllowanceFlag", CStr(dt.Rows(0)("acpProdVisaKind") & "").GetBoolean.ToString)
                    Me.Page.SetControlValue("CBEPayment", CStr(dt.Rows(0)("acpEtcPayment") & "").GetBoolean.ToString)
                    Me.Page.SetControlValue("CBAutoTempPay", CStr(dt.Rows(0)("acmAutoPrePayFlag") & "").GetBoolean.ToString)


                End If
            End With

            '按鈕狀態
            BtnSaveStatus()
        End If


        ' 設定控制項可視狀態
        SetControlsVisible()
    End Sub
#End Region
#Region "userControl－動作"
    ''' <summary>
    ''' 動作列  新增狀態
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub BtnAddStatus()
        ' Enables the same nine controls that BtnSaveStatus disables. The mark date and handling
        ' user follow the params box flags, and the other seven are always enabled.
        ' objCtrlParamsBox must not be Nothing here.
        ObjCtrlTool.SetCtrlEnabled(Me, "ctl_AcpGroupNo", True) ''群號
        ObjCtrlTool.SetCtrlEnabled(Me, "ctl_AcpMarkDate", ExtenBoolean.ToMyBoolean(Me.objCtrlParamsBox.Get_EnableMarkDate)) ''朱批日期
        ObjCtrlTool.SetCtrlEnabled(Me, "ctl_AcpMarkUserNo", ExtenBoolean.ToMyBoolean(Me.objCtrlParamsBox.Get_EnableWorkUserName)) ''經辦人員
        ObjCtrlTool.SetCtrlEnabled(Me, "ctl_AcpSubMemo", True) ''輔助項目
        ObjCtrlTool.SetCtrlEnabled(Me, "ctl_AcpMemo", True) ''事由
        ObjCtrlTool.SetCtrlEnabled(Me, "BtnSubPhrase", True) ''統包輔助事由
        ObjCtrlTool.SetCtrlEnabled(Me, "BtnPhrase", True) ''統包事由
        ObjCtrlTool.SetCtrlEnabled(Me, "TBAcpEtcPayWordNum", True) ''其他代支字號
        ObjCtrlTool.SetCtrlEnabled(Me, "TBAcpPayName", True)  '衡平分項名稱
        ctlHBtn = CType(Me.FindControl("BtnTravel"), HtmlInputButton)
        If Not ctlHBtn Is Nothing Then
            ctlHBtn.Disabled = False
        End If
    End Sub

    ''' <summary>
    ''' 動作列　不可編輯
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub BtnSaveStatus()
        '不能編輯
        ObjCtrlTool.SetCtrlEnabled(Me, "ctl_AcpGroupNo", False) ''群號
        ' Disables the nine editable fields and the travel button. It is used on first load, after
        ' a read-only PreRender, and by CancelData.
        ObjCtrlTool.SetCtrlEnabled(Me, "ctl_AcpMarkDate", False) ''朱批日期
        ObjCtrlTool.SetCtrlEnabled(Me, "ctl_AcpMarkUserNo", False) ''經辦人員
        ObjCtrlTool.SetCtrlEnabled(Me, "ctl_AcpSubMemo", False) ''輔助項目
        ObjCtrlTool.SetCtrlEnabled(Me, "ctl_AcpMemo", False) ''事由
        ObjCtrlTool.SetCtrlEnabled(Me, "BtnSubPhrase", False) ''統包輔助事由
        ObjCtrlTool.SetCtrlEnabled(Me, "BtnPhrase", False) ''統包事由
        ObjCtrlTool.SetCtrlEnabled(Me, "TBAcpEtcPayWordNum", False) ''其他代支字號
        ObjCtrlTool.SetCtrlEnabled(Me, "TBAcpPayName", False)  '衡平分項名稱
        ctlHBtn = CType(Me.FindControl("BtnTravel"), HtmlInputButton)
        If Not ctlHBtn Is Nothing Then
            ctlHBtn.Disabled = True
        End If
    End Sub


    ''' <summary>
    '''  清除畫面資料
    ''' </summary>
    ''' <param name="parReSetFlag"></param>
    ''' <remarks></remarks>
    Public Sub TxtClear(Optional ByVal parReSetFlag As Boolean = False)
        ' With True, the year fields take the session default year, the account numbers come from
        ' the properties, the mark date is today via ToMyChineseDate, and the handling user is the
        ' session user name. With False all six are blanked. In both cases money, previous number,
        ' group number, memos, the other-payment word number and the payment name are blanked.
        If parReSetFlag Then
            ObjCtrlTool.SetCtrlVal(Me, "ctl_AcmYear", SessionManager.Default_Year)
            ObjCtrlTool.SetCtrlVal(Me, "ctl_AcmNo", AcmNo)
            ObjCtrlTool.SetCtrlVal(Me, "ctl_AcmNo1", AcmNo1)
            ObjCtrlTool.SetCtrlVal(Me, "ctl_AcpPayYear", SessionManager.Default_Year)
            ObjCtrlTool.SetCtrlVal(Me, "ctl_AcpMarkDate", Date.Today.Date.ToMyChineseDate)
            ObjCtrlTool.SetCtrlVal(Me, "ctl_AcpMarkUserNo", SessionManager.Default_UserName)
        Else
            ObjCtrlTool.SetCtrlVal(Me, "ctl_AcmYear", "")
            ObjCtrlTool.SetCtrlVal(Me, "ctl_AcmNo", "")
            ObjCtrlTool.SetCtrlVal(Me, "ctl_AcmNo1", "")
            ObjCtrlTool.SetCtrlVal(Me, "ctl_AcpPayYear", "")
            ObjCtrlTool.SetCtrlVal(Me, "ctl_AcpMarkDate", "")
            ObjCtrlTool.SetCtrlVal(Me, "ctl_AcpMarkUserNo", "")
        End If
        ObjCtrlTool.SetCtrlVal(Me, "ctl_AcpMoney", "")
        ObjCtrlTool.SetCtrlVal(Me, "ctl_AcpPayNoPrv", "")
        ObjCtrlTool.SetCtrlVal(Me, "ctl_AcpGroupNo", "")
        ObjCtrlTool.SetCtrlVal(Me, "ctl_AcpSubMemo", "")
        ObjCtrlTool.SetCtrlVal(Me, "ctl_AcpMemo", "")

        'ADD 衡平分項
        ObjCtrlTool.SetCtrlVal(Me, "TBAcpEtcPayWordNum", "")
        ObjCtrlTool.SetCtrlVal(Me, "TBAcpPayName", "")
    End Sub


    ''' <summary>
    ''' 設定 新增狀態
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub AddData()
        ' 清除畫面、設定欄位為可編輯
        TxtClear(True)

        '設定按鈕
        BtnAddStatus()

        ' Find Default AcmMemo
        Dim dt As DataTable = DB.ActMain.DAT.ActApplyData.GetAddDefAcmMemo(AcmYear, AcmNo, AcmNo1)

        ' Only the first row of the default lookup is used. With no row, the three fields stay
        ' blank from TxtClear(True).
        If dt.Rows.Count > 0 Then
            ObjCtrlTool.SetCtrlVal(Me, "TBAcpPayName", dt.Rows(0)("acmPayName"))
            ObjCtrlTool.SetCtrlVal(Me, "ctl_AcpMemo", dt.Rows(0)("acmMemo"))
            ObjCtrlTool.SetCtrlVal(Me, "ctl_AcpSubMemo", dt.Rows(0)("acmSubMemo"))
        End If

    End Sub

    ''' <summary>
    ''' 設定 編輯狀態
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub EditData()
        '設定按鈕
        BtnAddStatus()
    End Sub

    ''' <summary>
    ''' 刪除資料
    ''' </summary>
    ''' <param name="parTrans"></param>
    ''' <remarks></remarks>
    Public Sub DeleteData(Optional ByVal parTrans As SqlTransaction = Nothing)
        ' Performs no input check. It deletes by the key properties, not by what the controls
        ' show.
        UpdateDeleteData(parTrans)
    End Sub
    ''' <summary>
    ''' 儲存資料
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub SaveData(Optional ByRef parTrans As SqlTransaction = Nothing)
        ' 檢查是否符合輸入規則
        Dim strChkRes As String = CheckAllInputData()

        ' OK才進行存檔
        If strChkRes = "OK" Then
            '執行動作
            If enuCtrPageAction = PageAction.Add Then
                ' When PageAction is neither Add nor Edit, input that passes validation is
                ' accepted but nothing is written.
                Try
                    UpdateAddData(parTrans)
                Catch ex As Exception
                    Throw ex
                End Try
            ElseIf enuCtrPageAction = PageAction.Edit Then
                Try
                    UpdateEditData(parTrans)
                Catch ex As Exception
                    Throw ex
                End Try
            End If
        Else
            ' The message lists each failure on its own numbered line. For example, with both
            ' boxes empty it is "1.請輸入控帳事由。", a CRLF, then "2.請輸入報支事由。".
            Throw New Exception(strChkRes)
        End If
    End Sub
    ''' <summary>
    ''' 取消，不儲存資料
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub CancelData()
        '設定按鈕
        BtnSaveStatus()
    End Sub

    ''' <summary>
    ''' 查詢資料
    ''' </summary>
    ''' <param name="parEmptyDT">傳入空的table可得使用者自定的資料行</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetUCDataSource(Optional ByRef parEmptyDT As DataTable = Nothing) As Object
        ' The parameter is ByRef, so a caller passing Nothing receives the new empty table. Any
        ' rows already in a supplied table are cleared first. UpdateAddData reads Rows(0) of the
        ' result, so it relies on CollectData adding a row.
        If parEmptyDT Is Nothing Then
            parEmptyDT = GetEmptyDT()
        End If
        parEmptyDT.Clear()

        CollectByAttributes.SingleData.CollectData(Me, parEmptyDT)
        Return parEmptyDT

    End Function

    ''' <summary>
    ''' 設定資料
    ''' </summary>
    ''' <param name="parDT"></param>
    ''' <remarks></remarks>
    Public Sub SetUCDataSource(ByRef parDT As DataTable)
        ' Guarantees a row to bind. A Nothing argument is replaced through ByRef, and an empty
        ' table gets a blank row added to the caller's own table.
        If parDT Is Nothing Then
            parDT = GetEmptyDT()
        End If
        If parDT.Rows.Count = 0 Then
            parDT.Rows.Add(parDT.NewRow)
        End If
        CollectByAttributes.SingleData.SetDataToCtrl(Me, parDT.Rows(0))
    End Sub

#End Region

#Region "userControl －資料存取"
    '查詢資料
    Private Function GetEmptyDT() As DataTable
        Return actPayMix.GetEmptyDT(Nothing)
    End Function

    '檢查輸入資料
    Private Function CheckAllInputData() As String
        ' Each failed check adds a numbered line using intSN. A memo box that is not found is not
        ' checked. The result is exactly "OK" only when no line was added.
        Dim strRtn As String = ""

        Dim intSN As Integer = 0

        Dim objTemp As TextBox
        objTemp = CType(Me.FindControl("ctl_AcpMemo"), TextBox)
        If Not objTemp Is Nothing Then
            If objTemp.Text = "" Then
                intSN += 1
                If strRtn <> "" Then
                    strRtn = strRtn & vbCrLf
                End If
                strRtn += intSN & ".請輸入控帳事由。"
            End If
        End If

        objTemp = CType(Me.FindControl("ctl_AcpSubMemo"), TextBox)
        If Not objTemp Is Nothing Then
            If objTemp.Text = "" Then
                intSN += 1
                If strRtn <> "" Then
                    strRtn = strRtn & vbCrLf
                End If
                strRtn += intSN & ".請輸入報支事由。"
            End If
        End If

        If strRtn = "" Then
            strRtn = "OK"
        End If

        Return strRtn
    End Function

    '-------------------  單筆資料存取  -----------------------------
    '更新資料
    Private Sub UpdateAddData(Optional ByVal parTrans As SqlTransaction = Nothing)
        ' 連接資料庫--開始
        Dim objConnection As SqlConnection = Nothing
        Dim objCommand As SqlCommand = Nothing
        ' The method commits, rolls back and closes only when CheckConnection returned True.
        ' Otherwise those steps are left to whoever supplied the transaction.
        Dim blnOpenConnStatus As Boolean = DBSQLTool.CheckConnection(objCommand, parTrans, objConnection)

        Try
            '///////////////////
            '   Table 起始設定
            '///////////////////
            Dim dtSource As DataTable = Me.GetUCDataSource()
            ' Clone copies the schema without rows. dtTmp collects the single actPay row and
            ' dt1Tmp collects one actPay1 row per return group.
            Dim dtTmp As DataTable = dtSource.Clone
            Dim dt1Tmp As DataTable = dtSource.Clone

            Dim dblAmt As Double = 0

            '更新其它暫存參數
            Dim strNowMan As String = SessionManager.Login_UserName
            ' Computed once, so every inserted row carries the same modify time.
            Dim strNowTime As String = Format(Now, "yyyy/MM/dd HH:mm:ss")

            Dim strProdVisaKind As String = ""      '72菸酒  旅費 checkBox:allowanceFlag
            Dim strEtcPayment As String = ""        '其他代支 checkBox:EPayment
            Dim strAutoTempPay As String = ""       '轉自動暫付 checkBox:AutoTempPay
            Dim strTrlKidNum As String = ""
            Dim objTextBox As TextBox

            objTextBox = Me.FindControl("TBacpTrlAbsenceNo")
            If Not objTextBox Is Nothing Then
                strTrlKidNum = objTextBox.Text
            End If

            Dim objCB As CheckBox = Me.Page.FindControlEx("CBAllowanceFlag")
            ' Each checkbox is encoded as "1" when checked, "0" when unchecked, and "" when the
            ' page has no such control.
            strProdVisaKind = If(objCB IsNot Nothing, If(objCB.Checked, "1", "0"), "")
            objCB = Me.Page.FindControlEx("CBEPayment")
            strEtcPayment = If(objCB IsNot Nothing, If(objCB.Checked, "1", "0"), "")
            objCB = Me.Page.FindControlEx("CBAutoTempPay")
            strAutoTempPay = If(objCB IsNot Nothing, If(objCB.Checked, "1", "0"), "")


            '當為新增時，要先設定是否為紙本暫付(輕案件暫付)
            If Me.PageAction = PageAction.Add Then
                If strEtcPayment = "1" Then
                    strProdVisaKind = "0"
                Else
                    '輕案件暫付

                    Dim AcpM As Decimal = 0
                    Dim AllowanceMoney As Decimal = 10000
                    Dim blnPrePayFlag As Boolean = False

                    ' ctlUCActPayVisaMix is used without a Nothing check. So in this branch the
                    ' page must contain UCActPayVisaMix1, while DataGrid2 and each DataList1 may
                    ' be missing.
                    Dim ctlUCActPayVisaMix As UCActPayVisaMix = Me.Page.FindControlEx("UCActPayVisaMix1")
                    Dim dgGrid2 As DataGrid = ctlUCActPayVisaMix.FindControlEx("DataGrid2")

                    If Not dgGrid2 Is Nothing Then
                        If dgGrid2.Items.Count > 0 Then
                            For Each dgGItem As DataGridItem In dgGrid2.Items
                                Dim dlMix1 As DataList = dgGItem.FindControlEx("DataList1")
                                If Not dlMix1 Is Nothing Then
                                    If dlMix1.Items.Count > 0 Then
                                        For Each dlMItem As DataListItem In dlMix1.Items
                                            Dim dlDelFlag As Boolean = dlMItem.GetControlValue("CBdlDel").ToString.GetBoolean
                                            Dim dlPlanName As String = dlMItem.GetControlValue("DDLdlPlanName").GetSplitFragment(":", 1)
                                            Dim dlMoney As Decimal = dlMItem.GetControlValue("TBdlAcvMoney", EnumExt.ControlValueType.Number).GetDecimal
                                            Dim dlPreFlag As Boolean = dgGItem.GetControlValue("TBAcPrePayFlag").ToString.GetBoolean
                                            Dim dlAdjustMoney As Decimal = dgGItem.GetControlValue("TBdgAdjustMoney", EnumExt.ControlValueType.Number).GetDecimal

                                            If dlDelFlag = False Then
                                                ' Items whose plan name starts with an English
                                                ' letter are left out of the sum. The first
                                                ' character is read directly, so the plan name
                                                ' fragment must not be empty.
                                                If dlPlanName.ToUpper.Chars(0) >= "A"c AndAlso dlPlanName.ToUpper.Chars(0) <= "Z"c Then
                                                    '不統計下層為計劃代號為英文字，如:E
                                                Else
                                                    ' The item's money plus its grid row's adjustment
                                                    ' decides whether the item counts, but only the
                                                    ' item's money is added. For example, 2000 with an
                                                    ' adjustment of -2000 is skipped, while 2000 with
                                                    ' -500 adds 2000.
                                                    If dlMoney + dlAdjustMoney <> 0 Then

                                                        If dlPreFlag = True Then
                                                            blnPrePayFlag = True
                                                            ' Exit For leaves only the DataList loop, and the
                                                            ' outer grid loop keeps going. Since blnPrePayFlag
                                                            ' is already True, the result is "0" either way.
                                                            Exit For
                                                        Else
                                                            AcpM += dlMoney
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        Next
                                    End If
                                End If
                            Next
                        End If
                    End If

                    ' A prepay flag, a total below 1 or a total above AllowanceMoney each give
                    ' "0".
                    If blnPrePayFlag = True OrElse 1 > AcpM OrElse AcpM > AllowanceMoney Then
                        strProdVisaKind = "0"
                    Else
                        strProdVisaKind = "1"
                    End If
                End If
            End If



            '///////////////////
            '更新 ActPay
            '///////////////////
            Dim drSource As DataRow
            If objDTPayVisa.Rows.Count > 0 Then '有請求數
                ' dtSource always has a single row, and drSource and dr2 below are that same row.
                ' ImportRow copies its current values, so each import must happen before the next
                ' overwrite. Columns not set here, such as acpPayName, carry over into the actPay1
                ' rows.
                drSource = dtSource.Rows(0)    '取得第一筆資料
                '累計請求數
                For i As Integer = 0 To objDTPayVisa.Rows.Count - 1
                    ' Val reads the leading number of the text, so a DBNull amount (turned into ""
                    ' by the concatenation) counts as 0. For example, 1200 and 800 accumulate to
                    ' 2000.
                    dblAmt += Val(objDTPayVisa.Rows(i)("AcvMoney") & "")
                Next
                ' Keys come from the first request row only, with acmNo taken from acmNoPrv. Keys
                ' on later request rows are not checked against it.
                drSource("acmYear") = objDTPayVisa.Rows(0)("acmYear")
                drSource("acmNo") = objDTPayVisa.Rows(0)("acmNoPrv")       '此步原設為acmNo=acmNoPrv
                drSource("acpPayYear") = objDTPayVisa.Rows(0)("acpPayYear")
                drSource("acpPayNo") = objDTPayVisa.Rows(0)("acpPayNo")
                drSource("acpPayNoPrv") = objDTPayVisa.Rows(0)("acpPayNoPrv")
                '累計請求數
                drSource("acpMoney") = dblAmt
                drSource("acpModifyUser") = strNowMan
                drSource("acpModifyDTime") = strNowTime

                '輕案件暫付等新舊欄位
                drSource("acpProdVisaKind") = strProdVisaKind
                drSource("acpEtcPayment") = strEtcPayment
                drSource("acmAutoPrePayFlag") = strAutoTempPay

                Dim intPMonth As Integer = 0
                Dim intPDate As Integer = 0
                ' GetAcmWorkDate fills intPMonth and intPDate from acpMarkDate, so acpMarkDate must
                ' already be collected as text.
                BaseFun.GetAcmWorkDate(CType(SessionManager.Default_Year, Integer), CType(drSource("acpMarkDate"), String), intPMonth, intPDate)
                drSource("acpPayMonth") = intPMonth
                drSource("acpPayDay") = intPDate

                ' The session year plus 1911 becomes the stored year. Month and day are not
                ' zero-padded. Example: year 113, intPMonth 3, intPDate 5 gives "2024/3/5".
                drSource("acmDate") = CStr(CType(SessionManager.Default_Year, Double) + 1911) & "/" & intPMonth & "/" & intPDate

                drSource("acpPayName") = TBAcpPayName.Text     'ADD 衡平分項

                '匯入 dtTmp
                dtTmp.ImportRow(drSource)
            Else    '沒有請求數
                '    有可能為轉入承辦事項 所以直接新增一筆Table去塞值
                drSource = dtSource.Rows(0)    '取得第一筆資料
                ' Without request rows the record is keyed by the session year, acpPayNoNew and
                ' acpPayNoPrv with zero money. Its acmYear and acmNo stay as collected from the
                ' controls.
                dblAmt = 0
                drSource("acpPayYear") = SessionManager.Default_Year
                drSource("acpPayNo") = intCtrlAcpPayNoNew
                drSource("acpPayNoPrv") = intCtrlAcpPayNoPrv
                drSource("acpModifyUser") = strNowMan
                drSource("acpModifyDTime") = strNowTime
                Dim intPMonth As Integer = 0
                Dim intPDate As Integer = 0
                BaseFun.GetAcmWorkDate(CType(SessionManager.Default_Year, Integer), CType(drSource("acpMarkDate"), String), intPMonth, intPDate)
                drSource("acpPayMonth") = intPMonth
                drSource("acpPayDay") = intPDate
                drSource("acmDate") = CStr(CType(SessionManager.Default_Year, Double) + 1911) & "/" & intPMonth & "/" & intPDate
                drSource("acpMoney") = 0
                drSource("acpProdVisaKind") = strProdVisaKind
                drSource("acpEtcPayment") = strEtcPayment
                drSource("acmAutoPrePayFlag") = strAutoTempPay
                drSource("acpPayName") = TBAcpPayName.Text     'ADD 衡平分項
                '匯入 dtTmp
                dtTmp.ImportRow(drSource)
            End If

            '更新 ActPay1
            Dim dr2 As DataRow
            '-----當月分-----
            Dim objData As New DataSetHelper
            ' One actPay1 row is produced per distinct key group. For example, return rows of 300
            ' and 200 under one key and 100 under another give two rows, of 500 and 100. An empty
            ' return table gives none.
            Dim dtDistinct As DataTable = objData.SelectDistinct(objDTPayVisa1, "acmYear", "acmNoPrv", "acpPayYear", "acpPayNo", "acpPayNoPrv")
            For i As Integer = 0 To dtDistinct.Rows.Count - 1
                dblAmt = 0
                ' Key values are inserted into the filter unquoted, so they must be numeric for
                ' the expression to parse.
                Me.objDTPayVisa1.DefaultView.RowFilter = " acmYear=" & dtDistinct.Rows(i)("acmYear") & " And acmNoPrv=" & dtDistinct.Rows(i)("acmNoPrv") & " And acpPayYear=" & dtDistinct.Rows(i)("acpPayYear") & " And acpPayNo=" & dtDistinct.Rows(i)("acpPayNo") & " And acpPayNoPrv=" & dtDistinct.Rows(i)("acpPayNoPrv")
                For j As Integer = 0 To objDTPayVisa1.DefaultView.Count - 1
                    dblAmt += Val(objDTPayVisa1.DefaultView(j)("acvMoney") & "")
                Next
                dr2 = dtSource.Rows(0)    '取得第一筆資料
                dr2("acmYear") = dtDistinct.Rows(i)("acmYear")
                dr2("acmNo") = dtDistinct.Rows(i)("acmNoPrv")      '此步原設為acmNo=acmNoPrv
                dr2("acpPayYear") = dtDistinct.Rows(i)("acpPayYear")
                dr2("acpPayNo") = dtDistinct.Rows(i)("acpPayNo")
                dr2("acpPayNoPrv") = dtDistinct.Rows(i)("acpPayNoPrv")
                ' Every return row points back to the new payment number. acpPayYear1 is set
                ' further down to the group's acmYear.
                dr2("acpPayNo1") = acpPayNoNew
                '累計返還數
                dr2("acpMoney") = dblAmt
                dr2("acpModifyUser") = strNowMan
                dr2("acpModifyDTime") = strNowTime
                '20081231 輕案件暫付等新舊欄位
                dr2("acpProdVisaKind") = strProdVisaKind
                dr2("acpEtcPayment") = strEtcPayment
                dr2("acmAutoPrePayFlag") = strAutoTempPay
                Dim intPMonth As Integer = 0
                Dim intPDate As Integer = 0
                BaseFun.GetAcmWorkDate(CType(SessionManager.Default_Year, Integer), CType(dr2("acpMarkDate"), String), intPMonth, intPDate)
                dr2("acpPayMonth") = intPMonth
                dr2("acpPayDay") = intPDate
                dr2("acmDate") = CStr(CType(SessionManager.Default_Year, Double) + 1911) & "/" & intPMonth & "/" & intPDate
                dr2("acpPayYear1") = dtDistinct.Rows(i)("acmYear")
                '匯入 dt1Tmp
                dt1Tmp.ImportRow(dr2)
            Next

            '更新資料庫
            dtTmp.TableName = "actPay"          '處理資料表
            dt1Tmp.TableName = "actPay1"        '處理資料表
            ' actPay is inserted before actPay1, both on the same command, connection and
            ' transaction. When this method owns the transaction, a failure in either one rolls
            ' back both.
            DB.ActMixPay.DAT.DAL.ActPay.AutoUpdateDataToDBSrv(dtTmp, EnumClass.SqlDMLType.Insert, objCommand, objConnection, parTrans)
            DB.ActMixPay.DAT.DAL.ActPay1.AutoUpdateDataToDBSrv(dt1Tmp, EnumClass.SqlDMLType.Insert, objCommand, objConnection, parTrans)

            '更新明細表關連檔
            If Left(LCase(strCtrlAcmKidNum), 3) = LCase("Trl") Then
                ' Add and Edit pass True, while delete passes False. The fifth argument is always
                ' 0 here.
                relActTrlDataFun.UpdateRelActTrlData(intCtrlAcmYear, intCtrlAcmNo, intCtrlAcmNo1, intCtrlAcpPayYear, 0, intCtrlAcpPayNoPrv, strTrlKidNum, True, objConnection, parTrans)
            End If

            If blnOpenConnStatus Then parTrans.Commit()
        Catch ex As Exception
            If blnOpenConnStatus Then parTrans.Rollback()
            Throw ex
        Finally
            If blnOpenConnStatus Then
                DBSQLTool.CloseCn(objConnection, objCommand, parTrans)
            End If
        End Try
    End Sub

    '刪除
    Private Sub UpdateDeleteData(Optional ByVal parTrans As SqlTransaction = Nothing)
        ' 連接資料庫--開始
        Dim objConnection As SqlConnection = Nothing
        Dim objCommand As SqlCommand = Nothing
        ' Deletes actPay and then actPay1 by AcmYear, AcmNo, acpPayYear and acpPayNoPrv, stamping
        ' the time and the login user. AcmNo1 is not passed to these deletes, but it is passed to
        ' the travel relation update.
        Dim blnOpenConnStatus As Boolean = DBSQLTool.CheckConnection(objCommand, parTrans, objConnection)

        Dim strTrlKidNum As String = ""
        Dim objTextBox As TextBox
        ' The travel absence number is read from the form before the transaction work starts.
        objTextBox = Me.FindControl("TBacpTrlAbsenceNo")
        If Not objTextBox Is Nothing Then
            strTrlKidNum = objTextBox.Text
        End If

        Try
            Dim strNowTime As String = Format(Now, "yyyy/MM/dd HH:mm:ss")

            '刪除 autActPay
            DB.ActMixPay.DAT.DAL.ActPay.DeleteData(AcmYear, AcmNo, acpPayYear, acpPayNoPrv, strNowTime, SessionManager.Login_UserName, objCommand, objConnection, parTrans)

            '刪除 autActPay1
            DB.ActMixPay.DAT.DAL.ActPay1.DeleteData(AcmYear, AcmNo, acpPayYear, acpPayNoPrv, strNowTime, SessionManager.Login_UserName, objCommand, objConnection, parTrans)

            '更新明細表關連檔
            If Left(LCase(strCtrlAcmKidNum), 3) = LCase("Trl") Then
                relActTrlDataFun.UpdateRelActTrlData(intCtrlAcmYear, intCtrlAcmNo, intCtrlAcmNo1, intCtrlAcpPayYear, 0, intCtrlAcpPayNoPrv, strTrlKidNum, False, objConnection, parTrans)
            End If

            If blnOpenConnStatus Then parTrans.Commit()
        Catch ex As Exception
            If blnOpenConnStatus Then parTrans.Rollback()
            Throw ex
        Finally
            If blnOpenConnStatus Then
                DBSQLTool.CloseCn(objConnection, objCommand, parTrans)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Edit replaces the record by deleting and then re-adding with the same transaction argument.
    ''' With a Trl kid number the relation update therefore runs three times: False from the delete,
    ''' True from the add, and True again here.
    ''' </summary>
    Private Sub UpdateEditData(Optional ByVal parTrans As SqlTransaction = Nothing)
        ' 連接資料庫--開始
        Dim objConnection As SqlConnection = Nothing
        Dim objCommand As SqlCommand = Nothing

        Dim strTrlKidNum As String = ""
        Dim objTextBox As TextBox
        objTextBox = Me.FindControl("TBacpTrlAbsenceNo")
        If Not objTextBox Is Nothing Then
            strTrlKidNum = objTextBox.Text
        End If

        ' The commit, rollback and close steps below follow CheckConnection's result, as in the
        ' other two write methods.
        Dim blnOpenConnStatus As Boolean = DBSQLTool.CheckConnection(objCommand, parTrans, objConnection)

        Try
            '先刪除再新增
            UpdateDeleteData(parTrans)
            UpdateAddData(parTrans)

            '更新明細表關連檔
            If Left(LCase(strCtrlAcmKidNum), 3) = LCase("Trl") Then
                relActTrlDataFun.UpdateRelActTrlData(intCtrlAcmYear, intCtrlAcmNo, intCtrlAcmNo1, intCtrlAcpPayYear, 0, intCtrlAcpPayNoPrv, strTrlKidNum, True, objConnection, parTrans)
            End If

            If blnOpenConnStatus Then parTrans.Commit()
        Catch ex As Exception
            If blnOpenConnStatus Then parTrans.Rollback()
            Throw ex
        Finally
            If blnOpenConnStatus Then
                DBSQLTool.CloseCn(objConnection, objCommand, parTrans)
            End If
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' 設定控制項可視狀態
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub SetControlsVisible()
        ' 設定是否顯示 可使用資料分為兩部分
        If acmActKind = "1" Then
            ' Called at the end of every PreRender, so the travel row's visibility always tracks
            ' the current acmActKind.
            Me.SetControlVisible("trTrl", False)
        Else
            Me.SetControlVisible("trTrl", True)
        End If
    End Sub

End Class
