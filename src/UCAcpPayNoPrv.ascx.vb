' Lets a page choose which earlier payment write-off round an accounting record is tied to, and
' exposes that round and its matching payment number. The host sets AcmYear, AcmNo and AcmNo1,
' then calls SetUCData to fill the dropdown from that record. Every load, postbacks included,
' looks up the payment number for the chosen round and stores it in the hidden ctl_AcpPayNo field.
' AddData and EditData lock the dropdown, SaveData and CancelData unlock it, and PageAction
' decides at render time whether it is unlocked again.
Imports System.Web
Imports MySessionTools.SessionManager
Imports MyDBTools.DBBaseTool
Imports System.Data.SqlClient
Imports MyWebTools.ObjCtrlTool
Imports DB.ActMixPay.DAT.DAL
Imports System.Web.UI.WebControls

Partial Class UCAcpPayNoPrv
    Inherits System.Web.UI.UserControl

    Private intCtrlAcmYear As Integer
    Private intCtrlAcmNo As Integer
    Private intCtrlAcmNo1 As Integer
    Private objCtrlParamsBox As MyCoreTools.ParamsBox
    Private enuCtrPageAction As MyCoreTools.EnumFun.PageAction

    Public Property PageParamsBox() As MyCoreTools.ParamsBox
        Get
            Return objCtrlParamsBox
        End Get
        Set(ByVal value As MyCoreTools.ParamsBox)
            objCtrlParamsBox = value
        End Set
    End Property
    Public Property PageAction() As MyCoreTools.EnumFun.PageAction
        Get
            Return enuCtrPageAction
        End Get
        Set(ByVal value As MyCoreTools.EnumFun.PageAction)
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
    Public Property acpPayNoPrv() As Integer
        Get
            ' Reads the selected value as an integer. The trailing not-written-off item carries an
            ' empty value.
            Return MyExtensionsTools.ExtenNum.ToMyInteger(DDLAcpPayNoPrv.SelectedValue)
        End Get
        Set(ByVal value As Integer)
            ' The display text passed along is built from the value, so 2 gives the label "第 2 次".
            MyWebTools.DDLTools.SetDDLVal(DDLAcpPayNoPrv, value, "第 " & value & " 次", -1)
        End Set
    End Property
    Public Property acpPayNo() As Integer
        Get
            ' Val turns an empty hidden field into 0, so having no round chosen reads as 0.
            Return Val(ctl_AcpPayNo.Value)
        End Get
        Set(ByVal value As Integer)

        End Set
    End Property
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not IsPostBack Then BtnAddStatus()
        ' This runs on postbacks too, so the hidden field follows whatever round was posted back.
        ' An empty or zero selection clears it.
        If Val(DDLAcpPayNoPrv.SelectedValue & "") > 0 Then
            ctl_AcpPayNo.Value = GetExistAcpPayNo(AcmYear, AcmNo, AcmNo1, Default_Year, DDLAcpPayNoPrv.SelectedValue)
        Else
            ctl_AcpPayNo.Value = ""
        End If
    End Sub
    Private Sub Page_PreRender(sender As Object, e As System.EventArgs) Handles Me.PreRender
        ' In query and delete modes the dropdown is enabled at render time. While adding or
        ' editing it keeps the disabled state that AddData and EditData set.
        If enuCtrPageAction = MyCoreTools.EnumFun.PageAction.QueryData _
                Or enuCtrPageAction = MyCoreTools.EnumFun.PageAction.DeleteData Then
            BtnAddStatus()
        End If
    End Sub
    Private Sub LoadDDLData()
        Dim dt As DataTable
        dt = GetExistAcpPayNoPrv(AcmYear, AcmNo, AcmNo1)
        MyWebTools.DDLTools.BindData(DDLAcpPayNoPrv, dt, , , False, False)
        ' The not-written-off entry is appended after the bound rows, so it is always the last
        ' item, which TxtClear relies on.
        MyWebTools.DDLTools.AddItem(DDLAcpPayNoPrv.Items, "", "未核銷", DDLAcpPayNoPrv.Items.Count)
    End Sub
    Private Function GetExistAcpPayNoPrv(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parAcmNo1 As Integer) As DataTable
        Dim strSQL As String
        Dim dt As DataTable
        ' Null rounds are read as 0. A row whose acpPayNo is null or 0 gets the not-written-off
        ' label, and any other row gets "第 n 次" built from acpPayNo. The sort argument puts the
        ' highest round first.
        strSQL = " Select Distinct IsNull(acpPayNoPrv,0) As acpPayNoPrv, " & _
                " Max(Case When IsNull(acpPayNo,0) =0 Then '未核銷' Else '第 ' + Convert(varchar, IsNull(acpPayNo,0)) + ' 次' End) As acpPayNoPrvName "
        dt = actPayMix.GetAcpPayNoByAcpPayNoPrv(parAcmYear, parAcmNo, parAcmNo1, _
                                    , , _
                                    strSQL, , " IsNull(acpPayNoPrv,0) Desc ")
        Return dt
    End Function
    Private Function GetExistAcpPayNo(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parAcmNo1 As Integer, _
                                      ByVal parAcpPayYear As Integer, ByVal parAcpPayNoPrv As Integer) As Integer
        Dim strSQL As String
        Dim dt As DataTable
        strSQL = " Select Distinct Max(IsNull(acpPayNo,0)) As acpPayNo, Max(IsNull(acpPayNo1,0)) As acpPayNo1 "
        dt = actPayMix.GetSelectDT(parAcmYear, parAcmNo, parAcmNo1, _
                                    parAcpPayYear, parAcpPayNoPrv, _
                                    strSQL, , _
                                    "")
        ' Returns the larger of the two maxima. For example, acpPayNo 3 and acpPayNo1 5 give 5.
        ' Equal values return acpPayNo1, and no rows give 0.
        If dt.Rows.Count > 0 Then
            If dt.Rows(0).Item("acpPayNo") > dt.Rows(0).Item("acpPayNo1") Then
                Return dt.Rows(0).Item("acpPayNo")
            Else
                Return dt.Rows(0).Item("acpPayNo1")
            End If
        Else
            Return 0
        End If
    End Function
    ''' <summary>
    ''' Call this only after AcmYear, AcmNo and AcmNo1 are set, because the query is keyed on them.
    ''' </summary>
    Public Sub SetUCData()
        LoadDDLData()
    End Sub
    Public Sub BtnAddStatus()
        SetCtrlEnabled(Me, "DDLAcpPayNoPrv", True)
    End Sub
    Public Sub BtnSaveStatus()
        SetCtrlEnabled(Me, "DDLAcpPayNoPrv", False)
    End Sub
    Public Sub TxtClear(Optional ByVal parReSetFlag As Boolean = False)
        ' Selects the trailing not-written-off item. With an empty list the index becomes -1.
        DDLAcpPayNoPrv.SelectedIndex = DDLAcpPayNoPrv.Items.Count - 1
    End Sub
    ''' <summary>
    ''' Resets the selection to the not-written-off item before locking the dropdown. EditData locks
    ''' it but keeps the current choice.
    ''' </summary>
    Public Sub AddData()
        TxtClear(True)
        BtnSaveStatus()
    End Sub
    Public Sub EditData()
        BtnSaveStatus()
    End Sub
    Public Sub DeleteData(Optional ByVal parSqlCm As SqlCommand = Nothing, Optional ByVal parTrans As SqlTransaction = Nothing)
    End Sub
    ''' <summary>
    ''' Saving unlocks the dropdown, as cancelling does.
    ''' </summary>
    Public Sub SaveData(Optional ByVal parSqlCm As SqlCommand = Nothing, Optional ByRef parTrans As SqlTransaction = Nothing)
        BtnAddStatus()
    End Sub
    Public Sub CancelData()
        BtnAddStatus()
    End Sub

End Class
