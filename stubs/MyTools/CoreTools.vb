' Stand-in for the maker's MyCoreTools, MySessionTools and MyClassLibrary libraries: only the members
' the controls call, written from their callers.
Imports System.Collections.Specialized

Namespace MyCoreTools
    ''' <summary>The menu's parameters, built by the host page from the query string.</summary>
    Public Class ParamsBox
        Private ReadOnly objValues As New NameValueCollection

        Public Sub New(ByVal parValues As NameValueCollection)
            objValues.Add(parValues)
        End Sub

        Default Public ReadOnly Property Item(ByVal parKey As String) As String
            Get
                Return objValues(parKey)
            End Get
        End Property

        Public Function Get_AcmKidNum() As String
            Return Item("AcmKidNum")
        End Function

        Public Function Get_EnableMarkDate() As String
            Return Item("EnableMarkDate")
        End Function

        Public Function Get_EnableWorkUserName() As String
            Return Item("EnableWorkUserName")
        End Function

        Public Function Get_Mode() As String
            Return Item("mod")
        End Function
    End Class

    Public Class EnumFun
        ''' <summary>Modify is the name some controls use for Edit: one host action reaches all.</summary>
        Public Enum PageAction
            QueryData = 0
            Add = 1
            Edit = 2
            Modify = Edit
            DeleteData = 3
            Undo = 4
        End Enum
    End Class
End Namespace

Namespace MySessionTools
    ''' <summary>The signed-in user's values, read from the session that the sign-in filled.</summary>
    Public Module SessionManager
        Public ReadOnly Property Default_Year As Integer
            Get
                Return Val(HttpContext.Current.Session("Default_Year") & "")
            End Get
        End Property

        Public ReadOnly Property Default_UserName As String
            Get
                Return HttpContext.Current.Session("Default_UserName") & ""
            End Get
        End Property

        Public ReadOnly Property Login_UserName As String
            Get
                Return HttpContext.Current.Session("Login_UserName") & ""
            End Get
        End Property
    End Module
End Namespace

Namespace MyClassLibrary
    Public Class GetMenuMnuMode
        ''' <summary>The current menu's setting, from the query string.</summary>
        Public Shared Function GetMenuModeKeyVal(ByVal parKey As String) As String
            Return HttpContext.Current.Request.QueryString(parKey) & ""
        End Function
    End Class
End Namespace
