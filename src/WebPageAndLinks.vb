' Downloads one web page over HTTP, sorts the outcome into four internal codes and extracts the
' pages it links to. Download drives GetURLHTTPWebResponse, which may send a HEAD request before
' the GET. GetHTTPWebResponse reads the body into sgHTML, and FlagResponseStatus sets
' igHttpResponseType and sgChangedURL. ListLinks has to run after Download, because it scans only
' up to igPageSize, which Download sets from the body length. ListLinks, s_TagNameLCase,
' s_TagArgument and SkipWhitespace all move the one shared cursor igCharPos, so each leaves it
' where the next expects to continue.
Option Strict Off
Option Explicit On

Imports System.IO
Imports System.Math

Public Class WebPageAndLinks
    Private Const MAX_LINKS As Short = 20000
    ''' <summary>
    ''' Slots 1 to igLinkCount hold the found links; slot 0 is never filled.
    ''' </summary>
    Public sgLink(MAX_LINKS) As String
    Public igLinkCount As Integer
    Public sgHTML As String
    Private sgMIME_Type As String
    Private sgETag As String
    Private igPageSize As Integer
    Friend igHttpResponseType As Integer
    Friend sgURL As String
    Friend sgChangedURL As String
    Private sgContentType As String
    Private sgGet As String
    Private sgBaseURL As String
    Friend sgResponseHeader As String
    Public bgCheckHeaderBeforeDownloading As Boolean = True
    Public bgOnlyDownloadText As Boolean = True
    Public bgAugmentedCrawl As Boolean = False
    Public bgIncludesRelativePaths As Boolean = False
    Public sgUserAgent As String = "PelneRel"

    Private Const HTTP_HEAD As Short = -2
    Private Const HTTP_GET As Short = 0
    Private Const HTTP_SocSciBot As Short = 1
    Private igGetMethod As Integer = HTTP_SocSciBot

    ''' <summary>
    ''' Within this class igHttpResponseType only takes these four values, which reuse HTTP numbers
    ''' as categories. 505 covers network or read failures and empty bodies, 303 covers a page whose
    ''' address changed (the new one is in sgChangedURL), and 200 covers a usable page.
    ''' </summary>
    Private Const HttpPermanentDownloadError As Integer = 404 'No incorrect code exists so 404 is used
    Private Const HttpTempDownloadError As Integer = 505
    Private Const HttpChangedURL As Integer = 303
    Private Const HttpOK As Integer = 200


    Friend egDownloadTextEncoding As System.Text.Encoding = System.Text.Encoding.UTF8
    ''' <summary>
    ''' This is the current 1-based character position in sgHTML, shared by all the parsing
    ''' routines.
    ''' </summary>
    Private igCharPos As Integer
    Private bgPageUsesHTMLBaseCommand As Boolean


    Sub Download(ByRef sNewURL As String)
        sgResponseHeader = ""
        GetURLHTTPWebResponse(sNewURL)
        sgMIME_Type = zPARSEURL.s_GetHeaderArgument(sgResponseHeader, "Content-Type:")
        sgETag = zPARSEURL.s_GetHeaderArgument(sgResponseHeader, "ETag:")
        ' An OK reply with no body is turned into a temporary failure, so Download never ends with
        ' HttpOK and an empty sgHTML.
        If sgHTML = "" And igHttpResponseType = HttpOK Then igHttpResponseType = HttpTempDownloadError
        ' ListLinks stops scanning at this length, so the value is only current after Download.
        igPageSize = Len(sgHTML)
    End Sub


    Friend Sub GetURLHTTPWebResponse(ByVal sURL As String, Optional ByVal sMethod As String = "")
        sgURL = sURL
        ' With header checking on, a HEAD request goes first, and the GET follows only if that
        ' returns HttpOK. A redirect reply therefore ends here with HttpChangedURL and the new
        ' address in sgChangedURL.
        If bgCheckHeaderBeforeDownloading Then GetHTTPWebResponse(sURL, "HEAD")
        If Not bgCheckHeaderBeforeDownloading OrElse igHttpResponseType = HttpOK Then
            ' sgContentType here is still the HEAD reply's value. When only text is wanted and
            ' that type lacks text, the page is marked as a permanent failure without any GET.
            If Not bgCheckHeaderBeforeDownloading Or Not bgOnlyDownloadText Or InStr(sgContentType, "text") > 0 Then 'Content-Type: text/html; charset=iso-8859-1
                GetHTTPWebResponse(sURL)
            Else  'An MS Word document for example
                igHttpResponseType = HttpPermanentDownloadError
            End If
        End If
    End Sub

    Friend Sub GetHTTPWebResponse(ByVal sURL As String, Optional ByVal sMethod As String = "")
        Dim swrResponse As System.Net.HttpWebResponse
        Dim whcHeader As System.Net.WebHeaderCollection
        Dim srsStream As StreamReader
        Dim hrqRequest As System.Net.HttpWebRequest
        Try
            ' Create throws on a malformed or unsupported address, which is treated as a permanent
            ' failure with an empty body.
            hrqRequest = System.Net.HttpWebRequest.Create(sURL)
        Catch Ex As Exception
            sgHTML = ""
            igHttpResponseType = HttpPermanentDownloadError
            Exit Sub
        End Try
        ' HTTP_SocSciBot sends sgUserAgent.
        ConfigureSocket(HTTP_SocSciBot, False, hrqRequest)
        ' Redirects are not followed, so FlagResponseStatus sees the 3xx status and can record the
        ' new address itself.
        hrqRequest.AllowAutoRedirect = False
        hrqRequest.Accept = "text/html"
        ' The timeout is in milliseconds, so this is 50 seconds.
        hrqRequest.Timeout = 50000
        If sMethod <> "" Then hrqRequest.Method = sMethod
        whcHeader = hrqRequest.Headers
        ' sgGet keeps the outgoing request headers as text.
        sgGet = whcHeader.ToString
        Try
            swrResponse = hrqRequest.GetResponse
        Catch CouldNotFindPage As System.Net.WebException
            ' A protocol error still carries the server's reply, such as 404 or 500, so it is
            ' classified like any other response. Other failures, such as timeouts or name
            ' lookups, become temporary errors with the exception message in sgHTML.
            If CouldNotFindPage.Status = System.Net.WebExceptionStatus.ProtocolError Then
                swrResponse = CType(CouldNotFindPage.Response, System.Net.HttpWebResponse)
            Else
                sgHTML = CouldNotFindPage.Message
                igHttpResponseType = HttpTempDownloadError
                Exit Sub
            End If
        End Try
        whcHeader = swrResponse.Headers
        sgContentType = LCase(whcHeader.Get("Content-Type"))

        ' Only text types and application/xml are read, decoded with egDownloadTextEncoding rather
        ' than any charset named in the header. For other types sgHTML is emptied and the status
        ' is still recorded.
        If sgContentType <> "" AndAlso _
            (sgContentType.IndexOf("text") >= 0 OrElse sgContentType.IndexOf("application/xml") >= 0) Then
            ' application/xml indicates an RSS link in the HEAD... only in the HEAD!
            Try
                srsStream = New StreamReader(swrResponse.GetResponseStream, egDownloadTextEncoding)
                sgHTML = srsStream.ReadToEnd
                srsStream.Close()
                hrqRequest.Abort()
                swrResponse.Close()
            Catch e As Exception
                sgHTML = ""
                Debug.WriteLine("Error getting URL:" & sURL & vbNewLine & e.Message)
                igHttpResponseType = HttpTempDownloadError
                swrResponse.Close()
                Exit Sub
            End Try
        Else
            sgHTML = ""
        End If
        FlagResponseStatus(swrResponse, sURL)
        swrResponse.Close()
    End Sub

    ''' <summary>
    ''' 200 stays HttpOK, or becomes 303 when Content-Location is present. 301, 302, 303, 307 and 308 become
    ''' 303 with the Location value, and every other status becomes 404.
    ''' </summary>
    Private Sub FlagResponseStatus(ByRef hrsResponse As System.Net.HttpWebResponse, ByRef sURL As String)
        Dim whcHeaders As System.Net.WebHeaderCollection = hrsResponse.Headers
        ' The full header text is kept for Download, which pulls Content-Type and ETag from it.
        sgResponseHeader = whcHeaders.ToString

        Select Case hrsResponse.StatusCode
            Case System.Net.HttpStatusCode.OK 'HTTP code 200
                sgChangedURL = whcHeaders.Get("Content-Location")
                If sgChangedURL <> "" Then
                    igHttpResponseType = HttpChangedURL
                Else
                    igHttpResponseType = HttpOK
                End If
            Case System.Net.HttpStatusCode.MovedPermanently, System.Net.HttpStatusCode.Found, System.Net.HttpStatusCode.SeeOther, System.Net.HttpStatusCode.TemporaryRedirect, CType(308, System.Net.HttpStatusCode)
                '301 Moved permanently
                '302 Found (moved temporarily)
                '303 See other
                sgChangedURL = hrsResponse.Headers.Get("location")
                Dim uChangedURL As System.Uri = Nothing
                If InStr(sgChangedURL, "://") < 1 AndAlso System.Uri.TryCreate(New System.Uri(sURL), sgChangedURL, uChangedURL) Then
                    sgChangedURL = uChangedURL.AbsoluteUri
                ElseIf InStr(sgChangedURL, "://") < 1 Then
                    sgChangedURL = "http://" & zPARSEURL.s_GetHostFromURL(sURL) & sgChangedURL
                End If
                igHttpResponseType = HttpChangedURL
            Case System.Net.HttpStatusCode.Unauthorized, System.Net.HttpStatusCode.Forbidden, System.Net.HttpStatusCode.NotFound, System.Net.HttpStatusCode.Gone
                'Permanent errors: page cannot be viewed.
                'More info at http://www.checkupdown.com/status/E401.html
                'Actual error returned should be the number specific to the problem (e.g. 404)
                '401   Unauthorized Authorization is required for access
                '403   Forbidden
                '404   Not found
                '410   Gone
                sgChangedURL = ""
                igHttpResponseType = HttpPermanentDownloadError
            Case Else
                'See The HTTP code for the meanings of all the others.
                sgChangedURL = ""
                igHttpResponseType = HttpPermanentDownloadError
                Debug.WriteLine(sURL & vbTab & "HTTP header report of error:" & sgResponseHeader)
        End Select
    End Sub

    ''' <summary>
    ''' Sets HTTP/1.1 in every case. Only HTTP_GET and HTTP_SocSciBot set a user agent, empty and
    ''' sgUserAgent respectively. A proxy request, HTTP_HEAD or an unknown value only shows a
    ''' message box and sets no user agent.
    ''' </summary>
    Private Sub ConfigureSocket(ByVal iHeader As Integer, ByVal bUseProxy As Boolean, ByRef hrqRequest As System.Net.HttpWebRequest)
        hrqRequest.ProtocolVersion = System.Net.HttpVersion.Version11
        If bUseProxy Then
            MsgBox("Proxy servers not yet configured, sorry")
        Else
            Select Case iHeader
                Case HTTP_HEAD
                    MsgBox("Can't do head, sorry")
                Case HTTP_GET
                    hrqRequest.UserAgent = ""
                Case HTTP_SocSciBot
                    hrqRequest.UserAgent = sgUserAgent
                    hrqRequest.ProtocolVersion = System.Net.HttpVersion.Version11
                Case Else
                    MsgBox("Error: unknown list index:" & Str(iHeader))
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Entries that differ only in case become identical, and both stay in the list.
    ''' </summary>
    Public Sub ConvertAllListedLinksToLowerCase()
        For i As Integer = 1 To igLinkCount
            If sgLink(i) <> sgLink(i).ToLower Then sgLink(i) = sgLink(i).ToLower
        Next i
    End Sub

    ''' <summary>
    ''' Rebuilds the list from scratch: the count and cursor are reset, and the base for relative
    ''' links defaults to the path of sgURL.
    ''' </summary>
    Public Sub ListLinks()
        Dim sTagName As String
        Dim sTagArgument As String
        Dim bInScript As Boolean
        Dim lTagStart As Integer
        igLinkCount = 0
        igCharPos = 0
        bgPageUsesHTMLBaseCommand = False
        If sgURL <> "" Then
            sgBaseURL = zPARSEURL.s_URLPath(sgURL)
        Else
            sgBaseURL = ""
        End If
        Dim lBasePosition As Integer = InStr(sgHTML, "<base")
        If lBasePosition > 0 Then 'HTML document has a <base> command
            igCharPos = lBasePosition
            sTagArgument = s_TagArgument("href", sgHTML)
            If InStr(1, sTagArgument, "http://", Microsoft.VisualBasic.CompareMethod.Text) > 0 Then
                bgPageUsesHTMLBaseCommand = True
                sgBaseURL = sTagArgument
                If Mid(sgBaseURL, Len(sgBaseURL)) <> "/" Then sgBaseURL = sgBaseURL & "/"
            End If
            ' The cursor returns to the start so the full scan also sees links placed before the
            ' base tag.
            igCharPos = 0
        End If
        Do While igCharPos < igPageSize
            igCharPos += 1
            ' s_TagNameLCase leaves the cursor just after the tag name, so the attribute searches
            ' start inside the same tag.
            If Mid(sgHTML, igCharPos, 1) = "<" Then
                sTagName = s_TagNameLCase(sgHTML)
                ' Inside a script every tag is ignored until one named /script.
                If bInScript Then '12 Jan 2005 revised to speed up
                    If sTagName = "/script" Then bInScript = False
                ElseIf sTagName = "a" Then
                    sTagArgument = s_TagArgument("href", sgHTML)
                    If sTagArgument <> "" Then AddToLinkList(sTagArgument)
                ElseIf sTagName = "area" Then
                    sTagArgument = s_TagArgument("href", sgHTML)
                    If sTagArgument <> "" Then AddToLinkList(sTagArgument)
                ElseIf sTagName = "frame" Then
                    sTagArgument = s_TagArgument("src", sgHTML)
                    If sTagArgument <> "" Then AddToLinkList(sTagArgument)
                ElseIf sTagName = "meta" Then
                    ' The tag start is saved because the refresh search can move past a name
                    ' attribute; the robots search restarts from here.
                    lTagStart = igCharPos
                    sTagArgument = s_TagArgument("http-equiv", sgHTML)
                    If sTagArgument = "refresh" Then
                        sTagArgument = s_TagArgument("content", sgHTML)
                        ' The link is the text after the first =, so content of 5; url=next.html
                        ' yields next.html. The refresh, robots and nofollow checks compare
                        ' attribute values case-sensitively.
                        If InStr(sTagArgument, "=") > 0 Then
                            If sTagArgument <> "" Then AddToLinkList(Mid(sTagArgument, InStr(sTagArgument, "=") + 1))
                        End If
                    End If
                    igCharPos = lTagStart

                    sTagArgument = s_TagArgument("name", sgHTML)
                    If sTagArgument = "robots" Then
                        sTagArgument = s_TagArgument("content", sgHTML)
                        If InStr(sTagArgument, "nofollow") > 0 Then
                            ' A robots nofollow meta tag discards every link found so far and ends
                            ' the scan, leaving igLinkCount at 0.
                            igLinkCount = 0
                            Exit Sub
                        End If
                    End If

                ElseIf sTagName = "script" Then
                    bInScript = True
                End If
            End If
        Loop
    End Sub

    ''' <summary>
    ''' Searches forward from igCharPos for the attribute name, matching case-insensitively against
    ''' sArgumentLcase, which must be lowercase; it returns an empty string on reaching &gt;. It
    ''' then expects = after optional whitespace and reads the value. Quoted values run to the
    ''' matching quote, a line break or a tab; unquoted ones run to whitespace or &gt;. For href =
    ''' "a.html" the result is a.html, with the cursor left on the closing quote.
    ''' </summary>
    Private Function s_TagArgument(ByRef sArgumentLcase As String, ByRef sHTML As String) As String
        'Find a tag and extract the given attribute
        Dim sCandidate As String
        Dim bAtEndOfTag As Boolean
        Dim sqMyQuote As String
        Dim sstring As String
        Dim iTestMatchPos As Integer
        'Locate given attribute in tag like this <attrib="whatever">
        Dim sValue As String = ""
        Dim schar As String = Mid(sArgumentLcase, 1, 1)
        Dim iPtr As Integer = 1
        Do While igCharPos < igPageSize And Not bAtEndOfTag
            igCharPos += 1
            sCandidate = Mid(sHTML, igCharPos, 1).ToLower
            If schar = sCandidate Then
                If iPtr = Len(sArgumentLcase) Then
                    bAtEndOfTag = True
                Else
                    iPtr += 1
                    schar = Mid(sArgumentLcase, iPtr, 1)
                End If
            Else
                If sCandidate = ">" Then
                    Return ("")  'Without this, processing continues to the end of the next ">"
                ElseIf iPtr > 1 Then
                    schar = Mid(sArgumentLcase, 1, 1)
                    iPtr = 1
                End If
            End If
        Loop
        ' SkipWhitespace moves past the last letter of the name to the next non-blank character,
        ' which must be =.
        SkipWhitespace(sHTML)
        If igCharPos < igPageSize Then
            If Mid(sHTML, igCharPos, 1) <> "=" Then
                Return ("")
            End If
        Else
            Return ("")
        End If
        ' A second skip lands on the first character of the value.
        SkipWhitespace(sHTML)
        If igCharPos >= igPageSize Then Return ("")
        Select Case Mid(sHTML, igCharPos, 1)
            Case "'"
                bAtEndOfTag = True
                sqMyQuote = "'"
            Case """"
                bAtEndOfTag = True
                sqMyQuote = """"
            Case Else
                bAtEndOfTag = False
                ' bAtEndOfTag is reused here as a quoted flag. An unquoted value steps back one so
                ' the loop below reads its first character.
                igCharPos -= 1
        End Select


        Do While igCharPos < igPageSize
            igCharPos += 1
            sstring = Mid(sHTML, igCharPos, 1)
            If bAtEndOfTag Then
                If sstring = vbCr OrElse sstring = vbLf OrElse sstring = vbTab OrElse sstring = sqMyQuote Then Return sValue
            Else
                If sstring = vbCr OrElse sstring = vbLf OrElse sstring = " " OrElse sstring = vbTab OrElse sstring = ">" Then Return sValue
            End If
            sValue = sValue & sstring
        Loop
        ' Reaching the end of the page before the value ends yields an empty string.
        Return ("")
    End Function

    ''' <summary>
    ''' Advances at least one character unless already at the page end, then stops on the first
    ''' character that isn't a space, CR, LF or tab. At the page end the cursor stays at igPageSize.
    ''' </summary>
    Private Sub SkipWhitespace(ByRef sHTML As String)
        Dim sstring As String
        Do While igCharPos < igPageSize
            igCharPos += 1
            sstring = Mid(sHTML, igCharPos, 1)
            If sstring <> " " AndAlso sstring <> vbCr AndAlso sstring <> vbLf AndAlso sstring <> vbTab Then
                Exit Sub
            End If
        Loop
    End Sub

    Private Sub AddToLinkList(ByVal sURL As String)
        Dim istrPtr As Integer
        Dim iLength As Integer
        Dim i As Integer

        ' Any runtime error jumps to the end, so the link is dropped without notice.
        On Error GoTo subexit
        While Mid(sURL, 1, 1) = " "
            sURL = Mid(sURL, 2)
        End While
        If Microsoft.VisualBasic.Left(sURL, 1) = "#" Then Exit Sub

        ' Fragment-only links were skipped just above; here the fragment is cut from the rest.
        If InStr(sURL, "#") > 0 Then
            sURL = Mid(sURL, 1, InStr(sURL, "#") - 1)
        End If

        If InStr(sURL, ":") > 0 AndAlso Mid(sURL, 1, 7) <> "http://" Then Exit Sub

        If zPARSEURL.s_GetHostFromURL(sURL) = "" Then
            bgIncludesRelativePaths = True
            If bgPageUsesHTMLBaseCommand Then
                If Mid(sURL, 1, 1) = "/" Then
                    sURL = "http://" & zPARSEURL.s_GetHostFromURL(sgBaseURL) & sURL
                Else
                    sURL = sgBaseURL & sURL
                End If
            Else
                If Mid(sURL, 1, 1) = "/" Then
                    sURL = "http://" & zPARSEURL.s_GetHostFromURL(sgBaseURL) & sURL
                Else
                    sURL = sgBaseURL & sURL
                End If
            End If
        End If

        sURL = zPARSEURL.s_RationaliseURL(sURL)
        ' Links whose domain scores above 1 in i_ValidateDomain, or that b_IllegalCharacters
        ' flags, are not stored.
        If i_ValidateDomain(zPARSEURL.s_GetDomain(sURL)) > 1 Then Exit Sub
        If zPARSEURL.b_IllegalCharacters(sURL) Then Exit Sub
        iLength = Len(sURL)

        ' The duplicate check is linear, comparing lengths first to skip most string comparisons.
        ' Once the list is full, further links are ignored.
        For istrPtr = 1 To igLinkCount
            If iLength = Len(sgLink(istrPtr)) Then
                If sgLink(istrPtr) = sURL Then Exit Sub 'Link is already in array.
            End If
        Next istrPtr
        If igLinkCount >= MAX_LINKS Then Exit Sub
        igLinkCount += 1
        sgLink(igLinkCount) = sURL

        ' Augmented crawling also stores each parent directory from s_DownDirectory until it
        ' returns an empty string. It stops at the first one already listed or when the list is
        ' full.
        If bgAugmentedCrawl Then
            sURL = zPARSEURL.s_DownDirectory(sURL)
            Do While sURL <> ""
                iLength = Len(sURL)
                For istrPtr = 1 To igLinkCount
                    If iLength = Len(sgLink(istrPtr)) Then
                        If sgLink(istrPtr) = sURL Then Exit Sub 'Link is already in array.
                    End If
                Next istrPtr
                If igLinkCount >= MAX_LINKS Then Exit Sub
                igLinkCount += 1
                sgLink(igLinkCount) = sURL
                sURL = zPARSEURL.s_DownDirectory(sURL)
            Loop
        End If
        Exit Sub
subexit:
    End Sub

    ''' <summary>
    ''' Expects the cursor on &lt; and skips whitespace after it. It takes the run of letters and
    ''' slashes as the name and leaves the cursor on the first character after it. &lt;/SCRIPT&gt;
    ''' gives /script, &lt;h1 gives h, and &lt;!-- gives an empty string.
    ''' </summary>
    Private Function s_TagNameLCase(ByRef sHTML As String) As String
        'Move to the tag and return its name
        Dim istrPtr As Integer
        Dim sTest As String
        igCharPos += 1
        Do While igCharPos < igPageSize
            Select Case Mid(sHTML, igCharPos, 1)
                Case " ", vbCr, vbLf, vbCrLf, vbTab
                    igCharPos += 1
                Case Else
                    istrPtr = igCharPos
                    Do While istrPtr <= igPageSize
                        sTest = Mid(sHTML, istrPtr, 1)
                        If (sTest < "A" OrElse sTest > "Z") AndAlso _
                          (sTest < "a" OrElse sTest > "z") AndAlso sTest <> "/" Then
                            s_TagNameLCase = Mid(sHTML, igCharPos, istrPtr - igCharPos).ToLower
                            igCharPos = istrPtr
                            Exit Function
                        Else
                            istrPtr += 1
                        End If
                    Loop
                    s_TagNameLCase = ""
                    Exit Function
            End Select
        Loop
        s_TagNameLCase = ""
    End Function
End Class
