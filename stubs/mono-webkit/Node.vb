''' <summary>
''' A page of the stand-in browser engine, or one of its tags: the page keeps its source as received and
''' the tags found in it, each with its attributes and the form that holds it.
''' </summary>
Public Class Node
    Implements IDocument, IElement

    Private ReadOnly Browser As Engine
    Friend ReadOnly Url As String
    Private ReadOnly Source As String
    Private ReadOnly Tag As String = ""
    Private ReadOnly Values As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly Elements As New ElementList
    Private Page As Node
    Private Form As Node
    Private Clicked As Node

    Friend Sub New(ByVal browser As Engine, ByVal url As String, ByVal source As String)
        Me.Browser = browser
        Me.Url = url
        Me.Source = source
        Page = Me
        Dim form As Node = Nothing
        For Each found As Match In Regex.Matches(source, "<([a-zA-Z]+)([^>]*)>")
            Dim element As New Node(Me, found.Groups(1).Value, found.Value)
            For Each attribute As Match In Regex.Matches(found.Groups(2).Value, "([\w-]+)(?:\s*=\s*(?:""([^""]*)""|'([^']*)'|([^\s""'>]+)))?")
                element.Values(attribute.Groups(1).Value) = WebUtility.HtmlDecode(attribute.Groups(2).Value & attribute.Groups(3).Value & attribute.Groups(4).Value)
            Next
            If element.Tag.Equals("form", StringComparison.OrdinalIgnoreCase) Then form = element
            element.Form = form
            Elements.Add(element)
        Next
    End Sub

    Private Sub New(ByVal page As Node, ByVal tag As String, ByVal source As String)
        Browser = page.Browser
        Url = page.Url
        Me.Page = page
        Me.Tag = tag
        Me.Source = source
    End Sub

    ''' <summary>
    ''' On a tag this searches the tag's own list, which only the page's constructor fills, so a tag
    ''' always gives an empty collection, while a DOM element's getElementsByTagName gives its
    ''' matching descendants.
    ''' </summary>
    Public Function GetElementsByTagName(ByVal tag As String) As IElementCollection Implements IDocument.GetElementsByTagName, IElement.GetElementsByTagName
        Dim found As New ElementList
        found.AddRange(Elements.Cast(Of Node).Where(Function(e) e.Tag.Equals(tag, StringComparison.OrdinalIgnoreCase)).ToList())
        Return found
    End Function

    Public Function GetAttribute(ByVal name As String) As String Implements IElement.GetAttribute
        Dim value As String = Nothing
        Return If(Values.TryGetValue(name, value), value, "")
    End Function

    Public Sub SetAttribute(ByVal name As String, ByVal value As String) Implements IElement.SetAttribute
        Values(name) = value
    End Sub

    Public Function HasAttribute(ByVal name As String) As Boolean Implements IElement.HasAttribute
        Return Values.ContainsKey(name)
    End Function

    ''' <summary>The page of a tag. Mono's HtmlElement.InvokeMember asks for it just before it runs a script
    ''' on the page, so this is how the page learns which tag the script is for.</summary>
    Public ReadOnly Property Owner As IDocument Implements INode.Owner
        Get
            Page.Clicked = Me
            Return Page
        End Get
    End Property

    ''' <summary>Runs the one script that Mono's HtmlElement.InvokeMember("click") sends.</summary>
    Public Function InvokeScript(ByVal script As String) As String Implements IDocument.InvokeScript
        ' Any other script is ignored and gives "", where a browser engine would run it.
        If script = "eval ('click()');" And Clicked IsNot Nothing Then Clicked.Click()
        Return ""
    End Function

    ''' <summary>A checkbox is ticked or unticked; a submit input posts its form's text, password and
    ''' ticked checkbox values, and its own name.</summary>
    Private Sub Click()
        Dim kind As String = GetAttribute("type").ToLowerInvariant()
        If kind = "checkbox" Then
            If Not Values.Remove("checked") Then Values("checked") = "checked"
        ElseIf kind = "submit" And Form IsNot Nothing Then
            Dim fields As New List(Of String)
            For Each field As Node In Page.Elements
                Dim fieldKind As String = field.GetAttribute("type").ToLowerInvariant()
                ' An input with no type attribute gives "" here and is left out of the post,
                ' though HTML treats it as a text field and submits it; select and textarea fields
                ' are never posted either.
                If field.Form Is Form And field.GetAttribute("name") <> "" And (field Is Me Or fieldKind = "text" Or fieldKind = "password" Or fieldKind = "hidden" Or (fieldKind = "checkbox" And field.HasAttribute("checked"))) Then
                    Dim value As String = field.GetAttribute("value")
                    If value = "" And fieldKind = "checkbox" Then value = "on"
                    fields.Add(Uri.EscapeDataString(field.GetAttribute("name")) & "=" & Uri.EscapeDataString(value))
                End If
            Next
            Browser.Open(New Uri(New Uri(Url), Form.GetAttribute("action")).ToString(), String.Join("&", fields))
        End If
    End Sub

    Public ReadOnly Property DocumentElement As IElement Implements IDocument.DocumentElement
        Get
            Return Me
        End Get
    End Property

    ''' <summary>
    ''' The setter drops the value, where setting a DOM element's outerHTML replaces the element
    ''' with the parsed markup.
    ''' </summary>
    Public Property OuterHTML As String Implements IElement.OuterHTML
        Get
            Return Source
        End Get
        Set(ByVal value As String)
        End Set
    End Property

    Public ReadOnly Property DocumentUrl As String Implements IDocument.Url
        Get
            Return Url
        End Get
    End Property

    Public ReadOnly Property TagName As String Implements IElement.TagName
        Get
            Return Tag
        End Get
    End Property

    ' What follows is asked for by the interfaces and by nothing that runs here.

    Public Event NodeEvent As NodeEventHandler Implements INode.Click, INode.DoubleClick, INode.KeyDown, INode.KeyPress, INode.KeyUp,
        INode.MouseDown, INode.MouseEnter, INode.MouseLeave, INode.MouseMove, INode.MouseOver, INode.MouseUp, INode.OnBlur, INode.OnFocus
    Public Event LoadStopped As EventHandler Implements IDocument.LoadStopped

    Public Overrides Function GetHashCode() As Integer Implements IDocument.GetHashCode, IElement.GetHashCode, INode.GetHashCode
        Return MyBase.GetHashCode()
    End Function

    Public Overrides Function Equals(ByVal obj As Object) As Boolean Implements INode.Equals
        Return MyBase.Equals(obj)
    End Function

    Public Function NoNode(ByVal child As INode, ByVal other As INode) As INode Implements INode.InsertBefore, INode.ReplaceChild
        Return Nothing
    End Function

    Public Function NoNode(ByVal child As INode) As INode Implements INode.AppendChild, INode.RemoveChild
        Return Nothing
    End Function

    Public Function NoElement(ByVal child As IElement) As IElement Implements IElement.AppendChild
        Return Nothing
    End Function

    Public Function NoElement(ByVal name As String) As IElement Implements IDocument.CreateElement, IDocument.GetElementById
        Return Nothing
    End Function

    Public Function NoElement(ByVal x As Integer, ByVal y As Integer) As IElement Implements IDocument.GetElement
        Return Nothing
    End Function

    Public Function CreateAttribute(ByVal name As String) As IAttribute Implements IDocument.CreateAttribute
        Return Nothing
    End Function

    Public Sub Ignore() Implements IElement.Blur, IElement.Focus
    End Sub

    Public Sub Ignore(ByVal text As String) Implements INode.FireEvent, IDocument.Write
    End Sub

    Public Sub Ignore(ByVal alignWithTop As Boolean) Implements IElement.ScrollIntoView
    End Sub

    Public Sub Ignore(ByVal eventName As String, ByVal handler As EventHandler) Implements INode.AttachEventHandler, INode.DetachEventHandler
    End Sub

    Public Sub Ignore(ByVal eventName As String, ByVal handler As [Delegate]) Implements INode.AttachEventHandler, INode.DetachEventHandler
    End Sub

    Public Property Text As String Implements IDocument.ActiveLinkColor, IDocument.BackColor, IDocument.Background, IDocument.Charset,
        IDocument.Cookie, IDocument.ForeColor, IDocument.LinkColor, IDocument.Title, IDocument.VisitedLinkColor, IElement.InnerHTML,
        IElement.InnerText, IElement.OuterText, IElement.Style, INode.Value

    Public Property Number As Integer Implements IElement.ScrollLeft, IElement.ScrollTop, IElement.TabIndex

    Public Property Disabled As Boolean Implements IElement.Disabled

    Public ReadOnly Property Size As Integer Implements IElement.ClientHeight, IElement.ClientWidth, IElement.OffsetHeight,
        IElement.OffsetLeft, IElement.OffsetTop, IElement.OffsetWidth, IElement.ScrollHeight, IElement.ScrollWidth

    Public ReadOnly Property RelatedElement As IElement Implements IDocument.Active, IDocument.Body, IElement.OffsetParent

    Public ReadOnly Property NoElements As IElementCollection Implements IElement.All, IDocument.Anchors, IDocument.Applets,
        IElement.Children, IDocument.Forms, IDocument.Images, IDocument.Links

    Public ReadOnly Property RelatedNode As INode Implements INode.FirstChild, INode.LastChild, INode.Parent, INode.Previous, INode.Next

    Public ReadOnly Property Name As String Implements IDocument.Domain, INode.LocalName

    Public ReadOnly Property AccessibleObject As IntPtr Implements INode.AccessibleObject

    Public ReadOnly Property Attributes As IAttributeCollection Implements INode.Attributes

    Public ReadOnly Property ChildNodes As INodeList Implements INode.ChildNodes

    Public ReadOnly Property ContentStream As Stream Implements IElement.ContentStream

    Public ReadOnly Property DocType As IDocumentType Implements IDocument.DocType

    Public ReadOnly Property Implementation As IDOMImplementation Implements IDocument.Implementation

    Public ReadOnly Property Stylesheets As IStylesheetList Implements IDocument.Stylesheets

    Public ReadOnly Property Type As NodeType Implements INode.Type

    Public ReadOnly Property Window As IWindow Implements IDocument.Window

End Class

''' <summary>Tags found by GetElementsByTagName.</summary>
Public Class ElementList
    Inherits ArrayList
    Implements IElementCollection

    Public Overrides Function GetHashCode() As Integer Implements IElementCollection.GetHashCode, INodeList.GetHashCode
        Return MyBase.GetHashCode()
    End Function

    Public Property Element(ByVal index As Integer) As IElement Implements IElementCollection.Item
        Get
            Return CType(Me(index), IElement)
        End Get
        Set(ByVal value As IElement)
            Me(index) = value
        End Set
    End Property

    Public Property Node(ByVal index As Integer) As INode Implements INodeList.Item
        Get
            Return CType(Me(index), INode)
        End Get
        Set(ByVal value As INode)
            Me(index) = value
        End Set
    End Property

End Class
