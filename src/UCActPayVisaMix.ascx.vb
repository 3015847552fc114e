Imports System.Data.SqlClient
Imports System.Web.UI.WebControls
Imports MyDBTools.DBBaseTool
Imports MyLibrary
Partial Public Class UCActPayVisaMix
    Inherits System.Web.UI.UserControl

    ''' <summary>
    ''' Backing field of PageParamsBox. Its "mod" item sets the user-name argument of every
    ''' GetReadyForPayDT call. The values "2" and "5" pass an empty string, and any other value
    ''' passes the session's default user name. Page_Load reads it on every request, so it must be
    ''' set before Load.
    ''' </summary>
    Private objCtrlParamsBox As MyCoreTools.ParamsBox
    ''' <summary>
    ''' Backing field of PageAction. Add and Modify make Page_Load rebuild the tables from posted
    ''' controls and make PreRender skip the database reload. Every other value reverses both.
    ''' CancelData writes Undo here directly.
    ''' </summary>
    Private enuCtrPageAction As MyCoreTools.EnumFun.PageAction
    ''' <summary>
    ''' objGrid2DT holds one row per DataGrid2 item. objList1DT holds the payment lines shown in the
    ''' DataList1 of each item, tied to their grid row by the key fields acmYear through acvNo2.
    ''' Both are Nothing on each new request until Page_Load fills them.
    ''' </summary>
    Private objList1DT, objGrid2DT As DataTable
    ''' <summary>
    ''' Same value as the AcmYear property. It is the year part of the key in PreRender, AddData,
    ''' EditData, the deduction reason queries and the deletes.
    ''' </summary>
    Public intCtrlAcmYear As Integer
    Public intCtrlAcmNo As Integer
    Public intCtrlAcmNo1 As Integer
    Public intCtrlAcpPayYear As Integer
    Public intCtrlAcpPayNoPrv As Integer
    ''' <summary>
    ''' Same value as acpPayNoNew, starting at 0. AddListRow copies it into new lines, and
    ''' UpdateAddData and UpdateDeductReason write it as the payment number. The value it holds when
    ''' SaveData runs is the one stored.
    ''' </summary>
    Public intCtrlAcpPayNoNew As Integer = 0
    '明細款是否顯示
    Public strShowFundAccDetailNo As String = ""

    ''' <summary>
    ''' Filled only by UpdateAddData, from lines that have a sub number but no sub-line number,
    ''' after the payment numbers are replaced. It stays Nothing until a save passes through
    ''' UpdateAddData. It is exposed through actPayVisaDT.
    ''' </summary>
    Private objDTPayVisa As DataTable
    ''' <summary>
    ''' Filled only by UpdateAddData, from sub-lines whose acvSubNo1 is above 0. It is exposed
    ''' through actPayVisa1DT.
    ''' </summary>
    Private objDTPayVisa1 As DataTable
    Property acmActKind As String

    ''' <summary>
    ''' SaveData raises this first, passing acpPayNoPrv ByRef. A handler can therefore supply the
    ''' previous payment number before the checks, inserts and deduction reason write use it.
    ''' </summary>
    Public Event GetAcpPayNoPrv(ByRef parAcpPayNoPrv As Integer)


    ''' <summary>
    ''' Gives access to the params box, which the host sets before Load because Page_Load,
    ''' PreRender, AddData, EditData and GetGridEmptyDT all read its "mod" item.
    ''' </summary>
    Public Property PageParamsBox() As MyCoreTools.ParamsBox
        Get
            Return objCtrlParamsBox
        End Get
        Set(ByVal Value As MyCoreTools.ParamsBox)
            objCtrlParamsBox = Value
        End Set
    End Property

    ''' <summary>
    ''' Set by the host before Load. Page_Load, PreRender, GetCtrlEnable, showDeductReasonEnabled,
    ''' showDeductReasonBind and SaveData all branch on this value.
    ''' </summary>
    Public Property PageAction() As MyCoreTools.EnumFun.PageAction
        Get
            Return enuCtrPageAction
        End Get
        Set(ByVal Value As MyCoreTools.EnumFun.PageAction)
            enuCtrPageAction = Value
        End Set
    End Property

    ''' <summary>
    ''' Wraps intCtrlAcmYear, so setting either the public field or this property changes the same
    ''' value.
    ''' </summary>
    Property AcmYear As Integer
        Get
            Return intCtrlAcmYear
        End Get
        Set(value As Integer)
            intCtrlAcmYear = value
        End Set
    End Property

    ''' <summary>
    ''' Wraps intCtrlAcmNo. This number is part of the key in every table query and update of this
    ''' control.
    ''' </summary>
    Property AcmNo As Integer
        Get
            Return intCtrlAcmNo
        End Get
        Set(value As Integer)
            intCtrlAcmNo = value
        End Set
    End Property
    ''' <summary>
    ''' Wraps intCtrlAcmNo1. It goes into both data queries and into the deduction reason key.
    ''' </summary>
    Property AcmNo1 As Integer
        Get
            Return intCtrlAcmNo1
        End Get
        Set(value As Integer)
            intCtrlAcmNo1 = value
        End Set
    End Property

    '傳票併付保留年度
    Property acpPayYear As Integer
        Get
            Return intCtrlAcpPayYear
        End Get
        Set(value As Integer)
            intCtrlAcpPayYear = value
        End Set
    End Property
    '傳票併付分號 --原付款分號
    Property acpPayNoPrv As Integer
        Get
            Return intCtrlAcpPayNoPrv
        End Get
        Set(value As Integer)
            intCtrlAcpPayNoPrv = value
        End Set
    End Property
    '傳票併付分號 --新付款分號
    Property acpPayNoNew As Integer
        Get
            Return intCtrlAcpPayNoNew
        End Get
        Set(value As Integer)
            intCtrlAcpPayNoNew = value
        End Set
    End Property


    ''' <summary>
    ''' Returns the table that the last UpdateAddData of this request inserted into actPayVisa. It
    ''' is Nothing when no Add or Modify save ran on this instance.
    ''' </summary>
    ReadOnly Property actPayVisaDT As DataTable
        Get
            Return objDTPayVisa
        End Get
    End Property
    ''' <summary>
    ''' Returns the table that the last UpdateAddData of this request inserted into actPayVisa1,
    ''' with acvPrepayFlag already set to "0". It is Nothing before such a save.
    ''' </summary>
    ReadOnly Property actPayVisa1DT As DataTable
        Get
            Return objDTPayVisa1
        End Get
    End Property
    ReadOnly Property GetTotalAcvMoney As Double
        Get
            ' The list is rebuilt from the form first, so the total reflects what is on screen.
            ' Empty amounts count as 0.
            SaveList1Data()
            Dim dTotal As Double = 0
            ' Loops over Rows, not DefaultView, so a row filter left on the view does not narrow
            ' the sum. For example, lines holding "6000", "" and "4000" give 10,000.
            For Each dr As DataRow In objList1DT.Rows
                dTotal += Val(dr("acvMoney") & "")
            Next
            Return dTotal
        End Get
    End Property
    ''' <summary>
    ''' Runs before the host's button handlers. On a new instance both tables are always Nothing, so
    ''' the database loads below run on every request. In Add or Modify their rows are then replaced
    ''' by what was posted, and only the column layout of the loaded tables survives.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load

        ' The tables are instance fields, so they are empty again on every request and are
        ' reloaded here first.
        If objGrid2DT Is Nothing Then
            '依預算科目代號,計畫編號及計畫名稱,業務費/設備費編號及名稱,作業按鈕

            objGrid2DT = DB.ActMixPay.DAT.DAL.actPayVisaMix.GetReadyForPayDT(1,
                                                                        intCtrlAcmNo,
                                                                        intCtrlAcmNo1,
                                                                        intCtrlAcpPayYear,
                                                                        intCtrlAcpPayNoPrv,
                                                                        DB.ActMixPay.DAT.EnumFun.ReadyForPaySqlType.GetByAcpPayNoPrv,
                                                                        IIf(objCtrlParamsBox.Item("mod") = "2" Or objCtrlParamsBox.Item("mod") = "5", "", MySessionTools.SessionManager.Default_UserName))

        End If
        ' SaveList1Data calls objList1DT.Clear with no Nothing check, so this load must come
        ' before it. GetAllPayDataDT supplies the columns that SaveList1Data fills.
        If objList1DT Is Nothing Then
            objList1DT = DB.ActMixPay.DAT.DAL.actPayVisaMix.GetAllPayDataDT(1, intCtrlAcmNo, intCtrlAcpPayYear, intCtrlAcpPayNoPrv, intCtrlAcmNo1, DB.ActMixPay.DAT.EnumFun.ActMixPayType.All_List)

        End If

        '控制項被觸發不自動update會造成組資料及畫面重新組成時資料不足的情況
        Select Case PageAction
            ' In Add or Modify the tables are rebuilt from the posted controls, not from the
            ' database, so unsaved edits are kept.
            Case MyCoreTools.EnumFun.PageAction.Add, MyCoreTools.EnumFun.PageAction.Modify
                ' SaveGrid2Data reads each DataGrid2 item as restored from the post. SaveList1Data
                ' walks the same items and their DataLists directly, not objGrid2DT, so it does
                ' not depend on the result of the call before it.
                SaveGrid2Data()
                SaveList1Data()
            Case Else
                '---不變資料
        End Select

        ' The deduction panel is shown only when the menu mode value is "1".
        Dim strshowDeductReason As String = MyClassLibrary.GetMenuMnuMode.GetMenuModeKeyVal("showDeductReason")
        ' The panel's visibility is set again on every Load from the menu mode value, not kept
        ' from the previous request.
        If strshowDeductReason = "1" Then
            '===== 應扣除事由
            MyshowDeductReason.Visible = True
        Else
            MyshowDeductReason.Visible = False
        End If

    End Sub
#Region "係例保管款入庫作業"
    '=====應扣除事由=====
    Private Sub showDeductReasonEnabled()
        ' Add and Modify enable the checkbox and the three reason boxes. Every other action
        ' disables them, including Undo after CancelData. PreRender calls this just before
        ' showDeductReasonBind.
        Select Case PageAction
            Case MyCoreTools.EnumFun.PageAction.Add
                chkacpOption6.Enabled = True
                txtacpWho6.Enabled = True
                txtacpWho26.Enabled = True
                txtacpWho36.Enabled = True
            Case MyCoreTools.EnumFun.PageAction.Modify
                chkacpOption6.Enabled = True
                txtacpWho6.Enabled = True
                txtacpWho26.Enabled = True
                txtacpWho36.Enabled = True
            Case Else
                chkacpOption6.Enabled = False
                txtacpWho6.Enabled = False
                txtacpWho26.Enabled = False
                txtacpWho36.Enabled = False
        End Select
    End Sub
    ''' <summary>
    ''' Loads the stored option-6 row for the current key with acpPayNo1 at 0. When a row exists,
    ''' its first row fills the checkbox and the three boxes and overwrites posted input, even in
    ''' Add or Modify. DBNull values become empty text through the &amp; "" concatenation.
    ''' </summary>
    Private Sub showDeductReasonBind()
        Dim strSQLCmd1 As String
        ' The key values go in as named parameters typed by AddWithValue from the integer fields,
        ' not as text pasted into the SQL.
        strSQLCmd1 = "SELECT * FROM actPayAttPaidFrom WHERE acmYear=@acmYear AND acmNo=@acmNo AND acmNo1=@acmNo1 AND acpPayYear=@acpPayYear AND acpPayNo1=@acpPayNo1 AND acpPayNoPrv=@acpPayNoPrv AND acpOption=6"
        Dim objDBCmd1 As New SqlCommand
        objDBCmd1.CommandText = strSQLCmd1
        objDBCmd1.Parameters.AddWithValue("@acmYear", intCtrlAcmYear)
        objDBCmd1.Parameters.AddWithValue("@acmNo", intCtrlAcmNo)
        objDBCmd1.Parameters.AddWithValue("@acmNo1", intCtrlAcmNo1)
        objDBCmd1.Parameters.AddWithValue("@acpPayYear", intCtrlAcpPayYear)
        objDBCmd1.Parameters.AddWithValue("@acpPayNo1", 0)
        objDBCmd1.Parameters.AddWithValue("@acpPayNoPrv", intCtrlAcpPayNoPrv)
        ' GetDBTable runs the command and returns the rows as a DataTable. The code reads
        ' Rows.Count on it, so an empty result leads to the Else branch.
        Dim objDT As DataTable = MyDBTools.DBSQLTool.GetDBTable(objDBCmd1)
        If objDT.Rows.Count > 0 Then
            chkacpOption6.Checked = True
            txtacpWho6.Text = objDT.Rows(0)("acpWho") & ""
            txtacpWho26.Text = objDT.Rows(0)("acpWho2") & ""
            txtacpWho36.Text = objDT.Rows(0)("acpWho3") & ""
        Else
            ' With no stored row, Add and Modify keep what was posted, so input typed before a
            ' postback is not wiped.
            If PageAction = MyCoreTools.EnumFun.PageAction.Add Or PageAction = MyCoreTools.EnumFun.PageAction.Modify Then
                '-----不變資料
            Else
                ' Outside Add and Modify, a key with no stored row clears the panel. That way
                ' values from a record shown before do not stay on screen.
                chkacpOption6.Checked = False
                txtacpWho6.Text = ""
                txtacpWho26.Text = ""
                txtacpWho36.Text = ""
            End If
        End If
    End Sub

#End Region
    ''' <summary>
    ''' The order here matters. BindGrid2Data writes the grid values and tooltips that BindList1Data
    ''' reads back: the key tooltip, the department and plan tooltips, and the amount box. The grid
    ''' must therefore be bound first. The deduction panel's enable state is set before its values
    ''' are loaded.
    ''' </summary>
    Private Sub Page_PreRender(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.PreRender
        ' Only outside Add or Modify are the tables reloaded from the database before binding.
        ' While editing, the tables rebuilt from the form are shown.
        If PageAction = MyCoreTools.EnumFun.PageAction.Add Then

        ElseIf PageAction = MyCoreTools.EnumFun.PageAction.Modify Then

        Else
            ' This reload passes the real acmYear and the same "mod" based user filter, and
            ' replaces whatever Page_Load loaded for this request.
            objGrid2DT = DB.ActMixPay.DAT.DAL.actPayVisaMix.GetReadyForPayDT(intCtrlAcmYear,
                                                                        intCtrlAcmNo,
                                                                        intCtrlAcmNo1,
                                                                        intCtrlAcpPayYear,
                                                                        intCtrlAcpPayNoPrv,
                                                                        DB.ActMixPay.DAT.EnumFun.ReadyForPaySqlType.GetByAcpPayNoPrv,
                                                                        IIf(objCtrlParamsBox.Item("mod") = "2" Or objCtrlParamsBox.Item("mod") = "5", "", MySessionTools.SessionManager.Default_UserName))

            objList1DT = DB.ActMixPay.DAT.DAL.actPayVisaMix.GetAllPayDataDT(intCtrlAcmYear,
                                                                        intCtrlAcmNo,
                                                                        intCtrlAcpPayYear,
                                                                        intCtrlAcpPayNoPrv,
                                                                        intCtrlAcmNo1,
                                                                        DB.ActMixPay.DAT.EnumFun.ActMixPayType.All_List)


        End If
        ' Binding recreates DataGrid2's items and each item's DataList1. BindList1Data then fills
        ' those nested lists from objList1DT.
        BindGrid2Data()
        BindList1Data()
        SetControlsVisible()

        '===== 應扣除事由=====
        showDeductReasonEnabled()
        ' Runs last in PreRender. When the key has a stored row, its values win over anything set
        ' earlier in this request, including the clears done by AddData.
        showDeductReasonBind()
    End Sub

    '拆分字串
    Private Sub SplitString(ByRef parVal1 As Object, ByRef parVal2 As Object, ByVal parTextForSplit As String, ByVal parSplitSymbol As String)
        If Not String.IsNullOrEmpty(parTextForSplit) Then
            Dim arVal As String() = parTextForSplit.Split(CChar(parSplitSymbol))
            ' UBound of at least 1 means the split produced at least two parts.
            If Not UBound(arVal) < 1 Then
                parVal1 = arVal(0)
                parVal2 = arVal(1)
            Else
                parVal1 = "0"
                parVal2 = arVal(0)
            End If
        Else
            ' Callers pass String variables to these ByRef Object parameters. VB converts the
            ' result back into the caller's variable, so Nothing comes back as a Nothing String.
            parVal1 = Nothing
            parVal2 = Nothing
        End If
    End Sub

#Region "共用程式"
    ''' <summary>
    ''' True only for Add and Modify. It decides the enabled state of BtnSplit and of every line
    ''' control, except lines that have an acvExchNo.
    ''' </summary>
    Private Function GetCtrlEnable() As Boolean
        If PageAction = MyCoreTools.EnumFun.PageAction.Add OrElse PageAction = MyCoreTools.EnumFun.PageAction.Modify Then
            Return True
        Else
            Return False
        End If
    End Function
#End Region

#Region "資料庫存取程式"
    ''' <summary>
    ''' Reloads both tables for the current key, shows the grid, appends one prefilled line per grid
    ''' row with a positive amount, and clears the deduction panel. The key fields and the params
    ''' box must already be set, because the loads and the IIf on "mod" read them.
    ''' </summary>
    Public Sub AddData()
        objGrid2DT = DB.ActMixPay.DAT.DAL.actPayVisaMix.GetReadyForPayDT(intCtrlAcmYear,
                                                                        intCtrlAcmNo,
                                                                        intCtrlAcmNo1,
                                                                        intCtrlAcpPayYear,
                                                                        intCtrlAcpPayNoPrv,
                                                                        DB.ActMixPay.DAT.EnumFun.ReadyForPaySqlType.GetByAcpPayNoPrv,
                                                                        IIf(objCtrlParamsBox.Item("mod") = "2" Or objCtrlParamsBox.Item("mod") = "5", "", MySessionTools.SessionManager.Default_UserName))

        ' Loading the saved lines first lets AddListRow number the new lines above the highest
        ' acvSubNo already stored for this key.
        objList1DT = DB.ActMixPay.DAT.DAL.actPayVisaMix.GetAllPayDataDT(intCtrlAcmYear, intCtrlAcmNo, intCtrlAcpPayYear, intCtrlAcpPayNoPrv, intCtrlAcmNo1, DB.ActMixPay.DAT.EnumFun.ActMixPayType.All_List)

        Call TxtClear()
        Call BtnAddStatus()

        ' AddListRow reads the grid's rows, so the grid shows the new round's rows first, not the
        ' ones of the round viewed before.
        BindGrid2Data()
        '加一筆空白新增紀錄
        AddListRow(1, -1, True, False)

        ' The panel is cleared for a new entry. PreRender's showDeductReasonBind still refills it
        ' when a stored option-6 row exists for the key.
        chkacpOption6.Checked = False
        txtacpWho6.Text = ""
        txtacpWho26.Text = ""
        txtacpWho36.Text = ""
    End Sub
    ''' <summary>
    ''' Reloads both tables from the database. In Modify, PreRender does not reload and binds these
    ''' tables as they are. This call therefore has to come after Page_Load, which rebuilt them from
    ''' the post, and before PreRender.
    ''' </summary>
    Public Sub EditData()
        Call BtnAddStatus()
        objGrid2DT = DB.ActMixPay.DAT.DAL.actPayVisaMix.GetReadyForPayDT(intCtrlAcmYear,
                                                                        intCtrlAcmNo,
                                                                        intCtrlAcmNo1,
                                                                        intCtrlAcpPayYear,
                                                                        intCtrlAcpPayNoPrv,
                                                                        DB.ActMixPay.DAT.EnumFun.ReadyForPaySqlType.GetByAcpPayNoPrv,
                                                                        IIf(objCtrlParamsBox.Item("mod") = "2" Or objCtrlParamsBox.Item("mod") = "5", "", MySessionTools.SessionManager.Default_UserName))

        objList1DT = DB.ActMixPay.DAT.DAL.actPayVisaMix.GetAllPayDataDT(intCtrlAcmYear, intCtrlAcmNo, intCtrlAcpPayYear, intCtrlAcpPayNoPrv, intCtrlAcmNo1, DB.ActMixPay.DAT.EnumFun.ActMixPayType.All_List)

    End Sub
    ''' <summary>
    ''' Removes every actPayVisa and actPayVisa1 line of the current key through UpdateDeleteData.
    ''' With parTrans left as Nothing, that method commits on its own. The deduction reason row is
    ''' not touched here.
    ''' </summary>
    Public Sub DeleteData(Optional ByVal parTrans As SqlTransaction = Nothing)
        Call UpdateDeleteData(parTrans)
    End Sub
    ''' <summary>
    ''' The steps run in this order: the event, the input check, the line writes for Add (insert) or
    ''' Modify (delete then insert), and then the deduction reason. A failed check throws before
    ''' anything is written.
    ''' </summary>
    Public Sub SaveData(Optional ByVal parTrans As SqlTransaction = Nothing)
        ' Handlers of this event can set acpPayNoPrv. VB passes a property ByRef by copying the
        ' value back through the setter, so the checks and inserts below see the new number.
        RaiseEvent GetAcpPayNoPrv(acpPayNoPrv)
        ' CheckAllInputData reads the posted DataGrid2 controls, not objList1DT, so it checks the
        ' amounts exactly as they stand on screen.
        Dim strResult As String = CheckAllInputData(parTrans)
        If strResult = "OK" Then
            If PageAction = MyCoreTools.EnumFun.PageAction.Add Then
                UpdateAddData(parTrans)
                BtnSaveStatus()
            ElseIf PageAction = MyCoreTools.EnumFun.PageAction.Modify Then
                UpdateEditData(parTrans)
                BtnSaveStatus()
            End If
            ' Runs for any page action once the checks pass, not only for Add or Modify.
            UpdateDeductReason(parTrans)
        Else
            ' The message holds one entry per failing grid row, and nothing has been written to
            ' the database yet.
            Throw New Exception(strResult)
        End If
    End Sub

    '取消存檔作業
    Public Sub CancelData()
        Call BtnSaveStatus()
        ' Setting Undo makes the next PreRender reload the saved data.
        enuCtrPageAction = MyCoreTools.EnumFun.PageAction.Undo
    End Sub

#End Region

#Region "網頁功能表元件作業項目內頁程式"
    Public Sub BtnAddStatus()

    End Sub
    Public Sub BtnSaveStatus()

    End Sub
    '清空資料
    Public Sub TxtClear()

    End Sub
#End Region

#Region "介面顯示程式"

#Region "下傳票待付款資料表"

    Public Sub BindGrid2Data()

        DataGrid2.DataSource = objGrid2DT
        DataGrid2.DataBind()
        With DataGrid2
            For I As Int32 = 0 To .Items.Count - 1
                Dim strToolTip As String = ""
                Dim blnEnable As Boolean = False

                ' Row key with 11 fields in a fixed order: acmYear, acmNo, acvNo, acmNo1, acvNo1,
                ' acmNo2, acvNo2, acpPayYear, acpPayNo, acvSubNo, acmNoPrv. SaveGrid2Data,
                ' BindList1Data, SaveList1Data, AddListRow and CheckAllInputData all read it by
                ' position, so the order cannot change here alone. Val turns empty numeric fields
                ' into 0.
                strToolTip = objGrid2DT.Rows(I).Item("acmYear") & ":" & objGrid2DT.Rows(I).Item("acmNo") & ":" & objGrid2DT.Rows(I).Item("acvNo") & ":" & Val(objGrid2DT.Rows(I).Item("acmNo1") & "") & ":" & Val(objGrid2DT.Rows(I).Item("acvNo1") & "") & ":" & Val(objGrid2DT.Rows(I).Item("acmNo2") & "") & ":" & Val(objGrid2DT.Rows(I).Item("acvNo2") & "") & ":" & Val(objGrid2DT.Rows(I).Item("acpPayYear") & "") & ":" & Val(objGrid2DT.Rows(I).Item("acpPayNo") & "") & ":" & Val(objGrid2DT.Rows(I).Item("acvSubNo") & "") & ":" & Val(objGrid2DT.Rows(I).Item("acmNoPrv") & "")
                ' The key tooltip is how the grid key travels through a postback to SaveGrid2Data
                ' and the other readers.
                MyWebTools.ObjCtrlTool.SetCtrlToolTip(.Items(I), "LBdgAcvNo", strToolTip)
                '待付預支(已付差額):prepaid
                Dim objImg1 As Web.UI.WebControls.Image = MyWebTools.ObjCtrlTool.FindCtrl(.Items(I), "IMdAcvPrePayFlag")
                If Not objImg1 Is Nothing Then
                    ' Val of an empty or zero flag gives 0, which hides the prepaid icon. Any
                    ' other flag keeps it visible with acvPrePayMemo as its tooltip.
                    If Val(objGrid2DT.Rows(I).Item("acvPrePayFlag") & "") = "0" Then
                        objImg1.Visible = False
                    Else
                        objImg1.ToolTip = objGrid2DT.Rows(I).Item("acvPrePayMemo").ToString
                    End If
                End If
                ' The raw flag goes into a hidden-value box so that SaveGrid2Data can put it back
                ' into the rebuilt row.
                MyWebTools.ObjCtrlTool.SetCtrlVal(.Items(I), "TBAcPrePayFlag", objGrid2DT.Rows(I).Item("acvPrePayFlag"))
                Dim objCtrl1 As Object = MyWebTools.ObjCtrlTool.FindCtrl(.Items(I), "TBdgBgtYear")
                MyWebTools.ObjCtrlTool.SetCtrlVal(objCtrl1, objGrid2DT.Rows(I).Item("acvBgtYear"))
                MyWebTools.ObjCtrlTool.SetCtrlEnabled(objCtrl1, blnEnable)
                objCtrl1 = MyWebTools.ObjCtrlTool.FindCtrl(.Items(I), "TBdgBgtMonth")
                MyWebTools.ObjCtrlTool.SetCtrlVal(objCtrl1, objGrid2DT.Rows(I).Item("acvBgtMonth"))
                MyWebTools.ObjCtrlTool.SetCtrlEnabled(objCtrl1, blnEnable)
                '// 支出科目
                objCtrl1 = MyWebTools.ObjCtrlTool.FindCtrl(.Items(I), "TBdgAccKindName")
                ' Each box below follows one pattern: the value holds the display name and the
                ' tooltip holds the code. SaveGrid2Data reads both back, and BindList1Data and
                ' AddListRow take the tooltip as the code for new lines.
                MyWebTools.ObjCtrlTool.SetCtrlVal(objCtrl1, objGrid2DT.Rows(I).Item("AccKindName"))
                MyWebTools.ObjCtrlTool.SetCtrlToolTip(objCtrl1, objGrid2DT.Rows(I).Item("acvAccKind"))
                MyWebTools.ObjCtrlTool.SetCtrlEnabled(objCtrl1, blnEnable)
                '// 經費來源
                objCtrl1 = MyWebTools.ObjCtrlTool.FindCtrl(.Items(I), "TBdgBgtSourName")
                MyWebTools.ObjCtrlTool.SetCtrlVal(objCtrl1, objGrid2DT.Rows(I).Item("orgName"))
                ' The budget source code is kept in the tooltip so that lines with no source code
                ' of their own can take it from this box.
                MyWebTools.ObjCtrlTool.SetCtrlToolTip(objCtrl1, objGrid2DT.Rows(I).Item("acvBgtSourceCode"))
                MyWebTools.ObjCtrlTool.SetCtrlEnabled(objCtrl1, blnEnable)
                '// 業務費分配政策
                objCtrl1 = MyWebTools.ObjCtrlTool.FindCtrl(.Items(I), "TBdgBgtDepName")
                MyWebTools.ObjCtrlTool.SetCtrlVal(objCtrl1, objGrid2DT.Rows(I).Item("acvBgtDepName"))
                ' This department code tooltip is what BindList1Data passes to GetDepPlanOutlayDT,
                ' and what GetBgtDep returns for the first row.
                MyWebTools.ObjCtrlTool.SetCtrlToolTip(objCtrl1, objGrid2DT.Rows(I).Item("acvBgtDepCode"))
                MyWebTools.ObjCtrlTool.SetCtrlEnabled(objCtrl1, blnEnable)
                '// 業務費分類
                objCtrl1 = MyWebTools.ObjCtrlTool.FindCtrl(.Items(I), "TBdgBizName")
                MyWebTools.ObjCtrlTool.SetCtrlVal(objCtrl1, objGrid2DT.Rows(I).Item("BizName"))
                ' The tooltip holds acvBizCode alone. SaveGrid2Data and AddListRow split it on
                ' ":", so a code with no colon gives year "0" and the whole tooltip as the code.
                MyWebTools.ObjCtrlTool.SetCtrlToolTip(objCtrl1, objGrid2DT.Rows(I).Item("acvBizCode"))
                MyWebTools.ObjCtrlTool.SetCtrlEnabled(objCtrl1, blnEnable)
                '// 預算科目計畫編號及名稱
                objCtrl1 = MyWebTools.ObjCtrlTool.FindCtrl(.Items(I), "TBdgPlanName")
                ' The text is "code name" and the tooltip is "outlayYear:code". For example,
                ' outlay year 113, plan P01 and name X give the text "P01 X" and the tooltip
                ' "113:P01".
                MyWebTools.ObjCtrlTool.SetCtrlVal(objCtrl1, objGrid2DT.Rows(I).Item("acvPlanCode") & " " & objGrid2DT.Rows(I).Item("PlanName"))
                MyWebTools.ObjCtrlTool.SetCtrlToolTip(objCtrl1, objGrid2DT.Rows(I).Item("acvOutlayYear") & ":" & objGrid2DT.Rows(I).Item("acvPlanCode"))
                MyWebTools.ObjCtrlTool.SetCtrlEnabled(objCtrl1, blnEnable)
                '// 預算科目用途別科目名稱
                objCtrl1 = MyWebTools.ObjCtrlTool.FindCtrl(.Items(I), "TBdgOulName")
                MyWebTools.ObjCtrlTool.SetCtrlVal(objCtrl1, objGrid2DT.Rows(I).Item("acvOutlayCode") & " " & objGrid2DT.Rows(I).Item("OulName"))
                ' The outlay tooltip uses the same "outlayYear:code" form. SaveGrid2Data takes the
                ' outlay year from this one last.
                MyWebTools.ObjCtrlTool.SetCtrlToolTip(objCtrl1, objGrid2DT.Rows(I).Item("acvOutlayYear") & ":" & objGrid2DT.Rows(I).Item("acvOutlayCode"))
                MyWebTools.ObjCtrlTool.SetCtrlEnabled(objCtrl1, blnEnable)
                '// 支付金額
                objCtrl1 = MyWebTools.ObjCtrlTool.FindCtrl(.Items(I), "TBdgAcvMoney")
                If PageAction = MyCoreTools.EnumFun.PageAction.Add OrElse PageAction = MyCoreTools.EnumFun.PageAction.Modify Then
                    ' While editing, the box shows what is still available plus what this payment
                    ' already takes. For example, 8,000 left plus 2,000 this time shows "10,000".
                    ' CheckAllInputData compares the line totals against this figure.
                    MyWebTools.ObjCtrlTool.SetCtrlVal(objCtrl1, Format(Val(objGrid2DT.Rows(I).Item("VisaMoneyLeft") & "") + Val(objGrid2DT.Rows(I).Item("TotalPayThisTime") & ""), "#,0"))
                Else
                    ' Outside editing, only the remaining amount VisaMoneyLeft is shown, formatted
                    ' by ToMyNumberFormat.
                    MyWebTools.ObjCtrlTool.SetCtrlVal(objCtrl1, MyExtensionsTools.ExtenNum.ToMyNumberFormat(objGrid2DT.Rows(I).Item("VisaMoneyLeft").ToString))  'visa 可用剩餘金額
                End If
                MyWebTools.ObjCtrlTool.SetCtrlEnabled(objCtrl1, blnEnable)
                '還款次別
                objCtrl1 = MyWebTools.ObjCtrlTool.FindCtrl(.Items(I), "TBdgRePayNo")
                ' The repayment number box is hidden on rows whose prepaid flag is 0 or empty.
                If Not objCtrl1 Is Nothing AndAlso Val(objGrid2DT.Rows(I).Item("acvPrePayFlag") & "") = "0" Then MyWebTools.ObjCtrlTool.SetCtrlVisible(objCtrl1, False)

                '檢據
                objCtrl1 = MyWebTools.ObjCtrlTool.FindCtrl(.Items(I), "TBdgInspectName")
                ' The inspection box follows the same pattern: the code goes in the tooltip and
                ' the name in the value.
                MyWebTools.ObjCtrlTool.SetCtrlToolTip(objCtrl1, objGrid2DT.Rows(I).Item("Inspect").ToString)
                MyWebTools.ObjCtrlTool.SetCtrlVal(objCtrl1, objGrid2DT.Rows(I).Item("InspectName").ToString)
                MyWebTools.ObjCtrlTool.SetCtrlEnabled(objCtrl1, blnEnable)

                ' For rows that have at least one line, BindList1Data later overwrites this from
                ' the running line total.
                MyWebTools.ObjCtrlTool.SetCtrlEnabled(.Items(I), "BtnSplit", GetCtrlEnable)

            Next

            ' This is the first row of the grid's inner table, which is the header when one is
            ' shown.
            Dim objlbl1 As Label = DataGrid2.Controls(0).Controls(0).FindControl("LBPKDetailNoTitle")
            ' The header label is looked up once after the loop, through the first child of the
            ' grid's inner table.
            If Not objlbl1 Is Nothing Then
                If strShowFundAccDetailNo = "1" Then
                    objlbl1.Visible = True
                Else
                    objlbl1.Visible = False
                End If
            End If
        End With

    End Sub
    ''' <summary>
    ''' Rebuilds objGrid2DT from the posted grid. Every column is taken from a control's value or
    ''' tooltip, so a field that BindGrid2Data does not put on screen is not carried into the new
    ''' rows.
    ''' </summary>
    Public Sub SaveGrid2Data()
        If objGrid2DT Is Nothing Then
            ' Only the columns of this table are needed here. The rows are cleared right after.
            objGrid2DT = GetGridEmptyDT()
        End If
        ' The grid table is rebuilt from the posted controls, so edits survive the postback
        ' without a database read. Row order follows the grid items.
        objGrid2DT.Clear()
        With DataGrid2
            For I As Int32 = 0 To .Items.Count - 1
                Dim objNewRow As DataRow = objGrid2DT.NewRow
                Dim strAcvNo As String = MyWebTools.ObjCtrlTool.GetCtrlToolTip(.Items(I), "LBdgAcvNo")
                ' Split into the 11 key fields in the order BindGrid2Data wrote them.
                Dim arVal() As String = strAcvNo.Split(CChar(":"))

                ' These values are strings. The DataRow converts each one to its column's type on
                ' assignment.
                objNewRow("acmYear") = arVal(0)
                objNewRow("acmNo") = arVal(1)
                objNewRow("acvNo") = arVal(2)
                objNewRow("acmNo1") = arVal(3)
                objNewRow("acvNo1") = arVal(4)
                objNewRow("acmNo2") = arVal(5)
                objNewRow("acvNo2") = arVal(6)
                objNewRow("acpPayYear") = arVal(7)
                objNewRow("acpPayNo") = arVal(8)
                objNewRow("acvSubNo") = arVal(9)
                objNewRow("acmNoPrv") = arVal(10)
                '// 預先支付
                objNewRow("acvPrePayFlag") = MyWebTools.ObjCtrlTool.GetCtrlVal(.Items(I), "TBAcPrePayFlag")
                '// 預算年度
                objNewRow("acvBgtYear") = MyWebTools.ObjCtrlTool.GetCtrlVal(.Items(I), "TBdgBgtYear")
                '// 預算月份
                objNewRow("acvBgtMonth") = MyWebTools.ObjCtrlTool.GetCtrlVal(.Items(I), "TBdgBgtMonth")
                '// 支出科目
                Dim objCtrl1 As Object = MyWebTools.ObjCtrlTool.FindCtrl(.Items(I), "TBdgAccKindName")
                objNewRow("AccKindName") = MyWebTools.ObjCtrlTool.GetCtrlVal(objCtrl1)
                objNewRow("acvAccKind") = MyWebTools.ObjCtrlTool.GetCtrlToolTip(objCtrl1)
                '// 經費來源
                objCtrl1 = MyWebTools.ObjCtrlTool.FindCtrl(.Items(I), "TBdgBgtSourName")
                objNewRow("orgName") = MyWebTools.ObjCtrlTool.GetCtrlVal(objCtrl1)
                objNewRow("acvBgtSourceCode") = MyWebTools.ObjCtrlTool.GetCtrlToolTip(objCtrl1)
                '// 業務費分配政策
                objCtrl1 = MyWebTools.ObjCtrlTool.FindCtrl(.Items(I), "TBdgBgtDepName")
                objNewRow("acvBgtDepName") = MyWebTools.ObjCtrlTool.GetCtrlVal(objCtrl1)
                objNewRow("acvBgtDepCode") = MyWebTools.ObjCtrlTool.GetCtrlToolTip(objCtrl1)
                '// 業務費分類
                Dim strAcvOutlayYear As String = ""
                Dim strBizCode As String = ""
                Dim strPlanCodeName As String = ""
                Dim strPlanCode As String = ""
                Dim strOulCodeName As String = ""
                Dim strOulCode As String = ""
                objCtrl1 = MyWebTools.ObjCtrlTool.FindCtrl(.Items(I), "TBdgBizName")
                ' The Biz tooltip holds only acvBizCode, so the year written from it is usually 0.
                ' The plan and outlay tooltips below overwrite it.
                SplitString(strAcvOutlayYear, strBizCode, MyWebTools.ObjCtrlTool.GetCtrlToolTip(objCtrl1), ":")
                objNewRow("BizName") = MyWebTools.ObjCtrlTool.GetCtrlVal(objCtrl1)
                objNewRow("acvBizCode") = strBizCode
                objNewRow("acvOutlayYear") = MyExtensionsTools.ExtenNum.ToMyInteger(strAcvOutlayYear)
                '// 預算科目計畫編號及名稱
                objCtrl1 = MyWebTools.ObjCtrlTool.FindCtrl(.Items(I), "TBdgPlanName")
                ' The text "P01 X" gives plan code P01 and name X. The tooltip "113:P01" then
                ' gives year 113 and code P01, which replaces the code taken from the text. A name
                ' with spaces keeps only its first word: "P01 Big Plan" gives "Big".
                SplitString(strPlanCode, strPlanCodeName, MyWebTools.ObjCtrlTool.GetCtrlVal(objCtrl1), " ")
                SplitString(strAcvOutlayYear, strPlanCode, MyWebTools.ObjCtrlTool.GetCtrlToolTip(objCtrl1), ":")        '// 計畫名稱:計畫代號
                objNewRow("PlanName") = strPlanCodeName
                objNewRow("acvPlanCode") = strPlanCode
                objNewRow("acvOutlayYear") = MyExtensionsTools.ExtenNum.ToMyInteger(strAcvOutlayYear)
                '// 預算科目用途別科目名稱
                objCtrl1 = MyWebTools.ObjCtrlTool.FindCtrl(.Items(I), "TBdgOulName")
                ' This follows the same two-step split as the plan: the code and name come from
                ' the text, then the year and code come from the tooltip.
                SplitString(strOulCode, strOulCodeName, MyWebTools.ObjCtrlTool.GetCtrlVal(objCtrl1), " ")
                SplitString(strAcvOutlayYear, strOulCode, MyWebTools.ObjCtrlTool.GetCtrlToolTip(objCtrl1), ":")
                objNewRow("OulName") = strOulCodeName
                objNewRow("acvOutlayCode") = strOulCode
                ' acvOutlayYear is written three times in this row. The year from the outlay code
                ' tooltip, written last, is the one kept.
                objNewRow("acvOutlayYear") = MyExtensionsTools.ExtenNum.ToMyInteger(strAcvOutlayYear)
                '// 支付金額
                objNewRow("VisaMoneyLeft") = MyExtensionsTools.ExtenNum.ToMyNumberNonFormat(Trim(MyWebTools.ObjCtrlTool.GetCtrlVal(.Items(I), "TBdgAcvMoney") & ""))
                '// 檢據
                objCtrl1 = MyWebTools.ObjCtrlTool.FindCtrl(.Items(I), "TBdgInspectName")
                ' The inspection name comes from the box value and the code from its tooltip.
                objNewRow("InspectName") = MyWebTools.ObjCtrlTool.GetCtrlVal(objCtrl1)
                objNewRow("Inspect") = MyWebTools.ObjCtrlTool.GetCtrlToolTip(objCtrl1)
                ' The new row has no TotalPayThisTime. In Add or Modify, the next BindGrid2Data
                ' shows VisaMoneyLeft plus 0, which is the figure already on screen: "10,000" is
                ' read back as 10000 and shown again as "10,000".
                objGrid2DT.Rows.Add(objNewRow)
            Next
        End With
    End Sub

    ''' <summary>
    ''' Uses the constant key 1, 1, 0, 0, 0 with the same query type and user filter as the other
    ''' GetReadyForPayDT calls, so the columns match the table that SaveGrid2Data fills.
    ''' </summary>
    Private Function GetGridEmptyDT() As DataTable
        Return DB.ActMixPay.DAT.DAL.actPayVisaMix.GetReadyForPayDT(1,
                                                                1,
                                                                0,
                                                                0,
                                                                0,
                                                                DB.ActMixPay.DAT.EnumFun.ReadyForPaySqlType.GetByAcpPayNoPrv,
                                                                IIf(objCtrlParamsBox.Item("mod") = "2" Or objCtrlParamsBox.Item("mod") = "5", "", MySessionTools.SessionManager.Default_UserName))

    End Function
    ''' <summary>
    ''' Header and footer items have no CBdgClose, so FindControl returns Nothing and they are
    ''' skipped.
    ''' </summary>
    Private Sub DataGrid2_ItemDataBound(ByVal sender As System.Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles DataGrid2.ItemDataBound
        Dim chk As CheckBox = CType(e.Item.FindControl("CBdgClose"), CheckBox)
        If Not chk Is Nothing Then
            ' The client function receives the grid row index of the clicked checkbox.
            chk.Attributes.Add("onclick", "GetAutoAdjMoney(this," & e.Item.ItemIndex & ");")
        End If

    End Sub

    ''' <summary>
    ''' The grid's selection change is handled here with no action.
    ''' </summary>
    Protected Sub DataGrid2_SelectedIndexChanged(sender As Object, e As EventArgs) Handles DataGrid2.SelectedIndexChanged

    End Sub

#End Region

#Region "業務明細資料表"
    ''' <summary>
    ''' Uses the constant key 1, 1, 1, 1, 1 with the same All_List query as the other
    ''' GetAllPayDataDT calls, so it gives the same columns as objList1DT.
    ''' </summary>
    Private Function GetListEmptyDT() As DataTable
        Return DB.ActMixPay.DAT.DAL.actPayVisaMix.GetAllPayDataDT(1, 1, 1, 1, 1, DB.ActMixPay.DAT.EnumFun.ActMixPayType.All_List)
    End Function
    ''' <summary>
    ''' For each grid item, this reads back the grid controls set by BindGrid2Data, filters
    ''' objList1DT to that row's lines, and binds DataList1 to the filtered view. It then fills each
    ''' line's dropdowns, boxes and hidden fields and tracks the running line total against the grid
    ''' amount.
    ''' </summary>
    Public Sub BindList1Data()
        With DataGrid2
            Dim blnEnable As Boolean = False
            Dim objCtrl1 As DropDownList
            Dim objCtrl2 As TextBox
            blnEnable = GetCtrlEnable()
            '2=編輯狀態，只能是原來年度資料
            Dim objDT As DataTable
            Dim objDT1 As DataTable
            Dim strDepCode As String
            Dim strAcvOutlayYear As String = "0"
            Dim strPlanCodeName As String = ""
            Dim strPlanCode As String = ""
            Dim dblTotalMoney As Double = 0
            Dim dblAddTotal As Double = 0
            For I As Integer = 0 To .Items.Count - 1
                ' Reset for every grid row, because a read-only line earlier in the loop sets it
                ' to False.
                blnEnable = GetCtrlEnable()
                strDepCode = MyWebTools.ObjCtrlTool.GetCtrlToolTip(.Items(I), "TBdgBgtDepName")
                strPlanCodeName = MyWebTools.ObjCtrlTool.GetCtrlToolTip(.Items(I), "TBdgPlanName")
                ' The grid box holds formatted text such as "10,000". ToMyNumberNonFormat turns it
                ' into 10000 for the comparisons below.
                dblTotalMoney = MyExtensionsTools.ExtenNum.ToMyNumberNonFormat(MyWebTools.ObjCtrlTool.GetCtrlVal(.Items(I), "TBdgAcvMoney").ToString)
                dblAddTotal = 0
                ' The plan tooltip has the form "year:code". The year part selects which code
                ' version the outlay query reads. When there is no colon, the year becomes "0".
                SplitString(strAcvOutlayYear, strPlanCode, strPlanCodeName, ":")        '// 計畫名稱:計畫代號
                If blnEnable Then
                    ' The Code column is built as "codeVersion:outlayCode", the same "year:code"
                    ' form that SaveList1Data splits. The Name column joins code and name with
                    ' three spaces. objDT is loaded only when editing, and it is used only under
                    ' the same condition at the outlay dropdown.
                    objDT = DB.LSBAct.DAT.BaseCodeDT.GetDepPlanOutlayDT(" DISTINCT  LTRIM(STR(A.codCodeVer))+':'+A.oulOutlayCode as Code, A.oulOutlayCode+ '   '+ A.oulOutlayName as Name ",
                                                                        MyExtensionsTools.ExtenNum.ToMyInteger(strAcvOutlayYear), strDepCode, Nothing, strPlanCodeName + "%", Nothing, Nothing, ":", False, 1, Nothing, Nothing, False)
                End If

                ' The inspection choices are the same for every grid row but are queried again
                ' once per row.
                objDT1 = DB.BasicData.DAT.DAL.CodLocalAuditName.GetSelectDTForDDL(Nothing, Nothing, Nothing, Nothing)

                Dim objDatalist As DataList = MyWebTools.ObjCtrlTool.FindCtrl(.Items(I), "DataList1")
                ' Grid items without a DataList1, such as the header, skip all line binding.
                If Not objDatalist Is Nothing Then
                    Dim strVal As String
                    Dim strAcmNo() As String
                    Dim strAcvWhere As String
                    strVal = MyWebTools.ObjCtrlTool.GetCtrlToolTip(.Items(I), "LBdgAcvNo")
                    strAcmNo = strVal.Split(CChar(":"))
                    strAcvWhere = ""
                    '=====實體轉入時的行為==========
                    If Val(strAcmNo(8)) > 0 Then 'acpPayNO有值
                        ' The filter text is built by joining the key parts taken from the grid
                        ' key tooltip.
                        strAcvWhere = " acmYear=" & strAcmNo(0) & " And acmNo=" & strAcmNo(1) & " And acvNo = " & strAcmNo(2) & " And acmNo1 = " & strAcmNo(3) & " And acvNo1 =" & strAcmNo(4) & " And acmNo2 =" & strAcmNo(5) & " And acvNo2 =" & strAcmNo(6) & " And acpPayYear=" & strAcmNo(7) & " And acpPayNo=" & strAcmNo(8) & " And acvSubNo=" & strAcmNo(9)
                    Else
                        strAcvWhere = " acmYear=" & strAcmNo(0) & " And acmNo=" & strAcmNo(1) & " And acvNo = " & strAcmNo(2) & " And acmNo1 = " & strAcmNo(3) & " And acvNo1 =" & strAcmNo(4) & " And acmNo2 =" & strAcmNo(5) & " And acvNo2 =" & strAcmNo(6) & " And IsNull(acpPayNo1,0) =0 And IsNull(acvSubNo1,0)=0 "
                    End If
                    '=========================
                    objList1DT.DefaultView.RowFilter = strAcvWhere
                    ' Sorting by acvSubNo fixes the display order. DataList item J then lines up
                    ' with DefaultView(J), which the loop below relies on.
                    objList1DT.DefaultView.Sort = " acvSubNo "
                    objDatalist.DataSource = objList1DT.DefaultView
                    objDatalist.DataBind()

                    With objDatalist
                        For J As Integer = 0 To .Items.Count - 1
                            ' Line key with 8 fields: acpPayYear1, acpPayNoPrv, acvMixPayGrpNo,
                            ' acpPayYear, acpPayNo, acvSubNo, acpPayNo1, acvSubNo1. SaveList1Data
                            ' reads them back by this position.
                            Dim strDlNo As String =
                                                    Val(objList1DT.DefaultView(J).Item("acpPayYear1") & "") & ":" &
                                                    Val(objList1DT.DefaultView(J).Item("acpPayNoPrv") & "") & ":" &
                                                    Val(objList1DT.DefaultView(J).Item("acvMixPayGrpNo") & "") & ":" &
                                                    Val(objList1DT.DefaultView(J).Item("acpPayYear") & "") & ":" &
                                                    Val(objList1DT.DefaultView(J).Item("acpPayNo") & "") & ":" &
                                                    Val(objList1DT.DefaultView(J).Item("acvSubNo") & "") & ":" &
                                                    Val(objList1DT.DefaultView(J).Item("acpPayNo1") & "") & ":" &
                                                    Val(objList1DT.DefaultView(J).Item("acvSubNo1") & "")
                            ' The line key tooltip carries the line's numbering through the
                            ' postback.
                            MyWebTools.ObjCtrlTool.SetCtrlToolTip(.Items(J), "LBdlNo", strDlNo)
                            Dim objImg2 As Web.UI.WebControls.Image = MyWebTools.ObjCtrlTool.FindCtrl(.Items(J), "IMdlacvExchNo")
                            If Not objImg2 Is Nothing Then
                                ' The tooltip shows acvExchNo, or acvExchNo1 when the first is
                                ' blank. The icon is hidden when both are empty.
                                objImg2.ToolTip = IIf(Trim(objList1DT.DefaultView(J).Item("acvExchNo") & "") <> "", Trim(objList1DT.DefaultView(J).Item("acvExchNo") & ""), Trim(objList1DT.DefaultView(J).Item("acvExchNo1") & ""))
                                If objImg2.ToolTip = "" Then objImg2.Visible = False
                            End If
                            ' The label is set only when FK_DetailNo is neither empty nor "0".
                            ' Otherwise it keeps its template state.
                            If objList1DT.DefaultView(J).Item("FK_DetailNo").ToString <> "0" AndAlso objList1DT.DefaultView(J).Item("FK_DetailNo").ToString <> "" Then
                                Dim objLbPKDetailNo As Label = MyWebTools.ObjCtrlTool.FindCtrl(.Items(J), "LBdlPKDetailNo")
                                MyWebTools.ObjCtrlTool.SetCtrlVal(objLbPKDetailNo, objList1DT.DefaultView(J).Item("FK_DetailNo").ToString)
                                If strShowFundAccDetailNo = "1" Then
                                    MyWebTools.ObjCtrlTool.SetCtrlVisible(objLbPKDetailNo, True)
                                Else
                                    MyWebTools.ObjCtrlTool.SetCtrlVisible(objLbPKDetailNo, False)
                                End If
                            End If
                            ' These hidden boxes carry values that are not edited on screen, so
                            ' that SaveList1Data can write them back into the rebuilt line.
                            MyWebTools.ObjCtrlTool.SetCtrlVal(.Items(J), "TBdlExchNo", objList1DT.DefaultView(J).Item("acvExchNo").ToString)     '沖收款
                            MyWebTools.ObjCtrlTool.SetCtrlVal(.Items(J), "TBdlTranID", objList1DT.DefaultView(J).Item("acvTranID").ToString)     '交易代碼
                            MyWebTools.ObjCtrlTool.SetCtrlVal(.Items(J), "TBdlTranBNo", objList1DT.DefaultView(J).Item("acvTranBNo").ToString)     '交易批號
                            MyWebTools.ObjCtrlTool.SetCtrlVal(.Items(J), "TBdlTranDTime", objList1DT.DefaultView(J).Item("acvTranDTime").ToString)     '入帳日期
                            MyWebTools.ObjCtrlTool.SetCtrlVal(.Items(J), "TBdlTranUser", objList1DT.DefaultView(J).Item("acvTranUser").ToString)     '入帳者
                            MyWebTools.ObjCtrlTool.SetCtrlVal(.Items(J), "TBdlVisaNo", objList1DT.DefaultView(J).Item("FK_VisaNo").ToString)
                            MyWebTools.ObjCtrlTool.SetCtrlVal(.Items(J), "TBdlDetailNo", objList1DT.DefaultView(J).Item("FK_DetailNo").ToString)
                            ' A line with an acvExchNo is shown read-only; each line and grid
                            ' row starts again from the page action.
                            If objList1DT.DefaultView(J).Item("acvExchNo").ToString <> "" Then
                                blnEnable = False
                            Else
                                blnEnable = GetCtrlEnable()
                            End If
                            '// 支出科目
                            objCtrl1 = MyWebTools.ObjCtrlTool.FindCtrl(.Items(J), "DDLdlAccKind")
                            Dim strVal1 As String
                            Dim strVal2 As String

                            ' Each dropdown gets the line's own code when it has one. Otherwise it
                            ' falls back to the value and tooltip of the parent grid row, so a new
                            ' line starts with the grid row's codes.
                            If (objList1DT.DefaultView(J).Item("acvAccKind") & "") = "" Then
                                objCtrl2 = MyWebTools.ObjCtrlTool.FindCtrl(DataGrid2.Items(I), "TBdgAccKindName")
                                strVal1 = MyWebTools.ObjCtrlTool.GetCtrlToolTip(objCtrl2)
                                strVal2 = MyWebTools.ObjCtrlTool.GetCtrlVal(objCtrl2)
                            Else
                                strVal1 = objList1DT.DefaultView(J).Item("acvAccKind").ToString
                                strVal2 = objList1DT.DefaultView(J).Item("AccKindName").ToString
                            End If
                            ' SaveList1Data reads back this list's SelectedValue and
                            ' SelectedItem.Text as the line's code and name.
                            objCtrl1.SelectedIndex = -1
                            MyWebTools.DDLTools.AddItem(objCtrl1.Items, strVal1, strVal2)
                            MyWebTools.ObjCtrlTool.SetCtrlEnabled(objCtrl1, blnEnable)
                            '//----------------------------------------------------------------------------------------------//
                            objCtrl1 = MyWebTools.ObjCtrlTool.FindCtrl(.Items(J), "DDLdlBgtSour")
                            If (objList1DT.DefaultView(J).Item("acvBgtSourceCode") & "") = "" Then
                                objCtrl2 = MyWebTools.ObjCtrlTool.FindCtrl(DataGrid2.Items(I), "TBdgBgtSourName")
                                strVal1 = MyWebTools.ObjCtrlTool.GetCtrlToolTip(objCtrl2)
                                strVal2 = MyWebTools.ObjCtrlTool.GetCtrlVal(objCtrl2)
                            Else
                                ' The source code is passed through Val, so text such as "0012"
                                ' becomes "12".
                                strVal1 = Val(objList1DT.DefaultView(J).Item("acvBgtSourceCode") & "")
                                strVal2 = objList1DT.DefaultView(J).Item("orgName").ToString
                            End If
                            objCtrl1.SelectedIndex = -1
                            MyWebTools.DDLTools.AddItem(objCtrl1.Items, strVal1, strVal2)

                            MyWebTools.ObjCtrlTool.SetCtrlEnabled(objCtrl1, blnEnable)
                            '//----------------------------------------------------------------------------------------------//
                            objCtrl1 = MyWebTools.ObjCtrlTool.FindCtrl(.Items(J), "DDLdlBgtDepName")
                            If (objList1DT.DefaultView(J).Item("acvBgtDepCode") & "") = "" Then
                                objCtrl2 = MyWebTools.ObjCtrlTool.FindCtrl(DataGrid2.Items(I), "TBdgBgtDepName")
                                strVal1 = MyWebTools.ObjCtrlTool.GetCtrlToolTip(objCtrl2)
                                strVal2 = MyWebTools.ObjCtrlTool.GetCtrlVal(objCtrl2)
                            Else
                                strVal1 = objList1DT.DefaultView(J).Item("acvBgtDepCode").ToString
                                strVal2 = objList1DT.DefaultView(J).Item("acvBgtDepName").ToString
                            End If
                            objCtrl1.SelectedIndex = -1
                            MyWebTools.DDLTools.AddItem(objCtrl1.Items, strVal1, strVal2)
                            MyWebTools.ObjCtrlTool.SetCtrlEnabled(objCtrl1, blnEnable)
                            '//----------------------------------------------------------------------------------------------//
                            objCtrl1 = MyWebTools.ObjCtrlTool.FindCtrl(.Items(J), "DDLdlBizName")
                            If (objList1DT.DefaultView(J).Item("acvBizCode") & "") = "" Then
                                objCtrl2 = MyWebTools.ObjCtrlTool.FindCtrl(DataGrid2.Items(I), "TBdgBizName")
                                strVal1 = MyWebTools.ObjCtrlTool.GetCtrlToolTip(objCtrl2)
                                strVal2 = MyWebTools.ObjCtrlTool.GetCtrlVal(objCtrl2)
                            Else
                                ' The value takes the "year:bizCode" form that SaveList1Data
                                ' splits. The grid fallback uses the grid tooltip, which holds
                                ' acvBizCode alone.
                                strVal1 = (objList1DT.DefaultView(J).Item("acvOutlayYear") & ":") & (objList1DT.DefaultView(J).Item("acvBizCode"))
                                strVal2 = objList1DT.DefaultView(J).Item("BizName").ToString
                            End If
                            objCtrl1.SelectedIndex = -1
                            MyWebTools.DDLTools.AddItem(objCtrl1.Items, strVal1, strVal2)
                            MyWebTools.ObjCtrlTool.SetCtrlEnabled(objCtrl1, blnEnable)
                            '//----------------------------------------------------------------------------------------------//
                            objCtrl1 = MyWebTools.ObjCtrlTool.FindCtrl(.Items(J), "DDLdlPlanName")
                            If (objList1DT.DefaultView(J).Item("acvPlanCode") & "") = "" Then
                                objCtrl2 = MyWebTools.ObjCtrlTool.FindCtrl(DataGrid2.Items(I), "TBdgPlanName")
                                strVal1 = MyWebTools.ObjCtrlTool.GetCtrlToolTip(objCtrl2)
                                strVal2 = MyWebTools.ObjCtrlTool.GetCtrlVal(objCtrl2)
                                ' Grid text such as "P01 X" is reduced to "X" for the item text. A
                                ' text with no space is kept whole.
                                Dim arVal() As String = strVal2.Split(CChar(" "))
                                If Not UBound(arVal) < 1 Then
                                    strVal2 = arVal(1)
                                End If
                            Else
                                ' For example, year 113 with plan P01 and name X gives the value
                                ' "113:P01" and the text "P01 X".
                                strVal1 = (objList1DT.DefaultView(J).Item("acvOutlayYear") & ":") & (objList1DT.DefaultView(J).Item("acvPlanCode"))
                                strVal2 = (objList1DT.DefaultView(J).Item("acvPlanCode") & " ") & objList1DT.DefaultView(J).Item("PlanName").ToString
                            End If
                            objCtrl1.SelectedIndex = -1
                            MyWebTools.DDLTools.AddItem(objCtrl1.Items, strVal1, strVal2)
                            MyWebTools.ObjCtrlTool.SetCtrlEnabled(objCtrl1, blnEnable)
                            '//----------------------------------------------------------------------------------------------//
                            objCtrl1 = MyWebTools.ObjCtrlTool.FindCtrl(.Items(J), "DDLdlOulName")
                            ' The outlay list is bound with all choices only when editing in mode
                            ' "2". In other cases the dropdown holds just the value set below.
                            If blnEnable AndAlso PageParamsBox.Get_Mode = "2" Then
                                ' When editing in mode "2", the dropdown first receives all outlay
                                ' choices from objDT. SetDDLVal then applies the line's value and
                                ' text.
                                MyWebTools.DDLTools.BindData(objCtrl1, objDT, Nothing, Nothing, False, False)
                            End If
                            If (objList1DT.DefaultView(J).Item("acvOutlayCode") & "") = "" Then
                                objCtrl2 = MyWebTools.ObjCtrlTool.FindCtrl(DataGrid2.Items(I), "TBdgOulName")
                                strVal1 = MyWebTools.ObjCtrlTool.GetCtrlToolTip(objCtrl2)
                                strVal2 = MyWebTools.ObjCtrlTool.GetCtrlVal(objCtrl2)
                                Dim arVal() As String = strVal2.Split(CChar(" "))
                                If Not UBound(arVal) < 1 Then
                                    strVal2 = arVal(1)
                                End If
                            Else
                                ' The outlay value and text take the same "year:code" and "code
                                ' name" forms as the plan.
                                strVal1 = (objList1DT.DefaultView(J).Item("acvOutlayYear") & ":") & (objList1DT.DefaultView(J).Item("acvOutlayCode"))
                                strVal2 = (objList1DT.DefaultView(J).Item("acvOutlayCode") & " ") & objList1DT.DefaultView(J).Item("OulName").ToString
                            End If
                            objCtrl1.SelectedIndex = -1
                            MyWebTools.DDLTools.SetDDLVal(objCtrl1.Items, strVal1, strVal2)
                            MyWebTools.ObjCtrlTool.SetCtrlEnabled(objCtrl1, blnEnable)
                            '//----------------------------------------------------------------------------------------------//
                            objCtrl2 = MyWebTools.ObjCtrlTool.FindCtrl(.Items(J), "TBdlAcvMoney")
                            ' The amount is shown formatted. SaveList1Data removes the formatting
                            ' before storing it.
                            MyWebTools.ObjCtrlTool.SetCtrlVal(objCtrl2, MyExtensionsTools.ExtenNum.ToMyNumberFormat(objList1DT.DefaultView(J).Item("acvMoney").ToString))
                            MyWebTools.ObjCtrlTool.SetCtrlEnabled(objCtrl2, blnEnable)
                            ' This is the running total of this grid row's lines, parsed from the
                            ' raw column text.
                            dblAddTotal = dblAddTotal + MyExtensionsTools.ExtenNum.ToMyDouble(objList1DT.DefaultView(J).Item("acvMoney").ToString)
                            ' The split button stays enabled only while the running line total is
                            ' below the grid amount. The last line decides the final state. For
                            ' example, with a grid amount of 10,000, lines of 6,000 and 4,000
                            ' disable it.
                            If dblAddTotal >= dblTotalMoney Then
                                MyWebTools.ObjCtrlTool.SetCtrlEnabled(DataGrid2.Items(I), "BtnSplit", False)
                            Else
                                MyWebTools.ObjCtrlTool.SetCtrlEnabled(DataGrid2.Items(I), "BtnSplit", True)
                            End If
                            '//----------------------------------------------------------------------------------------------//
                            objCtrl2 = MyWebTools.ObjCtrlTool.FindCtrl(.Items(J), "TBdlAcvDesc")
                            ' The line description is shown and enabled together with the other
                            ' fields of the line.
                            MyWebTools.ObjCtrlTool.SetCtrlVal(objCtrl2, objList1DT.DefaultView(J).Item("acvDesc").ToString)
                            MyWebTools.ObjCtrlTool.SetCtrlEnabled(objCtrl2, blnEnable)
                            '// 檢據
                            If (objList1DT.DefaultView(J).Item("inspect") & "") = "" Then
                                objCtrl2 = MyWebTools.ObjCtrlTool.FindCtrl(DataGrid2.Items(I), "TBdgInspectName")
                                strVal1 = MyWebTools.ObjCtrlTool.GetCtrlToolTip(objCtrl2)
                                strVal2 = MyWebTools.ObjCtrlTool.GetCtrlVal(objCtrl2)
                            Else
                                strVal1 = objList1DT.DefaultView(J).Item("Inspect").ToString
                                strVal2 = objList1DT.DefaultView(J).Item("InspectName").ToString
                            End If
                            objCtrl1 = MyWebTools.ObjCtrlTool.FindCtrl(.Items(J), "DDLdlInspect")
                            ' The inspection list is bound again for every line from the shared
                            ' objDT1, before the line's own code is applied.
                            MyWebTools.DDLTools.BindData(objCtrl1, objDT1, Nothing, Nothing, False, False)
                            objCtrl1.SelectedIndex = -1
                            MyWebTools.DDLTools.SetDDLVal(objCtrl1.Items, strVal1, strVal2)
                            MyWebTools.ObjCtrlTool.SetCtrlEnabled(objCtrl1, blnEnable)
                            '//----------------------------------------------------------------------------------------------//
                            objCtrl2 = MyWebTools.ObjCtrlTool.FindCtrl(DataGrid2.Items(I), "TBdgAdjustMoney")
                            MyWebTools.ObjCtrlTool.SetCtrlVal(objCtrl2, MyExtensionsTools.ExtenNum.ToMyNumberFormat(objList1DT.DefaultView(J).Item("acvAdjustMoney").ToString))
                            MyWebTools.ObjCtrlTool.SetCtrlEnabled(objCtrl2, blnEnable)
                            objCtrl2 = MyWebTools.ObjCtrlTool.FindCtrl(DataGrid2.Items(I), "TBdgRePayNo")
                            MyWebTools.ObjCtrlTool.SetCtrlVal(objCtrl2, objList1DT.DefaultView(J).Item("acvRePayNo").ToString)
                            MyWebTools.ObjCtrlTool.SetCtrlEnabled(objCtrl2, blnEnable)
                            Dim objCtrl3 As CheckBox = MyWebTools.ObjCtrlTool.FindCtrl(DataGrid2.Items(I), "CBdgClose")
                            ' The close checkbox tooltip carries acvFinalDate, so SaveList1Data
                            ' can keep the original close date of a row that was already closed.
                            MyWebTools.ObjCtrlTool.SetCtrlVal(objCtrl3, MyExtensionsTools.ExtenBoolean.ToMyBoolean(objList1DT.DefaultView(J).Item("acvFinalKind").ToString))
                            MyWebTools.ObjCtrlTool.SetCtrlToolTip(objCtrl3, objList1DT.DefaultView(J).Item("acvFinalDate").ToString)
                            MyWebTools.ObjCtrlTool.SetCtrlEnabled(objCtrl3, blnEnable)
                            ' The delete checkbox follows the line's enabled state, so read-only
                            ' lines cannot be removed through it.
                            MyWebTools.ObjCtrlTool.SetCtrlEnabled(.Items(J), "CBdlDel", blnEnable)
                        Next
                    End With
                End If
            Next
            ' The filter is cleared so that later Compute, ToTable and total calls see every line.
            objList1DT.DefaultView.RowFilter = ""
        End With
    End Sub
    Public Sub SaveList1Data()
        ' Rebuilds every payment line from the posted DataLists. A line whose delete box is
        ' checked is not copied, and that is how lines are removed before saving.
        objList1DT.Clear()

        With DataGrid2
            ' Walks the grid items in order, so the rebuilt rows come out grouped by grid row,
            ' each group in the DataList's displayed order, which is acvSubNo order.
            For I As Int32 = 0 To .Items.Count - 1
                Dim objList As DataList = MyWebTools.ObjCtrlTool.FindCtrl(.Items(I), "DataList1")
                If Not objList Is Nothing Then
                    Dim strVal As String = ""
                    Dim arVal() As String = Nothing
                    Dim arValAcvNo() As String = Nothing
                    strVal = MyWebTools.ObjCtrlTool.GetCtrlToolTip(.Items(I), "LBdgAcvNo")
                    ' The grid key supplies the first seven key fields and acmNoPrv (field 10).
                    ' The line key below supplies acpPayYear, acpPayNo and acvSubNo.
                    arValAcvNo = strVal.Split(CChar(":"))
                    With objList
                        Dim objCbox As CheckBox
                        Dim objDBox As DropDownList
                        Dim objNewRow As DataRow
                        For J As Int32 = 0 To .Items.Count - 1
                            objCbox = MyWebTools.ObjCtrlTool.FindCtrl(.Items(J), "CBdlDel")
                            If Not objCbox Is Nothing Then
                                If objCbox.Checked = False Then
                                    objNewRow = objList1DT.NewRow
                                    '// 付款沖轉碼
                                    '// "acpPayYear1:acpPayNoPrv:acvMixPayGrpNo:acpPayYear:acpPayNo:acvSubNo:acpPayNo1:acvSubNo1"
                                    strVal = MyWebTools.ObjCtrlTool.GetCtrlToolTip(.Items(J), "LBdlNo")
                                    ' These are the 8 line key fields in the order BindList1Data
                                    ' wrote them.
                                    arVal = strVal.Split(CChar(":"))

                                    objNewRow("acmYear") = arValAcvNo(0)
                                    objNewRow("acmNo") = arValAcvNo(1)
                                    objNewRow("acvNo") = arValAcvNo(2)
                                    objNewRow("acmNo1") = arValAcvNo(3)
                                    objNewRow("acvNo1") = arValAcvNo(4)
                                    objNewRow("acmNo2") = arValAcvNo(5)
                                    objNewRow("acvNo2") = arValAcvNo(6)
                                    objNewRow("acmNoPrv") = arValAcvNo(10)
                                    objNewRow("acpPayYear1") = arVal(0)
                                    objNewRow("acpPayNoPrv") = arVal(1)
                                    objNewRow("acvMixPayGrpNo") = arVal(2)
                                    objNewRow("acpPayYear") = arVal(3)
                                    objNewRow("acpPayNo") = arVal(4)
                                    objNewRow("acvSubNo") = arVal(5)
                                    objNewRow("acpPayNo1") = arVal(6)
                                    objNewRow("acvSubNo1") = arVal(7)

                                    '// 支出科目
                                    objDBox = MyWebTools.ObjCtrlTool.FindCtrl(.Items(J), "DDLdlAccKind")
                                    If Not objDBox Is Nothing Then
                                        ' The dropdown's selected value becomes the code and its
                                        ' text becomes the name.
                                        objNewRow("acvAccKind") = objDBox.SelectedValue
                                        objNewRow("AccKindName") = objDBox.SelectedItem.Text
                                    End If

                                    '// 經費來源
                                    objDBox = MyWebTools.ObjCtrlTool.FindCtrl(.Items(J), "DDLdlBgtSour")
                                    If Not objDBox Is Nothing Then
                                        objNewRow("acvBgtSourceCode") = objDBox.SelectedValue
                                        objNewRow("orgName") = objDBox.SelectedItem.Text
                                    End If

                                    '// 業務費分配政策
                                    objDBox = MyWebTools.ObjCtrlTool.FindCtrl(.Items(J), "DDLdlBgtDepName")
                                    If Not objDBox Is Nothing Then
                                        objNewRow("acvBgtDepCode") = objDBox.SelectedValue
                                        objNewRow("acvBgtDepName") = objDBox.SelectedItem.Text
                                    End If

                                    '// 業務費分類
                                    Dim strAcvOutlayYear As String = "0"
                                    Dim strBizCode As String = ""
                                    Dim strPlanCode As String = ""
                                    Dim strOulCode As String = ""

                                    objDBox = MyWebTools.ObjCtrlTool.FindCtrl(.Items(J), "DDLdlBizName")
                                    If Not objDBox Is Nothing Then
                                        ' A value such as "113:B01" gives year 113 and code B01.
                                        ' The year is overwritten by the plan and outlay dropdowns
                                        ' when present, so the outlay's year is the one kept.
                                        SplitString(strAcvOutlayYear, strBizCode, objDBox.SelectedValue, ":")
                                        objNewRow("acvOutlayYear") = MyExtensionsTools.ExtenNum.ToMyInteger(strAcvOutlayYear)
                                        objNewRow("acvBizCode") = strBizCode
                                        objNewRow("BizName") = objDBox.SelectedItem.Text
                                    End If

                                    '// 預算科目計畫編號及名稱
                                    objDBox = MyWebTools.ObjCtrlTool.FindCtrl(.Items(J), "DDLdlPlanName")
                                    If Not objDBox Is Nothing Then
                                        SplitString(strAcvOutlayYear, strPlanCode, objDBox.SelectedValue, ":")        '// 計畫名稱:計畫代號
                                        objNewRow("acvOutlayYear") = MyExtensionsTools.ExtenNum.ToMyInteger(strAcvOutlayYear)
                                        objNewRow("acvPlanCode") = strPlanCode
                                        ' The plan text is split on single spaces, so "P01 X"
                                        ' gives "X" as the name. A text with no space is kept
                                        ' whole.
                                        Dim arVal1() As String = objDBox.SelectedItem.Text.Split(CChar(" "))
                                        If Not UBound(arVal1) < 1 Then
                                            objNewRow("PlanName") = arVal1(1)
                                        Else
                                            objNewRow("PlanName") = arVal1(0)
                                        End If
                                    End If

                                    '// 預算科目用途別科目名稱
                                    objDBox = MyWebTools.ObjCtrlTool.FindCtrl(.Items(J), "DDLdlOulName")
                                    If Not objDBox Is Nothing Then
                                        SplitString(strAcvOutlayYear, strOulCode, objDBox.SelectedValue, ":")
                                        objNewRow("acvOutlayYear") = MyExtensionsTools.ExtenNum.ToMyInteger(strAcvOutlayYear)
                                        objNewRow("acvOutlayCode") = strOulCode
                                        ' RemoveEmptyEntries handles the three spaces in the
                                        ' outlay query's Name column: "O01   Name" gives "O01" and
                                        ' "Name" rather than an empty second part.
                                        Dim arVal1() As String = objDBox.SelectedItem.Text.Split(New Char() {CChar(" ")}, StringSplitOptions.RemoveEmptyEntries)
                                        If Not UBound(arVal1) < 1 Then
                                            objNewRow("OulName") = arVal1(1)
                                        Else
                                            objNewRow("OulName") = arVal1(0)
                                        End If
                                    End If

                                    '// 支付金額
                                    objNewRow("acvMoney") = MyExtensionsTools.ExtenNum.ToMyDouble(MyExtensionsTools.ExtenNum.ToMyNumberNonFormat(MyWebTools.ObjCtrlTool.GetCtrlVal(.Items(J), "TBdlAcvMoney").ToString))

                                    '// 檢據
                                    objNewRow("inspect") = MyExtensionsTools.ExtenNum.ToMyDouble(MyExtensionsTools.ExtenNum.ToMyNumberNonFormat(MyWebTools.ObjCtrlTool.GetCtrlVal(.Items(J), "DDLdlInspect").ToString))

                                    ' The description is copied as posted.
                                    objNewRow("acvDesc") = MyWebTools.ObjCtrlTool.GetCtrlVal(.Items(J), "TBdlAcvDesc")

                                    ' This reads back the hidden exchange number that
                                    ' BindList1Data wrote from acvExchNo.
                                    objNewRow("acvExchNo") = MyWebTools.ObjCtrlTool.GetCtrlVal(.Items(J), "TBdlExchNo")
                                    objNewRow("acvTranID") = MyWebTools.ObjCtrlTool.GetCtrlVal(.Items(J), "TBdlTranID")
                                    objNewRow("acvTranBNo") = MyWebTools.ObjCtrlTool.GetCtrlVal(.Items(J), "TBdlTranBNo")
                                    strVal = MyWebTools.ObjCtrlTool.GetCtrlVal(.Items(J), "TBdlTranDTime").ToString
                                    ' An empty entry date is stored as DBNull rather than an empty
                                    ' string.
                                    objNewRow("acvTranDTime") = IIf(strVal = "", DBNull.Value, strVal)
                                    ' The entry user comes from the hidden box that BindList1Data
                                    ' filled from acvTranUser.
                                    objNewRow("acvTranUser") = MyWebTools.ObjCtrlTool.GetCtrlVal(.Items(J), "TBdlTranUser")

                                    ' The visa and detail numbers are read back from hidden boxes
                                    ' and turned into integers by ToMyInteger.
                                    objNewRow("FK_VisaNo") = MyExtensionsTools.ExtenNum.ToMyInteger(MyWebTools.ObjCtrlTool.GetCtrlVal(.Items(J), "TBdlVisaNo").ToString)
                                    objNewRow("FK_DetailNo") = MyExtensionsTools.ExtenNum.ToMyInteger(MyWebTools.ObjCtrlTool.GetCtrlVal(.Items(J), "TBdlDetailNo").ToString)

                                    ' Adjustment, repayment number and closing flag belong to the
                                    ' grid row but are stored on its last line only. BindList1Data
                                    ' fills those controls from each line in turn, so the last
                                    ' line's values are the ones that remain on screen.
                                    If J = .Items.Count - 1 Then
                                        ' The adjustment is read from the grid row's box with its
                                        ' formatting removed, for example "600" or "1,200".
                                        objNewRow("acvAdjustMoney") = MyExtensionsTools.ExtenNum.ToMyDouble(MyExtensionsTools.ExtenNum.ToMyNumberNonFormat(MyWebTools.ObjCtrlTool.GetCtrlVal(DataGrid2.Items(I), "TBdgAdjustMoney").ToString))
                                        objNewRow("acvRePayNo") = MyWebTools.ObjCtrlTool.GetCtrlVal(DataGrid2.Items(I), "TBdgRePayNo").ToString
                                        objCbox = MyWebTools.ObjCtrlTool.FindCtrl(DataGrid2.Items(I), "CBdgClose")
                                        ' A missing close box counts as unchecked.
                                        If Not objCbox Is Nothing AndAlso objCbox.Checked Then
                                            objNewRow("acvFinalKind") = "1"
                                            strVal = objCbox.ToolTip
                                            ' A closed row keeps the date already held in the
                                            ' checkbox tooltip. Only a row closed for the first
                                            ' time takes the current time.
                                            If strVal = "" Then strVal = CStr(Now)
                                            ' For example, a row already closed keeps its stored
                                            ' date, while a row checked for the first time gets
                                            ' the server's current time as text.
                                            objNewRow("acvFinalDate") = strVal
                                        Else
                                            objNewRow("acvFinalKind") = "0"
                                            ' An open row gets acvFinalKind "0" and a DBNull close
                                            ' date, even if it had a date before.
                                            objNewRow("acvFinalDate") = DBNull.Value
                                        End If
                                    End If
                                    ' Only lines whose delete box is unchecked reach this Add.
                                    objList1DT.Rows.Add(objNewRow)
                                End If
                            End If
                        Next
                    End With
                End If
            Next
        End With
    End Sub

    Public Sub DataList1_ItemCreated(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataListItemEventArgs)

    End Sub

    ''' <summary>
    ''' sender is the DataList, and its NamingContainer is the DataGridItem that holds it. That
    ''' item's ItemIndex is written as MyParentIndex on the amount, key, plan and outlay controls.
    ''' sender is typed Object, so NamingContainer is late-bound.
    ''' </summary>
    Public Sub DataList1_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataListItemEventArgs)
        If CType(e.Item.FindControl("TBdlAcvMoney"), TextBox) IsNot Nothing Then
            ' Client scripts use MyParentIndex to find the grid row that owns the line.
            CType(e.Item.FindControl("TBdlAcvMoney"), TextBox).Attributes.Add("MyParentIndex", CType(sender.NamingContainer, DataGridItem).ItemIndex)
        End If
        If CType(e.Item.FindControl("LBdlNo"), Label) IsNot Nothing Then
            CType(e.Item.FindControl("LBdlNo"), Label).Attributes.Add("MyParentIndex", CType(sender.NamingContainer, DataGridItem).ItemIndex)
        End If
        If CType(e.Item.FindControl("DDLdlPlanName"), DropDownList) IsNot Nothing Then
            CType(e.Item.FindControl("DDLdlPlanName"), DropDownList).Attributes.Add("MyParentIndex", CType(sender.NamingContainer, DataGridItem).ItemIndex)
        End If
        If CType(e.Item.FindControl("DDLdlOulName"), DropDownList) IsNot Nothing Then
            CType(e.Item.FindControl("DDLdlOulName"), DropDownList).Attributes.Add("MyParentIndex", CType(sender.NamingContainer, DataGridItem).ItemIndex)
        End If
    End Sub

#End Region

#End Region

#Region "棒事件處理程式"

    '功能=「按下分割目前資料筆」
    Protected Sub BtnSplit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' The button's CssClass text is used as the grid row index, so it must hold an integer
        ' that is a valid row.
        AddListRow(1, sender.cssclass, False, True)
    End Sub
    ''' <summary>
    ''' Adds one payment line per grid row whose amount is above zero, or for every row when
    ''' parAddZeroData is set. The first new line gets the highest acvSubNo in the list plus one,
    ''' the next plus two, and so on. For example, if the highest acvSubNo is 3, the first line gets
    ''' 4 as its group number and sub number.
    ''' </summary>
    Public Sub AddListRow(Optional ByVal parQty As Integer = 1, Optional ByVal parIndex As Integer = -1, Optional ByVal parCopyFlag As Boolean = False, Optional parAddZeroData As Boolean = False)
        ' Stays 0 on an empty list, so the first new line then gets 1 as its sub number and group
        ' number.
        Dim intMaxSubNo As Integer = 0
        If objList1DT.Rows.Count > 0 Then
            ' Sorting descending makes row 0 of the view hold the highest acvSubNo of the whole
            ' list, not just of one grid row. That keeps acvMixPayGrpNo unique across the list.
            objList1DT.DefaultView.Sort = " acvSubNo Desc "
            ' The view keeps this descending sort after the call. BindList1Data sets its own sort
            ' before using the view.
            intMaxSubNo = CInt(objList1DT.DefaultView(0).Item("acvSubNo"))
        End If
        Dim intBase As Integer = 0
        Dim objNewRow As DataRow
        ' Becomes True after the first row with a positive amount in this call.
        Dim blnRepeat As Boolean = False
        Dim objCtrl1 As TextBox
        Dim strAcvWhere As String = ""
        With DataGrid2
            ' Without parIndex, every grid row is visited in order. With it, the loop variable is
            ' forced to that row on every pass.
            For I As Integer = 0 To .Items.Count - 1
                ' When parIndex is set, every pass is pinned to that grid row. The Exit For
                ' further down is what ends the loop, so the chosen row must qualify.
                ' BtnSplit_Click passes parAddZeroData True for this reason.
                If parIndex > -1 Then
                    I = parIndex
                End If
                ' The grid amount is read from the formatted box, for example "10,000" becomes
                ' 10000.
                Dim dblTotalMoney As Double = MyExtensionsTools.ExtenNum.ToMyNumberNonFormat(MyWebTools.ObjCtrlTool.GetCtrlVal(.Items(I), "TBdgAcvMoney").ToString)
                If parAddZeroData OrElse dblTotalMoney > 0 Then
                    ' Counts only rows added by this call. For example, with a highest acvSubNo of
                    ' 3 and grid rows 0 and 2 qualifying, they get 4 and 5.
                    intBase += 1
                    Dim strVal As String
                    Dim arVal() As String
                    strVal = MyWebTools.ObjCtrlTool.GetCtrlToolTip(.Items(I), "LBdgAcvNo")
                    arVal = strVal.Split(CChar(":"))
                    ' The new row is added only after all its fields are set, so the Compute below
                    ' does not count it.
                    objNewRow = objList1DT.NewRow
                    objNewRow("acmYear") = arVal(0)
                    objNewRow("acmNo") = arVal(1)
                    objNewRow("acvNo") = arVal(2)
                    objNewRow("acmNo1") = arVal(3)
                    objNewRow("acvNo1") = arVal(4)
                    objNewRow("acmNo2") = arVal(5)
                    objNewRow("acvNo2") = arVal(6)

                    ' This first filter is replaced in both branches below.
                    strAcvWhere = " acmYear=" & arVal(0) & " And acmNo=" & arVal(1) & " And acvNo=" & arVal(2) & " And acmNo1=" & arVal(3) & " And acvNo1=" & arVal(4) & " And acmNo2=" & arVal(5) & " And acvNo2=" & arVal(6)
                    ' Field 8 of the grid key is acpPayNo. A row that already has a payment number
                    ' gets a sub-line under it: acpPayNo1 and acvSubNo1 are set. Otherwise a new
                    ' payment line is made with acpPayNo1 and acvSubNo1 at 0. The matching filter
                    ' is used below to subtract what is already allocated.
                    If Val(arVal(8)) > 0 Then
                        ' For a sub-line, the payment year, number and sub number are copied from
                        ' the grid key, fields 7 to 9.
                        objNewRow("acpPayYear") = arVal(7)
                        objNewRow("acpPayNo") = arVal(8)
                        objNewRow("acvSubNo") = arVal(9)
                        ' acpPayNoNew can still be 0 here. UpdateAddData overwrites acpPayNo1 and
                        ' acpPayNo with acpPayNoNew at save time.
                        objNewRow("acpPayNo1") = acpPayNoNew
                        ' The sub-line number comes from the same counter as the group number.
                        objNewRow("acvSubNo1") = intMaxSubNo + intBase
                        strAcvWhere = " acmYear=" & arVal(0) & " And acmNo=" & arVal(1) & " And acvNo=" & arVal(2) & " And acmNo1=" & arVal(3) & " And acvNo1=" & arVal(4) & " And acmNo2=" & arVal(5) & " And acvNo2=" & arVal(6) & " And acpPayYear=" & arVal(7) & " And acpPayNo=" & arVal(8) & " And acvSubNo=" & arVal(9)

                    Else
                        ' A new payment line takes the session's default year as its payment year.
                        objNewRow("acpPayYear") = MySessionTools.SessionManager.Default_Year
                        objNewRow("acpPayNo") = acpPayNoNew
                        ' The sub number and group number are equal for a new payment line.
                        objNewRow("acvSubNo") = intMaxSubNo + intBase
                        objNewRow("acpPayNo1") = 0
                        objNewRow("acvSubNo1") = 0
                        strAcvWhere = " acmYear=" & arVal(0) & " And acmNo=" & arVal(1) & " And acvNo=" & arVal(2) & " And acmNo1=" & arVal(3) & " And acvNo1=" & arVal(4) & " And acmNo2=" & arVal(5) & " And acvNo2=" & arVal(6) & " And IsNull(acpPayNo1,0)=0 And IsNull(acvSubNo1,0)=0"
                    End If

                    ' Every new line records the session year and the previous payment number,
                    ' which SaveData's event may have set.
                    objNewRow("acpPayYear1") = MySessionTools.SessionManager.Default_Year
                    objNewRow("acpPayNoPrv") = acpPayNoPrv
                    objNewRow("acvMixPayGrpNo") = intMaxSubNo + intBase

                    '// 支出科目
                    objCtrl1 = MyWebTools.ObjCtrlTool.FindCtrl(.Items(I), "TBdgAccKindName")
                    ' The code comes from the grid box tooltip and the name from its value, as
                    ' BindGrid2Data wrote them.
                    objNewRow("acvAccKind") = MyWebTools.ObjCtrlTool.GetCtrlToolTip(objCtrl1)
                    objNewRow("AccKindName") = MyWebTools.ObjCtrlTool.GetCtrlVal(objCtrl1)
                    '// 經費來源
                    objCtrl1 = MyWebTools.ObjCtrlTool.FindCtrl(.Items(I), "TBdgBgtSourName")
                    objNewRow("acvBgtSourceCode") = MyWebTools.ObjCtrlTool.GetCtrlToolTip(objCtrl1)
                    objNewRow("orgName") = MyWebTools.ObjCtrlTool.GetCtrlVal(objCtrl1)

                    '// 業務費分配政策
                    objCtrl1 = MyWebTools.ObjCtrlTool.FindCtrl(.Items(I), "TBdgBgtDepName")
                    objNewRow("acvBgtDepCode") = MyWebTools.ObjCtrlTool.GetCtrlToolTip(objCtrl1)
                    objNewRow("acvBgtDepName") = MyWebTools.ObjCtrlTool.GetCtrlVal(objCtrl1)

                    '// 業務費分類
                    Dim strAcvOutlayYear As String = "0"
                    Dim strBizCode As String = ""
                    Dim strPlanCode As String = ""
                    Dim strOulCode As String = ""
                    Dim arOutput() As String
                    objCtrl1 = MyWebTools.ObjCtrlTool.FindCtrl(.Items(I), "TBdgBizName")
                    ' The Biz tooltip usually has no colon, so this year is 0 until the plan and
                    ' outlay tooltips replace it.
                    SplitString(strAcvOutlayYear, strBizCode, MyWebTools.ObjCtrlTool.GetCtrlToolTip(objCtrl1), ":")
                    objNewRow("acvBizCode") = strBizCode
                    objNewRow("BizName") = MyWebTools.ObjCtrlTool.GetCtrlVal(objCtrl1)
                    objNewRow("acvOutlayYear") = MyExtensionsTools.ExtenNum.ToMyInteger(strAcvOutlayYear)

                    '// 預算科目計畫編號及名稱
                    objCtrl1 = MyWebTools.ObjCtrlTool.FindCtrl(.Items(I), "TBdgPlanName")
                    SplitString(strAcvOutlayYear, strPlanCode, MyWebTools.ObjCtrlTool.GetCtrlToolTip(objCtrl1), ":")        '// 計畫名稱:計畫代號
                    objNewRow("acvPlanCode") = strPlanCode
                    ' Split(" ") converts the string to a Char. For example, "P01 X" stores "X" as
                    ' PlanName.
                    arOutput = MyWebTools.ObjCtrlTool.GetCtrlVal(objCtrl1).Split(" ")
                    If Not UBound(arOutput) < 1 Then
                        objNewRow("PlanName") = arOutput(1)
                    Else
                        objNewRow("PlanName") = arOutput(0)
                    End If
                    objNewRow("acvOutlayYear") = MyExtensionsTools.ExtenNum.ToMyInteger(strAcvOutlayYear)

                    '// 預算科目用途別科目名稱
                    objCtrl1 = MyWebTools.ObjCtrlTool.FindCtrl(.Items(I), "TBdgOulName")
                    SplitString(strAcvOutlayYear, strOulCode, MyWebTools.ObjCtrlTool.GetCtrlToolTip(objCtrl1), ":")
                    objNewRow("acvOutlayCode") = strOulCode
                    arOutput = MyWebTools.ObjCtrlTool.GetCtrlVal(objCtrl1).Split(" ")
                    If Not UBound(arOutput) < 1 Then
                        objNewRow("OulName") = arOutput(1)
                    Else
                        objNewRow("OulName") = arOutput(0)
                    End If
                    ' The outlay tooltip's year is written last, so it is the one kept.
                    objNewRow("acvOutlayYear") = MyExtensionsTools.ExtenNum.ToMyInteger(strAcvOutlayYear)
                    ' Only the first qualifying row in one call gets a prefilled amount. Later
                    ' rows added by the same call leave acvMoney empty. For example, a grid amount
                    ' of 10,000 with 4,000 already in matching lines gives 6,000.
                    If blnRepeat = False Then
                        '要加總控制項的值再減資料中已有的金額
                        objNewRow("acvMoney") = dblTotalMoney - Val(objList1DT.Compute("Sum(acvMoney)", strAcvWhere) & "")
                    End If
                    ' blnRepeat is set only after a row with a positive amount. Zero-amount rows
                    ' added before that do not stop the next row from being prefilled.
                    If dblTotalMoney > 0 Then blnRepeat = True
                    ' The line joins objList1DT. It appears on screen at the next BindList1Data,
                    ' under the grid row that matches the filter used above.
                    objList1DT.Rows.Add(objNewRow)

                    If parIndex > -1 Then
                        ' With parIndex set, this Exit is what ends the loop after the single row
                        ' is added.
                        Exit For
                    End If
                End If
            Next
        End With
    End Sub

    '存檔前的資料檢核（防呆）
    Private Function CheckAllInputData(Optional ByVal parTrans As SqlTransaction = Nothing) As Object
        ' Messages build up across all grid rows, so one call reports every failing row at once.
        Dim strErrMsgs As String = ""
        Dim dblTotalMoney As Double
        Dim objList1DataList As DataList
        '======整批檢核資料=====
        Dim blnKeepFlag As Boolean = False
        Dim objConn As SqlConnection
        ' A connection is opened and closed here only when no transaction is passed in.
        If parTrans Is Nothing Then
            ' NewConn is called with Nothing for both arguments and opened here. The Finally block
            ' below closes it.
            objConn = ToolsFun.MsDbFun.NewConn(Nothing, Nothing)
            objConn.Open()
            blnKeepFlag = True
        Else
            objConn = parTrans.Connection
        End If
        Try
            With DataGrid2
                ' Counter for the DataList items of the current grid row.
                Dim intI As Integer        'datalist迴圈
                Dim dblRequestCaseMoney As Double
                For I As Integer = 0 To .Items.Count - 1
                    objList1DataList = CType(.Items(I).FindControl("DataList1"), DataList)
                    ' Commas are removed before Val, so "10,000" becomes 10000. In editing, this
                    ' is the remaining amount plus this payment's amount, as BindGrid2Data showed
                    ' it.
                    dblRequestCaseMoney = Val(Replace(CType(.Items(I).FindControl("TBdgAcvMoney"), TextBox).Text, ",", ""))
                    dblTotalMoney = 0         '存檔前第一筆資料重新計算
                    ' The line amounts of the grid row plus its adjustment must not exceed the grid
                    ' amount. For example, lines of 6,000 and 3,500 plus an adjustment of 600 make
                    ' 10,100, which fails against 10,000.
                    For intI = 0 To objList1DataList.Items.Count - 1
                        dblTotalMoney += Replace(CType(objList1DataList.Items(intI).FindControl("TBdlAcvMoney"), TextBox).Text, ",", "")
                    Next intI
                    Dim dblAdjustMoney As Double = 0     '增加調整數作扣減
                    Dim TBAdjustMoney As TextBox = CType(.Items(I).FindControl("TBdgAdjustMoney"), TextBox)
                    ' A missing adjustment box counts as 0.
                    If Not (TBAdjustMoney Is Nothing) Then dblAdjustMoney = Val(Replace(TBAdjustMoney.Text, ",", ""))
                    If dblAdjustMoney < 0 Then
                        If strErrMsgs <> "" Then strErrMsgs += vbCrLf
                        ' The message carries the 1-based grid row number I + 1.
                        strErrMsgs += "第" & I + 1 & "筆調整數不得為負數。"
                    End If
                    dblTotalMoney += dblAdjustMoney
                    ' An equal total passes. Only an amount above the grid figure is reported.
                    If dblTotalMoney > dblRequestCaseMoney Then
                        If strErrMsgs <> "" Then strErrMsgs += vbCrLf
                        strErrMsgs += "第" & I + 1 & "筆預算超出原動支剩餘金額。"
                    End If
                Next
            End With
        Finally
            ' Closes the connection only when this method opened it. A connection taken from the
            ' caller's transaction stays open.
            If blnKeepFlag Then objConn.Close()
        End Try
        ' Returns "OK" when nothing failed. Otherwise it returns one message per failed row,
        ' separated by line breaks, and SaveData throws them as one exception.
        If strErrMsgs = "" Then strErrMsgs = "OK"
        ' The result is either exactly "OK" or the collected messages.
        Return strErrMsgs
    End Function

#End Region

#Region "更新資料庫存取程式"
    ''' <summary>
    ''' parTrans is ByRef here, unlike in the other update methods.
    ''' </summary>
    Private Sub UpdateDeductReason(Optional ByRef parTrans As SqlTransaction = Nothing)
        Dim objDBcn As SqlConnection = Nothing
        Dim objDBCmd As SqlCommand = Nothing
        ' When the returned flag is True, this method commits, rolls back and closes by itself.
        ' The code reads parTrans.Connection below, so parTrans is set by the time it gets there.
        Dim blnKeepFlag As Boolean = MyDBTools.DBSQLTool.CheckConnection(objDBCmd, parTrans, objDBcn)
        Try
            '應扣除事由
            Dim strAcpWho6 = txtacpWho6.Text
            Dim strAcpWho26 = txtacpWho26.Text
            Dim strAcpWho36 = txtacpWho36.Text

            Dim strSQLCmd1 As String
            ' Delete and the optional insert run in one batch, so at most one option-6 row is left
            ' for this key. An unchecked box only deletes.
            strSQLCmd1 = "DELETE actPayAttPaidFrom WHERE acmYear=@acmYear AND acmNo=@acmNo AND acmNo1=@acmNo1 AND acpPayYear=@acpPayYear AND acpPayNo=@acpPayNo AND acpPayNo1=@acpPayNo1 AND acpPayNoPrv=@acpPayNoPrv AND acpOption=6 ;" & vbCrLf
            ' The delete always runs first. The checkbox only decides whether a new row is
            ' inserted after it.
            If chkacpOption6.Checked Then strSQLCmd1 &= "INSERT INTO actPayAttPaidFrom (acmYear,acmNo,acmNo1,acpPayYear,acpPayNo,acpPayNo1,acpPayNoPrv,acpOption,acpWho,acpWho2,acpWho3) VALUES (@acmYear,@acmNo,@acmNo1,@acpPayYear,@acpPayNo,@acpPayNo1,@acpPayNoPrv,@acpOption,@acpWho,@acpWho2,@acpWho3)"
            Dim objDBCmd1 As New SqlCommand
            ' The connection is taken from parTrans, the caller's or the one opened above.
            objDBCmd1.Connection = parTrans.Connection
            objDBCmd1.Transaction = parTrans
            objDBCmd1.CommandText = strSQLCmd1
            objDBCmd1.Parameters.AddWithValue("@acmYear", intCtrlAcmYear)
            objDBCmd1.Parameters.AddWithValue("@acmNo", intCtrlAcmNo)
            objDBCmd1.Parameters.AddWithValue("@acmNo1", intCtrlAcmNo1)
            objDBCmd1.Parameters.AddWithValue("@acpPayYear", intCtrlAcpPayYear)
            ' The stored payment number is acpPayNoNew, while acpPayNo1 is fixed at 0.
            objDBCmd1.Parameters.AddWithValue("@acpPayNo", intCtrlAcpPayNoNew)
            objDBCmd1.Parameters.AddWithValue("@acpPayNo1", 0)
            objDBCmd1.Parameters.AddWithValue("@acpPayNoPrv", intCtrlAcpPayNoPrv)
            objDBCmd1.Parameters.AddWithValue("@acpOption", 6)
            ' An empty box is stored as DBNull.
            objDBCmd1.Parameters.AddWithValue("@acpWho", IIf(strAcpWho6 = "", DBNull.Value, strAcpWho6))
            objDBCmd1.Parameters.AddWithValue("@acpWho2", IIf(strAcpWho26 = "", DBNull.Value, strAcpWho26))
            objDBCmd1.Parameters.AddWithValue("@acpWho3", IIf(strAcpWho36 = "", DBNull.Value, strAcpWho36))
            ' GetDBExec runs the delete and the optional insert as one command text.
            MyDBTools.DBSQLTool.GetDBExec(objDBCmd1)
            If blnKeepFlag Then parTrans.Commit()
        Catch ex As Exception
            If blnKeepFlag Then
                parTrans.Rollback()
                ' When this method owns the transaction, an error is shown in a message box and
                ' not rethrown, so SaveData's caller sees no exception.
                MyWebTools.WebMsgBox.Show(ex.Message)
            Else
                Throw ex
            End If
        Finally
            If blnKeepFlag Then
                MyDBTools.DBSQLTool.CloseCn(objDBcn, objDBCmd, parTrans)
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Copies the lines to save from objList1DT into the two tables, replaces the payment numbers,
    ''' and inserts both tables through the data layer with the shared transaction.
    ''' </summary>
    Private Sub UpdateAddData(Optional ByVal parTrans As SqlTransaction = Nothing)

        Dim objDBcn As SqlConnection = Nothing
        Dim objDBCmd As SqlCommand = Nothing
        Dim blnKeepFlag As Boolean = MyDBTools.DBSQLTool.CheckConnection(objDBCmd, parTrans, objDBcn)


        Try
            ' Lines with no sub number go to actPayVisa, and sub-lines go to actPayVisa1. Lines
            ' whose amount and adjustment are both zero are dropped from both.
            objList1DT.DefaultView.RowFilter = " IsNull(acvSubNo,0) >0 And IsNull(acvSubNo1,0)=0  AND (ISNULL(acvMoney, 0)<>0 OR ISNULL(acvAdjustMoney, 0)<>0) "
            '//-------------------------------------------//
            If Not objDTPayVisa Is Nothing Then objDTPayVisa.Clear()
            ' ToTable copies only the rows that pass the current filter into a new table with the
            ' same columns.
            objDTPayVisa = objList1DT.DefaultView.ToTable()
            ' The table name is set to match the target table.
            objDTPayVisa.TableName = "actPayVisa"

            objList1DT.DefaultView.RowFilter = " IsNull(acvSubNo,0) >0 And IsNull(acvSubNo1,0)>0  AND (ISNULL(acvMoney, 0)<>0 OR ISNULL(acvAdjustMoney, 0)<>0) "
            '//-------------------------------------------//
            If Not objDTPayVisa1 Is Nothing Then objDTPayVisa1.Clear()
            ' The view's filter stays on the sub-line filter after this. Later users of
            ' DefaultView set their own filter.
            objDTPayVisa1 = objList1DT.DefaultView.ToTable()
            objDTPayVisa1.TableName = "actPayVisa1"

            ' At save time the new payment number replaces whatever AddListRow put in. acpPayYear
            ' also takes the value of acpPayYear1.
            For Each dr As DataRow In objDTPayVisa.Rows
                ' For example, a line added with acpPayYear1 set to the session year is saved with
                ' that year as acpPayYear, whatever AddListRow put there.
                dr("acpPayYear") = dr("acpPayYear1")
                dr("acpPayNo") = acpPayNoNew
                dr("acpPayNoPrv") = acpPayNoPrv
            Next

            For Each dr As DataRow In objDTPayVisa1.Rows
                dr("acpPayNo1") = acpPayNoNew
                dr("acpPayNoPrv") = acpPayNoPrv
                ' Sub-lines are always stored with a prepaid flag of "0".
                dr("acvPrepayFlag") = "0"
            Next
            ' AcceptChanges marks the rows Unchanged. The insert is requested through the explicit
            ' SqlDMLType rather than row state.
            objDTPayVisa.AcceptChanges()
            ' The actPayVisa insert runs first, then actPayVisa1, both on the same command,
            ' connection and transaction.
            DB.ActMixPay.DAT.DAL.ActPayVisa.AutoUpdateDataToDBSrv(objDTPayVisa, MyAutoUpdateDBData.EnumClass.SqlDMLType.Insert, objDBCmd, objDBcn, parTrans)

            objDTPayVisa1.AcceptChanges()
            DB.ActMixPay.DAT.DAL.ActPayVisa1.AutoUpdateDataToDBSrv(objDTPayVisa1, MyAutoUpdateDBData.EnumClass.SqlDMLType.Insert, objDBCmd, objDBcn, parTrans)

            ' When blnKeepFlag is set, this method commits, rolls back and closes the connection
            ' itself. Otherwise errors are rethrown so the caller's transaction decides.
            If blnKeepFlag Then parTrans.Commit()
        Catch ex As Exception
            If blnKeepFlag Then
                parTrans.Rollback()
                MyWebTools.WebMsgBox.Show(ex.Message)
            Else
                Throw ex

            End If
        Finally
            If blnKeepFlag Then
                MyDBTools.DBSQLTool.CloseCn(objDBcn, objDBCmd, parTrans)
            End If
        End Try

    End Sub
    ''' <summary>
    ''' Removes the lines of the current key from both tables. Owning the transaction or passing
    ''' errors up works the same way as in UpdateAddData.
    ''' </summary>
    Private Sub UpdateDeleteData(Optional ByVal parTrans As SqlTransaction = Nothing)

        Dim objDBcn As SqlConnection = Nothing
        Dim objDBCmd As SqlCommand = Nothing
        Dim blnKeepFlag As Boolean = MyDBTools.DBSQLTool.CheckConnection(objDBCmd, parTrans, objDBcn)

        Try
            ' Removes lines from both tables by acmYear, acmNo, acpPayYear and acpPayNoPrv.
            DB.ActMixPay.DAT.DAL.ActPayVisa.DeleteData(intCtrlAcmYear, intCtrlAcmNo, intCtrlAcpPayYear, intCtrlAcpPayNoPrv, objDBCmd, objDBcn, parTrans)
            DB.ActMixPay.DAT.DAL.ActPayVisa1.DeleteData(intCtrlAcmYear, intCtrlAcmNo, intCtrlAcpPayYear, intCtrlAcpPayNoPrv, objDBCmd, objDBcn, parTrans)
            If blnKeepFlag Then parTrans.Commit()
        Catch ex As Exception
            If blnKeepFlag Then
                parTrans.Rollback()
                MyWebTools.WebMsgBox.Show(ex.Message)
            Else
                Throw ex
            End If
        Finally
            If blnKeepFlag Then
                MyDBTools.DBSQLTool.CloseCn(objDBcn, objDBCmd, parTrans)
            End If
        End Try


    End Sub

    ''' <summary>
    ''' A modify is a delete followed by an insert. When parTrans comes from the caller, both steps
    ''' are rolled back together if either fails.
    ''' </summary>
    Private Sub UpdateEditData(Optional ByVal parTrans As SqlTransaction = Nothing)
        Dim objDBcn As SqlConnection = Nothing
        Dim objDBCmd As SqlCommand = Nothing
        Dim blnKeepFlag As Boolean = MyDBTools.DBSQLTool.CheckConnection(objDBCmd, parTrans, objDBcn)
        Try
            ' A modify is a delete of all payment lines for this key followed by a fresh insert,
            ' both with parTrans.
            UpdateDeleteData(parTrans)
            ' Both inner calls receive the same parTrans, so the delete and the insert share one
            ' transaction.
            UpdateAddData(parTrans)
            If blnKeepFlag Then parTrans.Commit()
        Catch ex As Exception
            If blnKeepFlag Then
                parTrans.Rollback()
                MyWebTools.WebMsgBox.Show(ex.Message)
            Else
                Throw ex
            End If
        Finally
            If blnKeepFlag Then
                MyDBTools.DBSQLTool.CloseCn(objDBcn, objDBCmd, parTrans)
            End If
        End Try

    End Sub

#End Region

    ''' <summary>
    ''' 取得grid2 第一筆 DepCode
    ''' </summary>
    Public ReadOnly Property GetBgtDep As Object
        Get
            ' Reads the tooltip of the first grid row's department box, which is acvBgtDepCode as
            ' set by BindGrid2Data or as posted. It reads the control, not objGrid2DT.
            Dim strDepCode As String = ""
            ' Returns an empty string when the grid has no rows.
            If DataGrid2.Items.Count > 0 Then
                Dim objCtrl1 As TextBox
                objCtrl1 = CType(DataGrid2.Items(0).FindControl("TBdgBgtDepName"), TextBox)
                If Not objCtrl1 Is Nothing Then
                    strDepCode = objCtrl1.ToolTip
                End If
            End If
            Return strDepCode
        End Get
    End Property

    Private Sub SetControlsVisible()
    End Sub
End Class
