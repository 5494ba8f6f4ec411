Option Strict Off
Option Explicit On

Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions

''' <summary>
''' Collects tagged posts from the Tumblr API into a tab-separated file, and fetches the main
''' picture of listed photo posts.
''' </summary>
Module Tumblr

    Private sgTumblrTagListRootURL As String = "http://api.tumblr.com/v2/tagged?tag="
    Private sgTumblrAPIKeyURLPart As String = "&api_key=YOUR_TUMBLR_API_KEY" ' My own API key

    ''' <summary>
    ''' Reads one tag per line from sSourceFile, then appends up to iMaxPages + 1 pages of posts per
    ''' tag to sSaveFile.
    ''' </summary>
    Sub SearchTumblrTags(ByRef sSourceFile As String, ByVal iMaxPages As Integer, ByRef sSaveFile As String, ByRef frmForm As Form)

        Dim sTags As String() = Nothing
        Dim iTagCount As Integer

        ReadListOfSpaceFreeWordsFromFile(sSourceFile, sTags, iTagCount)
        ContinuallyRunTumblrTagSearches(sTags, iTagCount, iMaxPages, sSaveFile, frmForm)

    End Sub

    Public Sub ReadListOfSpaceFreeWordsFromFile(ByRef sSourceFile As String, ByRef sLines As String(), ByRef iLineCount As Integer)
        ' read words from file - ensure no spaces in words

        Dim strmIn As StreamReader
        Dim sLine As String

        ' The array is filled from index 1, so it is sized one past the line count. If the count
        ' is 10, ReDim makes 12 slots (0 to 11), slot 0 is never used, and skipped lines leave the
        ' tail empty.
        iLineCount = i_CountLinesInFile(sSourceFile, False) + 1
        ReDim sLines(iLineCount)
        ' From here iLineCount counts only kept words, which is the bound callers loop to from 1.
        iLineCount = 0

        strmIn = New StreamReader(sSourceFile)
        sLine = strmIn.ReadLine

        Do Until sLine Is Nothing
            If sLine <> "" Then
                sLine = sLine.Trim
                If sLine <> "" Then
                    ' After Trim a space cannot be at position 0, so > 0 catches any inner space.
                    ' Yes ends the whole program; No just drops the line.
                    If sLine.IndexOf(" ") > 0 Then
                        If MsgBox("Error! Line contains space: " & sLine & vbCrLf & "Give up?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                            strmIn.Close()
                            End
                        End If
                    Else
                        iLineCount = iLineCount + 1
                        sLines(iLineCount) = sLine
                    End If
                End If
            End If

            sLine = strmIn.ReadLine

        Loop

        strmIn.Close()

    End Sub

    Sub ContinuallyRunTumblrTagSearches(ByRef sTags As String(), ByVal iTagCount As Integer, ByVal iMaxPages As Integer, ByVal sSaveFile As String, ByRef frmForm As Form)

        Dim strmOut As StreamWriter

        ' The file is opened for appending, so earlier rows are kept and a new heading line is
        ' added on every run.
        strmOut = New StreamWriter(sSaveFile, True, Encoding.UTF8)
        Call WriteTumblrDataHeading(strmOut)

        ' Tags are held from index 1, matching how ReadListOfSpaceFreeWordsFromFile fills the
        ' array.
        For iTagNumber As Integer = 1 To iTagCount
            GetTumblrPostsForTag(sTags(iTagNumber), iMaxPages, strmOut, frmForm)
        Next iTagNumber

        strmOut.Close()
    End Sub

    Private Sub GetTumblrPostsForTag(ByRef sTag As String, ByVal iMaxPages As Integer, ByRef swOut As StreamWriter, ByRef frmForm As Form)

        ' http://api.tumblr.com/v2/tagged?tag=puma&api_key=YOUR_TUMBLR_API_KEY
        ' search by tag only - maximum of 20 posts per result

        Dim bValidUserPin As Boolean = False
        Dim sPostsRaw As String = ""
        Dim iPageNumber As Integer
        Dim iEarliestTimeStamp As Integer
        Dim iLatestTimestamp As Integer
        Dim iPagePostCount As Integer
        ' The tag goes into the query string as it stands, without URL encoding. The space check
        ' when reading tags keeps each one to a single word.
        Dim sURL As String = sgTumblrTagListRootURL & sTag & sgTumblrAPIKeyURLPart

        ' Pages go backwards in time: each later request asks for posts before the earliest
        ' timestamp of the previous page. The loop stops after iMaxPages + 1 requests (iMaxPages =
        ' 3 fetches pages 0 to 3), on a page with no posts, or when the earliest timestamp is 0.
        Do
            If iPageNumber = 0 Then
                ' this is the first query for the search
                sPostsRaw = s_DownloadTumblrURL(sURL)
            Else
                ' this is a followup query - a before timestamp is specified
                sPostsRaw = s_DownloadTumblrURL(sURL & "&before=" & iEarliestTimeStamp)
            End If

            Call SaveTumblrResults(sTag, sPostsRaw, swOut, iEarliestTimeStamp, iLatestTimestamp, iPagePostCount)

            sPostsRaw = ""
            iPageNumber = iPageNumber + 1

            ' The form title shows page number, timestamp range and tag. DoEvents keeps the window
            ' responsive between requests.
            frmForm.Text = iPageNumber & " (" & iEarliestTimeStamp & "-" & iLatestTimestamp & "): " & sTag
            Application.DoEvents()

        Loop Until iPageNumber > iMaxPages Or iPagePostCount = 0 Or iEarliestTimeStamp = 0

    End Sub
    Private Sub WriteTumblrDataHeading(ByRef swOut As StreamWriter)

        swOut.WriteLine("tag" & vbTab & _
            "blog_name" & vbTab & _
            "id" & vbTab & _
            "post_url" & vbTab & _
            "type" & vbTab & _
            "date" & vbTab & _
            "timestamp" & vbTab & _
            "format" & vbTab & _
            "tags" & vbTab & _
            "featured_in_tag" & vbTab & _
            "highlighted" & vbTab & _
            "note_count" & vbTab & _
            "title/text/question" & vbTab & _
            "caption/body/answer" & vbTab & _
            "source/link")

    End Sub


    ''' <summary>
    ''' Writes one row per post in one page of JSON. Through the ByRef arguments it reports the
    ''' page's earliest and latest timestamps and its post count.
    ''' </summary>
    Private Sub SaveTumblrResults(ByRef sTag As String, ByRef sJSON As String, ByRef swOut As StreamWriter, ByRef iEarliestTimeStamp As Integer, ByRef iLatestTimeStamp As Integer, ByRef iResultCount As Integer)

        Dim iThisTweetJsonStart As Integer
        Dim iNextTweetJsonStart As Integer
        Dim bLastResult As Boolean = False

        ' An empty or short response returns without touching the ByRef values, so they keep what
        ' the previous page set. On the first page they are still 0, and paging ends.
        If sJSON Is Nothing OrElse sJSON.Length < 20 Then Exit Sub

        iEarliestTimeStamp = 0
        iLatestTimeStamp = 0

        iResultCount = 0
        iThisTweetJsonStart = sJSON.IndexOf("{""blog_name""")
        ' Posts are found by plain text search for the {"blog_name" marker, not by parsing the
        ' JSON. A marker at position 0 is not treated as a post.
        While iThisTweetJsonStart > 0 And bLastResult = False

            Dim sBlogName As String = ""
            Dim sID As String = ""
            Dim sPostURL As String = ""
            Dim sType As String = ""
            Dim sDate As String = ""
            Dim sTimeStamp As String = ""
            Dim sFormat As String = ""
            Dim sTags As String = ""
            Dim sFeaturedInTag As String = ""
            Dim sHighlighted As String = ""
            Dim sNoteCount As String = ""
            Dim sTitleTextOrQuestion As String = ""
            Dim sCaptionBodyOrAnswer As String = ""
            Dim sSourceOrLinkOrAskingURL As String = ""

            ' Skipping 12 characters, the length of {"blog_name", stops this search from finding
            ' the current post's own marker again. Each post's fields are then searched only
            ' between its marker and the next one.
            iNextTweetJsonStart = sJSON.IndexOf("{""blog_name""", iThisTweetJsonStart + 12)

            If iNextTweetJsonStart < 0 Then
                ' With no further marker, the last post is taken to run to five characters before
                ' the end of the response, and the loop ends after it.
                iNextTweetJsonStart = sJSON.Length - 5
                bLastResult = True
            End If

            sBlogName = s_StripLfCrTab(s_GetJsonValue(sJSON, "blog_name", iThisTweetJsonStart, iNextTweetJsonStart))
            sID = s_GetJsonValue(sJSON, "id", iThisTweetJsonStart, iNextTweetJsonStart)
            sPostURL = Regex.Unescape(s_GetJsonValue(sJSON, "post_url", iThisTweetJsonStart, iNextTweetJsonStart))
            sType = s_GetJsonValue(sJSON, "type", iThisTweetJsonStart, iNextTweetJsonStart)
            sDate = s_GetJsonValue(sJSON, "date", iThisTweetJsonStart, iNextTweetJsonStart)
            Try
                ' Val returns 0 for text that does not start with a number, so a missing timestamp
                ' is written as 0.
                sTimeStamp = Val(s_GetJsonValue(sJSON, "timestamp", iThisTweetJsonStart, iNextTweetJsonStart))
            Catch excpT As Exception
            End Try
            sFormat = s_GetJsonValue(sJSON, "format", iThisTweetJsonStart, iNextTweetJsonStart)
            sTags = Regex.Unescape(s_GetJsonValue(sJSON, "tags", iThisTweetJsonStart, iNextTweetJsonStart))
            sFeaturedInTag = s_GetJsonValue(sJSON, "featured_in_tag", iThisTweetJsonStart, iNextTweetJsonStart)
            sHighlighted = s_StripLfCrTab(s_GetJsonValue(sJSON, "highlighted", iThisTweetJsonStart, iNextTweetJsonStart))
            sNoteCount = s_GetJsonValue(sJSON, "note_count", iThisTweetJsonStart, iNextTweetJsonStart)

            Select Case sType

                Case "text" ' only - they are posts longer than 140 characters - have a "title" and "body" field (and the body can include html I think)
                    sTitleTextOrQuestion = Regex.Unescape(s_GetJsonValue(sJSON, "title", iThisTweetJsonStart, iNextTweetJsonStart))
                    sCaptionBodyOrAnswer = s_StripLfCrTab(Regex.Unescape(s_GetJsonValue(sJSON, "body", iThisTweetJsonStart, iNextTweetJsonStart)))

                Case "photo" ' also have "caption" for alt text and "photos" array with both the URL of the main image and URLs for all the different lower res version of the same image
                    sCaptionBodyOrAnswer = s_StripLfCrTab(Regex.Unescape(s_GetJsonValue(sJSON, "caption", iThisTweetJsonStart, iNextTweetJsonStart)))

                Case "quote" ' have a "text" field with a quote excerpt and a "source" which can contain html for, e.g., a blockquote tag
                    sTitleTextOrQuestion = s_GetJsonValue(sJSON, "text", iThisTweetJsonStart, iNextTweetJsonStart)
                    sCaptionBodyOrAnswer = s_StripLfCrTab(Regex.Unescape(s_GetJsonValue(sJSON, "text", iThisTweetJsonStart, iNextTweetJsonStart)))
                    sSourceOrLinkOrAskingURL = s_StripLfCrTab(Regex.Unescape(s_GetJsonValue(sJSON, "source", iThisTweetJsonStart, iNextTweetJsonStart)))

                Case "link" ' also have a "title" field with the text for the link and a "url" field and a "description" field which can have caption text or html in it
                    sTitleTextOrQuestion = s_GetJsonValue(sJSON, "title", iThisTweetJsonStart, iNextTweetJsonStart)
                    sCaptionBodyOrAnswer = s_StripLfCrTab(Regex.Unescape(s_GetJsonValue(sJSON, "description", iThisTweetJsonStart, iNextTweetJsonStart)))
                    sSourceOrLinkOrAskingURL = s_StripLfCrTab(Regex.Unescape(s_GetJsonValue(sJSON, "url", iThisTweetJsonStart, iNextTweetJsonStart)))

                Case "chat" ' have a "body" true text-only transcript with line breaks
                    sTitleTextOrQuestion = s_GetJsonValue(sJSON, "text", iThisTweetJsonStart, iNextTweetJsonStart)
                    sCaptionBodyOrAnswer = s_StripLfCrTab(Regex.Unescape(s_GetJsonValue(sJSON, "body", iThisTweetJsonStart, iNextTweetJsonStart)))

                Case "audio" ' also have "id3_title" and "artist" and "album" so if those occur they could possibly used instead of "caption" - also there is a player HTML and links to embedded mp3 files
                    sTitleTextOrQuestion = s_GetJsonValue(sJSON, "id3_title", iThisTweetJsonStart, iNextTweetJsonStart)
                    sCaptionBodyOrAnswer = s_StripLfCrTab(Regex.Unescape(s_GetJsonValue(sJSON, "caption", iThisTweetJsonStart, iNextTweetJsonStart)))
                    sSourceOrLinkOrAskingURL = s_StripLfCrTab(Regex.Unescape(s_GetJsonValue(sJSON, "source_url", iThisTweetJsonStart, iNextTweetJsonStart)))

                Case "video" ' also have "video_type" - often tumblr or youtube (easy to get id number and construct urls to these sites from this) - can also be embedded in source or other sites)
                    sTitleTextOrQuestion = s_GetJsonValue(sJSON, "source_title", iThisTweetJsonStart, iNextTweetJsonStart)
                    sCaptionBodyOrAnswer = s_StripLfCrTab(Regex.Unescape(s_GetJsonValue(sJSON, "caption", iThisTweetJsonStart, iNextTweetJsonStart)))
                    sSourceOrLinkOrAskingURL = s_StripLfCrTab(Regex.Unescape(s_GetJsonValue(sJSON, "source_url", iThisTweetJsonStart, iNextTweetJsonStart)))

                Case "answer" ' based on simple "Ask me a question" site - nothing special - the answer included html, the question is left double-HTML encoded so need to double unescape it
                    sTitleTextOrQuestion = Regex.Unescape(s_GetJsonValue(sJSON, "question", iThisTweetJsonStart, iNextTweetJsonStart))
                    sCaptionBodyOrAnswer = s_StripLfCrTab(Regex.Unescape(s_GetJsonValue(sJSON, "answer", iThisTweetJsonStart, iNextTweetJsonStart)))
                    sSourceOrLinkOrAskingURL = s_StripLfCrTab(Regex.Unescape(s_GetJsonValue(sJSON, "asking_url", iThisTweetJsonStart, iNextTweetJsonStart)))

            End Select

            ' Only this one entity is replaced, and only in the title and caption columns.
            If sTitleTextOrQuestion.IndexOf("&#8217;") >= 0 Then sTitleTextOrQuestion = sTitleTextOrQuestion.Replace("&#8217;", "'")
            If sCaptionBodyOrAnswer.IndexOf("&#8217;") >= 0 Then sCaptionBodyOrAnswer = sCaptionBodyOrAnswer.Replace("&#8217;", "'")

            ' Columns must stay in the same order as WriteTumblrDataHeading. Only some fields pass
            ' through s_StripLfCrTab; the others are written as extracted.
            swOut.WriteLine(sTag & vbTab &
                sBlogName & vbTab &
                sID & vbTab &
                sPostURL & vbTab &
                sType & vbTab &
                sDate & vbTab &
                sTimeStamp & vbTab &
                sFormat & vbTab &
                sTags & vbTab &
                sFeaturedInTag & vbTab &
                sHighlighted & vbTab &
                sNoteCount & vbTab &
                sTitleTextOrQuestion & vbTab &
                sCaptionBodyOrAnswer & vbTab &
                sSourceOrLinkOrAskingURL)

            If iResultCount = 0 Then
                iEarliestTimeStamp = CInt(sTimeStamp)
                iLatestTimeStamp = CInt(sTimeStamp)
            Else
                ' Only positive timestamps can lower the earliest value, so a post whose timestamp
                ' parsed as 0 does not set the next page's before value to 0. If the first post on
                ' a page has timestamp 0, the earliest stays 0 and paging stops.
                If CDbl(sTimeStamp) > 0 AndAlso CDbl(sTimeStamp) < iEarliestTimeStamp Then iEarliestTimeStamp = CInt(sTimeStamp)
                If CDbl(sTimeStamp) > iLatestTimeStamp Then iLatestTimeStamp = CInt(sTimeStamp)
            End If
            iResultCount = iResultCount + 1

            If bLastResult = False Then
                iThisTweetJsonStart = iNextTweetJsonStart
            End If

        End While

    End Sub

    ''' <summary>
    ''' Fetches one API URL and returns the body, or an empty string on any error.
    ''' </summary>
    Private Function s_DownloadTumblrURL(ByRef sURL As String) As String

        ' Static keeps this flag for the rest of the run, so after answering No the 401 warning is
        ' never shown again.
        Static bShowAuthorisationWarning As Boolean = True
        Dim sHTML As String
        Dim bRateLimitError As Boolean = False 'suppressed reporting for 408 timeout error
        Dim hwRequest As System.Net.HttpWebRequest

        hwRequest = HttpWebRequest.Create(sURL)
        hwRequest.Method = "GET"
        hwRequest.ContentType = "application/x-www-form-urlencoded"

        ' Any failure, including an error HTTP status, makes the function return an empty string.
        Try
            Dim hwResponse As System.Net.WebResponse = hwRequest.GetResponse()
            Dim dataStream As System.IO.Stream = hwResponse.GetResponseStream()
            ' The body is always read as UTF-8, whatever the response headers say.
            Dim enc As System.Text.Encoding = System.Text.Encoding.GetEncoding("utf-8")
            Dim readStream As New StreamReader(dataStream, enc)

            sHTML = ""
            sHTML = readStream.ReadToEnd()
            readStream.Close()
            hwResponse.Close()

            s_DownloadTumblrURL = sHTML

        Catch excpN As Exception

            ' maybe I should check for 429 errors and not show other messages if that happens
            ' (429 means that you have hit your rate limit and have to wait a while before
            ' doing any more searches (though this may not be a major problem with the Tumblr API
            ' where it is rumoured that limit of 1000 calls per hour has a very generous buffer)

            If excpN.Message.IndexOf("429") >= 0 Then bRateLimitError = True

            If excpN.Message.IndexOf("401") >= 0 Then ' authentication error
                If bShowAuthorisationWarning = True Then
                    Select Case MsgBox("Warning! This search was not authorised - perhaps you entered the wrong pincode, it has expired or the query is not properly URL-encoded" & vbCrLf & vbCrLf & _
                                       "Report this warning again next time it happens? [click cancel to give up searching and quit without analyising the data]", _
                                       MsgBoxStyle.YesNoCancel)
                        Case MsgBoxResult.No : bShowAuthorisationWarning = False
                        ' Cancel ends the whole program at once.
                        Case MsgBoxResult.Cancel : End
                    End Select
                End If
            End If

            s_DownloadTumblrURL = ""

        End Try


    End Function

    ''' <summary>
    ''' Reads a tab-separated post list and fetches each listed page. It saves the page as numbered
    ''' HTML, writes the picture URL in front of the original row, and downloads the picture into a
    ''' folder beside sSaveFile.
    ''' </summary>
    Public Function i_DownloadTumblrPics(ByRef sTweetsFileName As String, ByVal iPostURLCol As Integer, ByVal iPostTypeCol As Integer, ByRef sSaveFile As String, ByRef frmform As Search) As Integer

        ' loads each page of HTML and parses out URLs of the main pictures linked to in these pages
        ' and saves these picture urls and a web page of those pictures to disk

        ' download tumbl html pages using two character sets, loop through the list of tumblr page urls like with downloadwords and 
        ' https://www.tumblr.com/search/golf%20swing (gives all posts from blogs whose titles or text include golf swing but probably not trailing search results)
        ' https://www.tumblr.com/tagged/golf%20swing (posts tagged #golf swing or #golfswings)
        ' then parse out the URL of the main picture in the page (it is a background image for some page styles and a normal img src for some page styles)
        ' and save the page html in a temp html file, parse out the URL of the main photo then look up the extension (maybe default to .jpg if can't find the photo) then write out the url to an xls in downloadpics
        ' (with any parsing errors saved as an empty url) then download the picture to a file using the save url and extension
        ' maybe work through the tumblr post html pages by looking at lists of links on pages under the user account - this can get all the pictures a user has put in tumblr
        ' (currently limited to 25 pages = up to 50 photos = a the last year or two of a user's tumblr history - prob. not possible with endless scrolling - re-test in a year or two)
        ' could also play with jsondownload - to get posts from a specific blog (https://www.tumblr.com/docs/en/api/v2#usage-limits)

        Dim sThisLine As String
        Dim sThisURL As String = ""
        Dim sCells As String()
        Dim sThisPicURL As String
        Dim sExtension As String
        Dim iThisPicNumber As Integer
        Dim iLineCount As Integer
        Dim iCnt As Integer = 200
        Dim iTweetNumber As Integer
        Dim bBadURL As Boolean = False
        Dim bBadHtml As Boolean = False
        Dim bBadPic As Boolean = False
        Dim sHtmlFolder As String

        ' Column numbers arrive counted from 1. After this, a value below 0 means the column was
        ' not given.
        iPostURLCol = iPostURLCol - 1
        iPostTypeCol = iPostTypeCol - 1

        iLineCount = i_CountLinesInFile(sTweetsFileName, False)

        Dim spath As String = s_ChopFileNameExtension(sSaveFile) & "_pics"
        If Not System.IO.Directory.Exists(spath) Then
            System.IO.Directory.CreateDirectory(spath)
        End If

        sHtmlFolder = s_ChopFileNameExtension(sSaveFile) & "_html"
        If Not System.IO.Directory.Exists(sHtmlFolder) Then
            System.IO.Directory.CreateDirectory(sHtmlFolder)
        End If

        spath = spath & "\"
        sHtmlFolder = sHtmlFolder & "\"


        frmform.progSearchProgressBar.Maximum = iLineCount
        frmform.progSearchProgressBar.Value = 0
        frmform.progSearchProgressBar.Visible = True

        Dim strmIn As StreamReader = New StreamReader(sTweetsFileName)
        Dim strmOut As StreamWriter = New StreamWriter(sSaveFile)

        sThisLine = strmIn.ReadLine
        ' Two columns go in front of the original heading. The heading line is then also run
        ' through the loop below; with a type column it is skipped, because its type cell is not
        ' "photo".
        strmOut.WriteLine("Pic Number" & vbTab & "Pic URL" & vbTab & sThisLine)

        Do Until sThisLine Is Nothing

            If sThisLine <> "" Then
                iTweetNumber = iTweetNumber + 1
                frmform.Text = iTweetNumber & "/" & iLineCount & " tumbls " & Format(iTweetNumber / iLineCount, "0.0%")

                frmform.progSearchProgressBar.Value = iTweetNumber
                Application.DoEvents()

                If iPostURLCol >= 0 Then

                    sCells = sThisLine.Split(vbTab)
                    If UBound(sCells) >= iPostURLCol Then
                        sThisURL = sCells(iPostURLCol)
                    Else
                        sThisURL = ""
                    End If
                    If iPostTypeCol >= 0 Then
                        ' Only rows whose type cell is exactly "photo" are fetched. Rows too short
                        ' to have that cell are skipped too.
                        If UBound(sCells) < iPostTypeCol OrElse sCells(iPostTypeCol) <> "photo" Then
                            sThisURL = ""
                        End If
                    End If
                Else
                    sThisURL = sThisLine
                End If

            Else
                sThisURL = sThisLine
            End If

            ' A scheme separator must appear after the first character, so empty cells and plain
            ' words are never fetched.
            If sThisURL <> "" AndAlso sThisURL.IndexOf("://") > 0 Then

                ' need to take care - might not return HTML to parse out picture URL from
                ' if it hasn't waited enough to let the JavaScript load the dynamic web page
                ' then the main photo URL might not be there
                ' - needs testing

                ' maybe this works:
                WebDownload.Download(sThisURL)
                ' The number goes up for every fetch attempt, even when no page comes back. The
                ' saved HTML file and picture file for a row share this number, and rows with no
                ' page get 0 in the output.
                iThisPicNumber = iThisPicNumber + 1

                If httpClass.sgHTML <> "" Then
                    ' got something so parse out the picture from the html and save both html and picture link

                    ' maybe try starting again each time but with less code to get the link the html must be taking a long time to load 
                    ' to get a response (certainly of very few html respones that are downloaded 
                    ' have a complete 200 response and most are just the basic code, e.g. the photoset expanded is not loaded)

                    ' maybe also (additionally) try only looking at IFrame srcs (multiple photos)

                    ' may also have problems because of not URL encoding the URLs or HTML encoding & characters to &amp;, plus tumblr searches
                    ' may need to specify a command to get html-encoded content with "requests" (and maybe "fields")

                    Dim strmHtml As StreamWriter
                    Try
                        strmHtml = New StreamWriter(sHtmlFolder & iThisPicNumber & ".html")
                        strmHtml.Write(httpClass.sgHTML)
                        strmHtml.Close()
                    Catch excpS As Exception
                        If bBadHtml = False Then
                            Select Case MsgBox("Can't save HTML of " & sThisURL & " to " & sHtmlFolder & iThisPicNumber & ".html - Show this warning again? Click cancel to give up and stop.", MsgBoxStyle.YesNoCancel)
                                Case MsgBoxResult.No : bBadHtml = True
                                Case MsgBoxResult.Cancel
                                    If MsgBox("Are you sure you wish to stop?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                                        End
                                    End If
                            End Select
                        End If
                    End Try

                    sThisPicURL = s_StripLfCrTab(s_GetTumblrPicURLFromTubmlrPost(httpClass.sgHTML)).Trim
                    sExtension = s_GetExtensionFromURL(sThisPicURL, ".jpg")

                    ' This address is cleared so the row records a blank picture URL and nothing
                    ' is downloaded.
                    If sThisPicURL = "http://assets.tumblr.com/images/x.gif" Then sThisPicURL = ""

                    ' maybe add the post url and twitter user name to the output file too

                    Try
                        strmOut.WriteLine(iThisPicNumber & vbTab & sThisPicURL & vbTab & sThisLine)
                    Catch
                    End Try

                    ' Addresses of 20 characters or fewer get no picture and no warning. The
                    ' output row has already been written above.
                    If Not sThisPicURL Is Nothing AndAlso sThisPicURL.Length > 20 Then
                        If sThisPicURL.IndexOf("http://") >= 0 OrElse sThisPicURL.IndexOf("https://") >= 0 Then
                            Try
                                ' download the picture to the folder
                                FileDownload.SaveBinaryToFile(sThisPicURL, spath & iThisPicNumber & sExtension)
                            Catch excpS As Exception
                                If bBadPic = False Then ' maybe run a try catch within this routine to let when saveurltofile fails mean just the picture is not there but not prevent
                                    Select Case MsgBox("Can't save picture " & sThisPicURL & " to " & spath & iThisPicNumber & ".jpg - Show this warning again? Click cancel to give up and stop.", MsgBoxStyle.YesNoCancel)
                                        Case MsgBoxResult.No : bBadPic = True
                                        Case MsgBoxResult.Cancel
                                            If MsgBox("Are you sure you wish to stop?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                                                End
                                            End If
                                    End Select
                                End If
                            End Try
                        Else
                            If bBadURL = False Then
                                Select Case MsgBox("Bad URL found at" & vbCrLf & sThisURL & vbCrLf & "which is" & vbCrLf & sThisPicURL & vbCrLf & "Show this warning again? Click cancel to give up and stop.", MsgBoxStyle.YesNoCancel)
                                    Case MsgBoxResult.No : bBadURL = True
                                    Case MsgBoxResult.Cancel
                                        If MsgBox("Are you sure you wish to stop?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                                            End
                                        End If
                                End Select
                            End If
                        End If
                    End If

                Else
                    ' couldn't download an image
                    Try
                        strmOut.WriteLine(0 & vbTab & "" & vbTab & sThisLine)
                    Catch
                    End Try

                End If

            End If

            sThisLine = strmIn.ReadLine

        Loop

        Try
            strmOut.Close()
            strmIn.Close()
            frmform.progSearchProgressBar.Visible = False
        Catch
        End Try

        ' This counts fetch attempts, not pictures saved.
        i_DownloadTumblrPics = iThisPicNumber

    End Function

    ''' <summary>
    ''' Returns the main picture URL of a post page, or an empty string when none of the known
    ''' layouts match.
    ''' </summary>
    Private Function s_GetTumblrPicURLFromTubmlrPost(ByRef sHTML As String) As String

        ' The easiest thing to do is to look for the url within the first div of the post
        ' starting at or just after a <body> or </head> tag - it is normally in an iMG SRC tag in later posts
        ' and in a paragraph background style sheet spec after the picture has been clicked
        ' - but not always - they could be a variety of style structures never used before for some posts
        ' Note - need to find way to show alt text of picture when it is unavailable - including removing the secret text that often appears in these pages

        ' maybe now search the html again after extracting each if iframe src element to see if the post contains more than one photo
        ' - new routine called extract iframe array, then run this routine and parse out data for each element of the iframe array
        ' then modify the routine that writes out the results to a .csv file to expand the line with copies of the post data for each photo in the iframe array

        Dim iStart As Integer
        Dim iEnd As Integer

        ' Pages under 100 characters give no picture. This also keeps the fallback start of 99
        ' inside the text.
        If sHTML Is Nothing OrElse sHTML.Length < 100 Then
            s_GetTumblrPicURLFromTubmlrPost = ""
            Exit Function
        End If

        ' Photoset pages give an empty URL, so their rows are recorded without a picture.
        If sHTML.IndexOf("photoset_iframe_") >= 0 Then
            s_GetTumblrPicURLFromTubmlrPost = ""
            Exit Function ' get the picture from the photo set page, not in this one, thank you
        End If

        iStart = sHTML.IndexOf("<body>")
        If iStart < 0 Then
            iStart = sHTML.IndexOf("</head>")
        End If
        ' With neither tag present, the search starts at position 99.
        If iStart < 0 Then iStart = 99

        iEnd = sHTML.IndexOf("background-image:url(http", iStart)
        If iEnd > 0 Then
            ' 21 is the length of background-image:url(, so the URL starts at its http.
            iEnd = iEnd + 21   ' length of background-image:url( which is 21 characters
            Try
                Dim iCloseBracket As Integer = sHTML.IndexOf(")", iEnd + 1)
                If iCloseBracket < 0 Then
                    s_GetTumblrPicURLFromTubmlrPost = ""
                    Exit Function
                End If
                s_GetTumblrPicURLFromTubmlrPost = sHTML.Substring(iEnd, iCloseBracket - iEnd)
            Catch
                s_GetTumblrPicURLFromTubmlrPost = ""
            End Try
            Exit Function
        End If

        ' The first container marker found wins, in this order. The first img after it supplies
        ' the URL.
        iEnd = sHTML.IndexOf("<article class=""photo""", iStart)
        If iEnd < 0 Then iEnd = sHTML.IndexOf("<div class=""photo""", iStart)
        If iEnd < 0 Then iEnd = sHTML.IndexOf("<div id=""photo""", iStart)
        If iEnd < 0 Then iEnd = sHTML.IndexOf("<div class=""entry""")
        If iEnd < 0 Then iEnd = sHTML.IndexOf("<div class=""item photo""", iStart)
        If iEnd < 0 Then iEnd = sHTML.IndexOf("<div class=""photo post""", iStart)
        If iEnd < 0 Then iEnd = sHTML.IndexOf("<div class=""post photo""", iStart)
        If iEnd < 0 Then iEnd = sHTML.IndexOf("<div class=""media"">", iStart)
        If iEnd < 0 Then iEnd = sHTML.IndexOf("<div id=""content"" class=""single""", iStart)
        If iEnd < 0 Then
            iEnd = sHTML.IndexOf("class=""post", iStart)
            If iEnd < 0 Then
                s_GetTumblrPicURLFromTubmlrPost = ""
                Exit Function
            Else
                iEnd = iEnd + 9
            End If
        Else
            ' Moving 9 characters on makes the img search start after the beginning of the matched
            ' marker.
            iEnd = iEnd + 9
        End If

        iEnd = sHTML.IndexOf("<img ", iEnd)
        If iEnd < 0 Then
            s_GetTumblrPicURLFromTubmlrPost = ""
        Else
            iEnd = iEnd + 4
            ' If that img tag has no src, this finds the src of a later tag.
            iEnd = sHTML.IndexOf("src=""", iEnd)
            If iEnd < 0 Then
                s_GetTumblrPicURLFromTubmlrPost = ""
            Else
                ' 5 is the length of src=", so the result starts at the URL itself.
                iEnd = iEnd + 5
                Try
                    Dim iCloseQuote As Integer = sHTML.IndexOf("""", iEnd + 1)
                    If iCloseQuote < 0 Then
                        s_GetTumblrPicURLFromTubmlrPost = ""
                        Exit Function
                    End If
                    s_GetTumblrPicURLFromTubmlrPost = sHTML.Substring(iEnd, iCloseQuote - iEnd)
                Catch
                    s_GetTumblrPicURLFromTubmlrPost = ""
                End Try
            End If
        End If
    End Function

End Module
