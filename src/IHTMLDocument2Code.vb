Option Strict Off
Option Explicit On
Module IHTMLDocument2Code
#Region "ABOUT THIS CODE"
'=========================================================================================================================================
' WORK ON HTML IN RAM USING A DOCUMENT TO CONTAIN THE ELEMENTS
'=========================================================================================================================================
'NOTES ON THE USE OF IHTMLDOCUMENT2 INSTEAD OF PARSING HTML MANUALLY WITH ANGLE BRACKETS - Jan 2008
'
'IHTMLDOCUMENT2
'Microsoft COM interface for handling HTML documents
'Documentation available through Microsoft Developer Network (search for IHTMLDocument2 Interface)
'Individual elements of the page can be accessed, for which the following is a reasonable tutorial on a javascript site:
'    http://www.elated.com/articles/working-with-the-document-object-model/
'=========================================================================================================================================
#End Region
#Region "PUT A STRING OF HTML INTO AN IHTMLDOCUMENT2 OBJECT"
    ''+++++++++++++++++++++++++++++++++++
    ''++++++++++++++++++++++++++++++++++++
    '' WORKING CODE STARTS HERE
    Public Function o_SafelyConvertHTMLToIHTMLDocument2_(ByRef sHTML As String, ByRef sURL As String) As Object
        ' Static keeps the error count across calls. It is separate from the counter in the link
        ' extractor.
        Static giParseHTMLErrorCount As Integer

        ' Empty input returns Nothing and shows no message.
        If sHTML = "" Then
            o_SafelyConvertHTMLToIHTMLDocument2_ = Nothing
            Exit Function
        End If
        ' Remove scripts from the HTML string
        StripScriptsFromHTML(sHTML)
        Dim HTMLDocument As mshtml.IHTMLDocument2
        Try
        Catch Ex As Exception
            giParseHTMLErrorCount += 1
            MsgBox("Error reading HTML from URL into HTML document - perhaps is XML?" & vbCrLf & sURL & vbCrLf & Ex.Message, , CStr(giParseHTMLErrorCount) & " errors parsing HTML so far [o_SafelyConvertHTMLToIHTMLDocument2]")
            ' Leaving here returns Nothing, because the result was never assigned.
            Exit Function
        End Try

        o_SafelyConvertHTMLToIHTMLDocument2_ = HTMLDocument

    End Function
#End Region
#Region "REMOVE SCRIPTS FROM HTML STRING"
    ''' <summary>
    ''' ByRef: the caller's string is rewritten in place. The converter passes its own ByRef
    ''' argument, so its caller's HTML loses its scripts as well.
    ''' </summary>
    Public Sub StripScriptsFromHTML(ByRef sHTML As String)
        ' Removes script blocks from HTML
        ' This is needed to insert the HTML into an IHTMLDocument

        ' Remove scripts from HTML
        Dim iIndexOf As Integer
        Dim iIndexOfOrigin As Integer = sHTML.IndexOf("<script", StringComparison.CurrentCultureIgnoreCase)

        If iIndexOfOrigin >= 0 Then
            ' The search starts at the opening tag so that only a closing tag after it is matched.
            iIndexOf = sHTML.IndexOf("/script>", iIndexOfOrigin, StringComparison.CurrentCultureIgnoreCase)
        Else
            iIndexOf = -1
        End If
        Do While iIndexOf > 0
            ' 8 is the length of "/script>", so the closing tag goes too. For
            ' "<p><script>x</script>" the opening is at 3 and the closing at 13, so the kept text
            ' is 0–2 plus everything from 21.
            sHTML = sHTML.Substring(0, iIndexOfOrigin) & sHTML.Substring(iIndexOf + 8)
            ' The string has shrunk, so the search starts again from the beginning.
            iIndexOfOrigin = sHTML.IndexOf("<script", StringComparison.CurrentCultureIgnoreCase)
            If iIndexOfOrigin >= 0 Then
                iIndexOf = sHTML.IndexOf("/script>", iIndexOfOrigin, StringComparison.CurrentCultureIgnoreCase)
            Else
                iIndexOf = -1
            End If
        Loop
    End Sub
#End Region
#Region "EXTRACT URLs USING IHTMLDocument2 OBJECT - NOT RECOMMENDED"
    'THIS MODULE HAS BEEN USED INSTEAD OF THE LENGTHY CODE THAT IS SHIFTED FROM IntSearchServicesCode
    ' BECAUSE VERY OFTEN CODE ON WEBSITES IS MALFORMED
    '
    'look here for preserving words when extracting text
    ' http://stackoverflow.com/questions/8465624/retain-spaces-using-plain-text-html-conversion-parsing-in-c-sharp
    Public Sub ExtractURLsIHTMLDocument2_unused(ByRef sSourceURL As String, ByRef sHTML As String, _
                                       ByRef sURLs() As String, ByRef sAnchorText() As String, ByRef iURLCount As Integer)

#Region "DECLARATIONS"
        Static giParseHTMLErrorCount As Integer
        ' The count restarts at zero on every call, even if the arrays are reused.
        iURLCount = 0
        Dim m_DebugPoint As Integer = 0
        Dim k As Integer
        Dim sURL As String

        'THE HTML DOCUMENT OBJECT AND THE HTML COLLECTION STORING ALL TAGS
        Dim hdTempHTML As mshtml.IHTMLDocument2
        Dim hcTempCollection As mshtml.IHTMLElementCollection
        Dim hcTempAhrefCollection As mshtml.IHTMLElementCollection

        'The pointer for a element
        Dim hdIToAhrefObject As mshtml.IHTMLElement
#End Region
#Region "CONVERT TO HTML DOCUMENT WITHIN WHICH CAN BE SEACHED FOR VB SEMANTIC OBJECT"
        Try
        Catch Ex As Exception
            giParseHTMLErrorCount += 1
            MsgBox("Error reading HTML from URL into HTML document - perhaps is XML?" & vbCrLf & sSourceURL & vbCrLf & Ex.Message, , CStr(giParseHTMLErrorCount) & " errors parsing HTML so far [ExtractURLsIHTMLDocument2]")
            Exit Sub
        End Try

        Try
            'Ah, it is important to add the search to the "body" of the document       - note confusingly it contains the header as well
            hcTempCollection = hdTempHTML.body.all
            ' The debug point records how far processing got, so the error message can report the
            ' stage.
            m_DebugPoint = 1
            'Extract just the A from the master collection
            hcTempAhrefCollection = CType(hcTempCollection.tags("a"), mshtml.IHTMLElementCollection)    'TO HELP POPULATE ARRAY IN ADVANCE 
            m_DebugPoint = 2
            'GET A SIZE FOR THE ARRAY TO AVOID QUADRATIC INCREASES IN ARRAY SIZE
            If hcTempAhrefCollection.length < 0 Then Exit Sub
            ' The arrays are reallocated only when missing or close to full. ReDim without
            ' Preserve discards earlier entries. For example, 50 anchors give arrays indexed 0 to
            ' 60.
            If sURLs Is Nothing OrElse hcTempAhrefCollection.length >= UBound(sURLs) - 2 Then
                ReDim sURLs(hcTempAhrefCollection.length + 10)
                ReDim sAnchorText(hcTempAhrefCollection.length + 10)
            End If

            'THESE ARE NEEDED TO USE THE TRIE
            Dim iTriePartnerPosArray((hcTempAhrefCollection.length + 2)) As Integer
            Dim iTriePositionArray((hcTempAhrefCollection.length + 2)) As Integer

            'Iterate through the A tags to find those which hold HTTP
            For Each hdIToAhrefObject In hcTempAhrefCollection
                m_DebugPoint = 3
                sURL = CStr(hdIToAhrefObject.getAttribute("href", 0))

                m_DebugPoint = 4
                If Not (sURL Is Nothing) AndAlso sURL <> "" Then
                    'Clean up URL for inaccessible features
                    RemoveTabAndLFCr(sURL)
                    ' Any link containing "mailto:", in any case and at any position, is dropped.
                    If sURL <> "" AndAlso (sURL.IndexOf("mailto:", StringComparison.CurrentCultureIgnoreCase) < 0) Then
                        ConvertRelativeURLToAbsoluteURL(sSourceURL, sURL)
                        ' k keeps the old count. A rise means this URL was new, so only first
                        ' occurrences get anchor text.
                        k = iURLCount
                        Call i_GetTriePositionForString(sURL, sURLs, iTriePartnerPosArray, iTriePositionArray, _
                                                        iURLCount, False)
                        If (k < iURLCount) Then
                            ' The text is stored at the incremented count, which matches the slot
                            ' used for the new URL.
                            sAnchorText(iURLCount) = hdIToAhrefObject.innerText
                            m_DebugPoint = 5
                        End If
                    End If
                End If
            Next
        Catch Ex As Exception
            giParseHTMLErrorCount += 1
            MsgBox("Error identifying link anchors" & vbCrLf & sSourceURL & vbCrLf & Ex.Message, , CStr(giParseHTMLErrorCount) & " errors identifying anchors so far. " & "Debug point " & CStr(m_DebugPoint) & " [ExtractURLsIHTMLDocument2]")
            ' From point 4 on, an anchor has been read, so its HTML can be shown.
            If (m_DebugPoint >= 4) Then
                If Not hdIToAhrefObject.outerHTML Is Nothing Then MsgBox(hdIToAhrefObject.outerHTML & " anchor outerHTML", 0, CStr(hcTempAhrefCollection.length) & " anchors found")
                If Not hdIToAhrefObject.innerHTML Is Nothing Then MsgBox(hdIToAhrefObject.innerHTML & " anchor innerHTML")
                If Not hdIToAhrefObject.innerText Is Nothing Then MsgBox(hdIToAhrefObject.innerText & " anchor innertext")
            End If
        End Try
#End Region
    End Sub
#End Region

End Module
