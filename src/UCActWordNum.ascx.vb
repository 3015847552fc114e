' A user control that shows one apply-data record. The host page sets the year, the two number
' keys and the params box before rendering. On PreRender the control queries the record by those
' keys and the params box's kid-number list, then binds the first row to its child controls by
' their attributes. The word-number value goes straight to and from the child control named
' ctl_AcmWordNum. The add, edit, delete and cancel entry points pass work on to the button-status
' and update routines.
Imports MyLibrary.DB.ActMain
Imports MyCoreTools
Imports MyWebTools
Imports ToolsFun
Imports System.Web.UI.WebControls
Imports MyDBTools

Imports DB.ActMain.DAT
Imports DB.ActMixPay.DAT
Imports MyLibrary.DB.ActMixPay.DAT
Imports DB.LSBAct.DAT
Imports DB.Base.BIZ
Imports System.Web.UI
Imports System.Data.SqlClient

Partial Class UCActWordNum
    Inherits System.Web.UI.UserControl

    ''' <summary>
    ''' These three key fields are set only through their properties and are passed, in this order,
    ''' as the query keys in Page_PreRender.
    ''' </summary>
    Private intCtrlAcmYear As Integer
    Private intCtrlAcmNo As Integer
    Private intCtrlAcmNo1 As Integer
    Private objCtrlParamsBox As ParamsBox
    Private enuCtrPageAction As EnumFun.PageAction
    Private strCtrlAcmWordNum As String

    Public Property PageParamsBox() As ParamsBox
        Get
            Return objCtrlParamsBox
        End Get
        Set(ByVal value As ParamsBox)
            objCtrlParamsBox = value
        End Set
    End Property

    Public Property PageAction() As EnumFun.PageAction
        Get
            Return enuCtrPageAction
        End Get
        Set(ByVal value As EnumFun.PageAction)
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


    Public Property AcmWordNum() As String
        Get
            ' The getter always re-reads the child control, so it returns the user's edits after
            ' postback rather than the last value set.
            Me.strCtrlAcmWordNum = ObjCtrlTool.GetCtrlVal(Me, _
                                    "ctl_AcmWordNum")
            Return Me.strCtrlAcmWordNum
        End Get
        Set(ByVal value As String)
            Me.strCtrlAcmWordNum = value
            ' The setter stores the value and also pushes it into the child control, so the two
            ' stay equal until the user edits the box.
            ObjCtrlTool.SetCtrlVal(Me, "ctl_AcmWordNum", strCtrlAcmWordNum)
        End Set
    End Property


    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

    End Sub

    Private Sub Page_PreRender(sender As Object, e As System.EventArgs) Handles Me.PreRender
        Dim dtApplyData As DataTable
        Dim strAryKidNums() As String
        ' PageParamsBox must be assigned before PreRender, because it is read here without a null
        ' check.
        Dim strKidNum As String = Me.objCtrlParamsBox.Get_AcmKidNum()

        ' When the kid-number list is Nothing, strKidNum stays Nothing and is passed to the query
        ' as it is.
        If Me.objCtrlParamsBox.Get_AcmKidNum IsNot Nothing Then
            strAryKidNums = Me.objCtrlParamsBox.Get_AcmKidNum().Split(New String() {","}, System.StringSplitOptions.None)
            strKidNum = String.Join(",", strAryKidNums)
        End If

        dtApplyData = ActApplyData.GetSelectDT(Me.AcmYear, Me.AcmNo, Me.AcmNo1, strKidNum)

        ' An empty result gets one blank row, so Rows(0) below always exists and the controls are
        ' filled with empty values instead of throwing.
        If dtApplyData.Rows.Count = 0 Then
            dtApplyData.Rows.Add(dtApplyData.NewRow)
        End If
        MyAutoDataCollection.CollectByAttributes.SingleData.SetDataToCtrl(Me, dtApplyData.Rows(0))
    End Sub

    Private Sub CheckBtnFun()
    End Sub

    Private Sub LoadDDLData(Optional ByVal parDepCode As String = Nothing)
    End Sub


    Public Sub AddData()
        ' Inputs are cleared before the buttons switch to add status, so a new record starts
        ' blank.
        Me.TxtClear()
        Me.BtnAddStatus()
    End Sub

    Public Sub EditData()
        Me.BtnAddStatus()
    End Sub

    Public Sub DeleteData(Optional ByVal parSqlCm As SqlCommand = Nothing, _
                             Optional ByVal parTrans As SqlTransaction = Nothing)
        ' The optional command and transaction let the delete run inside a caller's transaction.
        Me.UpdateDeleteData(parSqlCm, parTrans)
    End Sub

    ''' <summary>
    ''' The ByRef parameter lets a handler pass the flag value back to the code that raises the
    ''' event.
    ''' </summary>
    Public Event GetAutoPrePayFlag(ByRef parAcpAutoPrePayFlag As String)
    Public Sub SaveData(Optional ByVal parSqlCm As SqlCommand = Nothing, _
                            Optional ByVal parTrans As SqlTransaction = Nothing)

    End Sub

    Public Sub CancelData()
        Me.BtnSaveStatus()
    End Sub

    Public Sub BtnAddStatus()
    End Sub

    Public Sub BtnSaveStatus()
    End Sub

    Public Sub TxtClear()
    End Sub

    Private Sub LoadGrid2Data()
    End Sub

    Private Sub BindGrid2Data()
    End Sub

    Public Sub SaveGrid2Data()
    End Sub


    Private Function CheckAllInputData(Optional ByVal parTrans As SqlTransaction = Nothing)
    End Function

    Private Function UpdateAddData(Optional ByVal parTrans As SqlTransaction = Nothing)

    End Function

    Private Function UpdateDeleteData(Optional ByVal parSqlCm As SqlCommand = Nothing, Optional ByVal parTrans As SqlTransaction = Nothing) As String

    End Function

    Private Function UpdateEditData(Optional ByVal parTrans As SqlTransaction = Nothing) As String

    End Function

End Class
