' Stand-in for Internet Explorer's page (mshtml) as Media Center hosts it; the browser can't run here.
' It loads a page from an XHTML file over System.Xml and offers only the members mceApplication calls,
' with the browser's behaviour where the control relies on it. There is no script engine.
Imports System.Xml

Public Interface IHTMLWindow2
    ReadOnly Property document As Object
    ReadOnly Property external As Object
    Sub execScript(ByVal code As String, ByVal language As String)
End Interface

Public Interface IHTMLEventObj
    ReadOnly Property srcElement As Object
    ReadOnly Property keyCode As Integer
    Property cancelBubble As Boolean
End Interface

Public Class HTMLWindow
    Implements IHTMLWindow2

    Private ReadOnly page As HTMLDocument

    Public Sub New(ByVal path As String)
        page = New HTMLDocument(path)
    End Sub

    Public ReadOnly Property document As Object Implements IHTMLWindow2.document
        Get
            Return page
        End Get
    End Property

    Public ReadOnly Property external As Object Implements IHTMLWindow2.external
        Get
            Return New MediaCenterExternal
        End Get
    End Property

    ''' <summary>Prints the script and its language in place of running them.</summary>
    Public Sub execScript(ByVal code As String, ByVal language As String) Implements IHTMLWindow2.execScript
        Console.WriteLine("execScript " & language & ": " & code)
    End Sub
End Class

''' <summary>Media Center's window.external: its Dialog prints its caption and message.</summary>
Public Class MediaCenterExternal
    Public ReadOnly Property MediaCenter As Object
        Get
            Return Me
        End Get
    End Property

    Public Sub Dialog(ByVal message As String, ByVal caption As String, ByVal buttons As Integer, ByVal timeout As Integer, ByVal modal As Boolean)
        Console.WriteLine("Dialog " & caption & ": " & message)
    End Sub
End Class

Public Class HTMLLocation
    Public ReadOnly Property pathname As String

    Friend Sub New(ByVal path As String)
        pathname = New Uri(IO.Path.GetFullPath(path)).AbsolutePath
    End Sub
End Class

Public Class HTMLDocument
    Private ReadOnly xml As New XmlDocument
    Friend active As XmlElement
    Public ReadOnly Property location As HTMLLocation

    Friend Sub New(ByVal path As String)
        xml.Load(path)
        location = New HTMLLocation(path)
        active = xml.GetElementsByTagName("body")(0)
    End Sub

    ''' <summary>Every element of the page, the root included, in document order.</summary>
    Public ReadOnly Property all As HTMLElementCollection
        Get
            Return New HTMLElementCollection(Me, xml.GetElementsByTagName("*"))
        End Get
    End Property

    Public ReadOnly Property body As HTMLElement
        Get
            Return Wrap(xml.GetElementsByTagName("body")(0))
        End Get
    End Property

    Public ReadOnly Property activeElement As HTMLElement
        Get
            Return Wrap(active)
        End Get
    End Property

    Friend Function Wrap(ByVal node As XmlNode) As HTMLElement
        If TypeOf node Is XmlElement Then Return New HTMLElement(Me, node)
        Return Nothing
    End Function
End Class

Public Class HTMLElementCollection
    Private ReadOnly page As HTMLDocument
    Private ReadOnly nodes As XmlNodeList

    Friend Sub New(ByVal page As HTMLDocument, ByVal nodes As XmlNodeList)
        Me.page = page
        Me.nodes = nodes
    End Sub

    Public ReadOnly Property length As Integer
        Get
            Return nodes.Count
        End Get
    End Property

    ''' <summary>The element at an index, or the first one with an id; Nothing when none matches.</summary>
    Public Function item(ByVal name As Object) As Object
        If TypeOf name Is String Then
            For Each node As XmlElement In nodes
                ' Only the id attribute is matched, and only the first such element is returned.
                ' Internet Explorer's all.item also matches the name attribute and gives a
                ' collection when several elements match.
                If node.HasAttribute("id") And node.GetAttribute("id") = name Then Return page.Wrap(node)
            Next
            Return Nothing
        End If
        Return page.Wrap(nodes(name))
    End Function
End Class

''' <summary>An event as the page hands it to the control.</summary>
Public Class HTMLEventObj
    Implements IHTMLEventObj

    Public Sub New(ByVal source As Object, ByVal key As Integer)
        srcElement = source
        keyCode = key
    End Sub

    Public ReadOnly Property srcElement As Object Implements IHTMLEventObj.srcElement
    Public ReadOnly Property keyCode As Integer Implements IHTMLEventObj.keyCode
    Public Property cancelBubble As Boolean Implements IHTMLEventObj.cancelBubble
End Class

Public Class HTMLElement
    Private ReadOnly page As HTMLDocument
    Private ReadOnly node As XmlElement

    Friend Sub New(ByVal page As HTMLDocument, ByVal node As XmlElement)
        Me.page = page
        Me.node = node
    End Sub

    Private Function FindAttribute(ByVal name As String) As XmlAttribute
        For Each attribute As XmlAttribute In node.Attributes
            If String.Equals(attribute.Name, name, StringComparison.OrdinalIgnoreCase) Then Return attribute
        Next
        Return Nothing
    End Function

    ''' <summary>An attribute's value, its name read case-insensitively; DBNull when it is missing.</summary>
    Public Function getAttribute(ByVal name As String) As Object
        Dim attribute As XmlAttribute = FindAttribute(name)
        If attribute Is Nothing Then Return DBNull.Value
        Return attribute.Value
    End Function

    Public Sub setAttribute(ByVal name As String, ByVal value As Object)
        Dim attribute As XmlAttribute = FindAttribute(name)
        If attribute Is Nothing Then
            node.SetAttribute(name, value)
        Else
            attribute.Value = value
        End If
    End Sub

    Public ReadOnly Property id As String
        Get
            Return node.GetAttribute("id")
        End Get
    End Property

    Public Property className As String
        Get
            Return node.GetAttribute("class")
        End Get
        Set(ByVal value As String)
            node.SetAttribute("class", value)
        End Set
    End Property

    ''' <summary>The mceselected attribute read as an expando property.</summary>
    Public ReadOnly Property mceSelected As Object
        Get
            Return getAttribute("mceselected")
        End Get
    End Property

    Public Property innerText As String
        Get
            Return node.InnerText
        End Get
        Set(ByVal value As String)
            node.InnerText = value
        End Set
    End Property

    Public ReadOnly Property outerHTML As String
        Get
            Return node.OuterXml
        End Get
    End Property

    Public ReadOnly Property tagName As String
        Get
            Return node.LocalName.ToUpperInvariant()
        End Get
    End Property

    Public ReadOnly Property all As HTMLElementCollection
        Get
            Return New HTMLElementCollection(page, node.GetElementsByTagName("*"))
        End Get
    End Property

    Public Sub focus()
        ' Only the active element is recorded. Internet Explorer's focus() also fires blur and
        ' focus events, and none fire here.
        page.active = node
    End Sub

    Public ReadOnly Property currentStyle As HTMLStyle
        Get
            ' This is the inline style only. Internet Explorer's currentStyle also reflects style
            ' sheets and inherited values.
            Return style
        End Get
    End Property

    Public ReadOnly Property style As HTMLStyle
        Get
            Return New HTMLStyle(getAttribute("style"))
        End Get
    End Property

    Public ReadOnly Property offsetParent As HTMLElement
        Get
            ' This is the direct parent. Internet Explorer's offsetParent is the nearest
            ' positioned ancestor.
            Return page.Wrap(node.ParentNode)
        End Get
    End Property

    Public ReadOnly Property offsetLeft As Integer
        Get
            ' Offsets and client sizes come from inline pixel values such as "12px" giving 12, or
            ' 0 when unset. Internet Explorer computes them from layout.
            Return style.Pixels("left")
        End Get
    End Property

    Public ReadOnly Property offsetTop As Integer
        Get
            Return style.Pixels("top")
        End Get
    End Property

    Public ReadOnly Property clientWidth As Integer
        Get
            Return style.Pixels("width")
        End Get
    End Property

    Public ReadOnly Property clientHeight As Integer
        Get
            Return style.Pixels("height")
        End Get
    End Property

    ''' <summary>
    ''' These are fixed at 0. Internet Explorer reports border widths and scroll positions here.
    ''' </summary>
    Public ReadOnly Property clientLeft As Integer = 0
    Public ReadOnly Property clientTop As Integer = 0
    Public ReadOnly Property scrollLeft As Integer = 0
    Public ReadOnly Property scrollTop As Integer = 0
End Class

''' <summary>An element's inline style attribute, read as its style and its current style.</summary>
Public Class HTMLStyle
    Private ReadOnly properties As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    Friend Sub New(ByVal text As Object)
        If IsDBNull(text) Then Return
        For Each declaration As String In Split(text, ";")
            Dim colon As Integer = InStr(declaration, ":")
            If colon > 0 Then properties(Trim(Left(declaration, colon - 1))) = Trim(Mid(declaration, colon + 1))
        Next
    End Sub

    ''' <summary>A property's value; DBNull when the style does not set it.</summary>
    Public Function getAttribute(ByVal name As String) As Object
        If properties.ContainsKey(name) Then Return properties(name)
        Return DBNull.Value
    End Function

    Friend Function Pixels(ByVal name As String) As Integer
        If properties.ContainsKey(name) Then Return Val(properties(name))
        Return 0
    End Function
End Class
