Option Strict Off
Option Explicit On
''' <summary>
''' URL and HTML text helpers: the parts of a URL, URL encoding, reading tag arguments from HTML,
''' cleaning page text, and the country names of top level domains. Positions taken or returned
''' as Integers by the tag functions are one-based, as in the Mid-based parsers that call them.
''' </summary>
Module zPARSEURL

#Region "URL parts"
    ''' <summary>
    ''' Encodes every character except letters, digits and - _ . ~ as %XX (UTF-8), so a space
    ''' becomes %20. For example, "a b&amp;c" gives "a%20b%26c".
    ''' </summary>
    Public Function s_URLEncode(ByVal sText As String) As String
        If sText = "" Then Return ""
        Return Uri.EscapeDataString(sText)
    End Function

    ''' <summary>
    ''' The host (with any port) between "://" and the next "/", "?" or "#". A URL without "://",
    ''' such as a relative link, gives "".
    ''' </summary>
    Public Function s_GetHostFromURL(ByVal sURL As String) As String
        If sURL = "" Then Return ""
        Dim iStart As Integer = sURL.IndexOf("://")
        If iStart < 0 Then Return ""
        Return s_GetDomain(sURL.Substring(iStart + 3))
    End Function

    ''' <summary>
    ''' The domain part of a full or partial URL: the text after any "://" up to the next "/",
    ''' "?" or "#". For example, "http://www.bbc.co.uk/news" and "www.bbc.co.uk/news" both give
    ''' "www.bbc.co.uk".
    ''' </summary>
    Public Function s_GetDomain(ByVal sURL As String) As String
        If sURL = "" Then Return ""
        Dim iStart As Integer = sURL.IndexOf("://")
        If iStart < 0 Then iStart = 0 Else iStart += 3
        Dim iEnd As Integer = sURL.IndexOfAny("/?#".ToCharArray, iStart)
        If iEnd < 0 Then iEnd = sURL.Length
        Return sURL.Substring(iStart, iEnd - iStart)
    End Function

    ''' <summary>
    ''' The directory of a URL, ending in "/", to which relative links are joined. For example,
    ''' "http://a.com/dir/page.htm?x=1" gives "http://a.com/dir/" and "http://a.com" gives
    ''' "http://a.com/".
    ''' </summary>
    Public Function s_URLPath(ByVal sURL As String) As String
        If sURL = "" Then Return ""
        Dim iHostStart As Integer = sURL.IndexOf("://")
        If iHostStart < 0 Then iHostStart = 0 Else iHostStart += 3
        Dim iQuery As Integer = sURL.IndexOfAny("?#".ToCharArray, iHostStart)
        If iQuery >= 0 Then sURL = sURL.Substring(0, iQuery)
        If sURL.IndexOf("/", iHostStart) < 0 Then Return sURL & "/"
        Return sURL.Substring(0, sURL.LastIndexOf("/") + 1)
    End Function

    ''' <summary>
    ''' Peels one layer off a URL: "http://a.com/dir/page.htm" gives "http://a.com/dir/", that
    ''' gives "http://a.com/", and that gives "" because nothing lies below the host.
    ''' </summary>
    Public Function s_DownDirectory(ByVal sURL As String) As String
        If sURL = "" Then Return ""
        Dim iHostStart As Integer = sURL.IndexOf("://")
        If iHostStart < 0 Then iHostStart = 0 Else iHostStart += 3
        Dim iQuery As Integer = sURL.IndexOfAny("?#".ToCharArray, iHostStart)
        If iQuery >= 0 Then sURL = sURL.Substring(0, iQuery)
        If sURL.EndsWith("/") Then sURL = sURL.Substring(0, sURL.Length - 1)
        Dim iSlash As Integer = sURL.LastIndexOf("/")
        If iSlash < iHostStart Then Return ""
        Return sURL.Substring(0, iSlash + 1)
    End Function

    ''' <summary>
    ''' Puts a link into one standard form so that the same page is not listed twice: the
    ''' protocol and host in lower case, "//" in the path made "/", and "." and ".." path steps
    ''' worked out. For example, "HTTP://A.com/x//y/../z.htm" gives "http://a.com/x/z.htm".
    ''' </summary>
    Public Function s_RationaliseURL(ByVal sURL As String) As String
        Dim sStart, sPath, sQuery As String
        Dim iPos As Integer
        If sURL = "" Then Return ""
        sURL = sURL.Trim
        iPos = sURL.IndexOf("://")
        If iPos < 0 Then Return sURL
        iPos = sURL.IndexOfAny("/?#".ToCharArray, iPos + 3)
        If iPos < 0 Then Return sURL.ToLower
        sStart = sURL.Substring(0, iPos).ToLower
        sPath = sURL.Substring(iPos)
        sQuery = ""
        iPos = sPath.IndexOfAny("?#".ToCharArray)
        If iPos >= 0 Then
            sQuery = sPath.Substring(iPos)
            sPath = sPath.Substring(0, iPos)
        End If

        Dim sSteps As New List(Of String)
        Dim sStep As String
        Dim sParts() As String = sPath.Split("/"c)
        Dim i As Integer
        For i = 0 To UBound(sParts)
            sStep = sParts(i)
            Select Case sStep
                Case "", "."
                Case ".."
                    If sSteps.Count > 0 Then sSteps.RemoveAt(sSteps.Count - 1)
                Case Else
                    sSteps.Add(sStep)
            End Select
        Next
        sPath = "/" & String.Join("/", sSteps.ToArray)
        ' A path that ended in a directory keeps its final slash.
        sStep = sParts(UBound(sParts))
        If sSteps.Count > 0 AndAlso (sStep = "" OrElse sStep = "." OrElse sStep = "..") Then sPath &= "/"
        Return sStart & sPath & sQuery
    End Function

    ''' <summary>
    ''' True when the URL holds a character that may not stand in a URL: a space or control
    ''' character, a non-ASCII character, or one of " &lt; &gt; \ ^ ` { | }.
    ''' </summary>
    Public Function b_IllegalCharacters(ByVal sURL As String) As Boolean
        Dim sChar As Char
        If sURL = "" Then Return False
        For Each sChar In sURL
            If AscW(sChar) <= 32 OrElse AscW(sChar) > 126 Then Return True
            If "<>""\^`{|}".IndexOf(sChar) >= 0 Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Removes the protocol: "http://www.a.com/x" gives "www.a.com/x" (see s_StripHTTPIfExists).
    ''' </summary>
    Public Function s_PartialURL(ByVal sURL As String) As String
        Return s_StripHTTPIfExists(sURL)
    End Function

    ''' <summary>
    ''' Makes a partial URL full: "www.a.com/x" gives "http://www.a.com/x" (see
    ''' s_GetFullURLFromShortURL).
    ''' </summary>
    Public Function s_GetFullURL(ByVal sURL As String) As String
        Return s_GetFullURLFromShortURL(sURL)
    End Function

    ''' <summary>
    ''' The file name at the end of a URL's path, without query or fragment. For example,
    ''' "http://a.com/news/1234567.stm?x=1" gives "1234567.stm"; a URL ending in "/" or with no
    ''' path gives "".
    ''' </summary>
    Public Function s_GetFileNameFromURL(ByVal sURL As String) As String
        If sURL = "" Then Return ""
        Dim iHostStart As Integer = sURL.IndexOf("://")
        If iHostStart < 0 Then iHostStart = 0 Else iHostStart += 3
        Dim iQuery As Integer = sURL.IndexOfAny("?#".ToCharArray, iHostStart)
        If iQuery >= 0 Then sURL = sURL.Substring(0, iQuery)
        Dim iSlash As Integer = sURL.LastIndexOf("/")
        If iSlash < iHostStart Then Return ""
        Return sURL.Substring(iSlash + 1)
    End Function

    ''' <summary>
    ''' The extension, with its dot, of the file named at the end of the URL, for saving a copy.
    ''' For example, "http://a.com/p/x.png?s=1" gives ".png". sDefault is returned when the file
    ''' name has no extension.
    ''' </summary>
    Public Function s_GetExtensionFromURL(ByVal sURL As String, ByVal sDefault As String) As String
        Dim sFileName As String = s_GetFileNameFromURL(sURL)
        Dim iDot As Integer = sFileName.LastIndexOf(".")
        If iDot < 0 OrElse iDot = sFileName.Length - 1 Then Return sDefault
        Return sFileName.Substring(iDot)
    End Function

    ''' <summary>
    ''' The extension, without its dot, of the file that a URL names, ignoring leading white space
    ''' (as in a link target line). For example, "http://a.com/d/f.pdf" gives "pdf". A URL
    ''' naming a directory or host, or a file without an extension, gives "".
    ''' </summary>
    Public Function s_URLFileNameExtension(ByVal sURL As String) As String
        Dim sFileName As String = s_GetFileNameFromURL(sURL.Trim)
        Dim iDot As Integer = sFileName.LastIndexOf(".")
        If iDot < 0 Then Return ""
        Return sFileName.Substring(iDot + 1)
    End Function

    ''' <summary>
    ''' Joins a link found on the page at sSourceURL to that page's address. sURL is ByRef and is
    ''' replaced: "../b.htm" on "http://a.com/x/y/p.htm" becomes "http://a.com/x/b.htm". A link
    ''' that already has "://", or a "mailto:" or other scheme link, is left alone.
    ''' </summary>
    Public Sub ConvertRelativeURLToAbsoluteURL(ByRef sSourceURL As String, ByRef sURL As String)
        Dim iPos, iSeparator As Integer
        If sURL = "" OrElse sSourceURL = "" Then Exit Sub
        If sURL.IndexOf("://") > 0 Then Exit Sub
        iPos = sURL.IndexOf(":")
        If iPos > 0 Then
            iSeparator = sURL.IndexOfAny("/?#".ToCharArray)
            If iSeparator < 0 OrElse iPos < iSeparator Then Exit Sub
        End If
        iPos = sSourceURL.IndexOf("://")
        If iPos < 0 Then Exit Sub
        If sURL.StartsWith("//") Then
            sURL = sSourceURL.Substring(0, iPos + 1) & sURL
        ElseIf sURL.StartsWith("/") Then
            sURL = sSourceURL.Substring(0, iPos + 3) & s_GetHostFromURL(sSourceURL) & sURL
        ElseIf sURL.StartsWith("?") Then
            iPos = sSourceURL.IndexOfAny("?#".ToCharArray, iPos + 3)
            If iPos < 0 Then iPos = sSourceURL.Length
            sURL = sSourceURL.Substring(0, iPos) & sURL
        ElseIf sURL.StartsWith("#") Then
            iPos = sSourceURL.IndexOf("#")
            If iPos < 0 Then iPos = sSourceURL.Length
            sURL = sSourceURL.Substring(0, iPos) & sURL
        Else
            sURL = s_URLPath(sSourceURL) & sURL
        End If
        sURL = s_RationaliseURL(sURL)
    End Sub
#End Region

#Region "Links in HTML"
    ''' <summary>
    ''' Lists the links of the A tags in sHTML, made absolute against sSourceURL, in sURLs(1 to
    ''' iURLCount), with the text of each link (tags removed, characters decoded) in
    ''' sAnchorText. "mailto:" links are left out. A URL already listed is listed again only when
    ''' bKeepDuplicates is True; otherwise its first anchor text is kept. The arrays are made
    ''' larger, emptying them, when they might be too small.
    ''' </summary>
    Public Sub ExtractURLsAndAnchorTextsRegEx(ByRef sSourceURL As String, ByRef sHTML As String, ByRef sURLs() As String,
                                              ByRef sAnchorText() As String, ByRef iURLCount As Integer, ByVal bKeepDuplicates As Boolean)
        Dim rxLink As New System.Text.RegularExpressions.Regex("<a\s[^>]*?href\s*=\s*(?:""([^""]*)""|'([^']*)'|([^\s>]+))[^>]*>(.*?)</a\s*>",
                                                               System.Text.RegularExpressions.RegexOptions.IgnoreCase Or System.Text.RegularExpressions.RegexOptions.Singleline)
        Dim mcLinks As System.Text.RegularExpressions.MatchCollection
        Dim mLink As System.Text.RegularExpressions.Match
        Dim hsListed As New HashSet(Of String)
        Dim sURL As String

        iURLCount = 0
        If sHTML = "" Then Exit Sub
        mcLinks = rxLink.Matches(sHTML)
        If sURLs Is Nothing OrElse mcLinks.Count >= UBound(sURLs) - 2 Then ReDim sURLs(mcLinks.Count + 10)
        If sAnchorText Is Nothing OrElse mcLinks.Count >= UBound(sAnchorText) - 2 Then ReDim sAnchorText(mcLinks.Count + 10)
        For Each mLink In mcLinks
            sURL = mLink.Groups(1).Value & mLink.Groups(2).Value & mLink.Groups(3).Value
            sURL = System.Net.WebUtility.HtmlDecode(sURL).Replace(vbTab, "").Replace(vbCr, "").Replace(vbLf, "").Trim
            If sURL <> "" AndAlso sURL.IndexOf("mailto:", StringComparison.OrdinalIgnoreCase) < 0 Then
                ConvertRelativeURLToAbsoluteURL(sSourceURL, sURL)
                If bKeepDuplicates OrElse hsListed.Add(sURL) Then
                    iURLCount += 1
                    sURLs(iURLCount) = sURL
                    sAnchorText(iURLCount) = s_TextOfHTML(mLink.Groups(4).Value)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' As ExtractURLsAndAnchorTextsRegEx without the anchor texts: each link URL once, in page
    ''' order, in sURLs(1 to iURLCount).
    ''' </summary>
    Public Sub ExtractURLsRegEx(ByRef sSourceURL As String, ByRef sHTML As String, ByRef sURLs() As String, ByRef iURLCount As Integer)
        Dim sAnchorText() As String = Nothing
        ExtractURLsAndAnchorTextsRegEx(sSourceURL, sHTML, sURLs, sAnchorText, iURLCount, False)
    End Sub

    ''' <summary>
    ''' The text of an HTML fragment: tags removed, characters decoded and white space runs made
    ''' one space.
    ''' </summary>
    Private Function s_TextOfHTML(ByVal sHTML As String) As String
        sHTML = System.Text.RegularExpressions.Regex.Replace(sHTML, "<[^>]*>", " ")
        TidyCharactersInHTML(sHTML)
        TidySpacesInHTML(sHTML)
        Return sHTML
    End Function
#End Region

#Region "Text between tags"
    ''' <summary>
    ''' The text between the first sStart at or after iStartPos and the next sEnd, which must
    ''' start by iEndPos; otherwise "" (see s_TextInMiddle).
    ''' </summary>
    Public Function s_TagMiddle(ByRef sText As String, ByVal sStart As String, ByVal sEnd As String, ByVal iStartPos As Integer, ByVal iEndPos As Integer) As String
        Return s_TextInMiddle(sText, sStart, sEnd, iStartPos, iEndPos)
    End Function

    ''' <summary>
    ''' Every text between an sStart at or after iStartPos and the next sEnd starting by iEndPos,
    ''' in order, joined by sSeparator. For example, "&lt;kwd&gt;a&lt;/kwd&gt;&lt;kwd&gt;b&lt;/kwd&gt;"
    ''' with "|" gives "a|b".
    ''' </summary>
    Public Function s_TagMiddleAll(ByRef sText As String, ByVal sStart As String, ByVal sEnd As String, ByVal iStartPos As Integer, ByVal iEndPos As Integer, ByVal sSeparator As String) As String
        Dim sAll As New List(Of String)
        Dim iStart, iEnd As Integer
        iStart = sText.IndexOf(sStart, iStartPos)
        Do While iStart >= 0
            iStart += sStart.Length
            iEnd = sText.IndexOf(sEnd, iStart)
            If iEnd < 0 OrElse iEnd > iEndPos Then Exit Do
            sAll.Add(sText.Substring(iStart, iEnd - iStart))
            iStart = sText.IndexOf(sStart, iEnd)
        Loop
        Return String.Join(sSeparator, sAll.ToArray)
    End Function

    ''' <summary>
    ''' The text between sInnerStart and sInnerEnd inside the first sOuterStart ... sOuterEnd
    ''' section found between iStartPos and iEndPos, e.g. the year inside a publication date.
    ''' </summary>
    Public Function s_TagMiddleMiddle(ByRef sText As String, ByVal sOuterStart As String, ByVal sOuterEnd As String, ByVal sInnerStart As String, ByVal sInnerEnd As String, ByVal iStartPos As Integer, ByVal iEndPos As Integer) As String
        Return s_TextInMiddle(s_TagMiddle(sText, sOuterStart, sOuterEnd, iStartPos, iEndPos), sInnerStart, sInnerEnd)
    End Function

    ''' <summary>
    ''' For each sOuterStart ... sOuterEnd section between iStartPos and iEndPos, the text between
    ''' sInnerStart and sInnerEnd inside it ("" when it has none, so that lists made from the
    ''' same sections stay aligned), joined by sSeparator. For example, the given names of each
    ''' author of an article.
    ''' </summary>
    Public Function s_TagMiddleMiddleAll(ByRef sText As String, ByVal sOuterStart As String, ByVal sOuterEnd As String, ByVal sInnerStart As String, ByVal sInnerEnd As String, ByVal iStartPos As Integer, ByVal iEndPos As Integer, ByVal sSeparator As String) As String
        Dim sSection As String
        Dim sAll As New List(Of String)
        Dim iStart, iEnd As Integer
        iStart = sText.IndexOf(sOuterStart, iStartPos)
        Do While iStart >= 0
            iStart += sOuterStart.Length
            iEnd = sText.IndexOf(sOuterEnd, iStart)
            If iEnd < 0 OrElse iEnd > iEndPos Then Exit Do
            sSection = sText.Substring(iStart, iEnd - iStart)
            sAll.Add(s_TextInMiddle(sSection, sInnerStart, sInnerEnd))
            iStart = sText.IndexOf(sOuterStart, iEnd)
        Loop
        Return String.Join(sSeparator, sAll.ToArray)
    End Function
#End Region

#Region "Tag arguments"
    ''' <summary>
    ''' Finds, from position iStart on, the first &lt;sTag ...&gt; tag (any case) that has the
    ''' argument sArgument, and returns the position of the last character of the argument's name,
    ''' from which s_GetTagArgument reads its value. Returns 0 when there is none. For example, in
    ''' "&lt;img src='a.gif'&gt;" sTag "IMG" and sArgument "SRC" give 8.
    ''' </summary>
    Public Function i_FindTagArgumentNameEnd(ByRef sHTML As String, ByVal iStart As Integer, ByVal sTag As String, ByVal sArgument As String) As Integer
        Dim iTag, iTagEnd, iArg, iAfter As Integer
        If sHTML = "" OrElse sTag = "" OrElse sArgument = "" Then Return 0
        iTag = Math.Max(iStart, 1) - 1
        Do While iTag < sHTML.Length
            iTag = sHTML.IndexOf("<" & sTag, iTag, StringComparison.OrdinalIgnoreCase)
            If iTag < 0 Then Return 0
            iTagEnd = sHTML.IndexOf(">", iTag)
            If iTagEnd < 0 Then iTagEnd = sHTML.Length
            iArg = iTag + sTag.Length + 1
            ' The tag's name must end here, so "IMG" does not match "&lt;IMGX".
            If iArg < iTagEnd AndAlso Char.IsWhiteSpace(sHTML(iArg)) Then
                Do
                    iArg = sHTML.IndexOf(sArgument, iArg, iTagEnd - iArg, StringComparison.OrdinalIgnoreCase)
                    If iArg < 0 Then Exit Do
                    iAfter = iArg + sArgument.Length
                    Do While iAfter < iTagEnd AndAlso Char.IsWhiteSpace(sHTML(iAfter))
                        iAfter += 1
                    Loop
                    If Char.IsWhiteSpace(sHTML(iArg - 1)) AndAlso iAfter < iTagEnd AndAlso sHTML(iAfter) = "="c Then Return iArg + sArgument.Length
                    iArg += 1
                Loop
            End If
            iTag += 1
        Loop
        Return 0
    End Function

    ''' <summary>
    ''' Reads the value of the tag argument whose name ends at position iNameEnd (as found by
    ''' i_FindTagArgumentNameEnd): after the "=", a value in double or single quotes, or else the
    ''' text up to white space or "&gt;". Returns "" when no "=" follows the name.
    ''' </summary>
    Public Function s_GetTagArgument(ByVal iNameEnd As Integer, ByRef sHTML As String) As String
        Dim i, iEnd As Integer
        Dim sQuote As Char
        If iNameEnd <= 0 OrElse sHTML = "" Then Return ""
        i = iNameEnd
        Do While i < sHTML.Length AndAlso Char.IsWhiteSpace(sHTML(i))
            i += 1
        Loop
        If i >= sHTML.Length OrElse sHTML(i) <> "="c Then Return ""
        i += 1
        Do While i < sHTML.Length AndAlso Char.IsWhiteSpace(sHTML(i))
            i += 1
        Loop
        If i >= sHTML.Length Then Return ""
        sQuote = sHTML(i)
        If sQuote = """"c OrElse sQuote = "'"c Then
            iEnd = sHTML.IndexOf(sQuote, i + 1)
            If iEnd < 0 Then iEnd = sHTML.Length
            Return sHTML.Substring(i + 1, iEnd - i - 1)
        End If
        iEnd = i
        Do While iEnd < sHTML.Length AndAlso Not Char.IsWhiteSpace(sHTML(iEnd)) AndAlso sHTML(iEnd) <> ">"c
            iEnd += 1
        Loop
        Return sHTML.Substring(i, iEnd - i)
    End Function

    ''' <summary>
    ''' The value of argument sArgument of the first &lt;sTag&gt; tag from position iStart on that
    ''' has it, or "".
    ''' </summary>
    Public Function s_FindTagArgument(ByRef sHTML As String, ByVal iStart As Integer, ByVal sTag As String, ByVal sArgument As String) As String
        Return s_GetTagArgument(i_FindTagArgumentNameEnd(sHTML, iStart, sTag, sArgument), sHTML)
    End Function

    ''' <summary>
    ''' The value of the first header line that starts with sName (any case), such as
    ''' "Content-Type:", in a block of "Name: value" lines. Returns "" when there is none.
    ''' </summary>
    Public Function s_GetHeaderArgument(ByRef sHeader As String, ByVal sName As String) As String
        Dim iPos, iEnd As Integer
        If sHeader = "" OrElse sName = "" Then Return ""
        iPos = sHeader.IndexOf(sName, StringComparison.OrdinalIgnoreCase)
        Do While iPos > 0 AndAlso sHeader(iPos - 1) <> vbLf AndAlso sHeader(iPos - 1) <> vbCr
            iPos = sHeader.IndexOf(sName, iPos + 1, StringComparison.OrdinalIgnoreCase)
        Loop
        If iPos < 0 Then Return ""
        iPos += sName.Length
        iEnd = sHeader.IndexOfAny((vbCr & vbLf).ToCharArray, iPos)
        If iEnd < 0 Then iEnd = sHeader.Length
        Return sHeader.Substring(iPos, iEnd - iPos).Trim
    End Function
#End Region

#Region "Page text"
    ''' <summary>
    ''' Each tab, line feed, carriage return, form feed and non-breaking space becomes one space.
    ''' Runs are not shortened, so "a" &amp; vbCrLf &amp; "b" gives "a  b".
    ''' </summary>
    Public Function s_ConvertWhiteSpaceToSpace(ByVal sText As String) As String
        If sText = "" Then Return ""
        Return sText.Replace(vbTab, " ").Replace(vbCr, " ").Replace(vbLf, " ").Replace(vbFormFeed, " ").Replace(ChrW(160), " ")
    End Function

    ''' <summary>
    ''' Replaces the HTML character references in sText (ByRef) with the characters: "&amp;amp;"
    ''' gives "&amp;", "&amp;#39;" gives "'" and "&amp;nbsp;" a non-breaking space.
    ''' </summary>
    Public Sub TidyCharactersInHTML(ByRef sText As String)
        If sText = "" Then Exit Sub
        sText = System.Net.WebUtility.HtmlDecode(sText)
    End Sub

    ''' <summary>
    ''' Makes each run of white space in sText (ByRef), non-breaking spaces included, one space,
    ''' and removes it from both ends.
    ''' </summary>
    Public Sub TidySpacesInHTML(ByRef sText As String)
        If sText = "" Then Exit Sub
        sText = System.Text.RegularExpressions.Regex.Replace(s_ConvertWhiteSpaceToSpace(sText), "\s+", " ").Trim
    End Sub

    ''' <summary>
    ''' Keeps the printable ASCII characters: control characters become spaces and characters
    ''' above 126 are removed. For example, "Café" & vbTab & "Ä" gives "Caf ".
    ''' </summary>
    Public Function s_CleanTextFromNonASCII(ByVal sText As String) As String
        Dim sbClean As New System.Text.StringBuilder
        Dim sChar As Char
        If sText = "" Then Return ""
        For Each sChar In sText
            If AscW(sChar) < 32 Then
                sbClean.Append(" "c)
            ElseIf AscW(sChar) < 127 Then
                sbClean.Append(sChar)
            End If
        Next
        Return sbClean.ToString
    End Function

    ''' <summary>
    ''' Makes text safe as part of a Windows file name: each of \ / : * ? " &lt; &gt; | and each
    ''' control character becomes "_". For example, "Nature: Physics" gives "Nature_ Physics".
    ''' </summary>
    Public Function s_CleanTextToGoInFilename(ByVal sText As String) As String
        Dim sbClean As New System.Text.StringBuilder
        Dim sChar As Char
        If sText = "" Then Return ""
        For Each sChar In sText
            If AscW(sChar) < 32 OrElse "\/:*?""<>|".IndexOf(sChar) >= 0 Then
                sbClean.Append("_"c)
            Else
                sbClean.Append(sChar)
            End If
        Next
        Return sbClean.ToString.Trim
    End Function
#End Region

#Region "Top level domains"
    ''' <summary>
    ''' Two-letter top level domains and their countries, spelt as the Countries module's
    ''' matching functions spell them (e.g. "USA", "UK").
    ''' </summary>
    Private Const sgCountryTLDs As String =
        "ad|Andorra|ae|United Arab Emirates|af|Afghanistan|ag|Antigua and Barbuda|ai|Anguilla|al|Albania|" &
        "am|Armenia|ao|Angola|aq|Antarctica|ar|Argentina|as|American Samoa|at|Austria|au|Australia|aw|Aruba|" &
        "ax|Åland Islands|az|Azerbaijan|ba|Bosnia and Herzegovina|bb|Barbados|bd|Bangladesh|be|Belgium|" &
        "bf|Burkina Faso|bg|Bulgaria|bh|Bahrain|bi|Burundi|bj|Benin|bl|Saint Barthélemy|bm|Bermuda|bn|Brunei|" &
        "bo|Bolivia|bq|Caribbean Netherlands|br|Brazil|bs|Bahamas|bt|Bhutan|bv|Bouvet Island|bw|Botswana|" &
        "by|Belarus|bz|Belize|ca|Canada|cc|Cocos Islands|cd|DR Congo|cf|Central African Republic|cg|Congo|" &
        "ch|Switzerland|ci|Ivory Coast|ck|Cook Islands|cl|Chile|cm|Cameroon|cn|China|co|Colombia|" &
        "cr|Costa Rica|cu|Cuba|cv|Cape Verde|cw|Curaçao|cx|Christmas Island|cy|Cyprus|cz|Czech Republic|" &
        "de|Germany|dj|Djibouti|dk|Denmark|dm|Dominica|do|Dominican Republic|dz|Algeria|ec|Ecuador|" &
        "ee|Estonia|eg|Egypt|eh|Western Sahara|er|Eritrea|es|Spain|et|Ethiopia|eu|European Union|fi|Finland|" &
        "fj|Fiji|fk|Falkland Islands|fm|F.S. Micronesia|fo|Faroe Islands|fr|France|ga|Gabon|gb|UK|gd|Grenada|" &
        "ge|Georgia|gf|French Guiana|gg|Guernsey|gh|Ghana|gi|Gibraltar|gl|Greenland|gm|Gambia|gn|Guinea|" &
        "gp|Guadeloupe|gq|Equatorial Guinea|gr|Greece|gs|South Georgia|gt|Guatemala|gu|Guam|gw|Guinea-Bissau|" &
        "gy|Guyana|hk|Hong Kong|hm|Heard and McDonald Islands|hn|Honduras|hr|Croatia|ht|Haiti|hu|Hungary|" &
        "id|Indonesia|ie|Ireland|il|Israel|im|Isle of Man|in|India|io|British Indian Ocean Territory|iq|Iraq|" &
        "ir|Iran|is|Iceland|it|Italy|je|Jersey|jm|Jamaica|jo|Jordan|jp|Japan|ke|Kenya|kg|Kyrgyzstan|" &
        "kh|Cambodia|ki|Kiribati|km|Comoros|kn|Saint Kitts and Nevis|kp|North Korea|kr|South Korea|kw|Kuwait|" &
        "ky|Cayman Islands|kz|Kazakhstan|la|Laos|lb|Lebanon|lc|Saint Lucia|li|Liechtenstein|lk|Sri Lanka|" &
        "lr|Liberia|ls|Lesotho|lt|Lithuania|lu|Luxembourg|lv|Latvia|ly|Libya|ma|Morocco|mc|Monaco|md|Moldova|" &
        "me|Montenegro|mf|Saint Martin|mg|Madagascar|mh|Marshall Islands|mk|North Macedonia|ml|Mali|" &
        "mm|Myanmar|mn|Mongolia|mo|Macau|mp|Northern Mariana Islands|mq|Martinique|mr|Mauritania|" &
        "ms|Montserrat|mt|Malta|mu|Mauritius|mv|Maldives|mw|Malawi|mx|Mexico|my|Malaysia|mz|Mozambique|" &
        "na|Namibia|nc|New Caledonia|ne|Niger|nf|Norfolk Island|ng|Nigeria|ni|Nicaragua|nl|Netherlands|" &
        "no|Norway|np|Nepal|nr|Nauru|nu|Niue|nz|New Zealand|om|Oman|pa|Panama|pe|Peru|pf|French Polynesia|" &
        "pg|Papua New Guinea|ph|Philippines|pk|Pakistan|pl|Poland|pm|Saint Pierre and Miquelon|pn|Pitcairn|" &
        "pr|Puerto Rico|ps|Palestine|pt|Portugal|pw|Palau|py|Paraguay|qa|Qatar|re|Réunion|ro|Romania|" &
        "rs|Serbia|ru|Russia|rw|Rwanda|sa|Saudi Arabia|sb|Solomon Islands|sc|Seychelles|sd|Sudan|se|Sweden|" &
        "sg|Singapore|sh|Saint Helena|si|Slovenia|sj|Svalbard and Jan Mayen|sk|Slovakia|sl|Sierra Leone|" &
        "sm|San Marino|sn|Senegal|so|Somalia|sr|Suriname|ss|South Sudan|st|São Tomé and Príncipe|" &
        "sv|El Salvador|sx|Sint Maarten|sy|Syria|sz|Eswatini|tc|Turks and Caicos Islands|td|Chad|" &
        "tf|French Southern Territories|tg|Togo|th|Thailand|tj|Tajikistan|tk|Tokelau|tl|East Timor|" &
        "tm|Turkmenistan|tn|Tunisia|to|Tonga|tr|Turkey|tt|Trinidad and Tobago|tv|Tuvalu|tw|Taiwan|" &
        "tz|Tanzania|ua|Ukraine|ug|Uganda|uk|UK|um|U.S. Minor Outlying Islands|us|USA|uy|Uruguay|" &
        "uz|Uzbekistan|va|Vatican City|vc|Saint Vincent and the Grenadines|ve|Venezuela|" &
        "vg|British Virgin Islands|vi|U.S. Virgin Islands|vn|Vietnam|vu|Vanuatu|wf|Wallis and Futuna|" &
        "ws|Samoa|ye|Yemen|yt|Mayotte|za|South Africa|zm|Zambia|zw|Zimbabwe"

    Private dgCountryOfTLD As Dictionary(Of String, String)
    Private dgTLDOfCountry As Dictionary(Of String, String)

    Private Sub LoadCountryTLDs()
        Dim sParts() As String
        Dim i As Integer
        If Not dgCountryOfTLD Is Nothing Then Exit Sub
        dgCountryOfTLD = New Dictionary(Of String, String)
        dgTLDOfCountry = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        sParts = sgCountryTLDs.Split("|"c)
        For i = 0 To UBound(sParts) - 1 Step 2
            dgCountryOfTLD(sParts(i)) = sParts(i + 1)
            ' Later codes win, so "UK" gives uk rather than gb.
            dgTLDOfCountry(sParts(i + 1)) = sParts(i)
        Next
    End Sub

    ''' <summary>
    ''' The country of a top level domain node such as "uk", ".de" or "www.fr" (any case): "uk"
    ''' gives "UK". Any other text, including a generic domain such as "com", is returned as it
    ''' is.
    ''' </summary>
    Public Function s_NameTLD(ByVal sTLD As String) As String
        Dim sCode As String
        If sTLD = "" Then Return ""
        LoadCountryTLDs()
        sCode = sTLD.Trim.TrimEnd("/"c).ToLower
        If sCode.StartsWith("www.") Then sCode = sCode.Substring(4)
        sCode = sCode.TrimStart("."c)
        If dgCountryOfTLD.ContainsKey(sCode) Then Return dgCountryOfTLD(sCode)
        Return sTLD
    End Function

    ''' <summary>
    ''' The country top level domain that a word names: a two-letter domain itself, or a
    ''' country, region or city name (e.g. "germany" gives "de", "toronto" gives "ca"). "" when
    ''' it names none.
    ''' </summary>
    Private Function s_TLDOfPlaceName(ByVal sWord As String) As String
        Dim sCountry As String
        LoadCountryTLDs()
        sWord = sWord.ToLower
        If sWord.Length = 2 Then
            If dgCountryOfTLD.ContainsKey(sWord) Then Return sWord
            Return ""
        End If
        sCountry = Countries.s_MatchCountryName(sWord)
        If sCountry = "" Then sCountry = Countries.s_MatchStateOrRegionName(sWord)
        If sCountry = "" Then sCountry = Countries.s_MatchCityName(sWord)
        If sCountry <> "" AndAlso dgTLDOfCountry.ContainsKey(sCountry) Then Return dgTLDOfCountry(sCountry)
        Return ""
    End Function

    ''' <summary>
    ''' The labels of a URL's domain before its top level domain, without "www". For example,
    ''' "http://www.uk.yahoo.com/x" gives {"uk", "yahoo"}.
    ''' </summary>
    Private Function s_DomainLabelsBeforeTLD(ByVal sURL As String) As String()
        Dim sLabels As New List(Of String)(s_GetDomain(sURL).ToLower.Split("."c))
        If sLabels.Count > 0 Then sLabels.RemoveAt(sLabels.Count - 1)
        If sLabels.Count > 0 AndAlso sLabels(0) = "www" Then sLabels.RemoveAt(0)
        Return sLabels.ToArray
    End Function

    ''' <summary>
    ''' Estimates the country of a site in a generic domain (com, net, org ...) from the first
    ''' label of its domain that is a country's two-letter domain or names a country, region or
    ''' city: "uk.yahoo.com" gives "uk" and "germany.info" gives "de". "" when none does.
    ''' </summary>
    Public Function s_EstimateTLDFromGenericURL(ByVal sURL As String) As String
        Dim sLabel, sTLD As String
        For Each sLabel In s_DomainLabelsBeforeTLD(sURL)
            sTLD = s_TLDOfPlaceName(sLabel)
            If sTLD <> "" Then Return sTLD
        Next
        Return ""
    End Function

    ''' <summary>
    ''' Estimates the country of a .to site, whose name usually reads on into the "to": the
    ''' domain's initial label and "to" together, as in "toron.to" for Toronto ("ca"), then the
    ''' labels as for a generic domain. "" when neither names a place.
    ''' </summary>
    Public Function s_EstimateTLDFromToURL(ByVal sURL As String) As String
        Dim sLabels() As String = s_DomainLabelsBeforeTLD(sURL)
        Dim sTLD As String
        If sLabels.Length = 0 Then Return ""
        sTLD = s_TLDOfPlaceName(sLabels(UBound(sLabels)) & "to")
        If sTLD <> "" Then Return sTLD
        Return s_EstimateTLDFromGenericURL(sURL)
    End Function

    ''' <summary>
    ''' Estimates the country of a .tv site from its domain's initial label, the name just before
    ''' ".tv", as a two-letter domain or a place name: "nz.tv" gives "nz" and "chicago.tv" "us".
    ''' "" when it names no place.
    ''' </summary>
    Public Function s_EstimateTLDFromTvURL(ByVal sURL As String) As String
        Dim sLabels() As String = s_DomainLabelsBeforeTLD(sURL)
        If sLabels.Length = 0 Then Return ""
        Return s_TLDOfPlaceName(sLabels(UBound(sLabels)))
    End Function
#End Region

End Module
