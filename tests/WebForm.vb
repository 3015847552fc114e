Imports System.Net
Imports System.Net.Http
Imports AngleSharp.Dom
Imports AngleSharp.Html.Dom
Imports AngleSharp.Html.Parser

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>The example page as a browser sees it: opened with a query string, then its form posted back
''' with the hidden fields, what the user typed and the button pressed. Each instance is one user session.</summary>
Public Class WebForm
    Private ReadOnly objClient As New HttpClient(New HttpClientHandler With {.CookieContainer = New CookieContainer})
    Private ReadOnly objTyped As New Dictionary(Of String, String)
    Private strUrl As String
    Public Document As IHtmlDocument

    Public Sub New(ByVal parQuery As String)
        strUrl = Environment.GetEnvironmentVariable("WEB_URL") & "/Default.aspx?" & parQuery
        Load(objClient.GetAsync(strUrl).Result)
    End Sub

    Private Sub Load(ByVal parResponse As HttpResponseMessage)
        Dim strHtml As String = parResponse.Content.ReadAsStringAsync().Result
        Assert.True(parResponse.IsSuccessStatusCode, strHtml)
        Document = New HtmlParser().ParseDocument(strHtml)
        objTyped.Clear()
    End Sub

    ''' <summary>The element whose id or name ends with the text (both carry the naming containers in front).</summary>
    Public Function Find(ByVal parIdEnd As String) As IElement
        Dim objFound As IElement = Document.All.FirstOrDefault(Function(e) (e.Id & "").EndsWith(parIdEnd) OrElse (e.GetAttribute("name") & "").EndsWith(parIdEnd))
        Assert.True(objFound IsNot Nothing, "no element " & parIdEnd)
        Return objFound
    End Function

    ''' <summary>The elements whose name holds the text, in page order.</summary>
    Public Function FindAll(ByVal parIdPart As String) As List(Of IElement)
        Return Document.All.Where(Function(e) (e.GetAttribute("name") & "").Contains(parIdPart)).ToList
    End Function

    ''' <summary>What the element shows: a box's text, a list's selected value, "True"/"False" for a check box.</summary>
    Public Function Value(ByVal parIdEnd As String) As String
        Return ValueOf(Find(parIdEnd))
    End Function

    Public Shared Function ValueOf(ByVal parElement As IElement) As String
        Select Case True
            Case TypeOf parElement Is IHtmlSelectElement
                Dim objSelect As IHtmlSelectElement = parElement
                Return If(objSelect.SelectedIndex < 0, "", objSelect.Value)
            Case TypeOf parElement Is IHtmlInputElement AndAlso CType(parElement, IHtmlInputElement).Type = "checkbox"
                Return CType(parElement, IHtmlInputElement).IsChecked.ToString
            Case TypeOf parElement Is IHtmlInputElement
                Return CType(parElement, IHtmlInputElement).Value
            Case Else
                Return parElement.TextContent.Trim
        End Select
    End Function

    Public Function Enabled(ByVal parIdEnd As String) As Boolean
        Return Not Find(parIdEnd).HasAttribute("disabled")
    End Function

    ''' <summary>Types into a box, picks a list's value, or ticks ("True") or clears a check box.</summary>
    Public Sub Type(ByVal parIdEnd As String, ByVal parValue As String)
        TypeInto(Find(parIdEnd), parValue)
    End Sub

    Public Sub TypeInto(ByVal parElement As IElement, ByVal parValue As String)
        objTyped(parElement.GetAttribute("name")) = parValue
    End Sub

    ''' <summary>Presses the button whose name ends with the text.</summary>
    Public Sub Click(ByVal parNameEnd As String)
        Dim objButton As IElement = Document.QuerySelectorAll("input[type=submit]").First(Function(e) e.GetAttribute("name").EndsWith(parNameEnd))
        Post(objButton.GetAttribute("name"), objButton.GetAttribute("value"), "")
    End Sub

    ''' <summary>Picks a value in a list that posts back when it changes.</summary>
    Public Sub Choose(ByVal parIdEnd As String, ByVal parValue As String)
        Dim objList As IElement = Find(parIdEnd)
        TypeInto(objList, parValue)
        Post(Nothing, Nothing, objList.GetAttribute("name"))
    End Sub

    Private Sub Post(ByVal parButton As String, ByVal parButtonValue As String, ByVal parEventTarget As String)
        Dim lstFields As New List(Of KeyValuePair(Of String, String))
        For Each objElement As IElement In Document.QuerySelectorAll("form input, form select, form textarea")
            Dim strName As String = objElement.GetAttribute("name")
            Dim strType As String = (objElement.GetAttribute("type") & "").ToLower
            If strName Is Nothing OrElse objElement.HasAttribute("disabled") OrElse strType = "submit" OrElse strType = "button" Then Continue For
            Dim strValue As String = If(objTyped.ContainsKey(strName), objTyped(strName), ValueOf(objElement))
            If strName = "__EVENTTARGET" Then strValue = parEventTarget
            If strType = "checkbox" Then
                If strValue <> "True" Then Continue For
                strValue = "on"
            End If
            lstFields.Add(New KeyValuePair(Of String, String)(strName, strValue))
        Next
        If parButton IsNot Nothing Then lstFields.Add(New KeyValuePair(Of String, String)(parButton, parButtonValue))
        Load(objClient.PostAsync(strUrl, New FormUrlEncodedContent(lstFields)).Result)
    End Sub

    ''' <summary>The text of the alert the page shows when it loads, or "" when it shows none.</summary>
    Public ReadOnly Property Alert As String
        Get
            Dim objMatch = Text.RegularExpressions.Regex.Match(Document.Source.Text, "alert\('((?:[^'\\]|\\.)*)'\);")
            Return If(objMatch.Success, Text.RegularExpressions.Regex.Unescape(objMatch.Groups(1).Value), "")
        End Get
    End Property
End Class
