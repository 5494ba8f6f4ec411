Option Compare Text
Option Strict Off
Option Explicit On 
''' <summary>
''' Every parser here walks the page through the shared cursor igCharPos and stops at PageSize, not
''' at Len(sHTML), so PageSize must match the page being parsed, and only one parse can run at a
''' time. Option Compare Text makes each = and Select Case comparison in this file case-insensitive.
''' </summary>
Public Class WebDownload
	
	' ****************** WebDownload.bas code (from Search Log Analyst) *********************
	
    Public Shared ErrorLogFile As String = "C:\temp\WebPageErrorLog.txt"
	' 20000 links should be sufficient. Or?
	Private Const MAX_LINKS As Short = 20000
	' Limit set to conserve memory and limit number of links checked
	Private Const MAX_IMAGES As Short = 500
    ''' <summary>
    ''' Entries are stored from index 1 to LinkCount, and slot 0 is never written. ListLinks and
    ''' ListFrames both reset and refill this one array.
    ''' </summary>
    Public Shared sgLink(MAX_LINKS) As String
    Public Shared sgImage(MAX_IMAGES) As String
    Public Shared LinkCount As Integer
    Public Shared ImageCount As Integer
    Public Shared DontLogErrors As Boolean
    Public Shared PageSize As Integer
    ' Website scanning global variables:
    Public Shared MIME_Type As String ' The type of file retrieved. Eg text/html
    Public Shared ETag As String
    Public Shared IncludesRelativePaths As Boolean ' Used to determine if HTML links are always consistent (ie defined with full path)
    Public Shared DontCheckHeaders As Boolean
    Public Shared AugmentedCrawl As Boolean ' This forces crawl to include links "down" (implied) in links "found". 
    ' Eg if .gov.uk/test/index.htm contains a link to .gov.uk/test/button.jpg then
    ' this setting (when ON) forces .gov.uk/test to also
    ' be parsed. This produces a more complete site map, but also uses more crawl time.
    Public Shared igHeader As Integer
    ''' <summary>
    ''' This is a one-based Mid position. Every loop increments it before reading, so 0 means
    ''' "before the first character".
    ''' </summary>
    Private Shared igCharPos As Integer
    Private Shared sgBaseURL As String
    ''' <summary>
    ''' Holds -1 once an absolute &lt;base href&gt; has been adopted and 0 otherwise. AddToLinkList
    ''' tests it as a Boolean.
    ''' </summary>
    Private Shared igPageUsesHTMLBaseCommand As Integer
	
    Public Shared LocalFilePath As String
    Public Shared LocalSave As Boolean ' This controls the downloading of non-text file types. If 0, only text file types are retrieved

    ''' <summary>
    ''' Fetches the page and records its Content-Type, ETag and PageSize. Run this before any
    ''' parser, because they all bound their scans by the PageSize set here.
    ''' </summary>
    Public Shared Sub Download(ByRef sNewURL As String)
        httpClass.GetURLHTTPWebResponse(sNewURL, "")

        MIME_Type = zPARSEURL.s_GetHeaderArgument(httpClass.sgResponseHeader, "Content-Type:")
        ETag = zPARSEURL.s_GetHeaderArgument(httpClass.sgResponseHeader, "ETag:")

        ' Check for empty web pages:
        If httpClass.sgHTML = "" And httpClass.igHttpResponseType = 200 Then
            ' HTML page of ? bytes but of unknown type
            httpClass.igHttpResponseType = 505
            ' An empty body with status 200 has just been rewritten to 505, so callers see it as a
            ' failure and not as an empty success.
            LogNonFatalError("HTML page  of type " & MIME_Type & " is empty!" & Chr(9) & httpClass.sgURL)
        End If
        PageSize = Len(httpClass.sgHTML)
        ' Check for proxy failures. Look for small Web pages (less than 6000 characters) which contain the proxy name
        If PageSize < 6000 Then
            ' A short page that names the proxy host is taken to be the proxy's own error page and
            ' is reported as 404. Long pages are never tested, which keeps the search cheap.
            If InStr(httpClass.sgHTML, "wwwcache.ja.net", CompareMethod.Text) > 0 Then
                httpClass.igHttpResponseType = 404
                httpClass.sgChangedURL = "" ' If this isn't done, failed probes are recorded as being redundant
            End If
        End If
    End Sub
	
	
    ''' <summary>
    ''' Appends one line per call. On Error Resume Next means a missing folder or a locked file
    ''' drops the message without raising.
    ''' </summary>
    Public Shared Sub LogNonFatalError(ByRef sMsg As String)
		'--------------------------------------------------------
		' Simple error logging routine
		'--------------------------------------------------------
        On Error Resume Next

        If DontLogErrors Then Exit Sub ' Can be set to supress further errors, eg when no Internet connection available
        Dim ErrorFile As New System.IO.StreamWriter(ErrorLogFile, True)
        ErrorFile.WriteLine(sMsg)
        ErrorFile.Close()

    End Sub
	
    ''' <summary>
    ''' Matches a NAME of either sName or "DC." &amp; sName, ignoring case, and returns the CONTENT
    ''' of the first match. Returns "" when no META NAME matches.
    ''' </summary>
    Public Shared Function s_META(ByRef sName As String, ByRef sHTML As String) As String
        ' This function is used to find the value of a META tag if it exists
        ' Eg is used to find description, keyword, etc
        Dim iStart, iEnd As Integer
        Dim sArgument As String
        iStart = 1
        iEnd = zPARSEURL.i_FindTagArgumentNameEnd(sHTML, 1, "META", "NAME")
        Do Until iEnd <= 0
            sArgument = zPARSEURL.s_GetTagArgument(iEnd, sHTML)
            If sArgument = sName Or sArgument = "DC." & sName Then
                ' CONTENT is searched from the start of this META tag, not from iEnd, so a CONTENT
                ' attribute written before NAME in the same tag still lies inside the searched range.
                Return zPARSEURL.s_FindTagArgument(sHTML, InStrRev(sHTML, "<", iEnd), "META", "CONTENT")
            End If
            iStart = iEnd + 1
            iEnd = zPARSEURL.i_FindTagArgumentNameEnd(sHTML, iEnd + 1, "META", "NAME")
        Loop
        Return ""
    End Function

    ''' <summary>
    ''' Rebuilds sgImage(1..ImageCount) from IMG SRC values, without duplicates, and stops at
    ''' MAX_IMAGES (500). A relative source loses one leading slash and is joined to the page path.
    ''' For example, "/img/a.gif" becomes sURLPath &amp; "img/a.gif".
    ''' </summary>
    Public Shared Sub ListImages(ByRef sHTML As String, ByRef sURL As String)
        Dim i, iEnd As Integer
        Dim sLink, sURLPath As String
        Dim bIsDuplicate As Boolean

        sURLPath = zPARSEURL.s_URLPath(sURL)
        ImageCount = 0
		
        iEnd = zPARSEURL.i_FindTagArgumentNameEnd(sHTML, 1, "IMG", "SRC")
        Do While iEnd > 0 And ImageCount < MAX_IMAGES
			
            bIsDuplicate = False
            sLink = zPARSEURL.s_GetTagArgument(iEnd, sHTML)
            ' An empty SRC is flagged as a duplicate only so that it is never stored.
            If sLink = "" Then bIsDuplicate = True
            If zPARSEURL.s_GetHostFromURL(sLink) = "" Then
                If Mid(sLink, 1, 1) = "/" Then sLink = Mid(sLink, 2)
                sLink = sURLPath & sLink
            End If
				
            If Not bIsDuplicate Then
                For i = 1 To ImageCount
                    If sgImage(i) = sLink Then bIsDuplicate = True
                Next i
                If Not bIsDuplicate Then
                    ImageCount = ImageCount + 1
                    sgImage(ImageCount) = sLink
                End If
            End If
				
            ' Resumes past the current match so the same IMG is not found again.
            iEnd = zPARSEURL.i_FindTagArgumentNameEnd(sHTML, iEnd + 4, "IMG", "SRC")
			
        Loop
    End Sub

    ''' <summary>
    ''' Returns bit flags: 1 for nofollow, 2 for noindex, 3 for both and 0 for neither, ignoring
    ''' case.
    ''' </summary>
    Public Shared Function Robots(ByRef sHTML As String) As Integer
        Dim sArgument As String
        sArgument = s_META("robots", sHTML)
        If InStr(sArgument, "nofollow", CompareMethod.Text) <> 0 Then
            Robots = 1
        End If
        If InStr(sArgument, "noindex", CompareMethod.Text) <> 0 Then
            Robots = Robots + 2
        End If
    End Function

    ''' <summary>
    ''' This shares sgLink and LinkCount with ListLinks, so calling it discards any links listed
    ''' earlier.
    ''' </summary>
    Public Shared Sub ListFrames(ByRef sHTML As String, ByRef sURL As String)
		' Simply list frames (for now) as per ListLinks
        ' Tests the link to be added to the
		' list against existing links. If identical then it's not added.
		'--------------------------------------------------------
        Dim i, iEnd As Integer
        Dim sLink, sURLPath As String
        Dim bIsDuplicate As Boolean

        sURLPath = zPARSEURL.s_URLPath(sURL)
        LinkCount = 0
		
        iEnd = zPARSEURL.i_FindTagArgumentNameEnd(sHTML, 1, "FRAME", "SRC")
        Do While iEnd > 0 And LinkCount < MAX_LINKS
			
            bIsDuplicate = False
            sLink = zPARSEURL.s_GetTagArgument(iEnd, sHTML)
            If sLink = "" Then bIsDuplicate = True
            If zPARSEURL.s_GetHostFromURL(sLink) = "" Then
                If Mid(sLink, 1, 1) = "/" Then sLink = Mid(sLink, 2)
                sLink = sURLPath & sLink
            End If
				
            If Not bIsDuplicate Then
                For i = 1 To LinkCount
                    If sgLink(i) = sLink Then bIsDuplicate = True
                Next i
                If Not bIsDuplicate Then
                    LinkCount = LinkCount + 1
                    sgLink(LinkCount) = sLink
                End If
            End If
            iEnd = zPARSEURL.i_FindTagArgumentNameEnd(sHTML, iEnd + 4, "frame", "src")
			
        Loop
    End Sub

    ''' <summary>
    ''' Cuts sHTML, which is passed ByRef, to the text after the first blank line (CR LF CR LF). The
    ''' caller's string is shortened in place.
    ''' </summary>
    Private Shared Function s_Header(ByRef sHTML As String) As String
        ' Finds the header information which is embedded as html comment in the
        ' webpages.
        Dim i As Integer
        i = InStr(sHTML, Chr(13) & Chr(10) & Chr(13) & Chr(10), CompareMethod.Text)
        If i > 0 Then ' Found it
            s_Header = Mid(sHTML, 1, i - 1)
            sHTML = Mid(sHTML, i + 4)
        Else
            s_Header = ""
        End If
    End Function


    ''' <summary>
    ''' Rebuilds sgLink(1..LinkCount) from A and AREA hrefs, FRAME srcs and META refresh targets.
    ''' Nothing between &lt;script&gt; and &lt;/script&gt; is collected. A ROBOTS NOFOLLOW meta tag
    ''' empties the list.
    ''' </summary>
    Public Shared Sub ListLinks(ByRef sHTML As String, ByRef sURL As String)
		'--------------------------------------------------------
		' This routine identifies links in sHTML.
		'   It ignores all text and CGI scripts.

		' It stores the links in sgLink to the global array sgLink(),
		'   and also returns the total number of links indentified
		' Tests the link to be added to the
		' list against existing links. If duplicate, then the link isn't added
		' so "Redundant links" (frames, // etc) aren't stored.
		'--------------------------------------------------------

        Dim iPageSize As Integer
        Dim sHTMLChar, sTagName, sTagArgument As String
        Dim bScriptActive As Boolean
		
		
        LinkCount = 0
        igCharPos = 0
        igPageUsesHTMLBaseCommand = 0
        If sURL <> "" Then
            sgBaseURL = zPARSEURL.s_URLPath(sURL)
        Else
            sgBaseURL = ""
        End If
		
		
        ' Check if file uses the <base> command to redefine the base directory of the file
        ' Covers cases such as FRAME SRC="images/fred.jpg", where images is not below directory
        ' containing the file.
        ' Note that the script doesn't worry if the sIgnoreCase string is before the end of an active
        ' link (if the end of an active link hasn't yet been encountered).
        Dim iBaseCommand As Integer = InStr(sHTML, "<base", CompareMethod.Text)
        If iBaseCommand > 0 Then
            igCharPos = iBaseCommand
            sTagArgument = s_TagArgument("href", sHTML)
            If InStr(sTagArgument, "http://", CompareMethod.Text) > 0 Then
                igPageUsesHTMLBaseCommand = -1
                sgBaseURL = sTagArgument ' This is the new default base directory
                If Mid(sgBaseURL, Len(sgBaseURL)) <> "/" Then
                    sgBaseURL = sgBaseURL & "/"
                End If
            End If
            ' Rewinds so the main scan still starts at the top of the page, not after the <base>
            ' tag.
            igCharPos = 0
        End If
		
        iPageSize = WebDownload.PageSize
		
        Do Until igCharPos >= iPageSize
            igCharPos = igCharPos + 1
            sHTMLChar = Mid(sHTML, igCharPos, 1)
            If sHTMLChar = "<" Then ' We've found the start of a new tag
                ' After this call the cursor sits just past the tag name, so the s_TagArgument
                ' calls below search only the rest of this tag.
                sTagName = s_TagName(sHTML) ' Sets igCharpos to be the start of the tag argument/value pairs
                ' Tags inside a script are ignored until "/script", so URLs built in script
                ' strings are never listed.
                If bScriptActive Then ' Revert off active link
                    If sTagName = "/script" Then bScriptActive = False
                Else
                    Select Case sTagName
                        Case "a"
                            sTagArgument = s_TagArgument("href", sHTML)
                            If sTagArgument <> "" Then AddToLinkList(sTagArgument)
                        Case "area"
                            sTagArgument = s_TagArgument("href", sHTML)
                            If sTagArgument <> "" Then AddToLinkList(sTagArgument)
                        Case "frame"
                            sTagArgument = s_TagArgument("src", sHTML)
                            If sTagArgument <> "" Then AddToLinkList(sTagArgument)
                        Case "meta"
                            ' Deal with "robots" META tag: NOINDEX and FOLLOW/NOFOLLOW options
                            iBaseCommand = igCharPos ' Used as "bookmark" to return to
                            sTagArgument = s_TagArgument("http-equiv", sHTML)
                            If sTagArgument = "refresh" Then
                                sTagArgument = s_TagArgument("content", sHTML)
                                If InStr(sTagArgument, "=", CompareMethod.Text) > 0 Then
                                    If sTagArgument <> "" Then AddToLinkList(Mid(sTagArgument, InStr(sTagArgument, "=", CompareMethod.Text) + 1))
                                End If
                            End If
                            ' s_TagArgument moved the cursor forward. Rewinding means a NAME
                            ' attribute written before HTTP-EQUIV is still found.
                            igCharPos = iBaseCommand
                            sTagArgument = s_TagArgument("name", sHTML)
                            If sTagArgument = "ROBOTS" Then
                                sTagArgument = s_TagArgument("content", sHTML)
                                If InStr(sTagArgument, "NOFOLLOW", CompareMethod.Text) > 0 Then
                                    ' NOFOLLOW discards links found earlier on the page as well,
                                    ' and ends the scan, so the caller sees zero links.
                                    LinkCount = 0
                                    Exit Sub
                                End If
                            End If

                        Case "script"
                            bScriptActive = True
                    End Select
				
                End If
            End If
        Loop
    End Sub

    ''' <summary>
    ''' Returns the href of the first A tag whose text, up to the next "&lt;/", contains any entry
    ''' of sAnchorText. With no match the function ends without assigning a value, so it returns
    ''' Nothing, which VB's = treats as equal to "".
    ''' </summary>
    Public Shared Function s_ReturnFirstLinkMatchingAnchor(ByRef sURL As String, ByRef sHTML As String, ByRef sAnchorText() As String) As String
        ' Simply returns a string containing the html code with the first link whose
        '   anchor text exactly matches (case insensitive) sAnchorText
        '   Return value is "" if no match is found
        ' (sAnchorText(0) is number of terms in array, and the terms are assumed to be in sAnchorText(1) - sAnchorText(???)
        Dim iPageSize As Integer
        Dim sHTMLChar, sTagName, sTagArgument As String
        Dim bScriptActive As Boolean
        Dim sAnchor As String
        Dim iTerm As Integer

        igCharPos = 0
        igPageUsesHTMLBaseCommand = 0
        If sURL <> "" Then
            sgBaseURL = zPARSEURL.s_URLPath(sURL)
        Else
            sgBaseURL = ""
        End If

        ' Check if file uses the <base> command to redefine the base directory of the file
        ' Covers cases such as FRAME SRC="images/fred.jpg", where images is not below directory
        ' containing the file.
        ' Note that the script doesn't worry if the sIgnoreCase string is before the end of an active
        ' link (if the end of an active link hasn't yet been encountered).
        Dim iBaseCommand As Integer = InStr(sHTML, "<base", CompareMethod.Text)
        If iBaseCommand > 0 Then
            igCharPos = iBaseCommand
            sTagArgument = s_TagArgument("href", sHTML)
            If InStr(sTagArgument, "http://", CompareMethod.Text) > 0 Then
                igPageUsesHTMLBaseCommand = -1
                sgBaseURL = sTagArgument ' This is the new default base directory
                If Mid(sgBaseURL, Len(sgBaseURL)) <> "/" Then
                    sgBaseURL = sgBaseURL & "/"
                End If
            End If
            igCharPos = 0
        End If

        iPageSize = WebDownload.PageSize
        Dim AnchorEndChar As Integer ' Pointer to end of current anchor tag
        Do Until igCharPos >= iPageSize
            igCharPos = igCharPos + 1
            sHTMLChar = Mid(sHTML, igCharPos, 1)
            If sHTMLChar = "<" Then ' We've found the start of a new tag
                sTagName = s_TagName(sHTML).ToLower ' Sets igCharpos to be the start of the tag argument/value pairs

                If bScriptActive Then ' Revert off active link
                    If sTagName = "/script" Then bScriptActive = False
                Else
                    Select Case sTagName
                        Case "a"
                            sTagArgument = s_TagArgument("href", sHTML)
                            If sTagArgument <> "" Then
                                ' IndexOf is zero-based while igCharPos is one-based, so the
                                ' search begins at the character after igCharPos.
                                AnchorEndChar = sHTML.IndexOf("</", igCharPos) ' Find pointer to end of current anchor tag
                                If AnchorEndChar > 0 Then
                                    ' Found end of match anchor text
                                    For iTerm = 1 To UBound(sAnchorText)
                                        sAnchor = sAnchorText(iTerm)
                                        If sHTML.IndexOf(sAnchor, igCharPos, AnchorEndChar - igCharPos, StringComparison.OrdinalIgnoreCase) > 0 Then
                                            Return sTagArgument
                                        End If
                                    Next
                                End If
                            End If
                        Case "script"
                            bScriptActive = True
                    End Select

                End If
            End If
        Loop
    End Function

    ''' <summary>
    ''' Scans forward from igCharPos for sArgument, then optional whitespace, "=", optional
    ''' whitespace and a value. It leaves the cursor on the character that ended the value. It
    ''' returns "" when the current tag closes first or when PageSize is reached.
    ''' </summary>
    Public Shared Function s_TagArgument(ByRef sArgument As String, ByRef sHTML As String) As String
		'--------------------------------------------------------
		' Returns the value of the tag argument passed to sArgument
		' Version 2 2-Apr-99
		' Version 3 25-Nov-99 Allows for '', "" and plain ' ' text formatting.
		' Version 4 10-Apr-01 Handles tags such as <META> which do not have
		'  tag values
		'--------------------------------------------------------
        Dim sHTMLChar As String
        Dim sCompareChar As String
        Dim iargCharPos As Integer
		
		
        sCompareChar = Mid(sArgument, 1, 1)
        iargCharPos = 1
		
        ' First, locate the tag operator:
        Dim bFound As Boolean
        Do Until igCharPos >= PageSize Or bFound
            igCharPos = igCharPos + 1
            sHTMLChar = Mid(sHTML, igCharPos, 1)
			
            If (sCompareChar = sHTMLChar) Then
                If iargCharPos = Len(sArgument) Then
                    bFound = True
                Else
                    iargCharPos = iargCharPos + 1
                    sCompareChar = Mid(sArgument, iargCharPos, 1)
                End If
            Else
                ' Stopping at ">" keeps the search inside the current tag, so a missing attribute
                ' is never read from a later tag.
                If sHTMLChar = ">" Then Return "" ' Tag has no value, hence it is not a "key" tag
                If iargCharPos > 1 Then
                    sCompareChar = Mid(sArgument, 1, 1)
                    iargCharPos = 1
                End If
            End If
        Loop
		
        ' Find the "="
		
        SkipWhitespace(sHTML)
        If igCharPos < PageSize Then
            ' The character after the name and any spaces must be "=". For example, both href="x"
            ' and href = "x" pass.
            If (Mid(sHTML, igCharPos, 1) <> "=") Then Return ""
        Else
            Return ""
        End If
		
        SkipWhitespace(sHTML)
		
        ' Check the opening of the string:
        If igCharPos < PageSize Then sHTMLChar = Mid(sHTML, igCharPos, 1) Else Return ""
        Dim bTerminatorOnLinebreak As Boolean
        Dim sTerminator As String
        Select Case sHTMLChar
            Case "'"
                bTerminatorOnLinebreak = True
                sTerminator = "'"
            Case """"
                bTerminatorOnLinebreak = True
                sTerminator = Chr(34)
            Case Else
                ' Steps back one because the extraction loop increments before it reads, so this
                ' unquoted character becomes the first of the value.
                igCharPos = igCharPos - 1 ' The start of the string is the htmlchar
                bTerminatorOnLinebreak = False
        End Select
		
        ' Now extract tag's value
        Do Until igCharPos >= PageSize
            igCharPos = igCharPos + 1
            sHTMLChar = Mid(sHTML, igCharPos, 1)
			
            If bTerminatorOnLinebreak Then
                Select Case sHTMLChar
                    Case vbCr, vbLf, vbCrLf, vbTab
                        ' A quoted value broken by a line break or tab returns only the part read
                        ' so far.
                        Return s_TagArgument ' Name is terminator if on new line - this is not allowed
                    Case sTerminator
                        Return s_TagArgument
                    Case Else
                        s_TagArgument = s_TagArgument & sHTMLChar
                End Select
            Else
                Select Case sHTMLChar
                    Case " ", vbCr, vbLf, vbCrLf, vbTab, ">"
                        ' Tags (in href's) normally terminated by whitespace or a bracket
                        Return s_TagArgument
                    Case Else
                        s_TagArgument = s_TagArgument & sHTMLChar
                End Select

            End If
        Loop
		
        ' Reaching PageSize without a terminator discards any characters already collected.
        Return ""
    End Function

    ''' <summary>
    ''' Expects igCharPos to be on "&lt;". Skips whitespace, then returns the run of letters and "/"
    ''' and leaves the cursor on the first character after it. Digits end the name, so "&lt;h1&gt;"
    ''' gives "h" and "&lt;!--" gives "".
    ''' </summary>
    Public Shared Function s_TagName(ByRef sHTML As String) As String
        ' Starting at the current pointer char (igCharpos), read the text until white space,
        '   <, >, etc.
        ' On first call, begin by removing "<" from start of sHTML
        ' Finally, return the value of tag name, and set sHTML to just after it
        ' This routine is mainly used for extracting tag values,
        '   For spaces, etc, no name is returned
        ' Continue reading until a character which is not A..Z, a..z, or /

        Dim sHTMLChar As String
        Dim iNextChar As Integer
		
		
        igCharPos = igCharPos + 1
        'Ignore blanks at start of sHTML
		
        Do Until igCharPos >= PageSize
            sHTMLChar = Mid(sHTML, igCharPos, 1)
            Select Case sHTMLChar
                Case " ", vbCr, vbLf, vbCrLf, vbTab
                    igCharPos = igCharPos + 1
                Case Else
                    iNextChar = igCharPos
					
                    ' Read line until "A" to "Z", "a" to "z" or "/" (explicitly excluding ":" is important to ensure
                    ' no match with "HTTP://www.domain.com" string followed by quotes, as would otherwise
                    ' occur for hrefs quoted with double, as opposed to single, quotes).
                    ' If end of string is reached, return name
                    Do Until iNextChar > PageSize
                        ' Avoid Case sensitive differences: Allow "TABLE" & "table" and also "/TABLE" & "/table"
                        sHTMLChar = Mid(sHTML, iNextChar, 1)
                        Select Case sHTMLChar
                            ' Under Option Compare Text this range also accepts lower-case
                            ' letters.
                            Case "A" To "Z", "/"
                                iNextChar = iNextChar + 1
                            Case Else
                                s_TagName = Mid(sHTML, igCharPos, iNextChar - igCharPos)
                                igCharPos = iNextChar
                                Exit Function
                        End Select
                    Loop
                    s_TagName = ""
                    Exit Function
            End Select
        Loop
        s_TagName = ""
		
    End Function

    ''' <summary>
    ''' Always advances before testing, so the character at igCharPos on entry is never examined. It
    ''' ends on the first non-whitespace character or at PageSize.
    ''' </summary>
    Public Shared Sub SkipWhitespace(ByRef sHTML As String)
        ' Increments igCharpos to the first non-whitespace character in sHTML
        Dim sHTMLChar As String

        Do Until igCharPos >= PageSize
            igCharPos = igCharPos + 1
            sHTMLChar = Mid(sHTML, igCharPos, 1)
            Select Case sHTMLChar
                Case " ", vbCr, vbLf, vbCrLf, vbTab
                Case Else
                    Exit Sub
            End Select
        Loop
    End Sub
    ''' <summary>
    ''' Normalises one link and appends it to sgLink unless it is a duplicate. Any runtime error
    ''' jumps to IgnoreError, which drops the link without raising.
    ''' </summary>
    Public Shared Sub AddToLinkList(ByVal sURL As String)
		' Called by ListLinks only
		' Tests the link to be added to the
		' list against existing links. If duplicate, then the link isn't added
        On Error GoTo IgnoreError

        Dim iURLLength, i As Integer

        Do Until Mid(sURL, 1, 1) <> " " ' Remove leading spacs
            sURL = Mid(sURL, 2)
        Loop
        If Left(sURL, 1) = "#" Then Exit Sub ' Ignore anchors pointing to the same page
		
        ' Drops the fragment. For example, "page.htm#sec" becomes "page.htm".
        If InStr(sURL, "#", CompareMethod.Text) > 0 Then sURL = Mid(sURL, 1, InStr(sURL, "#", CompareMethod.Text) - 1) 'Eliminate link anchors
		
        If InStr(sURL, ":", CompareMethod.Text) > 0 Then ' Ignore (strip out) types
            If Mid(sURL, 1, 7) <> "http://" Then Exit Sub ' Only except url's as external links
        End If
		
		
        If zPARSEURL.s_GetHostFromURL(sURL) = "" Then
            ' This is not an external link
            IncludesRelativePaths = True
            If igPageUsesHTMLBaseCommand Then
                ' igPageUsesHTMLBaseCommand is non-zero if page uses <base href="http://???"> command
                If Mid(sURL, 1, 1) = "/" Then
                    '"/subject/worldbank/wdr/index.cfm" gets converted to "http://www.bbc.co.uk/subject/worldbank/wdr/index.cfm"
                    ' No slash assumes it's in the same directory as current sgBaseURL
                    sURL = sgBaseURL & Mid(sURL, 2)
                Else
                    sURL = sgBaseURL & sURL
                End If
            Else
                If Mid(sURL, 1, 1) = "/" Then
                    '"/subject/worldbank/wdr/index.cfm" gets converted to "http://www.bbc.co.uk/subject/worldbank/wdr/index.cfm"
                    ' No slash assumes it's in the same directory as current sgBaseURL
                    sURL = "http://" & zPARSEURL.s_GetHostFromURL(sgBaseURL) & sURL
                Else
                    sURL = sgBaseURL & sURL
                End If
            End If
        End If

        ' Verify that URL is not bogus (and silently exit if it is)
        sURL = zPARSEURL.s_RationaliseURL(sURL)
        ' Results 0 and 1 from i_ValidateDomain are accepted, and anything above 1 rejects the
        ' link.
        If modSiteNameExtractionAndSiteADMs.i_ValidateDomain(zPARSEURL.s_GetDomain(sURL)) > 1 Then Exit Sub ' Verify that links are to actual valid domains
        If zPARSEURL.b_IllegalCharacters(sURL) Then Exit Sub ' Verify link has no "Banned" characters
		
        ' ----------------------
		
        iURLLength = Len(sURL)
        ' Comparing lengths first avoids a full string compare for most entries.
        For i = 1 To LinkCount
			
            If iURLLength = Len(sgLink(i)) Then
                If sgLink(i) = sURL Then
                    ' Duplicate link, hence don't store
                    Exit Sub
                End If
            End If
			
        Next i
		
        ' When the list is full the count stays at MAX_LINKS, and each new link overwrites the
        ' last slot.
        If LinkCount < MAX_LINKS Then LinkCount = LinkCount + 1
        sgLink(LinkCount) = sURL
		
        ' Following option takes file/folder names and peels off one layer at a time.
        ' This represents the way directories are often organised in HTML pages, and adds these
        ' off-site to the link (ie to help ensure the entire Web site is analysed and not just
        ' those pages associated with the base page).

        If AugmentedCrawl Then
            ' Adds each parent directory in turn until s_DownDirectory returns "". It stops at the
            ' first parent already listed, and higher levels are not checked.
            sURL = zPARSEURL.s_DownDirectory(sURL)
            Do Until sURL = ""
                iURLLength = Len(sURL)
                For i = 1 To LinkCount
                    If iURLLength = Len(sgLink(i)) Then
                        If sgLink(i) = sURL Then
                            ' Duplicate link, hence don't store
                            Exit Sub
                        End If
                    End If
                Next i
                If LinkCount < MAX_LINKS Then LinkCount = LinkCount + 1
                sgLink(LinkCount) = sURL
                sURL = zPARSEURL.s_DownDirectory(sURL)
            Loop
        End If
IgnoreError:
		
    End Sub

    ''' <summary>
    ''' Writes the text between tags, outside scripts, with each whitespace run collapsed.
    ''' bOneBigFile appends to sFileName. Otherwise it overwrites sFileName &amp; n &amp; ".txt",
    ''' where n comes from the Static counter and so keeps rising across calls, for example
    ''' "page1.txt" then "page2.txt".
    ''' </summary>
    Public Shared Sub PrintHTMLWithoutTags(ByRef sHTML As String, ByRef sFileName As String, ByVal bOneBigFile As Boolean)
		' Dumps cleaned html to a file without the html tags. Used to generate text summary files
		' and also word counts.
		' The sFileName variable is the root name used to save the downloaded files to
		' It's extension is removed (if one exists), and the file name has a number appended and .txt
		' added to the extension.
		' igCharPos is set based on the  last End_Sub of active text (ie not tags or scripts).
		' When False, do not print the characters (ie the text between tags) until the file scan function
		' finds the end of the tag (">").

        Static iTextFile As Integer
        Dim i As Integer
        Dim CharText As Integer
        Dim igtexCharPos As Integer
        Dim bTextActive As Boolean
        Dim bScriptIsActive As Boolean
        Dim bHasReadLastCharPos As Boolean

        Dim sTagName As String
		
		
        Dim TextFile As System.IO.StreamWriter
        If bOneBigFile Then
            TextFile = New System.IO.StreamWriter(sFileName, True)
        Else
            iTextFile = iTextFile + 1
            TextFile = New System.IO.StreamWriter(sFileName & Format(iTextFile) & ".txt", False)
        End If

        igCharPos = 0
        igtexCharPos = 0

        Do Until igCharPos >= PageSize
            igCharPos = igCharPos + 1
            If Mid(sHTML, igCharPos, 1) = "<" Then
                ' Completed active text string
                ' Print it if it contained at least one ">" and it wasn't part of script or a tag
                ' Prevent highlighting of linefeeds etc which preceded it inside HTML
                If Not bTextActive And Not bScriptIsActive Then
                    ' and it isn't part of a script
                    If igCharPos > (igtexCharPos + 1) Then
                        ' Starting True suppresses whitespace at the start of each text block.
                        bHasReadLastCharPos = True
                        For CharText = igtexCharPos + 1 To igCharPos - 1 ' Print all text since last >
                            Select Case Mid(sHTML, CharText, 1)
                                Case Chr(10), Chr(13), Chr(9), " "
                                    If bHasReadLastCharPos = False Then
                                        ' Set this to true so that subsequent end_Sub-of-lines or Cr or Chr(9)s aren't printed
                                        ' becaused repeated characters are compressed to a single ones
                                        bHasReadLastCharPos = True
                                        ' Every 21st collapsed whitespace run becomes a line
                                        ' break, which wraps the output about every 20 words.
                                        If i = 20 Then
                                            i = 0
                                            TextFile.WriteLine()
                                        Else
                                            i = i + 1
                                            TextFile.Write(" ")
                                        End If
                                    End If
                                Case Else
                                    TextFile.Write(Mid(sHTML, CharText, 1))
                                    bHasReadLastCharPos = False
                            End Select
                        Next CharText
                        If i > 0 Then
                            TextFile.WriteLine()
                            i = 0
                        Else
                            ' Add a single space for each continuous block of whitespace
                            If bHasReadLastCharPos = False Then
                                TextFile.Write(" ")
                                bHasReadLastCharPos = True
                            End If
                        End If
                    End If

                    igtexCharPos = igCharPos
                End If

                ' The cursor moves past the tag name, so for "<br>" the ">" test below already
                ' sees the closing bracket.
                sTagName = s_TagName(sHTML)
                bTextActive = True
                If bScriptIsActive Then
                    If sTagName = "/script" Then bScriptIsActive = False
                Else
                    If sTagName = "script" Then bScriptIsActive = True
                End If
            End If
            If Mid(sHTML, igCharPos, 1) = ">" Then
                ' End of tag. Print everything since previous ">" not part of a meta tag or script
                ' Mark the end of the active text string
                If bTextActive Then bTextActive = False : igtexCharPos = igCharPos
            End If
        Loop

        'Write to file
        TextFile.Close()
		
    End Sub
''' <summary>
''' Returns the page text outside tags and scripts. Whitespace runs become one space, and leading
''' and trailing spaces are removed. For example, "&lt;p&gt; Hi   there &lt;/p&gt;" gives "Hi
''' there". s_TagName is still bounded by PageSize.
''' </summary>
Public Shared Function s_HTMLWithoutTags(ByRef sHTML As String) As String
    ' Cleans up and re-outputs the HTML without the tags
    ' Compresses the final output as follows:
    '   * Single spaces between words in a sentence
    '   * No blank lines
    '   * Single CR (13) in place of all CRs or SPs
    '   * No finishing SP

    ' Tells if previous read character was whitespace (ie to prevent adding a space
    ' to the output in a series of whitespace - such as  "Start     text" when it is compiled.
    ' (ie the number of spaces between words is ignored)
    Dim i As Integer
    Dim iLastCharPos As Integer
    Dim iPageSize As Integer

    ' Boolean to keep track of whether whitespace was found
    Dim bFoundWhitespace As Boolean = True

    ' Used to confirm status of active text (ie not tags or scripts)
    Dim bScriptIsActive As Boolean
    Dim bTextActive As Boolean

    Dim sHTMLtext As String

    iPageSize = Len(sHTML)

    igCharPos = 0
    iLastCharPos = 0
    Dim sTagName As String
    Do Until igCharPos >= iPageSize
        igCharPos = igCharPos + 1
        If Mid(sHTML, igCharPos, 1) = "<" Then
            ' Mark the end of the active text string
            If Not (bTextActive Or bScriptIsActive) Then
                ' Print it if it contained at least one ">" and it wasn't part of script or a tag
                ' Prevent highlighting of linefeeds etc which preceded it inside HTML
                If igCharPos > (iLastCharPos + 1) Then
                    For i = iLastCharPos + 1 To igCharPos - 1
                        ' Replace all CR's with spaces
                        Select Case Mid(sHTML, i, 1)
                            Case vbLf, vbCr, vbTab
                                If bFoundWhitespace = False Then
                                    bFoundWhitespace = True
                                    sHTMLtext = sHTMLtext & " "
                                End If
                            Case " "
                                If bFoundWhitespace = False Then
                                    bFoundWhitespace = True
                                    sHTMLtext = sHTMLtext & " "
                                End If
                            Case Else
                                sHTMLtext = sHTMLtext & Mid(sHTML, i, 1)
                                bFoundWhitespace = False
                        End Select
                    Next i
                    If bFoundWhitespace = False Then
                        sHTMLtext = sHTMLtext & " "
                        bFoundWhitespace = True
                    End If
                End If
                iLastCharPos = igCharPos
            End If
            sTagName = s_TagName(sHTML)
            bTextActive = True
            If bScriptIsActive Then
                If sTagName = "/script" Then bScriptIsActive = False
            Else
                If sTagName = "script" Then bScriptIsActive = True
            End If
        End If
        If Mid(sHTML, igCharPos, 1) = ">" Then
            ' End of tag. Print everything since previous ">" not part of a meta tag or script
            If bTextActive Then bTextActive = False : iLastCharPos = igCharPos
        End If
    Loop

    ' The main loop prints text only on reaching a "<", so text after the last ">" is added here.
    For i = iLastCharPos + 1 To iPageSize
        Select Case Mid(sHTML, i, 1)
            Case vbLf, vbCr, vbTab
                If bFoundWhitespace = False Then
                    bFoundWhitespace = True
                    sHTMLtext = sHTMLtext & " "
                End If
            Case " "
                If bFoundWhitespace = False Then
                    bFoundWhitespace = True
                    sHTMLtext = sHTMLtext & " "
                End If
            Case Else
                sHTMLtext = sHTMLtext & Mid(sHTML, i, 1)
                bFoundWhitespace = False

        End Select
    Next i
    ' If the last character is whitespace, don't return it
    If bFoundWhitespace = True And Len(sHTMLtext) > 0 Then
        ' At most one trailing space can exist because runs are collapsed, so removing one
        ' character is enough.
        Return Mid(sHTMLtext, 1, Len(sHTMLtext) - 1)
    Else
        Return sHTMLtext
    End If

End Function

    Public Shared Function b_OKToCrawlSite(ByRef sIP As String) As Boolean
        ' Websites which need to be spared from crawling
        Dim sPrefix As String
        Dim iLastOctet As Integer
        If Not (Len(sIP) < Len("83.245.32.0")) Then
            sPrefix = Mid(sIP, 1, Len("83.245.32."))
            If sPrefix = "83.245.32." Then
                ' Val reads leading digits only, so "7abc" gives 7.
                iLastOctet = CInt(Val(Mid(sIP, Len(sPrefix) + 1)))
                If Not (iLastOctet > 23) Then Return False
            End If
            If Not (Len(sIP) < Len("80.253.108.0")) Then
                sPrefix = Mid(sIP, 1, Len("80.253.108."))
                If sPrefix = "80.253.108." Or sPrefix = "80.253.116." Or sPrefix = "213.232.90." Then
                    iLastOctet = CInt(Val(Mid(sIP, Len(sPrefix) + 1)))
                    If Not (iLastOctet > 23) Then Return False
                End If
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' Reads httpClass.sgHTML and finds only exactly "&lt;TITLE&gt;" or "&lt;title&gt;", because
    ''' IndexOf is case-sensitive. It falls back to the first H1 when the title is empty or contains
    ''' "ntitled".
    ''' </summary>
    Public Shared Function s_PageTitle(ByVal iMaxChars As Integer) As String
        ' Sole purpose of this funciton is to extract a descriptive title for a given page.
        ' Will firstly try to use the contents of the <title> field. But if that is blank, 
        ' uses the contents of the first <h1> tag.
        Dim iStart, iEnd As Integer
        Dim sTitle As String
        iStart = httpClass.sgHTML.IndexOf("<TITLE>")
        If iStart > 0 Then
            ' 7 is Len("<TITLE>"), which moves iStart to the first title character.
            iStart = iStart + 7
            iEnd = httpClass.sgHTML.IndexOf("</TITLE>", iStart)
        Else
            iStart = httpClass.sgHTML.IndexOf("<title>")
            If iStart > 0 Then
                iStart = iStart + 7
                iEnd = httpClass.sgHTML.IndexOf("</title>", iStart)
            End If
        End If
        If iStart > 0 And iEnd > 0 Then
            sTitle = httpClass.sgHTML.Substring(iStart, iEnd - iStart)
        End If
        If sTitle = "" OrElse sTitle.IndexOf("ntitled") > 0 Then
            ' Look for the content of the <h1> tag
            iStart = httpClass.sgHTML.IndexOf("<H1")
            If iStart > 0 Then
                ' IndexOf returns -1 when there is no ">", so the + 1 gives 0, which the next test
                ' rejects.
                iStart = httpClass.sgHTML.IndexOf(">", iStart + 1) + 1
                If iStart > 0 Then
                    iEnd = httpClass.sgHTML.IndexOf("</H1>", iStart)
                Else
                    iEnd = -1
                End If
            Else
                iStart = httpClass.sgHTML.IndexOf("<h1")
                If iStart > 0 Then
                    iStart = httpClass.sgHTML.IndexOf(">", iStart + 1) + 1
                    If iStart > 0 Then
                        iEnd = httpClass.sgHTML.IndexOf("</h1>", iStart)
                    Else
                        iEnd = -1
                    End If
                End If
            End If
            If iStart > 0 And iEnd > 0 Then
                sTitle = httpClass.sgHTML.Substring(iStart, iEnd - iStart)
            End If
        End If

        ' Searching for "ntitled" catches both "Untitled" and "untitled".
        If sTitle = "" OrElse sTitle.IndexOf("ntitled") >= 0 Then Return ""

        sTitle = sTitle.Trim
        If sTitle.Length > iMaxChars Then
            ' Cuts at the last space at or before iMaxChars. For example, "Annual report summary"
            ' with 10 gives "Annual". A title with no such space becomes "".
            iEnd = sTitle.LastIndexOf(" ", iMaxChars)
            If iStart > 0 And iEnd > 0 Then
                sTitle = sTitle.Substring(0, iEnd)
            Else
                sTitle = ""
            End If
        End If
        Return sTitle
    End Function
End Class
