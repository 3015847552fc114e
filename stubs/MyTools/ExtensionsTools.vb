' Stand-in for the maker's MyExtensionsTools, MyEnumTools and MyLibrary libraries: only the members
' the controls call, written from their callers.
Imports System.Runtime.CompilerServices

Namespace MyExtensionsTools
    ''' <summary>Numbers typed or shown with thousands separators; a blank or non-number counts as 0.</summary>
    Public Module ExtenNum
        Public Function ToMyNumberNonFormat(ByVal parValue As String) As Double
            Dim strValue As String = (parValue & "").Replace(",", "").Trim
            If IsNumeric(strValue) Then Return CDbl(strValue)
            Return 0
        End Function

        Public Function ToMyInteger(ByVal parValue As String) As Integer
            Return CInt(ToMyNumberNonFormat(parValue))
        End Function

        Public Function ToMyDouble(ByVal parValue As String) As Double
            Return ToMyNumberNonFormat(parValue)
        End Function

        Public Function ToMyNumberFormat(ByVal parValue As String) As String
            Return ToMyNumberNonFormat(parValue).ToString("#,0")
        End Function
    End Module

    Public Module ExtenBoolean
        <Extension()>
        Public Function ToMyBoolean(ByVal parValue As String) As Boolean
            Dim strValue As String = (parValue & "").Trim.ToLower
            Return strValue = "1" OrElse strValue = "true"
        End Function
    End Module

    Public Module ExtenDate
        ''' <summary>The date as "yyy/MM/dd" with the ROC year (the year less 1911).</summary>
        <Extension()>
        Public Function ToMyChineseDate(ByVal parDate As Date) As String
            Return String.Format("{0:000}/{1:00}/{2:00}", parDate.Year - 1911, parDate.Month, parDate.Day)
        End Function
    End Module
End Namespace

Namespace MyEnumTools
    Public Class EnumExt
        Public Enum ControlValueType
            Text = 0
            NumericValue = 1
            Number = NumericValue
        End Enum
    End Class
End Namespace

Namespace MyLibrary
    ''' <summary>Control helpers, called as functions; MyLibrary.WebControlExt holds their extension form.</summary>
    Public Module WebControlFun
        ''' <summary>Finds the control in the container's naming scope or, failing that, among its descendants.</summary>
        Public Function FindControlEx(ByVal parCtrl As Control, ByVal parID As String) As Control
            If parCtrl Is Nothing Then Return Nothing
            Dim objFound As Control = parCtrl.FindControl(parID)
            If objFound IsNot Nothing Then Return objFound
            For Each objChild As Control In parCtrl.Controls
                objFound = FindControlEx(objChild, parID)
                If objFound IsNot Nothing Then Return objFound
            Next
            Return Nothing
        End Function

        Public Function GetControlValue(ByVal parCtrl As Control, ByVal parID As String,
                                        Optional ByVal parType As MyEnumTools.EnumExt.ControlValueType = MyEnumTools.EnumExt.ControlValueType.Text) As String
            Dim strValue As String = MyWebTools.ObjCtrlTool.GetCtrlVal(FindControlEx(parCtrl, parID))
            If parType = MyEnumTools.EnumExt.ControlValueType.NumericValue Then
                Return MyExtensionsTools.ExtenNum.ToMyNumberNonFormat(strValue).ToString
            End If
            Return strValue
        End Function

        Public Sub SetControlValue(ByVal parCtrl As Control, ByVal parID As String, ByVal parValue As String)
            MyWebTools.ObjCtrlTool.SetCtrlVal(FindControlEx(parCtrl, parID), parValue)
        End Sub

        Public Sub SetControlVisible(ByVal parCtrl As Control, ByVal parID As String, ByVal parVisible As Boolean)
            MyWebTools.ObjCtrlTool.SetCtrlVisible(FindControlEx(parCtrl, parID), parVisible)
        End Sub

        Public Function GetBoolean(ByVal parValue As String) As Boolean
            Return MyExtensionsTools.ExtenBoolean.ToMyBoolean(parValue)
        End Function

        Public Function GetDecimal(ByVal parValue As String) As Decimal
            Return CDec(MyExtensionsTools.ExtenNum.ToMyNumberNonFormat(parValue))
        End Function

        ''' <summary>The part at the index (0 first) of the text split by the separator; "" past the end.</summary>
        Public Function GetSplitFragment(ByVal parValue As String, ByVal parSeparator As String, ByVal parIndex As Integer) As String
            Dim arParts() As String = (parValue & "").Split(New String() {parSeparator}, StringSplitOptions.None)
            If parIndex < arParts.Length Then Return arParts(parIndex)
            Return ""
        End Function
    End Module
End Namespace

Namespace MyLibrary.WebControlExt
    ''' <summary>The extension form of MyLibrary.WebControlFun, for the files that import this namespace.</summary>
    Public Module WebControlExtension
        <Extension()>
        Public Function FindControlEx(ByVal parCtrl As Control, ByVal parID As String) As Control
            Return WebControlFun.FindControlEx(parCtrl, parID)
        End Function

        <Extension()>
        Public Function GetControlValue(ByVal parCtrl As Control, ByVal parID As String,
                                        Optional ByVal parType As MyEnumTools.EnumExt.ControlValueType = MyEnumTools.EnumExt.ControlValueType.Text) As String
            Return WebControlFun.GetControlValue(parCtrl, parID, parType)
        End Function

        <Extension()>
        Public Sub SetControlValue(ByVal parCtrl As Control, ByVal parID As String, ByVal parValue As String)
            WebControlFun.SetControlValue(parCtrl, parID, parValue)
        End Sub

        <Extension()>
        Public Sub SetControlVisible(ByVal parCtrl As Control, ByVal parID As String, ByVal parVisible As Boolean)
            WebControlFun.SetControlVisible(parCtrl, parID, parVisible)
        End Sub

        <Extension()>
        Public Function GetBoolean(ByVal parValue As String) As Boolean
            Return WebControlFun.GetBoolean(parValue)
        End Function

        <Extension()>
        Public Function GetDecimal(ByVal parValue As String) As Decimal
            Return WebControlFun.GetDecimal(parValue)
        End Function

        <Extension()>
        Public Function GetSplitFragment(ByVal parValue As String, ByVal parSeparator As String, ByVal parIndex As Integer) As String
            Return WebControlFun.GetSplitFragment(parValue, parSeparator, parIndex)
        End Function
    End Module
End Namespace
