' Builds a fixed element tree from one HTML string by matching tags with a regex, nesting each
' start tag in the last element still open. Unlike the browser's HTML parser, it infers no end
' tags and adds no elements of its own.
Option Strict Off
Option Explicit On

' Stand-in for mshtml, Internet Explorer's COM HTML document, which can't be had here: the
' interfaces IHTMLDocument2, IHTMLElementCollection and IHTMLElement with the members that
' IHTMLDocument2Code.vb calls, and HTMLDocument, which parses the HTML it is given into its
' elements (tags, attributes, inner text). Compiled into the program from the vbproj.
Namespace mshtml

    Public Interface IHTMLElement
        ReadOnly Property all As Object
        ReadOnly Property innerText As String
        ReadOnly Property innerHTML As String
        ReadOnly Property outerHTML As String
        Function getAttribute(ByVal strAttributeName As String, Optional ByVal lFlags As Integer = 0) As Object
    End Interface

    Public Interface IHTMLElementCollection
        Inherits IEnumerable
        ReadOnly Property length As Integer
        Function tags(ByVal tagName As Object) As Object
    End Interface

    Public Interface IHTMLDocument2
        ReadOnly Property body As IHTMLElement
    End Interface

    ''' <summary>
    ''' A document made from a string of HTML. Elements keep document order; an element whose end
    ''' tag is missing ends where its parent ends.
    ''' </summary>
    Public Class HTMLDocument
        Implements IHTMLDocument2

        Private ReadOnly oElements As New List(Of HTMLElement)
        Private ReadOnly oBody As HTMLElement
        Private Shared ReadOnly sVoidTags() As String = {"area", "base", "br", "col", "embed", "hr", "img", "input", "link", "meta", "param", "source", "wbr"}

        Public Sub New(ByVal sHTML As String)
            Dim rxTag As New System.Text.RegularExpressions.Regex("<!--.*?-->|<(/?)([a-zA-Z][a-zA-Z0-9]*)((?:[^>""']|""[^""]*""|'[^']*')*)>", System.Text.RegularExpressions.RegexOptions.Singleline)
            Dim oRoot As New HTMLElement("html", "", sHTML, 0)
            Dim oOpen As New List(Of HTMLElement) From {oRoot}
            For Each mTag As System.Text.RegularExpressions.Match In rxTag.Matches(sHTML)
                If mTag.Groups(2).Value = "" Then Continue For
                Dim sName As String = mTag.Groups(2).Value.ToLower
                If mTag.Groups(1).Value = "/" Then
                    For i As Integer = oOpen.Count - 1 To 1 Step -1
                        If oOpen(i).tagNameLower = sName Then
                            For j As Integer = oOpen.Count - 1 To i Step -1
                                oOpen(j).EndAt(mTag.Index, mTag.Index + mTag.Length)
                                oOpen.RemoveAt(j)
                            Next
                            Exit For
                        End If
                    Next
                Else
                    ' A start tag always nests inside the element still open. So a new li inside
                    ' an open li, or a p inside an open p, becomes its child here. The HTML
                    ' parsing standard closes the open li or p first.
                    Dim oElement As New HTMLElement(sName, mTag.Groups(3).Value, sHTML, mTag.Index)
                    oElement.iContentStart = mTag.Index + mTag.Length
                    oOpen(oOpen.Count - 1).oChildren.Add(oElement)
                    oElements.Add(oElement)
                    If Array.IndexOf(sVoidTags, sName) >= 0 OrElse mTag.Groups(3).Value.TrimEnd.EndsWith("/") Then
                        oElement.EndAt(oElement.iContentStart, oElement.iContentStart)
                    Else
                        oOpen.Add(oElement)
                    End If
                End If
            Next
            For j As Integer = oOpen.Count - 1 To 0 Step -1
                oOpen(j).EndAt(sHTML.Length, sHTML.Length)
            Next
            oBody = oElements.Find(Function(e) e.tagNameLower = "body")
            ' With no body tag, body here is a root spanning the whole string, head included. The
            ' HTML parser always creates a body element, holding only body content.
            If oBody Is Nothing Then oBody = oRoot
        End Sub

        Public ReadOnly Property body As IHTMLElement Implements IHTMLDocument2.body
            Get
                Return oBody
            End Get
        End Property
    End Class

    Public Class HTMLElement
        Implements IHTMLElement

        Friend ReadOnly tagNameLower As String
        Friend ReadOnly oChildren As New List(Of HTMLElement)
        Friend iContentStart As Integer
        Private ReadOnly sSource As String
        Private ReadOnly iStart As Integer
        Private iContentEnd As Integer
        Private iEnd As Integer
        Private ReadOnly oAttributes As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        Friend Sub New(ByVal sName As String, ByVal sAttributes As String, ByVal sHTML As String, ByVal iTagStart As Integer)
            tagNameLower = sName
            sSource = sHTML
            iStart = iTagStart
            Dim rxAttribute As New System.Text.RegularExpressions.Regex("([^\s=/]+)(?:\s*=\s*(?:""([^""]*)""|'([^']*)'|([^\s""'>]+)))?")
            For Each mAttribute As System.Text.RegularExpressions.Match In rxAttribute.Matches(sAttributes)
                Dim sValue As String = mAttribute.Groups(2).Value & mAttribute.Groups(3).Value & mAttribute.Groups(4).Value
                If Not oAttributes.ContainsKey(mAttribute.Groups(1).Value) Then oAttributes.Add(mAttribute.Groups(1).Value, System.Net.WebUtility.HtmlDecode(sValue))
            Next
        End Sub

        Friend Sub EndAt(ByVal iContentEndPos As Integer, ByVal iEndPos As Integer)
            iContentEnd = iContentEndPos
            iEnd = iEndPos
        End Sub

        Public ReadOnly Property all As Object Implements IHTMLElement.all
            Get
                Dim oDescendants As New List(Of HTMLElement)
                AddDescendants(oDescendants)
                ' A new list of descendants is built on each read, a snapshot, while collections
                ' in mshtml are live.
                Return New HTMLElementCollection(oDescendants)
            End Get
        End Property

        Private Sub AddDescendants(ByVal oList As List(Of HTMLElement))
            For Each oChild As HTMLElement In oChildren
                oList.Add(oChild)
                oChild.AddDescendants(oList)
            Next
        End Sub

        Public ReadOnly Property innerHTML As String Implements IHTMLElement.innerHTML
            Get
                Return sSource.Substring(iContentStart, Math.Max(0, iContentEnd - iContentStart))
            End Get
        End Property

        Public ReadOnly Property outerHTML As String Implements IHTMLElement.outerHTML
            Get
                Return sSource.Substring(iStart, Math.Max(0, iEnd - iStart))
            End Get
        End Property

        Public ReadOnly Property innerText As String Implements IHTMLElement.innerText
            Get
                ' This is only the source text between tags with entities decoded. Script and
                ' style text is kept, whitespace is not collapsed and no line breaks are added for
                ' block elements, unlike mshtml's rendered innerText.
                Dim sText As String = System.Text.RegularExpressions.Regex.Replace(innerHTML, "<!--.*?-->|<[^>]*>", "", System.Text.RegularExpressions.RegexOptions.Singleline)
                Return System.Net.WebUtility.HtmlDecode(sText)
            End Get
        End Property

        ''' <summary>
        ''' The attribute's value as written (entities decoded), or Nothing when the tag hasn't it.
        ''' </summary>
        Public Function getAttribute(ByVal strAttributeName As String, Optional ByVal lFlags As Integer = 0) As Object Implements IHTMLElement.getAttribute
            Dim sValue As String = Nothing
            If oAttributes.TryGetValue(strAttributeName, sValue) Then Return sValue
            Return Nothing
        End Function
    End Class

    Public Class HTMLElementCollection
        Implements IHTMLElementCollection

        Private ReadOnly oItems As List(Of HTMLElement)

        Friend Sub New(ByVal oList As List(Of HTMLElement))
            oItems = oList
        End Sub

        Public ReadOnly Property length As Integer Implements IHTMLElementCollection.length
            Get
                Return oItems.Count
            End Get
        End Property

        Public Function tags(ByVal tagName As Object) As Object Implements IHTMLElementCollection.tags
            Return New HTMLElementCollection(oItems.FindAll(Function(e) e.tagNameLower = CStr(tagName).ToLower))
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return oItems.GetEnumerator
        End Function
    End Class
End Namespace
