' Stand-in for the maker's MyWebTools and MyAutoDataCollection libraries: only the members the
' controls call, written from their callers.

Namespace MyWebTools
    ''' <summary>Finds, reads and sets controls by container and ID, or by the control itself.</summary>
    Public Module ObjCtrlTool
        Public Function FindCtrl(ByVal parContainer As Control, ByVal parID As String) As Control
            Return MyLibrary.WebControlFun.FindControlEx(parContainer, parID)
        End Function

        Public Function GetCtrlVal(ByVal parCtrl As Object) As String
            If TypeOf parCtrl Is CheckBox Then Return CType(parCtrl, CheckBox).Checked.ToString
            If TypeOf parCtrl Is ListControl Then Return CType(parCtrl, ListControl).SelectedValue
            If TypeOf parCtrl Is ITextControl Then Return CType(parCtrl, ITextControl).Text
            If TypeOf parCtrl Is HtmlInputControl Then Return CType(parCtrl, HtmlInputControl).Value
            Return ""
        End Function

        Public Function GetCtrlVal(ByVal parContainer As Control, ByVal parID As String) As String
            Return GetCtrlVal(FindCtrl(parContainer, parID))
        End Function

        Public Sub SetCtrlVal(ByVal parCtrl As Object, ByVal parValue As Object)
            Dim strValue As String = If(IsDBNull(parValue), "", parValue & "")
            If TypeOf parCtrl Is CheckBox Then
                CType(parCtrl, CheckBox).Checked = MyExtensionsTools.ExtenBoolean.ToMyBoolean(strValue)
            ElseIf TypeOf parCtrl Is ListControl Then
                Dim objList As ListControl = parCtrl
                objList.ClearSelection()
                Dim objItem As ListItem = objList.Items.FindByValue(strValue)
                If objItem IsNot Nothing Then objItem.Selected = True
            ElseIf TypeOf parCtrl Is ITextControl Then
                CType(parCtrl, ITextControl).Text = strValue
            ElseIf TypeOf parCtrl Is HtmlInputControl Then
                CType(parCtrl, HtmlInputControl).Value = strValue
            End If
        End Sub

        Public Sub SetCtrlVal(ByVal parContainer As Control, ByVal parID As String, ByVal parValue As Object)
            SetCtrlVal(FindCtrl(parContainer, parID), parValue)
        End Sub

        Public Function GetCtrlToolTip(ByVal parCtrl As Object) As String
            If TypeOf parCtrl Is WebControl Then Return CType(parCtrl, WebControl).ToolTip
            If TypeOf parCtrl Is HtmlControl Then Return CType(parCtrl, HtmlControl).Attributes("title") & ""
            Return ""
        End Function

        Public Function GetCtrlToolTip(ByVal parContainer As Control, ByVal parID As String) As String
            Return GetCtrlToolTip(FindCtrl(parContainer, parID))
        End Function

        Public Sub SetCtrlToolTip(ByVal parCtrl As Object, ByVal parValue As Object)
            Dim strValue As String = If(IsDBNull(parValue), "", parValue & "")
            If TypeOf parCtrl Is WebControl Then
                CType(parCtrl, WebControl).ToolTip = strValue
            ElseIf TypeOf parCtrl Is HtmlControl Then
                CType(parCtrl, HtmlControl).Attributes("title") = strValue
            End If
        End Sub

        Public Sub SetCtrlToolTip(ByVal parContainer As Control, ByVal parID As String, ByVal parValue As Object)
            SetCtrlToolTip(FindCtrl(parContainer, parID), parValue)
        End Sub

        Public Sub SetCtrlEnabled(ByVal parCtrl As Object, ByVal parEnabled As Boolean)
            If TypeOf parCtrl Is WebControl Then
                CType(parCtrl, WebControl).Enabled = parEnabled
            ElseIf TypeOf parCtrl Is HtmlControl Then
                CType(parCtrl, HtmlControl).Disabled = Not parEnabled
            End If
        End Sub

        Public Sub SetCtrlEnabled(ByVal parContainer As Control, ByVal parID As String, ByVal parEnabled As Boolean)
            SetCtrlEnabled(FindCtrl(parContainer, parID), parEnabled)
        End Sub

        Public Sub SetCtrlVisible(ByVal parCtrl As Object, ByVal parVisible As Boolean)
            If TypeOf parCtrl Is Control Then CType(parCtrl, Control).Visible = parVisible
        End Sub
    End Module

    Public Module DDLTools
        ''' <summary>Fills the list from the table: the value from parValueField (else the first column),
        ''' the text from parTextField (else the second column).</summary>
        Public Sub BindData(ByVal parDDL As DropDownList, ByVal parDT As DataTable,
                            Optional ByVal parTextField As String = Nothing, Optional ByVal parValueField As String = Nothing,
                            Optional ByVal parAddBlank As Boolean = False, Optional ByVal parKeepItems As Boolean = False)
            If Not parKeepItems Then parDDL.Items.Clear()
            If parAddBlank Then parDDL.Items.Add(New ListItem("", ""))
            If parDT Is Nothing Then Return
            Dim intText As Integer = Math.Min(1, parDT.Columns.Count - 1)
            For Each objRow As DataRow In parDT.Rows
                Dim strText As String = If(parTextField Is Nothing, objRow(intText), objRow(parTextField)) & ""
                Dim strValue As String = If(parValueField Is Nothing, objRow(0), objRow(parValueField)) & ""
                parDDL.Items.Add(New ListItem(strText, strValue))
            Next
        End Sub

        ''' <summary>Adds the item at the index, or at the end when the index is -1.</summary>
        Public Sub AddItem(ByVal parItems As ListItemCollection, ByVal parValue As String, ByVal parText As String,
                           Optional ByVal parIndex As Integer = -1)
            Dim objItem As New ListItem(parText, parValue)
            If parIndex < 0 OrElse parIndex > parItems.Count Then
                parItems.Add(objItem)
            Else
                parItems.Insert(parIndex, objItem)
            End If
        End Sub

        ''' <summary>Selects the value, adding the item (with the text, at the index) when it is missing.</summary>
        Public Sub SetDDLVal(ByVal parItems As ListItemCollection, ByVal parValue As Object,
                             Optional ByVal parText As String = Nothing, Optional ByVal parIndex As Integer = -1)
            Dim strValue As String = If(IsDBNull(parValue), "", parValue & "")
            For Each objOld As ListItem In parItems
                objOld.Selected = False
            Next
            Dim objItem As ListItem = parItems.FindByValue(strValue)
            If objItem Is Nothing Then
                AddItem(parItems, strValue, If(parText, strValue), parIndex)
                objItem = parItems.FindByValue(strValue)
            End If
            objItem.Selected = True
        End Sub

        Public Sub SetDDLVal(ByVal parDDL As DropDownList, ByVal parValue As Object,
                             Optional ByVal parText As String = Nothing, Optional ByVal parIndex As Integer = -1)
            SetDDLVal(parDDL.Items, parValue, parText, parIndex)
        End Sub
    End Module

    Public Class WebMsgBox
        ''' <summary>Shows the message in an alert when the current page loads in the browser.</summary>
        Public Shared Sub Show(ByVal parMessage As String)
            Dim objPage As Page = TryCast(HttpContext.Current.Handler, Page)
            If objPage Is Nothing Then Return
            objPage.ClientScript.RegisterStartupScript(GetType(WebMsgBox), Guid.NewGuid.ToString,
                "alert('" & HttpUtility.JavaScriptStringEncode(parMessage) & "');", True)
        End Sub
    End Class
End Namespace

Namespace MyAutoDataCollection.CollectByAttributes
    ''' <summary>Binds one data row to the controls whose ID is "ctl_" and the column's name.</summary>
    Public Module SingleData
        Private Const strPrefix As String = "ctl_"

        Private Sub FindBound(ByVal parCtrl As Control, ByVal parTable As DataTable, ByVal parFound As Dictionary(Of Control, String))
            For Each objChild As Control In parCtrl.Controls
                Dim strID As String = objChild.ID & ""
                If strID.StartsWith(strPrefix, StringComparison.OrdinalIgnoreCase) AndAlso
                   parTable.Columns.Contains(strID.Substring(strPrefix.Length)) Then
                    parFound.Add(objChild, strID.Substring(strPrefix.Length))
                End If
                FindBound(objChild, parTable, parFound)
            Next
        End Sub

        Private Function BoundControls(ByVal parContainer As Control, ByVal parTable As DataTable) As Dictionary(Of Control, String)
            Dim objFound As New Dictionary(Of Control, String)
            FindBound(parContainer, parTable, objFound)
            Return objFound
        End Function

        ''' <summary>Adds one row to the table from the controls; an empty control gives DBNull.</summary>
        Public Sub CollectData(ByVal parContainer As Control, ByVal parTable As DataTable)
            Dim objRow As DataRow = parTable.NewRow
            For Each objPair In BoundControls(parContainer, parTable)
                Dim strValue As String = MyWebTools.ObjCtrlTool.GetCtrlVal(objPair.Key)
                objRow(objPair.Value) = If(strValue = "", DBNull.Value, CObj(strValue))
            Next
            parTable.Rows.Add(objRow)
        End Sub

        Public Sub SetDataToCtrl(ByVal parContainer As Control, ByVal parRow As DataRow)
            For Each objPair In BoundControls(parContainer, parRow.Table)
                MyWebTools.ObjCtrlTool.SetCtrlVal(objPair.Key, parRow(objPair.Value))
            Next
        End Sub

        Public Sub ClearCtrlData(ByVal parContainer As Control, ByVal parTable As DataTable)
            For Each objPair In BoundControls(parContainer, parTable)
                MyWebTools.ObjCtrlTool.SetCtrlVal(objPair.Key, "")
            Next
        End Sub
    End Module
End Namespace
