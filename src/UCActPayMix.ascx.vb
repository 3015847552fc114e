' Shows, validates and saves one payment record of an account together with its linked sub-payment
' rows, inside a user control that the host page drives through public properties and methods. The
' host sets the key properties, PageAction, PageParamsBox and both payment-detail tables, then
' calls AddData or EditData to unlock the inputs and SaveData to write them; DeleteData and
' CancelData finish the other paths. Outside Add and Edit, PreRender reloads the record by its
' keys and locks the inputs. Saving gathers the control values into one row and builds the actPay
' and actPay1 insert tables from it; an edit is a delete followed by a fresh add, all inside one
' connection and transaction.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Data
Imports System.Data.SqlClient
Imports MyCoreTools.EnumFun
Imports MyCoreTools.Fun
Imports System.Web
Imports MyCoreTools
Imports MyEnumTools
Imports MyDBTools
Imports ToolsFun
Imports MyWebTools
Imports MySessionTools
Imports MyExtensionsTools
Imports MyLibrary
Imports MyAutoDataCollection.CollectByAttributes
Imports MyAutoUpdateDBData.EnumClass
Imports DB.Base.BIZ
Imports DB.ActMixPay.DAT.DAL
Imports DB.ActMain.DAT
Imports DB.BaseSql.DAT

Partial Public Class UCActPayMix
    Inherits System.Web.UI.UserControl

    ''' <summary>
    ''' Read by BtnAddStatus to decide whether the mark date and user inputs may be edited, so it
    ''' must be set before AddData or EditData is called.
    ''' </summary>
    Private objCtrlParamsBox As ParamsBox
    Property PageParamsBox() As ParamsBox
        Get
            Return objCtrlParamsBox
        End Get
        Set(ByVal value As ParamsBox)
            objCtrlParamsBox = value
        End Set
    End Property

    ''' <summary>
    ''' Decides the mode: PreRender reloads from the database only outside Add and Edit, SaveData
    ''' chooses insert or edit from it, and UpdateAddData runs the card rule only in Add.
    ''' </summary>
    Private enuCtrPageAction As MyCoreTools.EnumFun.PageAction
    Property PageAction() As MyCoreTools.EnumFun.PageAction
        Get
            Return enuCtrPageAction
        End Get
        Set(ByVal value As MyCoreTools.EnumFun.PageAction)
            enuCtrPageAction = value
        End Set
    End Property

    ''' <summary>
    ''' AcmYear, AcmNo and AcmNo1 are the keys for the PreRender lookup and for the default memo
    ''' lookup in AddData; the delete uses only AcmYear and AcmNo.
    ''' </summary>
    Private intCtrlAcmYear As Integer
    Property AcmYear() As Integer
        Get
            Return intCtrlAcmYear
        End Get
        Set(ByVal value As Integer)
            intCtrlAcmYear = value
        End Set
    End Property

    Private intCtrlAcmNo As Integer
    Property AcmNo() As Integer
        Get
            Return intCtrlAcmNo
        End Get
        Set(ByVal value As Integer)
            intCtrlAcmNo = value
        End Set
    End Property

    Private intCtrlAcmNo1 As Integer
    Property AcmNo1() As Integer
        Get
            Return intCtrlAcmNo1
        End Get
        Set(ByVal value As Integer)
            intCtrlAcmNo1 = value
        End Set
    End Property


    ''' <summary>
    ''' acpPayYear and acpPayNoPrv also key the PreRender lookup and the delete; an acpPayNoPrv of 0
    ''' is sent to the lookup as -1.
    ''' </summary>
    Private intCtrlAcpPayYear As Integer
    Property acpPayYear() As Integer
        Get
            Return intCtrlAcpPayYear
        End Get
        Set(ByVal value As Integer)
            intCtrlAcpPayYear = value
        End Set
    End Property

    Private intCtrlAcpPayNoPrv As Integer
    Property acpPayNoPrv() As Integer
        Get
            Return intCtrlAcpPayNoPrv
        End Get
        Set(ByVal value As Integer)
            intCtrlAcpPayNoPrv = value
        End Set
    End Property

    ''' <summary>
    ''' Number given to a new actPay row when actPayVisaDT has no rows, and written to acpPayNo1 of
    ''' every actPay1 row so those rows point back to it.
    ''' </summary>
    Private intCtrlAcpPayNoNew As Integer
    Property acpPayNoNew() As Integer
        Get
            Return intCtrlAcpPayNoNew
        End Get
        Set(ByVal value As Integer)
            intCtrlAcpPayNoNew = value
        End Set
    End Property

    ''' <summary>
    ''' Payment-detail rows for the main record; UpdateAddData reads its row count directly, so it
    ''' must be assigned before SaveData.
    ''' </summary>
    Private objDTPayVisa As DataTable
    WriteOnly Property actPayVisaDT() As DataTable
        Set(ByVal value As DataTable)
            objDTPayVisa = value
        End Set
    End Property

    ''' <summary>
    ''' Detail rows for the linked records; UpdateAddData groups them by their five key columns and
    ''' writes one actPay1 row per group.
    ''' </summary>
    Private objDTPayVisa1 As DataTable
    WriteOnly Property actPayVisa1DT() As DataTable
        Set(ByVal value As DataTable)
            objDTPayVisa1 = value
        End Set
    End Property

    Public Property acmActKind() As String

    ''' <summary>
    ''' Defaults to False, so the buy-kind row stays hidden unless the host turns it on.
    ''' </summary>
    Private _trActBuyKindVisible As Boolean = False
    Public Property TrActBuyKindVisible() As Boolean
        Get
            Return _trActBuyKindVisible
        End Get
        Set(ByVal Value As Boolean)
            _trActBuyKindVisible = Value
        End Set
    End Property

    ''' <summary>
    ''' Runs only on the first request: it locks the inputs and points each phrase button at its own
    ''' memo box through the box's client ID.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If IsPostBack = False Then
            BtnSaveStatus()
            BtnPhrase.Attributes.Add("onclick", "fnCallPhraseDialog('" & ctl_AcpMemo.ClientID & "')")
            BtnSubPhrase.Attributes.Add("onclick", "fnCallPhraseDialog('" & ctl_AcpSubMemo.ClientID & "')")

        End If

    End Sub

    ''' <summary>
    ''' Outside Add and Edit the control always shows the stored record, so any input left from a
    ''' cancelled edit is replaced on each render.
    ''' </summary>
    Private Sub Page_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRender
        If PageAction <> EnumFun.PageAction.Add And PageAction <> EnumFun.PageAction.Edit Then
            Dim objDT As DataTable, intNoPrev As Integer
            ' Turns a missing previous number into -1 for the lookup, e.g. acpPayNoPrv 0 gives -1
            ' and 7 gives 7.
            intNoPrev = IIf(Val(acpPayNoPrv) = 0, -1, Val(acpPayNoPrv))
            objDT = actPayMix.GetSelectDT(AcmYear, AcmNo, AcmNo1, acpPayYear, intNoPrev)
            If objDT.Rows.Count = 0 Then
                ' No stored row: clear the controls, and when a previous number was given, also
                ' untick the three checkboxes, which live on the host page and not in this
                ' control.
                ClearCtrlData(Me, objDT)
                If acpPayNoPrv > 0 Then
                    SetControlValue(Page, "CBAllowanceFlag", "False")
                    SetControlValue(Page, "CBEPayment", "False")
                    SetControlValue(Page, "CBAutoTempPay", "False")
                End If
                TxtClear()
            Else
                SetDataToCtrl(Me, objDT.Rows(0))

                ObjCtrlTool.SetCtrlVal(Me, "TBAcpPayName", objDT.Rows(0)("acpPayName"))

                DDLTools.SetDDLVal(ddlactBuyKind, objDT.Rows(0)("actBuyKind"))

                ' The flag columns are read as text and mapped to the page checkboxes by name:
                ' acpProdVisaKind to CBAllowanceFlag, acpEtcPayment to CBEPayment and
                ' acmAutoPrePayFlag to CBAutoTempPay.
                SetControlValue(Page, "CBAllowanceFlag", GetBoolean(objDT.Rows(0)("acpProdVisaKind") & "").ToString)
                SetControlValue(Page, "CBEPayment", GetBoolean(objDT.Rows(0)("acpEtcPayment") & "").ToString)
                SetControlValue(Page, "CBAutoTempPay", GetBoolean(objDT.Rows(0)("acmAutoPrePayFlag") & "").ToString)

            End If
            BtnSaveStatus()
        End If
        ' Runs in every mode, including Add and Edit, so the row visibility always follows
        ' acmActKind and TrActBuyKindVisible.
        SetControlsVisible()
    End Sub

    ''' <summary>
    ''' Unlocks the fields a user may change; the mark date and user fields follow the ParamsBox
    ''' settings instead of always opening.
    ''' </summary>
    Public Sub BtnAddStatus()

        ObjCtrlTool.SetCtrlEnabled(Me, "ctl_AcpGroupNo", True)
        ObjCtrlTool.SetCtrlEnabled(Me, "ctl_AcpMarkDate", objCtrlParamsBox.Get_EnableMarkDate.ToMyBoolean)
        ObjCtrlTool.SetCtrlEnabled(Me, "ctl_AcpMarkUserNo", objCtrlParamsBox.Get_EnableWorkUserName.ToMyBoolean)
        ObjCtrlTool.SetCtrlEnabled(Me, "ctl_AcpSubMemo", True)
        ObjCtrlTool.SetCtrlEnabled(Me, "ctl_AcpMemo", True)
        ObjCtrlTool.SetCtrlEnabled(Me, "BtnSubPhrase", True)
        ObjCtrlTool.SetCtrlEnabled(Me, "BtnPhrase", True)
        ObjCtrlTool.SetCtrlEnabled(Me, "TBAcpEtcPayWordNum", True)
        ObjCtrlTool.SetCtrlEnabled(Me, "TBAcpPayName", True)
        ObjCtrlTool.SetCtrlEnabled(Me, "ddlactBuyKind", True)

    End Sub

    ''' <summary>
    ''' Locks the same set of controls that BtnAddStatus unlocks; keep the two lists in step when
    ''' adding a field.
    ''' </summary>
    Public Sub BtnSaveStatus()

        ObjCtrlTool.SetCtrlEnabled(Me, "ctl_AcpGroupNo", False)
        ObjCtrlTool.SetCtrlEnabled(Me, "ctl_AcpMarkDate", False)
        ObjCtrlTool.SetCtrlEnabled(Me, "ctl_AcpMarkUserNo", False)
        ObjCtrlTool.SetCtrlEnabled(Me, "ctl_AcpSubMemo", False)
        ObjCtrlTool.SetCtrlEnabled(Me, "ctl_AcpMemo", False)
        ObjCtrlTool.SetCtrlEnabled(Me, "BtnSubPhrase", False)
        ObjCtrlTool.SetCtrlEnabled(Me, "BtnPhrase", False)
        ObjCtrlTool.SetCtrlEnabled(Me, "TBAcpEtcPayWordNum", False)
        ObjCtrlTool.SetCtrlEnabled(Me, "TBAcpPayName", False)
        ObjCtrlTool.SetCtrlEnabled(Me, "ddlactBuyKind", False)

    End Sub

    ''' <summary>
    ''' With parReSetFlag set, the key and mark fields get defaults for a new entry: the session
    ''' default year for both years (not AcmYear), today's date and the session user name; without
    ''' it they are blanked.
    ''' </summary>
    Public Sub TxtClear(Optional ByVal parReSetFlag As Boolean = False)
        If parReSetFlag = True Then
            ObjCtrlTool.SetCtrlVal(Me, "ctl_AcmYear", SessionManager.Default_Year)
            ObjCtrlTool.SetCtrlVal(Me, "ctl_AcmNo", AcmNo)
            ObjCtrlTool.SetCtrlVal(Me, "ctl_AcmNo1", AcmNo1)
            ObjCtrlTool.SetCtrlVal(Me, "ctl_AcpPayYear", SessionManager.Default_Year)
            ObjCtrlTool.SetCtrlVal(Me, "ctl_AcpMarkDate", DateTime.Today.Date.ToMyChineseDate)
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

        '修正可以執行新增的失敗問題
        ObjCtrlTool.SetCtrlVal(Me, "TBAcpEtcPayWordNum", "")

        ObjCtrlTool.SetCtrlVal(Me, "TBAcpPayName", "")

        ' The buy-kind list is reset to "0" rather than blank, so the list always has a selected
        ' value.
        ObjCtrlTool.SetCtrlVal(Me, "ddlactBuyKind", "0") '修正可以執行新增的失敗問題


    End Sub

    ''' <summary>
    ''' Clears with defaults and unlocks first, so the memo and pay-name defaults read from the
    ''' account are written last and are what the user sees.
    ''' </summary>
    Public Sub AddData()
        TxtClear(True)
        BtnAddStatus()

        Dim tmpDT As DataTable
        tmpDT = ActApplyData.GetAddDefAcmMemo(AcmYear, AcmNo, AcmNo1)
        If tmpDT.Rows.Count > 0 Then
            ObjCtrlTool.SetCtrlVal(Me, "TBAcpPayName", tmpDT.Rows(0)("acmPayName"))
            ObjCtrlTool.SetCtrlVal(Me, "ctl_AcpMemo", tmpDT.Rows(0)("acmMemo"))
            ObjCtrlTool.SetCtrlVal(Me, "ctl_AcpSubMemo", tmpDT.Rows(0)("acmSubMemo"))
        End If


    End Sub

    Public Sub EditData()
        BtnAddStatus()
    End Sub

    ''' <summary>
    ''' Deletes by the key properties and not by the values shown in the controls.
    ''' </summary>
    Public Sub DeleteData(Optional ByVal parTrans As SqlTransaction = Nothing)
        UpdateDeleteData(parTrans)
    End Sub

    ''' <summary>
    ''' Validation happens first; a failed check throws an exception whose message holds the
    ''' numbered messages, and a PageAction other than Add or Edit saves nothing.
    ''' </summary>
    Public Sub SaveData(Optional ByRef parTrans As SqlTransaction = Nothing)

        Dim strReturn As String = Me.CheckAllInputData()
        If strReturn = "OK" Then
            '新增或更新
            If PageAction = EnumFun.PageAction.Add Then
                Try
                    Me.UpdateAddData(parTrans)
                Catch ex As Exception
                    Throw ex
                End Try
            ElseIf PageAction = EnumFun.PageAction.Edit Then
                Try
                    UpdateEditData(parTrans)
                Catch ex As Exception
                    Throw ex
                End Try
            End If
        Else
            Throw New Exception(strReturn)
        End If
    End Sub

    Public Sub CancelData()
        BtnSaveStatus()
    End Sub

    ''' <summary>
    ''' The caller's table is reused when given and created from the database schema otherwise; it
    ''' is passed ByRef so the caller keeps the created table. Its rows are cleared first, so the
    ''' result holds only what CollectData reads from the controls.
    ''' </summary>
    Public Function GetUCDataSource(Optional ByRef parEmptyDT As DataTable = Nothing, _
                                    Optional ByVal parTrans As SqlTransaction = Nothing)
        '取得空的DT, 欄位的變數型態及欄位次序為DB的宣告
        If parEmptyDT Is Nothing Then parEmptyDT = GetEmptyDT(parTrans)
        parEmptyDT.Clear()

        CollectData(Me, parEmptyDT)
        Return parEmptyDT
    End Function

    ''' <summary>
    ''' An empty or missing table gets one blank row, so calling this with no data blanks every
    ''' bound control.
    ''' </summary>
    Public Sub SetUCDataSource(ByRef parDT As DataTable)

        If parDT Is Nothing Then parDT = GetEmptyDT()
        If parDT.Rows.Count = 0 Then parDT.Rows.Add(parDT.NewRow)

        SetDataToCtrl(Me, parDT.Rows(0))

    End Sub

    Private Function GetEmptyDT(Optional ByVal parTrans As SqlTransaction = Nothing) As DataTable
        '取得空的DT, 欄位的變數型態及欄位次序為DB的宣告
        Return actPayMix.GetEmptyDT(parTrans)
    End Function

    ''' <summary>
    ''' Returns "OK" or a numbered list joined by line breaks, e.g. with both memos empty:
    ''' "1.請輸入控帳事由。", a line break, then "2.請輸入報支事由。". A memo box that cannot be found is not
    ''' checked.
    ''' </summary>
    Private Function CheckAllInputData() As String
        Dim strReturn As String = ""

        Dim AppCount As Integer = 0
        Dim TbText As TextBox
        TbText = DirectCast(Me.FindControl("ctl_AcpMemo"), System.Web.UI.WebControls.TextBox)
        If Not TbText Is Nothing Then
            If TbText.Text = "" Then
                AppCount += 1
                If strReturn <> "" Then strReturn &= vbCrLf
                strReturn &= AppCount & ".請輸入控帳事由。"
            End If
        End If

        TbText = DirectCast(Me.FindControl("ctl_AcpSubMemo"), System.Web.UI.WebControls.TextBox)
        If Not TbText Is Nothing Then
            If TbText.Text = "" Then
                AppCount += 1
                If strReturn <> "" Then strReturn &= vbCrLf
                strReturn &= AppCount & ".請輸入報支事由。"
            End If
        End If

        If strReturn = "" Then strReturn = "OK"
        Return strReturn
    End Function

    ''' <summary>
    ''' Builds and inserts the actPay row and the actPay1 rows. When CheckConnection returns True
    ''' this method owns the transaction and commits, rolls back and closes it; otherwise the caller
    ''' does.
    ''' </summary>
    Private Sub UpdateAddData(Optional ByVal parTrans As SqlTransaction = Nothing)

        Dim blnTrans As Boolean, cn As SqlConnection = Nothing, myCmd As SqlCommand = Nothing
        blnTrans = DBSQLTool.CheckConnection(myCmd, parTrans, cn)
        Try
            '先取得資料後, 再更新資料
            Dim objDT As DataTable, objEmptyDT As DataTable = Nothing
            Dim objInsertRowsDT As DataTable, objInsertRowsDT1 As DataTable
            Dim dblacpMoney As Double
            objDT = GetUCDataSource(objEmptyDT, parTrans)
            '新增主檔
            objInsertRowsDT = objDT.Clone
            objInsertRowsDT1 = objDT.Clone
            dblacpMoney = 0
            Dim strModifyUser As String, strModifyDTime As String
            strModifyUser = SessionManager.Login_UserName
            strModifyDTime = Format(Now(), "yyyy/MM/dd HH:mm:ss")

            ' Each flag stays "" when its checkbox is not on the page; otherwise it is "1" or "0".
            Dim strProdVisaKind As String = "", strEtcPayment As String = "", strAcmAutoPrePayFlag As String = ""

            Dim cbControl As CheckBox
            cbControl = DirectCast(FindControlEx(Me.Page, "CBAllowanceFlag"), CheckBox)
            If Not cbControl Is Nothing Then
                strProdVisaKind = If(cbControl.Checked, "1", "0")
            End If

            cbControl = DirectCast(FindControlEx(Me.Page, "CBEPayment"), CheckBox)
            If Not cbControl Is Nothing Then
                strEtcPayment = If(cbControl.Checked, "1", "0")
            End If

            cbControl = DirectCast(FindControlEx(Me.Page, "CBAutoTempPay"), CheckBox)
            If Not cbControl Is Nothing Then
                strAcmAutoPrePayFlag = If(cbControl.Checked, "1", "0")
            End If

            ' The card flag is recomputed only in Add; when UpdateEditData calls this method,
            ' PageAction is Edit and the checkbox value is kept as it is.
            If Me.PageAction = MyCoreTools.EnumFun.PageAction.Add Then
                If strEtcPayment = "1" Then '檢查EPayment有勾選則不配發代金卡
                    strProdVisaKind = "0"
                Else
                    Dim decAcvMoney As Decimal = 0
                    Dim decMaxPayMoney As Decimal = 10000 '一專案最高可以配發多少代金卡
                    Dim blnPrePayFlag As Boolean = False

                    Dim UCActPayVisaMix1 As UCActPayVisaMix = FindControlEx(Me.Page, "UCActPayVisaMix1")
                    Dim gv As DataGrid = FindControlEx(UCActPayVisaMix1, "DataGrid2")
                    ' Walks every member row of the sibling control's grid and every plan line
                    ' inside it. Lines marked deleted are skipped, as are lines whose amount plus
                    ' the member's adjustment is 0. The adjustment only decides whether a line
                    ' counts; it is not added to the total.
                    If Not gv Is Nothing AndAlso gv.Items.Count > 0 Then
                        ' 檢查成員申請代金卡總合
                        For Each dgItem As DataGridItem In gv.Items
                            Dim dataList_1 As DataList = FindControlEx(dgItem, "DataList1")
                            If Not dataList_1 Is Nothing AndAlso dataList_1.Items.Count > 0 Then
                                For Each dli As DataListItem In dataList_1.Items
                                    Dim blndlDel As Boolean = GetBoolean(GetControlValue(dli, "CBdlDel").ToString)
                                    Dim strdlPlanName As String = GetSplitFragment(GetControlValue(dli, "DDLdlPlanName"), ":", 1)
                                    Dim decdlAcvMoney As Decimal = GetDecimal(GetControlValue(dli, "TBdlAcvMoney", EnumExt.ControlValueType.NumericValue))
                                    Dim blnAcPrePayFlag As Boolean = GetBoolean(GetControlValue(dgItem, "TBAcPrePayFlag").ToString)
                                    Dim decAdjusMoney As Decimal = GetDecimal(GetControlValue(dgItem, "TBdgAdjustMoney", EnumExt.ControlValueType.NumericValue))
                                    If blndlDel = False Then
                                        '判斷調整金額
                                        If (decdlAcvMoney + decAdjusMoney <> 0) Then
                                            If blnAcPrePayFlag Then
                                                blnPrePayFlag = True
                                                ' Exit For leaves only the inner plan-line loop, so
                                                ' the remaining grid rows are still visited even
                                                ' though the flag is already set.
                                                Exit For
                                            Else
                                                decAcvMoney += decdlAcvMoney
                                            End If
                                        End If
                                    End If
                                Next
                            End If
                        Next
                    End If
                    '配發代金卡總部以0元或超過一萬不能申請代金卡
                    If blnPrePayFlag OrElse decAcvMoney < 1 OrElse decAcvMoney > decMaxPayMoney Then

                        strProdVisaKind = "0"
                    Else
                        strProdVisaKind = "1"
                    End If

                End If
            End If


            ' With detail rows present, the keys come from the first detail row, acmNo is taken
            ' from its acmNoPrv column, and acpMoney is the sum of AcvMoney, where empty values
            ' count as 0.
            If objDTPayVisa.Rows.Count > 0 Then
                '新增此次支付資料
                Dim drRow As DataRow, i As Integer
                drRow = objDT.Rows(0)
                '計算acpMoney
                For i = 0 To objDTPayVisa.Rows.Count - 1
                    dblacpMoney += Val(objDTPayVisa.Rows(i)("AcvMoney") & "")
                Next

                drRow("acmYear") = objDTPayVisa.Rows(0)("acmYear")
                drRow("acmNo") = objDTPayVisa.Rows(0)("acmNoPrv")
                drRow("acpPayYear") = objDTPayVisa.Rows(0)("acpPayYear")
                drRow("acpPayNo") = objDTPayVisa.Rows(0)("acpPayNo")
                drRow("acpPayNoPrv") = objDTPayVisa.Rows(0)("acpPayNoPrv")
                drRow("acpMoney") = dblacpMoney
                drRow("acpModifyUser") = strModifyUser
                drRow("acpModifyDTime") = strModifyDTime
                drRow("acpProdVisaKind") = strProdVisaKind
                drRow("acpEtcPayment") = strEtcPayment
                drRow("acmAutoPrePayFlag") = strAcmAutoPrePayFlag
                Dim intPMonth As Integer = 0, intPDate As Integer = 0

                ' GetAcmWorkDate fills the month and day from the mark date through its ByRef
                ' arguments. acmDate adds 1911 to the session year, e.g. year 113, month 3, day 5
                ' gives "2024/3/5".
                BaseFun.GetAcmWorkDate(SessionManager.Default_Year, drRow("acpMarkDate"), intPMonth, intPDate)
                drRow("acpPayMonth") = intPMonth
                drRow("acpPayDay") = intPDate
                drRow("acmDate") = (CDbl(SessionManager.Default_Year) + 1911) & "/" & intPMonth & "/" & intPDate

                drRow("acpPayName") = TBAcpPayName.Text
                drRow("actBuyKind") = ddlactBuyKind.SelectedValue

                ' ImportRow copies the row, so the later changes to objDT.Rows(0) below do not
                ' reach the row already queued for actPay.
                objInsertRowsDT.ImportRow(drRow)

            Else '新增紅利帳號
                ' With no detail rows, a zero-amount row is inserted under acpPayNoNew, while
                ' acmYear and acmNo keep the values collected from the controls.
                Dim drRow As DataRow
                drRow = objDT.Rows(0)
                dblacpMoney = 0
                drRow("acpPayYear") = SessionManager.Default_Year
                drRow("acpPayNo") = intCtrlAcpPayNoNew
                drRow("acpPayNoPrv") = intCtrlAcpPayNoPrv
                drRow("acpModifyUser") = strModifyUser
                drRow("acpModifyDTime") = strModifyDTime


                Dim intPMonth As Integer = 0, intPDate As Integer = 0

                BaseFun.GetAcmWorkDate(SessionManager.Default_Year, drRow("acpMarkDate"), intPMonth, intPDate)
                drRow("acpPayMonth") = intPMonth
                drRow("acpPayDay") = intPDate
                drRow("acmDate") = (CDbl(SessionManager.Default_Year) + 1911) & "/" & intPMonth & "/" & intPDate

                drRow("acpMoney") = 0
                drRow("acpProdVisaKind") = strProdVisaKind
                drRow("acpEtcPayment") = strEtcPayment
                drRow("acmAutoPrePayFlag") = strAcmAutoPrePayFlag
                drRow("acpPayName") = TBAcpPayName.Text
                drRow("actBuyKind") = ddlactBuyKind.SelectedValue


                objInsertRowsDT.ImportRow(drRow)

            End If

            Dim objHelper1 As New DataSetHelper
            Dim lstKey1 As String() = {"acmYear", "acmNoPrv", "acpPayYear", "acpPayNo", "acpPayNoPrv"}
            ' One actPay1 row is written for each distinct key combination in the second detail
            ' table, e.g. five lines under two key sets give two rows.
            Dim dt1 As DataTable = objHelper1.SelectDistinct(objDTPayVisa1, lstKey1)


            For i As Integer = 0 To dt1.Rows.Count - 1

                dblacpMoney = 0
                ' The key values are put into the filter without quotes, so these key columns are
                ' expected to be numeric.
                objDTPayVisa1.DefaultView.RowFilter = " acmYear=" & dt1.Rows(i)("acmYear") & " And acmNoPrv=" & dt1.Rows(i)("acmNoPrv") & " And acpPayYear=" & dt1.Rows(i)("acpPayYear") & " And acpPayNo=" & dt1.Rows(i)("acpPayNo") & " And acpPayNoPrv=" & dt1.Rows(i)("acpPayNoPrv")
                For ii As Integer = 0 To objDTPayVisa1.DefaultView.Count - 1
                    dblacpMoney += Val(objDTPayVisa1.DefaultView.Item(ii)("acvMoney") & "")
                Next


                ' The same collected row is reused for every group; fields not overwritten here,
                ' such as the memos and mark date, come from whichever branch above last set them.
                Dim drRow1 As DataRow = objDT.Rows(0)
                drRow1("acmYear") = dt1.Rows(i)("acmYear")
                drRow1("acmNo") = dt1.Rows(i)("acmNoPrv")
                drRow1("acpPayYear") = dt1.Rows(i)("acpPayYear")
                drRow1("acpPayNo") = dt1.Rows(i)("acpPayNo")
                drRow1("acpPayNoPrv") = dt1.Rows(i)("acpPayNoPrv")
                ' Links each sub-payment row back to the new payment number, and acpPayYear1 takes
                ' the group's acmYear.
                drRow1("acpPayNo1") = acpPayNoNew
                drRow1("acpMoney") = dblacpMoney
                drRow1("acpModifyUser") = strModifyUser
                drRow1("acpModifyDTime") = strModifyDTime
                drRow1("acpProdVisaKind") = strProdVisaKind
                drRow1("acpEtcPayment") = strEtcPayment
                drRow1("acmAutoPrePayFlag") = strAcmAutoPrePayFlag
                Dim intPMonth As Integer = 0, intPDate As Integer = 0

                BaseFun.GetAcmWorkDate(SessionManager.Default_Year, drRow1("acpMarkDate"), intPMonth, intPDate)
                drRow1("acpPayMonth") = intPMonth
                drRow1("acpPayDay") = intPDate
                drRow1("acmDate") = (CDbl(SessionManager.Default_Year) + 1911) & "/" & intPMonth & "/" & intPDate

                drRow1("acpPayYear1") = dt1.Rows(i)("acmYear")
                objInsertRowsDT1.ImportRow(drRow1)

            Next

            objInsertRowsDT.TableName = "actPay"
            objInsertRowsDT1.TableName = "actPay1"
            ' Both inserts share one command, connection and transaction, so when this method owns
            ' the transaction, a failure in the second insert also rolls back the first.
            actPay.AutoUpdateDataToDBSrv(objInsertRowsDT, SqlDMLType.Add, myCmd, cn, parTrans)
            actPay1.AutoUpdateDataToDBSrv(objInsertRowsDT1, SqlDMLType.Add, myCmd, cn, parTrans)
            If blnTrans Then parTrans.Commit()
        Catch ex As Exception
            If blnTrans Then parTrans.Rollback()
            Throw ex
        Finally
            If blnTrans Then DBSQLTool.CloseCn(cn, myCmd, parTrans)
        End Try
    End Sub

    ''' <summary>
    ''' Removes the actPay and actPay1 rows under the current keys, sending the current time and
    ''' login user to both delete calls.
    ''' </summary>
    Private Sub UpdateDeleteData(Optional ByVal parTrans As SqlTransaction = Nothing)
        Dim blnTrans As Boolean, cn As SqlConnection = Nothing, myCmd As SqlCommand = Nothing
        blnTrans = DBSQLTool.CheckConnection(myCmd, parTrans, cn)
        Try
            Dim strModifyDTime As String
            strModifyDTime = Format(Now(), "yyyy/MM/dd HH:mm:ss")
            actPay.DeleteData(AcmYear, AcmNo, acpPayYear, acpPayNoPrv, strModifyDTime, SessionManager.Login_UserName, myCmd, cn, parTrans)
            actPay1.DeleteData(AcmYear, AcmNo, acpPayYear, acpPayNoPrv, strModifyDTime, SessionManager.Login_UserName, myCmd, cn, parTrans)
            If blnTrans Then parTrans.Commit()
        Catch ex As Exception
            If blnTrans Then parTrans.Rollback()
            Throw ex
        Finally
            If blnTrans Then DBSQLTool.CloseCn(cn, myCmd, parTrans)
        End Try


    End Sub

    ''' <summary>
    ''' An edit deletes the stored rows and then inserts them again from the controls. Both calls
    ''' receive parTrans after CheckConnection, so they run under this method's transaction and
    ''' leave the commit to it.
    ''' </summary>
    Private Sub UpdateEditData(Optional ByVal parTrans As SqlTransaction = Nothing)
        Dim blnTrans As Boolean, cn As SqlConnection = Nothing, myCmd As SqlCommand = Nothing
        blnTrans = DBSQLTool.CheckConnection(myCmd, parTrans, cn)
        Try
            Me.UpdateDeleteData(parTrans)
            Me.UpdateAddData(parTrans)

            If blnTrans Then parTrans.Commit()
        Catch ex As Exception
            If blnTrans Then parTrans.Rollback()
            Throw ex
        Finally
            If blnTrans Then DBSQLTool.CloseCn(cn, myCmd, parTrans)
        End Try
    End Sub

    ''' <summary>
    ''' An acmActKind of "1" hides the trTrl row and any other value shows it; the buy-kind row
    ''' follows TrActBuyKindVisible.
    ''' </summary>
    Private Sub SetControlsVisible()
        If acmActKind = "1" Then
            SetControlVisible(Me, "trTrl", False)
        Else
            SetControlVisible(Me, "trTrl", True)
        End If

        tractBuyKind.Visible = _trActBuyKindVisible
    End Sub

End Class
