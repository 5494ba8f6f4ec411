' Collects YouTube video search results, comments, user profiles and subscriptions from the GData
' XML feeds and writes them as tab-separated text files, then turns comment files into commenter
' and video networks. Module-level parallel arrays hold the videos of the latest search (1-based,
' up to igVideoCount) and the comments of the latest video (up to igCommentCount). Each fetch
' routine resets its count before refilling, so callers must read these arrays right after the
' call that filled them and before the next fetch. Pages are fetched through
' JSON.s_GetPageWaitAndTryAgainIfCantGetSimple with an iPause sleep between requests, and are
' parsed either with XmlDocument or by plain string searching. Progress is shown by rewriting the
' form caption and calling Application.DoEvents, and user profile lookups are cached across calls
' inside GetYouTubeUserInfo.
Imports System.IO
Imports System.Xml

Module SearchYouTube
    ''' <summary>
    ''' Upper bound shared by every video array below; videos are stored from index 1, so slot 0
    ''' stays empty. ExtractVideoSearchResults does not grow these arrays, and the search loop asks
    ''' for at most 20 pages of 50, so a search fills at most slot 1001, which stays inside this
    ''' bound.
    ''' </summary>
    Private igVideoCountMax As Integer = 2050
    Private sgVideoID(igVideoCountMax) As String
    Private sgPublished(igVideoCountMax) As String
    Private sgUpdated(igVideoCountMax) As String
    Private sgTitle(igVideoCountMax) As String
    Private sgVideoURL(igVideoCountMax) As String
    Private sgAuthorName(igVideoCountMax) As String
    Private sgAuthorURI(igVideoCountMax) As String
    ''' <summary>
    ''' Like and dislike counts are set to -1 when an entry has no yt:rating data, matching the
    ''' "Minus1MeansNotAvailable" column names in the detailed output header.
    ''' </summary>
    Private igDislikes(igVideoCountMax) As Integer
    Private igLikes(igVideoCountMax) As Integer
    ''' <summary>
    ''' Comment and rate permissions hold one of the YouTubePermission constants, or -1 when the
    ''' entry carries no matching yt:accessControl element.
    ''' </summary>
    Private igCommentPermission(igVideoCountMax) As Integer
    Private igRatePermission(igVideoCountMax) As Integer
    ''' <summary>
    ''' Favourite and view counts default to 0 when the yt:statistics element is missing, so 0 and
    ''' "not provided" look the same in the output.
    ''' </summary>
    Private igFavouriteCount(igVideoCountMax) As Integer
    Private igViewCount(igVideoCountMax) As Integer
    ''' <summary>
    ''' Comment count hint comes from the countHint attribute of the gd:feedLink inside gd:comments;
    ''' 0 when that attribute is absent.
    ''' </summary>
    Private igCommentCountHint(igVideoCountMax) As Integer
    ''' <summary>
    ''' Video length in seconds from yt:duration inside media:group. ExtractVideoSearchResults
    ''' writes this array directly rather than through a parameter like the others.
    ''' </summary>
    Private igVideoDuration(igVideoCountMax) As Integer
    ''' <summary>
    ''' Total match count reported by the first page of the latest search; reset to 0 at the start
    ''' of each search and written into several output rows as "Matches".
    ''' </summary>
    Private igSearchMaxResults As Integer
    ''' <summary>
    ''' Number of distinct videos stored for the latest search; duplicate IDs returned across pages
    ''' are not counted.
    ''' </summary>
    Private igVideoCount As Integer
    ''' <summary>
    ''' Codes stored in igCommentPermission and igRatePermission; 0 is never stored, so a value
    ''' above 0 means a permission was recognised.
    ''' </summary>
    Private Const YouTubePermisionAllowed As Integer = 1
    Private Const YouTubePermissionModerated As Integer = 2
    Private Const YouTubePermissionDenied As Integer = 3

    ''' <summary>
    ''' Starting bound only: ExtractCommentsFromYouTubeXML_xml receives these arrays ByRef and grows
    ''' them with ReDim Preserve when a page would pass the end.
    ''' </summary>
    Private igCommentCountMax As Integer = 10050
    ''' <summary>
    ''' Parallel comment arrays; index i in each describes the same comment of the video most
    ''' recently passed to GetAllCommentsForYouTubeVideo.
    ''' </summary>
    Private sgCommentID(igCommentCountMax) As String
    Private sgCommentPublished(igCommentCountMax) As String
    Private sgCommentUpdated(igCommentCountMax) As String
    Private sgCommentTitle(igCommentCountMax) As String
    Private sgCommentContent(igCommentCountMax) As String
    ''' <summary>
    ''' Holds the href of the comment's in-reply-to link, or "" when the comment is not a reply.
    ''' </summary>
    Private sgCommentInReplyTo(igCommentCountMax) As String
    Private sgCommentAuthorName(igCommentCountMax) As String
    Private sgCommentAuthorURI(igCommentCountMax) As String
    ''' <summary>
    ''' Tab-separated commenter profile from GetYouTubeUserInfo. It is not passed to the comment
    ''' extractor, so it does not grow with the other comment arrays and is resized separately
    ''' before use.
    ''' </summary>
    Private sgCommentPosterInfo(igCommentCountMax) As String
    ''' <summary>
    ''' Reset to 0 at the start of each video's comment fetch, so it always counts the comments of
    ''' one video.
    ''' </summary>
    Private igCommentCount As Integer
    Private igCommentOverallTotal As Integer 'This is the total number of comments available for a YouTube video (whereas igCommentCount is the number actually gathered)

    ''' <summary>
    ''' Walks the comments of the last video fetched. With the flag False, every comment with a
    ''' non-empty in-reply-to value counts. With the flag True, a reply counts only if its
    ''' in-reply-to string exactly equals the ID of some gathered comment. Example: comments A, B, C
    ''' where B replies to A and C replies to an ungathered comment Z: False gives 2, True gives 1.
    ''' The inner search makes the True case quadratic in the comment count.
    ''' </summary>
    Public Function i_RepliesInCommentNetwork(Optional ByRef bCheckRepliesAreToCommentsInNetwork As Boolean = True) As Integer
        'Finds the number of comments that are direct replies to the set of commenters in a network created from comments save in global arrays
        Dim i1, i2 As Integer
        Dim iReplyCount As Integer
        For i1 = 1 To igCommentCount
            ' An unset (Nothing) slot compares equal to "", so unfilled entries are skipped.
            If sgCommentInReplyTo(i1) <> "" Then
                'This was a comment in reply to a video
                If bCheckRepliesAreToCommentsInNetwork Then
                    'The comment must be a reply to a comment in the network for it to be counted
                    For i2 = 1 To igCommentCount
                        ' Exact string comparison; Exit For stops at the first match so a reply is
                        ' counted once even if the same ID appears in several slots.
                        If sgCommentInReplyTo(i1) = sgCommentID(i2) Then
                            iReplyCount += 1
                            Exit For
                        End If
                    Next i2
                Else
                    'The comment could be a reply to anyone to be counted, as long as it is a reply to a comment (may be in network or not)
                    iReplyCount += 1
                End If
            End If
        Next i1
        Return iReplyCount
    End Function

    ''' <summary>
    ''' Processes a file of video IDs or watch URLs, one per line, writing every video's comments
    ''' into one shared comments file and one summary row per video into the info file. Both header
    ''' rows are written once up front; the per-video work is done by the StreamWriter overload of
    ''' GetAllCommentsForYouTubeVideo, which receives the open writers. When bGetVideoPosterInfo is
    ''' False, sUserParams stays Nothing and the header ends with an empty trailing column.
    ''' </summary>
    Public Sub GetYouTubeComments(ByRef sInputYouTubeVideoIDFile As String, ByVal bYouTubeOldestFirst As Boolean, ByVal bMax50YouTubeComments As Boolean, ByVal bGetVideoPosterInfo As Boolean, ByVal bSaveAPIXML As Boolean, ByVal iPause As Integer, ByRef sOutputYouTubeCommentsFile As String, ByRef sOutputYouTubeInfoFile As String, ByRef frmSeachClass As Search)
        'Reads the list of YouTube videos from file sInputYouTubeVideoIDFile (one per line) and gets the comments for each
        'YouTube video and saves those to file sOutputYouTubeCommentsFile
        Dim strInput As StreamReader
        Dim swCommentsOutput, swInfoOutput, swLogOutput As StreamWriter
        Dim sLineIn As String
        Dim sParams As String
        ' Line total is counted before reading so the caption can show progress as "done/total".
        Dim iAllFilesLength As Integer = i_CountLinesInFile(sInputYouTubeVideoIDFile, False)
        Dim iLineCount As Integer
        Dim sUserParams As String

        ' If the input cannot be opened the routine returns before any output file is created.
        Try
            strInput = New StreamReader(sInputYouTubeVideoIDFile)
        Catch ex As Exception
            MsgBox("Could not open input file!" & sInputYouTubeVideoIDFile, vbCritical, ex.Message)
            Exit Sub
        End Try
        ' Any failure while opening the outputs or writing their headers closes the input and then
        ' End stops the whole program, not just this routine.
        Try
            swCommentsOutput = New StreamWriter(sOutputYouTubeCommentsFile)
            If bGetVideoPosterInfo Then
                ' "Header Row" is a sentinel name: GetYouTubeUserInfo answers it with the
                ' user-info column titles instead of making a request.
                GetYouTubeUserInfo("Header Row", True, False, Nothing, iPause, sUserParams, frmSeachClass.Text)
            End If
            swCommentsOutput.WriteLine("VideoID" & vbTab & "CommentID" & vbTab & "Published" & vbTab & "Updated" & vbTab & "Title" & vbTab & "Content" & vbTab & "AuthorName" & vbTab & "AuthorURI" & vbTab & sUserParams)
            swInfoOutput = New StreamWriter(sOutputYouTubeInfoFile)
            swInfoOutput.WriteLine("VideoID" & vbTab & "Title" & vbTab & "URL" & vbTab & "Comments")
            ' The XML log is named after the info file plus ".log.txt" and exists only when
            ' bSaveAPIXML is set; otherwise swLogOutput stays Nothing, and the close at the end is
            ' guarded by the same flag.
            If bSaveAPIXML Then swLogOutput = New StreamWriter(sOutputYouTubeInfoFile & ".log.txt")
        Catch ex As Exception
            MsgBox("Could not open output file!" & sOutputYouTubeCommentsFile & " or " & sOutputYouTubeInfoFile, vbCritical, ex.Message)
            strInput.Close()
            End
        End Try

        sLineIn = strInput.ReadLine
        While sLineIn IsNot Nothing
            iLineCount += 1
            ' Caption reads like "3/40 <input line>"; blank lines are counted too, so the first
            ' number follows the raw line position.
            frmSeachClass.Text = iLineCount.ToString & "/" & iAllFilesLength.ToString & " " & sLineIn
            ' DoEvents lets the form repaint the caption and stay responsive during this long
            ' blocking loop.
            Application.DoEvents()
            If sLineIn <> "" Then
                ' Accepts either a bare video ID or a URL containing "v=".
                sParams = s_YouTubeVideoID(sLineIn)
                ' Passing the open writers selects the StreamWriter overload, so comments from all
                ' videos accumulate in one file with a single header row.
                GetAllCommentsForYouTubeVideo(sParams, bYouTubeOldestFirst, bMax50YouTubeComments, bGetVideoPosterInfo, bSaveAPIXML, iPause, swCommentsOutput, swInfoOutput, swLogOutput, frmSeachClass)
                ' Fixed one-second wait between videos, on top of the iPause sleeps inside each
                ' video's fetch.
                System.Threading.Thread.Sleep(1000)
            End If
            sLineIn = strInput.ReadLine
        End While
        strInput.Close()
        swCommentsOutput.Close()
        swInfoOutput.Close()
        If bSaveAPIXML Then swLogOutput.Close()
    End Sub

    ''' <summary>
    ''' Takes the 11 characters after the first "v=" when at least 11 remain; otherwise returns the
    ''' input unchanged. Example: "watch?v=ABCDEFGHIJK&amp;t=5" gives "ABCDEFGHIJK", while
    ''' "ABCDEFGHIJK" (no "v=") is returned as it is.
    ''' </summary>
    Private Function s_YouTubeVideoID(ByRef sIDOrURL As String) As String
        'Reads the video ID from a URL if given one and otherwise just returns the ID
        Dim iLoc As Integer

        iLoc = sIDOrURL.IndexOf("v=")
        If iLoc >= 0 Then
            iLoc += 2
            ' Guards the Substring: with "v=" at index 5 in an 18-character string, iLoc becomes 7
            ' and 7 + 11 = 18 still fits.
            If iLoc + 11 <= sIDOrURL.Length Then
                Return sIDOrURL.Substring(iLoc, 11)
            End If
        End If
        Return sIDOrURL
    End Function

    ''' <summary>
    ''' File-name overload: opens sCommentFile in append mode, writes a header row, delegates to the
    ''' StreamWriter overload, then closes. Because every call appends its own header, calling it
    ''' several times on one file interleaves header rows with comment rows.
    ''' </summary>
    Public Sub GetAllCommentsForYouTubeVideo(ByRef sVideoID As String, ByVal bYouTubeOldestFirst As Boolean, ByVal bMax50YouTubeComments As Boolean, ByVal bGetCommenterInfo As Boolean, ByVal bSaveAPIXML As Boolean, ByVal iPause As Integer, ByRef sCommentFile As String, ByRef swCommentSummaryInfoFile As StreamWriter, ByRef swLogFile As StreamWriter, ByRef frmSearchClass As Search)
        'Gets the comments for one YouTube video and appends them, after a header row, to file sCommentFile
        Dim swCommentFile As New StreamWriter(sCommentFile, True)

        Call GetAllCommentsForYouTubeVideo_WriteCommentFileHeader(swCommentFile)
        Call GetAllCommentsForYouTubeVideo(sVideoID, bYouTubeOldestFirst, bMax50YouTubeComments, bGetCommenterInfo, bSaveAPIXML, iPause, swCommentFile, swCommentSummaryInfoFile, swLogFile, frmSearchClass)
        swCommentFile.Close()
    End Sub

    ''' <summary>
    ''' Fetches every comment page for one video into the module comment arrays, then writes one
    ''' tab-separated row per comment. The first page is requested with start-index 1 and retried
    ''' once if empty; further pages follow the "next" link found by
    ''' ExtractCommentsFromYouTubeXML_xml. Optionally each commenter's profile is looked up (cached
    ''' per author URI) and appended to the row. After the call, igCommentCount and the sgComment
    ''' arrays describe only this video, which i_RepliesInCommentNetwork and
    ''' MakeReplyListForYouTubeCommenters rely on.
    ''' </summary>
    Public Sub GetAllCommentsForYouTubeVideo(ByRef sVideoID As String, ByVal bYouTubeOldestFirst As Boolean, ByVal bMax50YouTubeComments As Boolean, ByVal bGetCommenterInfo As Boolean, ByVal bSaveAPIXML As Boolean, ByVal iPause As Integer, ByRef swCommentFile As StreamWriter, ByRef swCommentSummaryInfoFile As StreamWriter, ByRef swLogFile As StreamWriter, ByRef frmSearchClass As Search)
        'Gets the comments for one YouTube video and saves them to swCommentFile
        'First it collects the information from the API in XML, then it processes that to find comment info
        'PAUSE: a pause between successive API calls seems to be needed to avoid problems with YouTube server overloading
        'SWLOGFILE: file for saving the XML returned by the API if bSaveAPIXML
        Dim sCommentSummary As StreamWriter
        ' Comment count before the latest page was parsed; the paging loop stops when a page adds
        ' nothing beyond it.
        Dim iCurrentCommentCount As Integer
        Dim iTotalHits As Integer
        Dim iLoopCount As Integer
        Dim iIndex As Integer
        ' Feed base and query tail are kept separate so the video ID can be inserted between them;
        ' max-results=50 sets the page size.
        Dim sHead As String = "http://gdata.youtube.com/feeds/api/videos/"
        Dim sTail As String = "/comments?max-results=50"

        ' Resetting the count makes this video's comments overwrite the previous video's slots,
        ' and the duplicate check in the extractor then compares only within this video.
        igCommentCount = 0
        ' The ascending-order option only changes the query string; the default leaves the feed's
        ' own order.
        If bYouTubeOldestFirst Then
            'NOTE that ascending order appears to be by date of comment not placement on the message board (this is different to display on YouTube pages!)
            sTail = sTail & "&sortorder=ascending"
        Else
            'NOTE that this appears to be ordered by decreasing time to last comment including replies
        End If
        ' The start-index value is left open: "1" is appended for the first page, and later pages
        ' use the full URL from the feed's next link instead.
        Dim sTryURL1 As String = sHead & sVideoID & sTail & "&start-index="
        Dim sResults, sNextPageURL As String
        sResults = JSON.s_GetPageWaitAndTryAgainIfCantGetSimple(sTryURL1 & "1", frmSearchClass.Text)
        ' Pause after every API request to space out calls to the server.
        System.Threading.Thread.Sleep(iPause)
        ' One immediate retry when the first fetch returns nothing; in VB a Nothing string also
        ' compares equal to "", so either test catches both cases.
        If sResults Is Nothing Or sResults = "" Then
            sResults = JSON.s_GetPageWaitAndTryAgainIfCantGetSimple(sTryURL1 & "1", frmSearchClass.Text)
        End If
        ' Caption is captured before the paging loop overwrites it, so the per-comment progress
        ' text can repeat it.
        Dim sCurrentUserRowText As String = frmSearchClass.Text

        ' After two empty fetches nothing is written for this video and igCommentCount stays 0.
        If sResults Is Nothing Or sResults = "" Then
            'Do nothing - probably connectivity or server error
        Else
            ' The summary writer is optional; FindVideosWithOneCommentAndOneRating passes Nothing.
            If swCommentSummaryInfoFile IsNot Nothing Then
                ' Also sets igCommentOverallTotal from the feed's total result count, which
                ' GetRandomCommentPerQuery reports as "AllComments".
                PrintYouTubeCommentHeaderInfo(sResults, sVideoID, swCommentSummaryInfoFile, iTotalHits, frmSearchClass)
            End If
            ' The extractor sets sNextPageURL to "" when the page has no next link, which keeps
            ' the loop below from running.
            ExtractCommentsFromYouTubeXML_xml(sResults, sgCommentID, sgCommentPublished, sgCommentUpdated, sgCommentTitle, sgCommentContent, sgCommentAuthorName, sgCommentAuthorURI, sgCommentInReplyTo, igCommentCount, sNextPageURL)
            ' The first page in the log is preceded by a blank line and a label naming the video;
            ' later pages are appended without a label.
            If bSaveAPIXML Then
                swLogFile.WriteLine()
                swLogFile.WriteLine("Comment XML for video " & sVideoID)
                swLogFile.WriteLine(sResults)
            End If
            ' Continues while there is a next link, fewer than 999 extra pages have been read, and
            ' the previous page added at least one new comment. Example: page 1 gives 50
            ' (iCurrentCommentCount is 0, so enter), page 2 raises the count to 80, and a page
            ' that returns only duplicates leaves 80, which ends the loop.
            While sNextPageURL <> "" AndAlso iLoopCount < 999 AndAlso igCommentCount > iCurrentCommentCount
                'To avoid an infinite loop a maximum of 999 batches of 50 comments can be collected (for a total of almost 50,000)
                iLoopCount += 1
                ' Snapshot of the count before this page, compared on the next test of the loop
                ' condition.
                iCurrentCommentCount = igCommentCount
                frmSearchClass.Text = iLoopCount & " " & sVideoID
                Application.DoEvents()
                ' Later pages get no retry: an empty result adds no comments and clears
                ' sNextPageURL, so the loop ends.
                sResults = JSON.s_GetPageWaitAndTryAgainIfCantGetSimple(sNextPageURL, frmSearchClass.Text)
                System.Threading.Thread.Sleep(iPause)
                ExtractCommentsFromYouTubeXML_xml(sResults, sgCommentID, sgCommentPublished, sgCommentUpdated, sgCommentTitle, sgCommentContent, sgCommentAuthorName, sgCommentAuthorURI, sgCommentInReplyTo, igCommentCount, sNextPageURL)
                If bSaveAPIXML Then swLogFile.WriteLine(sResults)
            End While
            ' sgCommentPosterInfo is sized to sgCommentID's bound whenever the comment count
            ' passes its own bound, keeping every index up to igCommentCount valid.
            If igCommentCount > UBound(sgCommentPosterInfo) Then ReDim Preserve sgCommentPosterInfo(UBound(sgCommentID))
            For iIndex = 1 To igCommentCount
                ' Clears info left from an earlier video; without this, when bGetCommenterInfo is
                ' False, rows would carry the previous video's commenter details.
                If sgCommentPosterInfo(iIndex) <> "" Then sgCommentPosterInfo(iIndex) = ""
                If bGetCommenterInfo Then
                    ' The author URI contains "://", so GetYouTubeUserInfo requests it directly;
                    ' bArchiveData True caches by that URI, so a person who comments many times
                    ' costs one request.
                    GetYouTubeUserInfo(sgCommentAuthorURI(iIndex), True, bSaveAPIXML, Nothing, iPause, sgCommentPosterInfo(iIndex), frmSearchClass.Text)
                End If

                ' The writer may be Nothing, in which case the comments are only kept in the
                ' module arrays.
                If swCommentFile IsNot Nothing Then
                    ' Column order is relied on by readers of this file: 0 VideoID, 1 CommentID, 5
                    ' Content, 7 AuthorURI, and from 8 on the commenter fields, with 8 the user
                    ' name and 14 the location.
                    swCommentFile.WriteLine(sVideoID & vbTab & sgCommentID(iIndex) & vbTab & sgCommentPublished(iIndex) & vbTab & sgCommentUpdated(iIndex) & vbTab & sgCommentTitle(iIndex) _
                        & vbTab & sgCommentContent(iIndex) & vbTab & sgCommentAuthorName(iIndex) & vbTab & sgCommentAuthorURI(iIndex) & vbTab & sgCommentPosterInfo(iIndex))
                End If
                ' Progress reads like "12/80 comments for video " followed by the caption saved
                ' before paging.
                frmSearchClass.Text = iIndex.ToString() & "/" & igCommentCount.ToString & " comments for video " & sCurrentUserRowText
                Application.DoEvents()
            Next
        End If
    End Sub

    ''' <summary>
    ''' Writes the comment-file header with the user-info titles always appended, whether or not
    ''' commenter info will be fetched, so the column count stays fixed.
    ''' </summary>
    Public Sub GetAllCommentsForYouTubeVideo_WriteCommentFileHeader(ByRef swCommentFile As StreamWriter)
        'This writes just the header row of the comment file
        Dim sOtherUserInfoType As String

        ' Fills sOtherUserInfoType with the tab-separated user-info column titles from the "Header
        ' Row" mode of GetYouTubeUserInfo.
        Call GetYouTubeUserInfo_HeaderRow(sOtherUserInfoType)
        If swCommentFile IsNot Nothing Then swCommentFile.WriteLine("VideoID" & vbTab & "CommentID" & vbTab & "CommentPublished" & vbTab & "CommentUpdated" _
            & vbTab & "CommentTitle" & vbTab & "CommentContent" & vbTab & "CommentAuthorName" & vbTab & "CommentAuthorURI" & vbTab & sOtherUserInfoType)
    End Sub

    ''' <summary>
    ''' Header for the per-video summary file; the four columns match the row
    ''' PrintYouTubeCommentHeaderInfo writes: VideoID, Title, ID, TotalHits.
    ''' </summary>
    Public Sub GetAllCommentsForYouTubeVideo_WriteCommentSummaryInfo(ByRef swCommentSummaryInfoFile As StreamWriter)
        'This writes just the header row of the info file
        If swCommentSummaryInfoFile IsNot Nothing Then swCommentSummaryInfoFile.WriteLine("VideoID" & vbTab & "Title" & vbTab & "ID" & vbTab & "TotalHits")
    End Sub

    ''' <summary>
    ''' Reads a comments file written by the comment routines, skips its header, and stores column 8
    ''' (the commenter's user name from the appended profile) through i_GetTriePositionForString
    ''' with insertion allowed. Other callers treat an unchanged count after that call as "already
    ''' stored", so each name is written once. Names are then written one per line in stored index
    ''' order, with no header.
    ''' </summary>
    Public Sub MakeListOfCommentersFromCommentsFile(ByRef sCommentsFileIn As String, ByRef sCommenterFileOut As String)
        'This creates a list of all commenters in a comments file and prints it in a simple list, one person per row
        Dim srCommentsFile As StreamReader = New StreamReader(sCommentsFileIn)
        Dim swCommenterFile As StreamWriter
        Dim i As Integer
        Dim sInLine As String
        Dim sSplitLine() As String
        ' Capacity is doubled before an insert whenever the count has reached it, so the three
        ' parallel arrays always have room for one more entry.
        Dim iArraySizeModifiable As Integer = 2000
        Dim sUsers(iArraySizeModifiable) As String
        Dim iUserPtrLess(iArraySizeModifiable) As Integer
        Dim iUserPtrMore(iArraySizeModifiable) As Integer
        Dim iUserCount As Integer

        ' The first line is the header row and is read and discarded.
        sInLine = srCommentsFile.ReadLine
        If sInLine IsNot Nothing Then
            sInLine = srCommentsFile.ReadLine
        End If
        While sInLine IsNot Nothing
            If sInLine.Length > 0 Then
                sSplitLine = sInLine.Split(vbTab)
                ' More than 7 as the upper bound means at least 9 fields, so column 8 exists.
                If UBound(sSplitLine) > 7 Then
                    If iUserCount = iArraySizeModifiable Then
                        iArraySizeModifiable *= 2
                        ReDim Preserve sUsers(iArraySizeModifiable), iUserPtrLess(iArraySizeModifiable), iUserPtrMore(iArraySizeModifiable)
                    End If
                    i_GetTriePositionForString(sSplitLine(8), sUsers, iUserPtrLess, iUserPtrMore, iUserCount, False)
                End If
            End If
            sInLine = srCommentsFile.ReadLine
        End While
        srCommentsFile.Close()
        swCommenterFile = New StreamWriter(sCommenterFileOut)
        For i = 1 To iUserCount
            swCommenterFile.WriteLine(sUsers(i))
        Next
        swCommenterFile.Close()
    End Sub

    ''' <summary>
    ''' String-scanning parser for a page of comment XML. It repeatedly finds the next "entry"
    ''' element with s_GetTagFromXML_Loose, which moves iLoopCount to that entry's end tag or to -1
    ''' when none remains, and parses it into slot iCommentCount + 1. The slot is written before the
    ''' duplicate check, so a duplicate stays there until the next entry overwrites it. The arrays
    ''' are not grown here and iTotalHits is not set.
    ''' </summary>
    Private Sub ExtractCommentsFromYouTubeXML(ByRef sXML As String, ByRef sID() As String, ByRef sPublished() As String, ByRef sUpdated() As String, _
                                              ByRef sTitle() As String, ByRef sContent() As String, ByRef sAuthorName() As String, ByRef sAuthorURI() As String, _
                                              ByRef sInReplyTo() As String, ByRef iCommentCount As Integer, _
                                              ByRef iTotalHits As Integer)
        'sXML represents a segment of XML giving details of multiple YouTube comments
        'This splits it up into components then extracts the relevant information for each comment
        'iCommentCount is incremented for each new comment found
        Dim iLoopCount As Integer = 1
        Dim sTagName As String = "entry"
        Dim sInnerTags As String
        Dim iIndex, i As Integer
        Dim bAlreadyThere As Boolean

        'Get all comments
        While iLoopCount < sXML.Length And iLoopCount >= 0
            sInnerTags = s_GetTagFromXML_Loose(sXML, sTagName, iLoopCount)
            ' A failed search sets iLoopCount to -1 and returns "", so this test skips the
            ' no-match result before the loop condition ends the scan.
            If iLoopCount > 0 AndAlso sInnerTags <> "" Then
                iIndex = iCommentCount + 1
                ExtractElementsOfComment(sInnerTags, sID(iIndex), sPublished(iIndex), sUpdated(iIndex), sTitle(iIndex), sContent(iIndex), sInReplyTo(iIndex), sAuthorName(iIndex), sAuthorURI(iIndex))
                bAlreadyThere = False
                ' Linear search over the comments already kept, so a page costs time proportional
                ' to entries times stored comments.
                For i = 1 To iCommentCount
                    'Check to see if the comment has already been added; there seems to be a tendency to return duplicate results
                    If sID(i) = sID(iIndex) Then
                        bAlreadyThere = True
                        Exit For
                    End If
                Next
                If Not bAlreadyThere Then
                    iCommentCount += 1
                End If
            End If
        End While
    End Sub

    ''' <summary>
    ''' String-scanning version of the per-comment parser. Each field is taken from the first
    ''' matching tag in the entry text. Title and content get tabs replaced by five spaces, line
    ''' feeds removed and carriage returns turned into "&lt;br&gt;", so "a" CR LF "b" becomes
    ''' "a&lt;br&gt;b" and a lone line feed just joins the lines.
    ''' </summary>
    Private Sub ExtractElementsOfComment(ByRef sEntry As String, ByRef sID As String, ByRef sPublished As String, ByRef sUpdated As String, _
                                         ByRef sTitle As String, ByRef sContent As String, ByRef sInReplyTo As String, _
                                         ByRef sAuthorName As String, ByRef sAuthorURI As String)
        'Checks to see what comment components are present and get each present one
        Dim newPos, position2 As Integer

        sID = s_GetTagFromXML_Loose(sEntry, "id", 0)
        sPublished = s_GetTagFromXML_Loose(sEntry, "published", 1)
        sUpdated = s_GetTagFromXML_Loose(sEntry, "updated", 1)
        ' GetTagAndContentsFromXML handles both a plain start tag and one carrying attributes, so
        ' a title written as <title type='text'> still yields its inner text.
        GetTagAndContentsFromXML(sEntry, "title", 1, sTitle, "")
        If sTitle.IndexOf(vbTab) >= 0 Then sTitle = sTitle.Replace(vbTab, "     ")
        If sTitle.IndexOf(vbLf) >= 0 Then sTitle = sTitle.Replace(vbLf, "")
        If sTitle.IndexOf(vbCr) >= 0 Then sTitle = sTitle.Replace(vbCr, "<br>")
        GetTagAndContentsFromXML(sEntry, "content", 1, sContent, "")
        If sContent.IndexOf(vbTab) >= 0 Then sContent = sContent.Replace(vbTab, "     ")
        If sContent.IndexOf(vbLf) >= 0 Then sContent = sContent.Replace(vbLf, "")
        If sContent.IndexOf(vbCr) >= 0 Then sContent = sContent.Replace(vbCr, "<br>")
        ' Name and URI are the first such tags after position 1, normally those inside the entry's
        ' author element.
        sAuthorName = s_GetTagFromXML_Loose(sEntry, "name", 1)
        sAuthorURI = s_GetTagFromXML_Loose(sEntry, "uri", 1)

        ' Reply target defaults to "" and is set only when the marker, an href=' after it and a
        ' closing '/> are all found; the href value between the quotes is returned.
        sInReplyTo = ""
        newPos = sEntry.IndexOf("#in-reply-to")
        If newPos >= 0 Then
            ' The search starts inside the twelve-character marker, so the href found is the first
            ' one following it.
            newPos = sEntry.IndexOf("href='", newPos + 11)
            If newPos > 0 Then
                newPos += 6
                position2 = sEntry.IndexOf("'/>", newPos)
                If position2 >= newPos Then sInReplyTo = sEntry.Substring(newPos, position2 - newPos)
            End If
        End If
    End Sub

    ''' <summary>
    ''' XmlDocument version of the per-comment parser, dispatching on each child element's
    ''' lower-cased name. Only sInReplyTo is cleared up front; id, published, updated, title and
    ''' content keep the slot's earlier values when the entry lacks that child, and author fields
    ''' are reset only when an author element is present.
    ''' </summary>
    Private Sub ExtractElementsOfComment_xml(ByRef xeEntry As XmlElement, ByRef sID As String, ByRef sPublished As String, ByRef sUpdated As String, _
                                         ByRef sTitle As String, ByRef sContent As String, ByRef sInReplyTo As String, _
                                         ByRef sAuthorName As String, ByRef sAuthorURI As String)
        'Checks to see what comment components are present and get each present one
        sInReplyTo = ""
        For Each xn As XmlNode In xeEntry
            Select Case xn.Name.ToLower
                Case "id"
                    sID = xn.InnerText
                Case "published"
                    sPublished = xn.InnerText
                Case "updated"
                    sUpdated = xn.InnerText
                Case "title"
                    sTitle = xn.InnerText
                    ' Same cleaning as the string version: tab to five spaces, line feed removed,
                    ' carriage return to "<br>", so each comment stays on one output row.
                    If sTitle.IndexOf(vbTab) >= 0 Then sTitle = sTitle.Replace(vbTab, "     ")
                    If sTitle.IndexOf(vbLf) >= 0 Then sTitle = sTitle.Replace(vbLf, "")
                    If sTitle.IndexOf(vbCr) >= 0 Then sTitle = sTitle.Replace(vbCr, "<br>")
                Case "content"
                    sContent = xn.InnerText
                    If sContent.IndexOf(vbTab) >= 0 Then sContent = sContent.Replace(vbTab, "     ")
                    If sContent.IndexOf(vbLf) >= 0 Then sContent = sContent.Replace(vbLf, "")
                    If sContent.IndexOf(vbCr) >= 0 Then sContent = sContent.Replace(vbCr, "<br>")
                Case "link" '<link rel='http://gdata.youtube.com/schemas/2007#in-reply-to' type='application/atom+xml' href='...'/>
                    ' The reply link is recognised by the marker in its serialised XML. If it has
                    ' no href attribute, GetNamedItem returns Nothing, reading .Value throws, and
                    ' the empty Catch leaves sInReplyTo as "".
                    If xn.OuterXml.IndexOf("#in-reply-to") > 0 Then
                        Try
                            sInReplyTo = xn.Attributes.GetNamedItem("href").Value
                        Catch ex As Exception

                        End Try
                    End If
                Case "author"
                    '<author><name>...</name><uri>...</uri></author>
                    ExtractAuthorInfoFromNode(xn, sAuthorName, sAuthorURI)
            End Select
        Next
    End Sub

    ''' <summary>
    ''' Resets the duration to 0, then reads the "seconds" attribute of the yt:duration child; the
    ''' attribute name is matched exactly, not lower-cased. Example: seconds='212' gives 212 through
    ''' Val and CInt.
    ''' </summary>
    Private Sub ExtractMediaGroupInfoFromNode(ByRef xnCommentsNode As XmlNode, ByRef iVideoDuration As Integer)
        'Extracts the media group info from an XML segment
        Dim xeChild As XmlElement
        Dim i As Integer

        'Initialisation
        iVideoDuration = 0

        For Each xeChild In xnCommentsNode.ChildNodes
            Select Case xeChild.Name.ToLower
                Case "yt:duration"
                    For i = 0 To xeChild.Attributes.Count - 1
                        Select Case xeChild.Attributes(i).Name
                            Case "seconds"
                                iVideoDuration = CInt(Val(xeChild.Attributes(i).Value))
                        End Select
                    Next
            End Select
        Next
    End Sub

    ''' <summary>
    ''' Resets the hint to 0, then reads the countHint attribute of the gd:feedLink child, matching
    ''' the attribute name case-insensitively. Example: countHint='1525' gives 1525.
    ''' </summary>
    Private Sub ExtractCommentCountHintFromNode(ByRef xnCommentsNode As XmlNode, ByRef iCommentCountHint As Integer)
        'Extracts the commentCountHint from an XML segment
        Dim xeChild As XmlElement
        Dim i As Integer

        'Initialisation
        iCommentCountHint = 0

        For Each xeChild In xnCommentsNode.ChildNodes
            Select Case xeChild.Name.ToLower
                Case "gd:feedlink" '<gd:feedLink rel='http://gdata.youtube.com/schemas/2007#comments' countHint='1525' href='...'/>
                    For i = 0 To xeChild.Attributes.Count - 1
                        Select Case xeChild.Attributes(i).Name.ToLower
                            Case "counthint"
                                iCommentCountHint = CInt(Val(xeChild.Attributes(i).Value))
                        End Select
                    Next
            End Select
        Next
    End Sub

    ''' <summary>
    ''' Resets name and URI to "" and then takes the inner text of the name and uri children, so a
    ''' missing child leaves that field empty.
    ''' </summary>
    Private Sub ExtractAuthorInfoFromNode(ByRef xnAuthorNode As XmlNode, _
                                         ByRef sAuthorName As String, ByRef sAuthorURI As String)
        'Extracts the Author info from an XML segment
        Dim xeChild As XmlElement

        'Initialisation
        sAuthorName = ""
        sAuthorURI = ""

        For Each xeChild In xnAuthorNode.ChildNodes
            Select Case xeChild.Name.ToLower
                Case "name"
                    sAuthorName = xeChild.InnerText
                Case "uri"
                    sAuthorURI = xeChild.InnerText
            End Select
        Next
    End Sub

    ''' <summary>
    ''' Parses one page of a comment feed with XmlDocument. Each "entry" child of the root is parsed
    ''' into slot iCommentCount + 1 and kept only if its ID is new; kept entries get their text
    ''' cleaned and the count incremented. The "next" link, when present, gives the URL of the
    ''' following page. The eight arrays are grown together when needed, which replaces the caller's
    ''' arrays because they are passed ByRef.
    ''' </summary>
    Private Sub ExtractCommentsFromYouTubeXML_xml(ByRef sXML As String, _
                                              ByRef sCommentID() As String, ByRef sPublished() As String, ByRef sUpdated() As String, _
                                              ByRef sTitle() As String, ByRef sContent() As String, ByRef sAuthorName() As String, ByRef sAuthorURI() As String, _
                                              ByRef sInReplyTo() As String, ByRef iCommentCount As Integer, _
                                              ByRef sNextCommentPageURL As String)
        'Extracts the comments from the XML of one page of a YouTube comment feed using the Xml classes
        'sNextCommentPageURL is set to the URL of the next page of comments, or "" if there is none
        Static iShowXMLError As Integer
        Dim xndNode As XmlNode
        Dim iCommentIdx As Integer
        Dim i As Integer
        Dim bAlreadyThere As Boolean
        Dim xeEntry As XmlElement
        Dim xmlDoc As New XmlDocument()

        ' Cleared first so every early exit, including an empty or unparseable page, ends the
        ' caller's paging loop.
        sNextCommentPageURL = ""
        If sXML Is Nothing OrElse sXML = "" Then
            Exit Sub
        Else
            Try
                xmlDoc.LoadXml(sXML)
            Catch ex As Exception
                If iShowXMLError <> 7 Then iShowXMLError = MsgBox("ExtractCommentsFromYouTubeXML_xml: Error loading XML document. Length=" & sXML.Length & ". Show this message again?", MsgBoxStyle.YesNo, ex.Message)
                Exit Sub
            End Try
            If xmlDoc Is Nothing Then
                MsgBox("No xmldoc loaded")
            Else
                ' Root element of the feed; its direct children are entries, links and feed-level
                ' metadata.
                xeEntry = xmlDoc.DocumentElement
                For Each xndNode In xeEntry.ChildNodes
                    Select Case xndNode.Name.ToLower
                        Case "entry"
                            iCommentIdx = iCommentCount + 1
                            ' Grows all eight arrays to twice the needed index so they stay
                            ' parallel. Example: bound 10050 and slot 10051 needed gives a new
                            ' bound of 20102.
                            If iCommentIdx > UBound(sCommentID) Then
                                ReDim Preserve sCommentID(iCommentIdx * 2), sPublished(iCommentIdx * 2), sUpdated(iCommentIdx * 2), sTitle(iCommentIdx * 2), sContent(iCommentIdx * 2), sInReplyTo(iCommentIdx * 2), sAuthorName(iCommentIdx * 2), sAuthorURI(iCommentIdx * 2)
                            End If
                            ExtractElementsOfComment_xml(xndNode, sCommentID(iCommentIdx), sPublished(iCommentIdx), sUpdated(iCommentIdx), sTitle(iCommentIdx), sContent(iCommentIdx), sInReplyTo(iCommentIdx), sAuthorName(iCommentIdx), sAuthorURI(iCommentIdx))
                            ' Slot is filled before the duplicate test; a duplicate is left in
                            ' place and overwritten by the next entry because the count does not
                            ' advance.
                            bAlreadyThere = False
                            For i = 1 To iCommentCount
                                'Check to see if the comment has already been added; there seems to be a tendency to return duplicate results
                                If sCommentID(i) = sCommentID(iCommentIdx) Then
                                    bAlreadyThere = True
                                    Exit For
                                End If
                            Next
                            If Not bAlreadyThere Then
                                'REPLACE TABS AND DOUBLE QUOTES IN COMMENT TEXT
                                Call CleanTextOfTabsAndDoubleQuotes(sContent(iCommentIdx))
                                Call CleanTextOfTabsAndDoubleQuotes(sTitle(iCommentIdx))
                                iCommentCount += 1
                            End If
                        Case "link" '<link rel="next" type="application/atom+xml" href="..."/>
                            ' The test needs the text rel="next" with a space on each side in the
                            ' link's serialised XML; the href attribute then becomes the next-page
                            ' URL, and a missing href is caught and ignored.
                            If xndNode.OuterXml.IndexOf(" rel=""next"" ") > 0 Then
                                Try
                                    sNextCommentPageURL = xndNode.Attributes.GetNamedItem("href").Value
                                Catch ex As Exception

                                End Try
                            End If
                            If xndNode.InnerXml.IndexOf(" rel='next' ") > 0 Then
                                sNextCommentPageURL = ""
                            End If
                    End Select
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Replaces each tab with one space and each double quote with a single quote; Nothing is left
    ''' as it is. Example: He said "hi" becomes He said 'hi'.
    ''' </summary>
    Public Sub CleanTextOfTabsAndDoubleQuotes(ByRef sText As String)
        'Cleans YouTube comments of characters that mess up the data analysis
        If sText Is Nothing Then Exit Sub
        If sText.IndexOf(vbTab) >= 0 Then sText = sText.Replace(vbTab, " ")
        If sText.IndexOf("""") >= 0 Then sText = sText.Replace("""", "'")
    End Sub

    Public Sub XMLTest(ByRef sXML As String, ByRef frmSeachClass As Search)
        'Test of selecting XML nodes with different XPath expressions
        Dim sTestOutput As String
        Dim xmlDoc As New XmlDocument()
        Dim xndNode As XmlNode
        Dim xeEntry As XmlElement
        Dim xnlNodeList As XmlNodeList

        Try
            'load test XML doc
            xmlDoc.LoadXml(sXML)
        Catch ex As Exception
            MsgBox("Error loading XML document ", vbOKOnly, ex.Message)
            Exit Sub
        End Try

        If xmlDoc Is Nothing Then
            MsgBox("No xmldoc loaded")
            Exit Sub
        End If

        xeEntry = xmlDoc.DocumentElement

        'get the gender attribute value of each matching node
        xnlNodeList = xeEntry.SelectNodes("*/id")
        For Each xndNode In xnlNodeList
            MsgBox("found!")
            Dim femCommMgrName As String = xndNode.Attributes.GetNamedItem("gender").Value
        Next

        '"*" (WILDCARD) returns all
        xnlNodeList = xeEntry.SelectNodes("*/feed")
        For Each xndNode In xnlNodeList
            MsgBox("found!")
            Dim femCommMgrName As String = xndNode.Attributes.GetNamedItem("gender").Value
        Next

        xnlNodeList = xeEntry.SelectNodes("/entry")
        For Each xndNode In xnlNodeList
            MsgBox("found!")
            Dim femCommMgrName As String = xndNode.Attributes.GetNamedItem("gender").Value
        Next

        xnlNodeList = xeEntry.SelectNodes("/*/id")
        For Each xndNode In xnlNodeList
            MsgBox("found!")
            Dim femCommMgrName As String = xndNode.Attributes.GetNamedItem("gender").Value
        Next

        xnlNodeList = xeEntry.SelectNodes("*/entry")
        For Each xndNode In xnlNodeList
            MsgBox("found!")
            Dim femCommMgrName As String = xndNode.Attributes.GetNamedItem("gender").Value
        Next

        xnlNodeList = xeEntry.SelectNodes("/feed/entry")
        For Each xndNode In xnlNodeList
            MsgBox("found!")
            Dim femCommMgrName As String = xndNode.Attributes.GetNamedItem("gender").Value
        Next

        xnlNodeList = xeEntry.SelectNodes("/feed")
        For Each xndNode In xnlNodeList
            MsgBox("found!")
            Dim femCommMgrName As String = xndNode.Attributes.GetNamedItem("gender").Value
        Next

        ' The document's own children include the XML declaration, if any, as well as the root
        ' element.
        For Each xndNode In xmlDoc.ChildNodes
            sTestOutput &= xndNode.Name & ", "
        Next

        ' XmlDocument.Name is always "#document", so the message starts with that fixed text.
        MsgBox(xmlDoc.Name & vbCrLf & sTestOutput)
    End Sub

    ''' <summary>
    ''' Shows a node's XML, looks for "entry" and "author" children, then recurses into the last
    ''' child until it reaches a node with no children. The static counter is never reset, so across
    ''' the whole run the 102nd call ends the program with End.
    ''' </summary>
    Private Sub RecursiveShowNode(ByRef xndNode As XmlNode)
        Static iLoop As Integer
        Static xeNode As XmlNodeList
        Static xndChildenNode As XmlNode

        If iLoop > 100 Then
            MsgBox("Runaway recursion!")
            End
        End If
        iLoop += 1
        If xndNode Is Nothing Then
            MsgBox("node is nothing")
        ElseIf xndNode.HasChildNodes Then
            MsgBox(xndNode.OuterXml, MsgBoxStyle.OkOnly, xndNode.Name)
            ' Relative XPath: selects only direct children named "entry".
            xeNode = xndNode.SelectNodes("entry")
            For Each xndChildenNode In xeNode
                MsgBox("entry found!")
                Dim femCommMgrName As String = xndNode.Attributes.GetNamedItem("gender").Value
            Next
            xeNode = xndNode.SelectNodes("author")
            For Each xndChildenNode In xeNode
                MsgBox("entry found!")
                Dim femCommMgrName As String = xndNode.Attributes.GetNamedItem("gender").Value
            Next
            Call RecursiveShowNode(xndNode.LastChild)
        Else
            MsgBox("xndNode has no child nodes " & vbCrLf & xndNode.OuterXml, MsgBoxStyle.OkOnly, xndNode.Name)
        End If
    End Sub

    ''' <summary>
    ''' Reads the video title, feed id and total comment count from the first comment page by plain
    ''' string search, writes one summary row and records the total in igCommentOverallTotal. A
    ''' missing total gives 0, because Val of "" is 0. When a form is given, "[n hits] title" is
    ''' appended to its caption.
    ''' </summary>
    Private Sub PrintYouTubeCommentHeaderInfo(ByRef sXML As String, ByRef sVideoID As String, ByRef swInfoFile As StreamWriter, ByRef iTotalHits As Integer, Optional ByRef frmSeachClass As Search = Nothing)
        Dim sTitle, sID As String

        'Get info about the video
        Call GetTagAndContentsFromXML(sXML, "title", 1, sTitle, "")
        sID = s_GetTagFromXML_Loose(sXML, "id", 1)
        iTotalHits = CInt(Val(s_GetTagFromXML_Loose(sXML, "openSearch:totalResults", 1)))
        igCommentOverallTotal = iTotalHits
        swInfoFile.WriteLine(sVideoID & vbTab & sTitle & vbTab & sID & vbTab & CStr(iTotalHits))
        If frmSeachClass IsNot Nothing Then frmSeachClass.Text &= "[" & CStr(iTotalHits) & " hits] " & sTitle
    End Sub

    ''' <summary>
    ''' Returns the text between the first exact "&lt;tag&gt;" and the first "&lt;/tag&gt;" found
    ''' from iStartPos. Example: "&lt;a&gt;x&lt;/a&gt;" with tag "a" and start 0 gives start 0, end
    ''' 4, inner text from 3 for 1 character: "x". Tags with attributes are not matched, and
    ''' iStartPos is not updated.
    ''' </summary>
    Private Function s_GetTagFromXML1(ByRef sXML As String, ByRef sTagName As String, ByRef iStartPos As Integer) As String
        'sXML is a string containing XML; sTagName is the name of a tag in the XML; iStartPos is the beginning of the XML to search.
        'This gets the inner XML from the first tag called sTagName after iStartPos and returns it
        'If no tag is found, returns ""
        Dim iTagStart, iTagEnd As Integer

        'Format: <TAG>Inner XML</TAG>
        iTagStart = sXML.IndexOf("<" & sTagName & ">", iStartPos)
        iTagEnd = sXML.IndexOf("</" & sTagName & ">", iStartPos)
        If iTagEnd > iTagStart And iTagStart > -1 Then
            iTagStart += sTagName.Length + 2
            Return sXML.Substring(iTagStart, iTagEnd - iTagStart)
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Like s_GetTagFromXML1 but also accepts a start tag followed by a space. On success iStartPos
    ''' moves to the end tag, so repeated calls walk through the document; on failure it becomes -1.
    ''' For the attributed form the returned text begins just after "&lt;tag ", so it includes the
    ''' attributes and the start tag's "&gt;". Example: &lt;id&gt;X&lt;/id&gt; gives "X".
    ''' </summary>
    Private Function s_GetTagFromXML_Loose(ByRef sXML As String, ByRef sTagName As String, ByRef iStartPos As Integer) As String
        'This works as for the other related functions but allows the tags to be loosely formatted
        'The start tag can have any characters after it has started e.g., <tag attrib="">
        'iStartPos is set to the position of the end tag, or -1 if no tag is found
        Dim iTagStart, iTagEnd As Integer

        'Format: <TAG>Inner XML</TAG> or <TAG XXX>Inner XML</TAG>
        iTagStart = sXML.IndexOf("<" & sTagName & ">", iStartPos)
        ' Plain "<tag>" is tried first; only when it does not occur anywhere after iStartPos is
        ' "<tag " searched.
        If iTagStart < 0 Then iTagStart = sXML.IndexOf("<" & sTagName & " ", iStartPos)
        ' The end tag is searched after the start tag, and the test below also rejects a missing
        ' start tag (-1).
        iTagEnd = sXML.IndexOf("</" & sTagName & ">", iTagStart + 2)
        If iTagEnd > iTagStart And iTagStart > -1 Then
            iTagStart += sTagName.Length + 2
            iStartPos = iTagEnd
            Return sXML.Substring(iTagStart, iTagEnd - iTagStart)
        Else
            iStartPos = -1
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Two-stage search: an exact "&lt;tag&gt;" first, else "&lt;tag " with attributes. For the
    ''' attributed form sTagRemainder gets the text between the tag name and "&gt;", which begins
    ''' with the space, and sInnerText gets what follows "&gt;". Example: &lt;title
    ''' type='text'&gt;Hi&lt;/title&gt; gives remainder " type='text'" and inner "Hi". When the
    ''' plain tag has no end tag, iStartPos is left unchanged.
    ''' </summary>
    Private Sub GetTagAndContentsFromXML(ByRef sXML As String, ByRef sTagName As String, ByRef iStartPos As Integer, ByRef sInnerText As String, ByRef sTagRemainder As String)
        'This gets the inner XML from the first tag called sTagName after the position iStartPos and returns it in sInnerText
        'If the start tag has something after the tag name this is returned in sTagRemainder - this is convenient for cases like <video otherdetail="content" >
        'iStartPos is updated to point to the end tag; it is set to -1 if no start tag is found
        'If no end tag is found, sInnerText is ""
        Dim iTagStart, iTagEnd As Integer

        'Format: <TAG>Inner XML</TAG>
        iTagStart = sXML.IndexOf("<" & sTagName & ">", iStartPos)
        If iTagStart >= 0 Then
            iTagEnd = sXML.IndexOf("</" & sTagName & ">", iTagStart + 2)
            If iTagEnd > iTagStart And iTagStart > -1 Then
                iTagStart += sTagName.Length + 2
                iStartPos = iTagEnd
                sInnerText = sXML.Substring(iTagStart, iTagEnd - iTagStart)
            Else
                'No end tag so no contents
                sInnerText = ""
            End If
            sTagRemainder = ""
        Else
            'Format: <TAG xxxxxx>Inner XML</TAG>
            iTagStart = sXML.IndexOf("<" & sTagName & " ", iStartPos)
            If iTagStart >= 0 Then
                ' The closing ">" is searched from the end of the tag name, so the attribute text
                ' is everything between them.
                Dim iCloseTagPos As Integer = sXML.IndexOf(">", iTagStart + sTagName.Length)
                If iCloseTagPos > 0 Then
                    sTagRemainder = sXML.Substring(iTagStart + sTagName.Length, iCloseTagPos - iTagStart - sTagName.Length)
                    iTagEnd = sXML.IndexOf("</" & sTagName & ">", iTagStart + 2)
                    If iTagEnd > iTagStart And iTagStart > -1 Then
                        iTagStart += sTagName.Length + 2
                        iStartPos = iTagEnd
                        sInnerText = sXML.Substring(iCloseTagPos + 1, iTagEnd - iCloseTagPos - 1)
                    Else
                        'No end tag so no contents
                        sInnerText = ""
                    End If
                Else
                    'No close bracket after start tag
                    sInnerText = ""
                    sTagRemainder = ""
                    iStartPos = -1
                End If
            Else
                'No start tag found so no contents
                sInnerText = ""
                sTagRemainder = ""
                iStartPos = -1
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs one YouTube search, keyword by default, by category or by author, reading pages of 50
    ''' with start-index 1, 51, 101 and so on. It stops after 20 pages, when a page adds no new
    ''' distinct video, or when the stored count reaches the reported total. Example: total 120
    ''' gives 50, 100, 120 and stops after 3 pages. The results stay in the global video arrays for
    ''' the caller; if a detailed output name is given they are also appended to both output files.
    ''' </summary>
    Public Sub GetYouTubeVideosAndInfoForSearch(ByVal sYouTubeSearch As String, ByVal bUseCategories As Boolean, ByVal bSearchUser As Boolean, ByVal bGetVideoPosterInfo As Boolean, ByVal bSaveXML As Boolean, ByRef sOutputYouTubeVideoIDFile As String, ByRef sOutputYouTubeVideoIDandURLFile As String, ByVal iPause As Integer, ByRef frmSearchClass As Search)
        'Output: appends YouTube search results to files sOutputYouTubeVideoIDandURLFile and sOutputYouTubeVideoIDFile
        'The search results are also left in the global video arrays.
        'Up to 20 pages of 50 results are collected, stopping early if a page adds no new videos or all results have been got
        Dim swOutputDetailed, swOutputID As StreamWriter
        Dim bOutputFileExisted As Boolean
        Dim swXMLLog As StreamWriter
        Dim sXMLResults As String
        Dim sTryTail, sTryStart As String
        Dim iLoop As Integer
        Dim iLastVideoCount As Integer
        Dim iTotalResults As Integer

        ' Both globals are reset, so the previous search's results are replaced rather than added
        ' to.
        igSearchMaxResults = 0
        igVideoCount = 0
        If bSaveXML Then
            Try
                ' All raw pages are appended to one log named after the detailed output file
                ' without its extension plus "_allXML.txt".
                swXMLLog = New StreamWriter(s_ChopFileNameExtension(sOutputYouTubeVideoIDandURLFile) & "_allXML.txt", True) 'APPENDS ALL YOUTUBE FILES TOGETHER FOR INSPECTION
            Catch ex As Exception
                MsgBox("Can't open log file!", vbOKOnly, ex.Message)
                Exit Sub
            End Try
        End If
        ' Category takes precedence over author, and author over a keyword query.
        If bUseCategories Then
            sTryStart = "http://gdata.youtube.com/feeds/api/videos?category="
        Else
            If bSearchUser Then
                sTryStart = "http://gdata.youtube.com/feeds/api/videos?author="
            Else
                sTryStart = "http://gdata.youtube.com/feeds/api/videos?q="
            End If
        End If
        sTryTail = "&max-results=50&v=2&start-index="

        Do
            'To detect if no objects added
            iLastVideoCount = igVideoCount
            ' Start index is iLoop * 50 + 1, so the loop requests 1, 51, 101 and so on; the search
            ' text is URL-encoded before insertion.
            sXMLResults = JSON.s_GetPageWaitAndTryAgainIfCantGetSimple(sTryStart & zPARSEURL.s_URLEncode(sYouTubeSearch) & sTryTail & (iLoop * 50 + 1).ToString, frmSearchClass.Text)

            ' Every fetch is logged, including an empty result, which writes a blank line.
            If bSaveXML Then swXMLLog.WriteLine(sXMLResults)
            ' igVideoCount is passed as the running count, so each page appends after the videos
            ' already stored; iTotalResults keeps its earlier value if a page lacks the total.
            Call ExtractVideoSearchResults(sXMLResults, iTotalResults, igVideoCount, sgVideoID, sgPublished, sgUpdated, sgTitle, sgVideoURL, sgAuthorName, sgAuthorURI, igDislikes, igLikes, igCommentPermission, igRatePermission, igFavouriteCount, igViewCount, igCommentCountHint)
            ' Only the first non-zero total is kept as the search's reported match count.
            If igSearchMaxResults = 0 Then
                igSearchMaxResults = iTotalResults
            End If
            iLoop += 1
            frmSearchClass.Text = iLoop.ToString & " " & igVideoCount.ToString & "/" & igSearchMaxResults.ToString & " " & sYouTubeSearch
            Application.DoEvents()
            'Pause to avoid over-use of server
            System.Threading.Thread.Sleep(iPause)
        Loop Until iLoop > 19 Or igVideoCount = iLastVideoCount Or igVideoCount >= iTotalResults
        If bSaveXML Then swXMLLog.Close()

        'Save the data from this search
        If sOutputYouTubeVideoIDandURLFile <> "" Then
            Try
                'Open the current output file, appending to it if it exists already
                bOutputFileExisted = File.Exists(sOutputYouTubeVideoIDandURLFile)
                ' The ID-only file gets one ID per line and never a header.
                swOutputID = New StreamWriter(sOutputYouTubeVideoIDFile, True)
                swOutputDetailed = New StreamWriter(sOutputYouTubeVideoIDandURLFile, True)
                If bOutputFileExisted = False Then
                    Call SaveAllYouTubeVideosHeaderRow(swOutputDetailed, bGetVideoPosterInfo)
                End If
                Call SaveAllYouTubeVideos(sYouTubeSearch, swOutputID, swOutputDetailed, iPause, bGetVideoPosterInfo, frmSearchClass)
                swOutputID.Close()
                swOutputDetailed.Close()
            Catch ex As Exception
                MsgBox("Can't open results files! " & sOutputYouTubeVideoIDandURLFile & " and/or " & sOutputYouTubeVideoIDFile, vbOKOnly, ex.Message)
                If swOutputID IsNot Nothing Then swOutputID.Close()
                If swOutputDetailed IsNot Nothing Then swOutputDetailed.Close()
                Exit Sub
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Header for the detailed video file: 16 fixed columns plus, when poster info is requested,
    ''' the user-info titles, in the same order SaveAllYouTubeVideos writes its rows.
    ''' </summary>
    Private Sub SaveAllYouTubeVideosHeaderRow(ByRef swVideoIDAndURLsFile As StreamWriter, ByVal bGetVideoPosterInfo As Boolean)
        'This prints the header row of the detailed video info file
        Dim sUserInfoParams As String

        If bGetVideoPosterInfo Then
            Call GetYouTubeUserInfo("Header Row", True, False, Nothing, 0, sUserInfoParams, Nothing)
        End If
        swVideoIDAndURLsFile.WriteLine("Query" & vbTab & "VideoID" & vbTab & "Published" & vbTab & "Updated" & vbTab & "Title" & vbTab & "VideoURL" & vbTab & "AuthorName" & vbTab & "AuthorURI" & vbTab & "Dislikes_Minus1MeansNotAvailable" & vbTab & "Likes_Minus1MeansNotAvailable" _
            & vbTab & "CommentPermission" & vbTab & "RatePermission" & vbTab & "FavouriteCount_IfProvidedByYouTube" & vbTab & "ViewCount" & vbTab & "CommentCountHint_IfProvidedByYouTube" & vbTab & "VideoDurationSeconds" & vbTab & sUserInfoParams)
    End Sub

    ''' <summary>
    ''' Writes every stored video of the current search: its ID to the ID file and a detailed row,
    ''' prefixed by the search text, to the other file. Poster info is looked up by author name and
    ''' cached, so an uploader with many videos costs one request. When poster info is off,
    ''' sUserInfoParams stays Nothing and the row ends with an empty field.
    ''' </summary>
    Private Sub SaveAllYouTubeVideos(ByRef sYouTubeSearch As String, ByRef swVideoIDsFile As StreamWriter, ByRef swVideoIDAndURLsFile As StreamWriter, ByVal iPause As Integer, ByVal bGetVideoPosterInfo As Boolean, ByRef frmSearchClass As Search)
        'This prints the video info in a list, saving a detailed file with all the info and a basic file with just the VideoIDs
        Dim i As Integer
        Dim sUserInfoParams As String

        For i = 1 To igVideoCount
            swVideoIDsFile.WriteLine(sgVideoID(i))
            If bGetVideoPosterInfo Then
                GetYouTubeUserInfo(sgAuthorName(i), True, False, Nothing, iPause, sUserInfoParams, frmSearchClass.Text)
                frmSearchClass.Text = i.ToString() & "/" & igVideoCount.ToString & "/ " & sgVideoID(i)
                Application.DoEvents()
            End If
            swVideoIDAndURLsFile.WriteLine(sYouTubeSearch & vbTab & sgVideoID(i) & vbTab & sgPublished(i) & vbTab & sgUpdated(i) & vbTab & sgTitle(i) & vbTab & sgVideoURL(i) & vbTab & sgAuthorName(i) & vbTab & sgAuthorURI(i) _
                & vbTab & CStr(igDislikes(i)) & vbTab & CStr(igLikes(i)) & vbTab & CStr(igCommentPermission(i)) & vbTab & CStr(igRatePermission(i)) & vbTab & CStr(igFavouriteCount(i)) & vbTab & CStr(igViewCount(i)) & vbTab & CStr(igCommentCountHint(i)) & vbTab & CStr(igVideoDuration(i)) & vbTab & sUserInfoParams)
        Next
    End Sub

    ''' <summary>
    ''' Writes the heading cells without a line end, so the caller can append more column titles on
    ''' the same line.
    ''' </summary>
    Private Sub SaveSingleYouTubeVideoInfoHeadings(ByRef swVideoInfoFile As StreamWriter, ByVal iVideo As Integer, ByVal iPause As Integer, _
                                                   ByVal bGetVideoPosterInfo As Boolean, ByRef frmSearchClass As Search)
        'This prints the headings for the video info (without a line end)
        Dim sUserInfoParams As String

        If bGetVideoPosterInfo Then
            Call GetYouTubeUserInfo("Header Row", True, False, Nothing, iPause, sUserInfoParams, frmSearchClass.Text)
        End If
        swVideoInfoFile.Write("Query" & vbTab & "VideoID" & vbTab & "Published" & vbTab & "Updated" & vbTab & "Title" & vbTab & "VideoURL" & vbTab & "AuthorName" & vbTab & "AuthorURI" & vbTab & "Dislikes_Minus1MeansNotAvailable" & vbTab & "Likes_Minus1MeansNotAvailable" _
                              & vbTab & "CommentPermission" & vbTab & "RatePermission" & vbTab & "FavouriteCount_IfProvidedByYouTube" & vbTab & "ViewCount" & vbTab & "CommentCountHint_IfProvidedByYouTube" & vbTab & sUserInfoParams)
    End Sub

    ''' <summary>
    ''' Writes one video's cells without a line end; the caller prefixes search columns and appends
    ''' commenter columns on the same row.
    ''' </summary>
    Private Sub SaveSingleYouTubeVideoInfo(ByRef swVideoInfoFile As StreamWriter, ByVal iVideo As Integer, ByVal iPause As Integer, _
                                                   ByVal bGetVideoPosterInfo As Boolean, ByRef frmSearchClass As Search)
        'This prints the video info for one video (without a line end)
        Dim sUserInfoParams As String

        If bGetVideoPosterInfo Then
            GetYouTubeUserInfo(sgAuthorName(iVideo), True, False, Nothing, iPause, sUserInfoParams, frmSearchClass.Text)
        End If
        swVideoInfoFile.Write(sgVideoID(iVideo) & vbTab & sgPublished(iVideo) & vbTab & sgUpdated(iVideo) & vbTab & sgTitle(iVideo) & vbTab & sgVideoURL(iVideo) & vbTab & sgAuthorName(iVideo) & vbTab & sgAuthorURI(iVideo) _
                              & vbTab & CStr(igDislikes(iVideo)) & vbTab & CStr(igLikes(iVideo)) & vbTab & CStr(igCommentPermission(iVideo)) & vbTab & CStr(igRatePermission(iVideo)) & vbTab & CStr(igFavouriteCount(iVideo)) & vbTab & CStr(igViewCount(iVideo)) & vbTab & CStr(igCommentCountHint(iVideo)) & vbTab & sUserInfoParams)
    End Sub

    ''' <summary>
    ''' Runs GetYouTubeVideosAndInfoForSearch once per non-empty line of the searches file. All
    ''' searches append to the same two output files, and the detailed header is written only if
    ''' that file did not exist before the first search.
    ''' </summary>
    Public Sub GetYouTubeVideosForAllSearchesInFile(ByVal sYouTubeSearchesFile As String, ByVal bUseCategories As Boolean, ByVal bSearchUser As Boolean, ByVal bGetVideoPosterInfo As Boolean, ByVal bSaveXML As Boolean, ByVal iPause As Integer, ByRef sOutputYouTubeVideoIDFile As String, ByRef sOutputYouTubeVideoIDandURLFile As String, ByRef frmSearchClass As Search)
        'Searches YouTube for the terms in sYouTubeSearchesFile (one per row) and gets the video URLs for the results
        'Output: appends YouTube search results to files sOutputYouTubeVideoIDFile and sOutputYouTubeVideoIDandURLFile
        Dim strInput As StreamReader
        Dim sLineIn As String

        Try
            strInput = New StreamReader(sYouTubeSearchesFile)
        Catch ex As Exception
            MsgBox("Error, can't open file " & sYouTubeSearchesFile & vbCrLf & ex.Message)
            Exit Sub
        End Try
        sLineIn = strInput.ReadLine
        While sLineIn IsNot Nothing
            If sLineIn <> "" Then
                GetYouTubeVideosAndInfoForSearch(sLineIn, bUseCategories, bSearchUser, bGetVideoPosterInfo, bSaveXML, sOutputYouTubeVideoIDFile, sOutputYouTubeVideoIDandURLFile, iPause, frmSearchClass)
            End If
            sLineIn = strInput.ReadLine
        End While
        strInput.Close()
    End Sub

    ''' <summary>
    ''' For each non-empty line, a video ID or URL, builds the full comment and commenter network
    ''' output set under a base name ending in the video's running number, and logs one row per
    ''' video. The summary file receives its header once and then one row per video from the comment
    ''' fetch.
    ''' </summary>
    Public Sub GetAllCommenterNetworks(ByVal sInputYouTubeVideoIDFile As String, _
                                    ByVal iPause As Integer, ByRef sOutputBaseFileName As String, ByRef frmForm As Form)
        'Goes through the input file of YouTube video IDs and gets the comments for those videos and the commenter networks
        'Saves a log file at: sOutputBaseFileName & UserCountAndLog.txt (TAB separated): VideoID	FileName	#	Commenters
        'Outputs a summary of all comment details to sOutputBaseFileName & Summary.txt
        Dim sLineIn As String
        Dim srInputFile As StreamReader
        Dim swUserCountLog, swCommentSummary As StreamWriter
        Dim iCount As Integer
        Dim iUserCount As Integer

        Try
            srInputFile = New StreamReader(sInputYouTubeVideoIDFile)
            swUserCountLog = New StreamWriter(sOutputBaseFileName & "UserCountAndLog.txt")
            swUserCountLog.WriteLine("VideoID" & vbTab & "FileName" & vbTab & "#" & vbTab & "Commenters")
            swCommentSummary = New StreamWriter(sOutputBaseFileName & "Summary.txt")
            Call GetAllCommentsForYouTubeVideo_WriteCommentSummaryInfo(swCommentSummary)
        Catch ex As Exception
            MsgBox("Error, can't open log file or file " & sInputYouTubeVideoIDFile & vbCrLf & ex.Message)
            Exit Sub
        End Try

        sLineIn = srInputFile.ReadLine
        While sLineIn IsNot Nothing
            If sLineIn <> "" Then
                iCount += 1

                frmForm.Text = sLineIn
                Application.DoEvents()
                ' The running number becomes part of every per-video file name; with base "net"
                ' the third video writes "net3Comments.txt", "net3Subscriptions.net" and so on.
                iUserCount = i_GetCommenterNetwork(s_YouTubeVideoID(sLineIn), iPause, sOutputBaseFileName & iCount, swCommentSummary, swUserCountLog, frmForm)
                swUserCountLog.WriteLine(s_YouTubeVideoID(sLineIn) & vbTab & sOutputBaseFileName & vbTab & iCount & vbTab & iUserCount)
            End If
            sLineIn = srInputFile.ReadLine
        End While
        srInputFile.Close()
        swUserCountLog.Close()
        swCommentSummary.Close()
    End Sub

    ''' <summary>
    ''' Pipeline for one video, and each step reads files written by the one before: comments with
    ''' commenter info go to Comments.txt; commenter names to CommenterInfo.txt; comment counts and
    ''' locations are gathered and locations turned into colours; subscriptions of every commenter
    ''' are fetched; two subscription networks and arrow info are built; reply lists are written;
    ''' cached profiles are printed for the network nodes. MakeReplyListForYouTubeCommenters also
    ''' reads the module comment arrays, so no other comment fetch may run in between. Returns the
    ''' number of distinct commenters.
    ''' </summary>
    Public Function i_GetCommenterNetwork(ByVal sVideoID As String, ByVal iPause As Integer, ByRef sOutputBaseFileName As String, ByRef swCommentSummary As StreamWriter, ByRef swLog As StreamWriter, ByRef frmForm As Form) As Integer
        'Gets all comments and commenter info for one YouTube video
        'sVideoID: ID of the youTube video
        'iPause: pause between successive API calls in milliseconds
        'sOutputBaseFileName: filename base that will have various appropriate extensions for different output files
        'swCommentSummary: open file for saving summary comment info or Nothing
        'swLog: open file for saving log entries
        'frmForm: the form for progress displays
        'RETURNS: Number of commenters
        Dim bAddDetailedUserInfo As Boolean = True
        Dim sNetFilename As String = sOutputBaseFileName & "Comments.txt"
        Dim sUserInfoFilename As String = sOutputBaseFileName & "CommenterInfo.txt"
        Dim iUserCount As Integer
        Dim sUser(), sUserLocation(), sUserLocationColour() As String
        Dim iUserLessPtr(), iUserMorePtr(), iUserComments() As Integer
        Dim sUserNetFilename, sUserInfoForNetFilename, sSubscriptionFilename, sReplyToFilename, sCommentsAndRepliesFilename As String

        ' The fifth argument is bSaveAPIXML, so the raw comment XML is written into swLog;
        ' commenter info is fetched (fourth argument True).
        Call GetAllCommentsForYouTubeVideo(sVideoID, False, False, True, bAddDetailedUserInfo, iPause, sNetFilename, swCommentSummary, swLog, frmForm)
        Call MakeListOfCommentersFromCommentsFile(sNetFilename, sUserInfoFilename)
        ' iUserCount is 0 here, so the counting routine starts with its default capacity.
        Call CountCommentsPerPersonAndRecordUserLocation(sNetFilename, iUserCount, sUser, iUserLessPtr, iUserMorePtr, iUserComments, sUserLocation)
        Call ConvertLocationsToColours(sUserLocation, sUserLocationColour, iUserCount)

        'Check subscriptions
        sSubscriptionFilename = sOutputBaseFileName & "Subscriptions.txt"
        ' The subscription routine takes user names from the first column of CommenterInfo.txt,
        ' which has no header.
        Call GetSubscriptionsForYouTubeUsers(sUserInfoFilename, sSubscriptionFilename, frmForm, iPause)

        'Make network links from subscriptions info
        sUserNetFilename = sOutputBaseFileName & "Subscriptions.net"
        ' The two network builds read the same subscription file and differ only in the fifth
        ' argument and the output file name.
        Call MakeNetworkFromTextColumns(sSubscriptionFilename, 1, 2, True, True, True, False, sUserNetFilename, frmForm, sUser, iUserLessPtr, iUserMorePtr, iUserComments, sUserLocationColour, sUserLocation, iUserCount)
        sUserNetFilename = sOutputBaseFileName & "SubscriptionsInCommon.net"
        Call MakeNetworkFromTextColumns(sSubscriptionFilename, 1, 2, True, False, True, False, sUserNetFilename, frmForm, sUser, iUserLessPtr, iUserMorePtr, iUserComments, sUserLocationColour, sUserLocation, iUserCount)

        'Make arrow info from subscription info
        Call MakeArrowInfoFromTextColumns(sSubscriptionFilename, "[common subscriptions] ", 1, 2, True, False, sOutputBaseFileName & "SubscriptionsInCommon.ArrowInfo.txt", frmForm)

        'Make reply info
        sReplyToFilename = sOutputBaseFileName & "ReplyTo.txt"
        sCommentsAndRepliesFilename = sOutputBaseFileName & "CommentsAndReplies.txt"
        Call MakeReplyListForYouTubeCommenters(sNetFilename, sReplyToFilename, sCommentsAndRepliesFilename)

        'Get rid of the reply to info - not needed if have the comments and replies info
        File.Delete(sReplyToFilename)

        'Copy replies info to become subscriptions info
        Try
            If File.Exists(sCommentsAndRepliesFilename) Then
                ' File.Copy without the overwrite flag throws if the destination already exists,
                ' which lands in the Catch below and skips the node info steps.
                File.Copy(sCommentsAndRepliesFilename, sOutputBaseFileName & "Subscriptions.ArrowInfo.txt")
                Application.DoEvents()
            End If

            'Print user info for the people in the network
            sUserInfoForNetFilename = sOutputBaseFileName & "Subscriptions.net"
            ' Node info comes only from profiles already cached by GetYouTubeUserInfo; no network
            ' requests are made here.
            PrintAllKnownYouTubeUserNamesAndInfo(sUserInfoForNetFilename, sOutputBaseFileName & "Subscriptions.NodeInfo.txt")
            Application.DoEvents()

            'Print user info for the people in the network
            sUserInfoForNetFilename = sOutputBaseFileName & "SubscriptionsInCommon.net"
            PrintAllKnownYouTubeUserNamesAndInfo(sUserInfoForNetFilename, sOutputBaseFileName & "SubscriptionsInCommon.NodeInfo.txt")
            Application.DoEvents()
        Catch ex As Exception
            'PERHAPS NO REPLIES WERE MADE TO ANYONE
            MsgBox("Error trying to copy node or arrow info file!" & vbCrLf & vbCrLf & ex.Message)
        End Try

        Return iUserCount
    End Function

    ''' <summary>
    ''' Rows are keyed by CommentID (column 1). For each row, column 7 goes into sReplyers and column
    ''' 5 into sComments; sUsers gets the in-reply-to CommentID of the rows among the comments that
    ''' GetAllCommentsForYouTubeVideo last gathered into the module arrays. Every stored row with a
    ''' non-empty column 7 gets one CommentsAndReplies line, and its second field is filled only when
    ''' the lookup below finds a match.
    ''' </summary>
    Private Sub MakeReplyListForYouTubeCommenters(ByRef sCommentsFile As String, ByVal sReplyToFile As String, ByVal sCommentsAndRepliesFile As String)
        'Makes a file of commenters and who they replied to, and a file of all comments with any reply recipient
        Dim srCommentsFile As StreamReader = New StreamReader(sCommentsFile)
        ' Reply-target count of rows stored in the CommentID tree; it is also the count argument
        ' for every tree lookup below.
        Dim iReplieeUserCount, iCommentBlockUserCount As Integer
        Dim sInLine As String
        Dim sSplitLine() As String
        ' All seven arrays start at this bound and are doubled together when the stored count
        ' reaches it.
        Dim iArraySizeModifiable As Integer = 1500
        Dim sUsers(iArraySizeModifiable) As String
        Dim sReplyers(iArraySizeModifiable) As String
        Dim sComments(iArraySizeModifiable) As String
        Dim sCommentBlockers(iArraySizeModifiable) As String
        Dim iUserPtrMore(iArraySizeModifiable) As Integer
        Dim iUserPtrLess(iArraySizeModifiable) As Integer
        Dim iReplier, iReplyTo As Integer

        'Get the comment data into memory
        sInLine = srCommentsFile.ReadLine
        If sInLine IsNot Nothing Then
            sInLine = srCommentsFile.ReadLine
        End If
        ' First pass: every row with at least 9 fields is stored under its CommentID, with its
        ' author URI in sReplyers and its content in sComments at the same index.
        While sInLine IsNot Nothing
            If sInLine <> "" Then
                sSplitLine = sInLine.Split(vbTab)
                If UBound(sSplitLine) > 7 Then
                    If iReplieeUserCount = iArraySizeModifiable Then
                        iArraySizeModifiable *= 2
                        ReDim Preserve sUsers(iArraySizeModifiable), iUserPtrLess(iArraySizeModifiable), iUserPtrMore(iArraySizeModifiable)
                        ReDim Preserve sReplyers(iArraySizeModifiable), sComments(iArraySizeModifiable), sCommentBlockers(iArraySizeModifiable)
                    End If
                    ' Insertion is allowed here; a repeated CommentID reuses the same index, so
                    ' the later row's content overwrites the earlier one.
                    iCommentBlockUserCount = i_GetTriePositionForString(sSplitLine(1), sCommentBlockers, iUserPtrLess, iUserPtrMore, iReplieeUserCount, False)
                    If sSplitLine(7) <> "" Then
                        sReplyers(iCommentBlockUserCount) = sSplitLine(7)
                    End If
                    sComments(iCommentBlockUserCount) = sSplitLine(5)
                End If
            End If
            sInLine = srCommentsFile.ReadLine
        End While
        srCommentsFile.Close()
        'Each comment's reply target is the CommentID named by its in-reply-to link in the comments last gathered
        For iReplier = 1 To igCommentCount
            iReplyTo = i_GetTriePositionForString(sgCommentID(iReplier), sCommentBlockers, iUserPtrLess, iUserPtrMore, iReplieeUserCount, True)
            If iReplyTo > 0 Then sUsers(iReplyTo) = sgCommentInReplyTo(iReplier)
        Next iReplier
        Dim srSwReplyTo As New StreamWriter(sReplyToFile)
        Dim srSwCommentsAndReplies As New StreamWriter(sCommentsAndRepliesFile)
        ' Second pass over stored rows: a reply whose target CommentID is also stored and has an
        ' author produces a replier-to-target row; every other row with an author produces a row
        ' with an empty target.
        For iReplier = 1 To iReplieeUserCount
            If sReplyers(iReplier) <> "" AndAlso sUsers(iReplier) <> "" Then
                ' The target is the in-reply-to string, matched exactly against the stored
                ' CommentIDs.
                iReplyTo = i_GetTriePositionForString(sUsers(iReplier), sCommentBlockers, iUserPtrLess, iUserPtrMore, iReplieeUserCount, True)
                If iReplyTo > 0 AndAlso sReplyers(iReplyTo) <> "" Then
                    'This is a reply to someone who also commented
                    srSwReplyTo.WriteLine(sReplyers(iReplier) & vbTab & sReplyers(iReplyTo) & vbTab & sComments(iReplier))
                    ' An extra line naming only the target, so the target appears in the reply
                    ' list even if it replied to no one.
                    srSwReplyTo.WriteLine(sReplyers(iReplyTo) & vbTab & vbTab)
                    srSwCommentsAndReplies.WriteLine(sReplyers(iReplier) & vbTab & sReplyers(iReplyTo) & vbTab & sComments(iReplier))
                Else
                    srSwCommentsAndReplies.WriteLine(sReplyers(iReplier) & vbTab & vbTab & sComments(iReplier))
                End If
            Else
                If sReplyers(iReplier) <> "" Then srSwCommentsAndReplies.WriteLine(sReplyers(iReplier) & vbTab & vbTab & sComments(iReplier))
            End If
        Next iReplier
        srSwReplyTo.Close()
        srSwCommentsAndReplies.Close()
    End Sub

    ''' <summary>
    ''' Recreates the colour array at the user count and maps exact, case-sensitive two-letter codes
    ''' to colour names; anything else, including an empty location, becomes "White". Example: "US"
    ''' gives "Pink", while "us" gives "White".
    ''' </summary>
    Private Sub ConvertLocationsToColours(ByRef sUserLocation() As String, ByRef sUserLocationColour() As String, ByVal iUserCount As Integer)
        'Takes user location as country code and converts it to a colour
        Dim i As Integer

        ReDim sUserLocationColour(iUserCount)
        For i = 1 To iUserCount
            Select Case sUserLocation(i)
                Case "GB"
                    sUserLocationColour(i) = "CornflowerBlue"
                Case "US"
                    sUserLocationColour(i) = "Pink"
                Case "AU"
                    sUserLocationColour(i) = "Blue"
                Case "FR"
                    sUserLocationColour(i) = "Black"
                Case "PL"
                    sUserLocationColour(i) = "Red"
                Case "DE"
                    sUserLocationColour(i) = "Yellow"
                Case "CA"
                    sUserLocationColour(i) = "Green"
                Case "ES"
                    sUserLocationColour(i) = "Orange"
                Case "IT"
                    sUserLocationColour(i) = "Indigo"
                Case "CN"
                    sUserLocationColour(i) = "Violet"
                Case "SE"
                    sUserLocationColour(i) = "Brown"
                Case Else
                    sUserLocationColour(i) = "White"
            End Select
        Next
    End Sub

    ''' <summary>
    ''' Overwrites the gender values in place with colours: "m" to "CornflowerBlue", "f" to "Pink",
    ''' anything else "White".
    ''' </summary>
    Private Sub ConvertGendersToColours(ByRef sUserGender() As String, ByVal iUserCount As Integer)
        'Takes user gender and converts it to a colour
        Dim i As Integer
        For i = 1 To iUserCount
            Select Case sUserGender(i)
                Case "m"
                    sUserGender(i) = "CornflowerBlue"
                Case "f"
                    sUserGender(i) = "Pink"
                Case Else
                    sUserGender(i) = "White"
            End Select
        Next
    End Sub

    ''' <summary>
    ''' Builds the distinct-commenter store from a comments file, keyed by column 8 (the commenter
    ''' user name), adding 1 to that commenter's count per row. A positive iUserCount on entry only
    ''' sets the starting capacity; the count itself restarts at 0 and all five arrays are
    ''' recreated.
    ''' </summary>
    Private Sub CountCommentsPerPersonAndRecordUserLocation(ByRef sCommentFile As String, ByRef iUserCount As Integer, ByRef sUser() As String, _
                                                     ByRef iUserLessPtr() As Integer, ByRef iUserMorePtr() As Integer, _
                                                     ByRef iUserComments() As Integer, ByRef sUserLocation() As String)
        'Counts the number of comments for each person and populates the user array and user comment frequency array
        'iUserLessPtr and iUserMorePtr record the position in the tree array of user values that are less and more than the current user, respectively
        'iUserArraySize is the maximum size of the array, which is doubled if the data exceeds it
        Dim srCommentsFile As StreamReader
        Dim iUserArraySize As Integer
        Dim sLineIn, sSplitLine() As String
        Dim iUserStartSize As Integer = 1500
        Dim i As Integer

        If iUserCount > 0 Then
            iUserArraySize = iUserCount
        Else
            iUserArraySize = iUserStartSize
        End If
        iUserCount = 0
        ReDim sUser(iUserArraySize), iUserComments(iUserArraySize), iUserLessPtr(iUserArraySize), iUserMorePtr(iUserArraySize), sUserLocation(iUserArraySize)
        srCommentsFile = New StreamReader(sCommentFile)
        sLineIn = srCommentsFile.ReadLine
        If sLineIn IsNot Nothing Then
            sLineIn = srCommentsFile.ReadLine
        End If
        While sLineIn IsNot Nothing
            If sLineIn <> "" Then
                sSplitLine = sLineIn.Split(vbTab)
                If UBound(sSplitLine) > 7 Then
                    ' Capacity doubles before an insert once the count reaches it, keeping all
                    ' five arrays the same length.
                    If iUserCount = iUserArraySize Then
                        iUserArraySize *= 2
                        ReDim Preserve sUser(iUserArraySize), iUserComments(iUserArraySize), iUserLessPtr(iUserArraySize), iUserMorePtr(iUserArraySize), sUserLocation(iUserArraySize)
                    End If
                    i = i_GetTriePositionForStringAndRecordCount(sSplitLine(8), 1, sUser, iUserComments, iUserLessPtr, iUserMorePtr, iUserCount)
                    ' Column 14 is the seventh user-info field, the location, because the profile
                    ' fields start at column 8.
                    If UBound(sSplitLine) >= 13 Then sUserLocation(i) = sSplitLine(14)
                End If
            End If
            sLineIn = srCommentsFile.ReadLine
        End While
        srCommentsFile.Close()
    End Sub

    ''' <summary>
    ''' For each non-empty search line, searches without writing video files, then fetches comments
    ''' only for results with a comment hint of 1 and likes plus dislikes of 1. When exactly one
    ''' comment is gathered, the commenter's profile is fetched and one row is written: search
    ''' columns, the comment text, the video's cells and the commenter cells. A log row per search
    ''' records video and comment counts.
    ''' </summary>
    Public Sub FindVideosWithOneCommentAndOneRating(ByVal sYouTubeSearchesFile As String, ByVal iPause As Integer, ByRef sOutputCommentAndInfoFile As String, ByRef frmSearchClass As Search)
        'This gets videos for searches in sYouTubeSearchesFile (file of search terms), looking for any with 1 comment and 1 rating.
        'It then gets the comment details and extracts info on the commenter in the same row format as
        'used for the commenter info for the other comment procedures, together with the search and video info.
        Dim sReadData As String
        Dim strInput As StreamReader
        Dim swOutputCommentAndInfoFile, swVideoInfoLogFile, swNoFile As StreamWriter
        Dim i, j As Integer
        Dim iSearchCount As Integer = i_CountLinesInFile(sYouTubeSearchesFile, False)
        Dim iSearchesCounted As Integer
        Dim iCommentsFound As Integer

        Try
            strInput = New StreamReader(sYouTubeSearchesFile)
            swOutputCommentAndInfoFile = New StreamWriter(sOutputCommentAndInfoFile)
            swVideoInfoLogFile = New StreamWriter(sOutputCommentAndInfoFile & ".log")
            swVideoInfoLogFile.WriteLine("Search" & vbTab & "VideoCount" & vbTab & "CommentCount" & vbTab & "Date and time")
        Catch ex As Exception
            MsgBox("Error, can't open file " & sYouTubeSearchesFile & vbCrLf & ex.Message)
            Exit Sub
        End Try
        'Print headings here to avoid having them for each search term
        swOutputCommentAndInfoFile.Write("Search" & vbTab & "Videos" & vbTab & "Matches" & vbTab & "Comment" & vbTab)
        ' j is still 0 here; the heading routine writes only fixed titles plus user-info titles.
        Call SaveSingleYouTubeVideoInfoHeadings(swOutputCommentAndInfoFile, j, iPause, True, frmSearchClass)
        ' The first poster-info slot is used as scratch for the header text. The Replace includes
        ' the trailing tab, so only the first column, "UserName", is renamed.
        Call GetYouTubeUserInfo("Header Row", True, False, Nothing, iPause, sgCommentPosterInfo(1), frmSearchClass.Text)
        swOutputCommentAndInfoFile.WriteLine(vbTab & sgCommentPosterInfo(1).Replace("UserName" & vbTab, "CommenterUserName" & vbTab))
        sReadData = strInput.ReadLine
        While sReadData IsNot Nothing
            i += 1
            If sReadData <> "" Then
                iSearchesCounted += 1
                'Get the YouTube video IDs for this search
                igCommentCount = 0
                Call GetYouTubeVideosAndInfoForSearch(sReadData, False, False, False, False, "", "", iPause, frmSearchClass)

                For j = 1 To igVideoCount
                    If igCommentCountHint(j) = 1 And igDislikes(j) + igLikes(j) = 1 Then
                        frmSearchClass.Text = sReadData & ": " & j & "/" & igVideoCount & ":"
                        ' swNoFile is never assigned, so no comment rows or summary rows are
                        ' written and the comments stay in memory only.
                        Call GetAllCommentsForYouTubeVideo(sgVideoID(j), False, False, False, False, iPause, swNoFile, swNoFile, swVideoInfoLogFile, frmSearchClass)
                        If igCommentCount = 1 Then
                            GetYouTubeUserInfo(sgCommentAuthorName(1), True, False, Nothing, iPause, sgCommentPosterInfo(1), frmSearchClass.Text)
                            ' Row starts with the search, the number of videos kept and the total
                            ' match count reported by the search.
                            swOutputCommentAndInfoFile.Write(sReadData & vbTab & CStr(igVideoCount) & vbTab & CStr(igSearchMaxResults) & vbTab & sgCommentContent(1) & vbTab)
                            Call SaveSingleYouTubeVideoInfo(swOutputCommentAndInfoFile, j, iPause, True, frmSearchClass)
                            swOutputCommentAndInfoFile.WriteLine(vbTab & sgCommentPosterInfo(1))
                            iCommentsFound += 1
                        End If
                    End If
                Next
                'Do the logging
                swVideoInfoLogFile.WriteLine(sReadData & vbTab & CStr(igVideoCount) & vbTab & CStr(igCommentCount) & vbTab & Format(Now, "General date"))
            End If
            frmSearchClass.sbrStatusBar.Text = i & "/" & iSearchCount & " searches (" & Format(i / iSearchCount, "0.00%") & "): " & iCommentsFound & " usable comments found"
            sReadData = strInput.ReadLine
        End While
        strInput.Close()
        swOutputCommentAndInfoFile.Close()
        swVideoInfoLogFile.Close()
    End Sub

    ''' <summary>
    ''' For each non-empty search line, searches with file output, picks one video at random and
    ''' fetches its comments into the holder file (one header per call) with summary rows in
    ''' ".sum.txt". If the video has comments, one comment is picked at random, its author's profile
    ''' is fetched, and a row is written with the reply counts of the whole gathered set.
    ''' </summary>
    Public Sub GetRandomCommentPerQuery(ByVal sYouTubeSearchesFile As String, ByVal bUseCategories As Boolean, ByVal bSearchUser As Boolean, ByVal bSaveXML As Boolean, _
                                              ByVal iPause As Integer, _
                                              ByRef sOutputYouTubeCommentAndCommenterInfoFile As String, ByRef sOutputCommentListFile As String, _
                                              ByRef sOutputYouTubeVideoIDsFile As String, ByRef sOutputYouTubeVideoIDsAndURLsFile As String, ByRef frmSearchClass As Search)
        'TAKES ONE RANDOM COMMENT PER YouTube SEARCH QUERY
        'Searches for YouTube videos for each search in sYouTubeSearchesFile and records the number of videos and comments.
        'It then randomly picks one video and if it has comments then randomly picks one comment and records that video ID, comment
        'and commenter info, which is then saved to sOutputYouTubeCommentAndCommenterInfoFile
        'sOutputCommentListFile is a holder file for the retrieved comments while processing
        Dim sYouTubeCommenterHeaderInfo, sReadData As String
        Dim srInput As StreamReader
        Dim swOutputCommentsAndCommenterInfo, swOutputVideoIDAndCommentLog, swCommentLog As StreamWriter
        Dim i, k As Integer
        Dim iSearchCount As Integer = i_CountLinesInFile(sYouTubeSearchesFile, False)
        Dim iSearchesCounted As Integer
        Dim iCommentsFound As Integer

        Try
            srInput = New StreamReader(sYouTubeSearchesFile)
            swOutputCommentsAndCommenterInfo = New StreamWriter(sOutputYouTubeCommentAndCommenterInfoFile)
            swOutputVideoIDAndCommentLog = New StreamWriter(sOutputYouTubeCommentAndCommenterInfoFile & ".log")
            swOutputVideoIDAndCommentLog.WriteLine("Search" & vbTab & "VideoCount" & vbTab & "CommentCount" & vbTab & "Date and time")
            swCommentLog = New StreamWriter(sOutputYouTubeCommentAndCommenterInfoFile & ".sum.txt")
        Catch ex As Exception
            MsgBox("Error, can't open file " & sYouTubeSearchesFile & vbCrLf & ex.Message)
            Exit Sub
        End Try

        'Print headings here to avoid having them for each search term
        Call GetYouTubeUserInfo_HeaderRow(sYouTubeCommenterHeaderInfo)
        swOutputCommentsAndCommenterInfo.WriteLine("Search" & vbTab & "Videos" & vbTab & "Matches" & vbTab & "VideoID" _
                                            & vbTab & "Published" & vbTab & "CommentsGot" & vbTab & "AllComments" & vbTab & "Replies" & vbTab & "MatchingReplies" _
                                            & vbTab & "Comment" & vbTab & sYouTubeCommenterHeaderInfo)
        sReadData = srInput.ReadLine
        While sReadData IsNot Nothing
            If sReadData <> "" Then
                iSearchesCounted += 1
                'Get the YouTube video IDs for this search
                igCommentCount = 0
                Call GetYouTubeVideosAndInfoForSearch(sReadData, bUseCategories, bSearchUser, False, bSaveXML, sOutputYouTubeVideoIDsFile, sOutputYouTubeVideoIDsAndURLsFile, iPause, frmSearchClass)

                If igVideoCount > 0 Then
                    ' Rnd is in [0, 1), so the index runs from 1 to igVideoCount; with 7 videos
                    ' and Rnd 0.99, Int(7.93) gives 7.
                    i = CInt(Int(1 + Rnd() * igVideoCount))
                    ' The ".log" writer is passed as the XML log, so with bSaveXML set the raw
                    ' comment XML is written into that file between its summary rows.
                    Call GetAllCommentsForYouTubeVideo(sgVideoID(i), False, False, False, bSaveXML, iPause, sOutputCommentListFile, swCommentLog, swOutputVideoIDAndCommentLog, frmSearchClass)
                    If igCommentCount > 0 Then
                        iCommentsFound += 1
                        k = CInt(Int(1 + Rnd() * igCommentCount))
                        GetYouTubeUserInfo(sgCommentAuthorName(k), True, False, Nothing, iPause, sgCommentPosterInfo(k), frmSearchClass.Text)
                        ' Both reply counts read the arrays just filled: False counts all replies,
                        ' True only those whose target is among the gathered comments.
                        swOutputCommentsAndCommenterInfo.WriteLine(sReadData & vbTab & igVideoCount & vbTab & igSearchMaxResults & vbTab _
                                                                   & sgVideoID(i) & vbTab _
                                                                   & sgPublished(i) & vbTab & igCommentCount & vbTab & igCommentOverallTotal _
                                                                   & vbTab & i_RepliesInCommentNetwork(False) & vbTab & i_RepliesInCommentNetwork(True) _
                                                                   & vbTab & sgCommentContent(k) & vbTab & sgCommentPosterInfo(k))
                    End If
                End If
                'Do the logging
                swOutputVideoIDAndCommentLog.WriteLine(sReadData & vbTab & igVideoCount & vbTab & igCommentCount & vbTab & Format(Now, "General date"))
            End If
            ' Progress here counts only non-empty lines, while iSearchCount comes from
            ' i_CountLinesInFile with its False argument.
            frmSearchClass.sbrStatusBar.Text = iSearchesCounted & "/" & iSearchCount & " videos (" & Format(iSearchesCounted / iSearchCount, "0.00%") & "): " & iCommentsFound & " comments"
            sReadData = srInput.ReadLine
        End While
        srInput.Close()
        swOutputCommentsAndCommenterInfo.Close()
        swOutputVideoIDAndCommentLog.Close()
        swCommentLog.Close()
    End Sub

    ''' <summary>
    ''' For each non-empty search line, runs the search with file output, picks one result at random
    ''' and writes its video fields plus the uploader's profile, looked up by author name.
    ''' </summary>
    Public Sub GetYouVideoAndUserInfoForOneMatchToAllSearchesInFile(ByVal sYouTubeSearchesFile As String, ByVal bUseCategories As Boolean, ByVal bSearchUser As Boolean, ByVal bSaveXML As Boolean, ByVal iPause As Integer, ByRef sOutputYouTubeVideoAndUserInfoFile As String, ByRef sOutputYouTubeVideoIDsFile As String, ByRef sOutputYouTubeVideoIDsAndURLsFile As String, ByRef frmSearchClass As Search)
        'For each search in the file, a random match is picked and the video info and user data is recorded.
        'The output file also includes the search term
        Dim sYouTubeUserHeaderInfo, sReadData As String
        Dim srInput As StreamReader
        Dim swOutputVideoInfoAndUserMatchInfo As StreamWriter
        Dim j As Integer

        Try
            srInput = New StreamReader(sYouTubeSearchesFile)
            swOutputVideoInfoAndUserMatchInfo = New StreamWriter(sOutputYouTubeVideoAndUserInfoFile)
        Catch ex As Exception
            MsgBox("Error, can't open file " & sYouTubeSearchesFile & vbCrLf & ex.Message)
            Exit Sub
        End Try
        'Print headings here to avoid having them for each search term
        Call GetYouTubeUserInfo("Header Row", True, False, Nothing, iPause, sYouTubeUserHeaderInfo, frmSearchClass.Text)
        swOutputVideoInfoAndUserMatchInfo.WriteLine("Search" & vbTab & "Videos" & vbTab & "Matches" & vbTab & "VideoID" _
                                            & vbTab & "Published" & vbTab & "Updated" _
                                            & vbTab & "Title" & vbTab & "VideoURL" _
                                            & vbTab & "AuthorName" & vbTab & "AuthorURI" _
                                            & vbTab & sYouTubeUserHeaderInfo)

        sReadData = srInput.ReadLine
        While sReadData IsNot Nothing
            If sReadData <> "" Then
                'Get the YouTube video IDs for this search
                Call GetYouTubeVideosAndInfoForSearch(sReadData, bUseCategories, bSearchUser, False, bSaveXML, sOutputYouTubeVideoIDsFile, sOutputYouTubeVideoIDsAndURLsFile, iPause, frmSearchClass)

                If igVideoCount > 0 Then
                    j = CInt(Int(1 + Rnd() * igVideoCount))
                    ' The header variable is reused to hold this video's profile text, after the
                    ' header row has already been written.
                    GetYouTubeUserInfo(sgAuthorName(j), True, False, Nothing, iPause, sYouTubeUserHeaderInfo, frmSearchClass.Text)
                    swOutputVideoInfoAndUserMatchInfo.WriteLine(sReadData & vbTab & igVideoCount & vbTab & igSearchMaxResults & vbTab _
                                                                & sgVideoID(j) & vbTab & sgPublished(j) & vbTab & sgUpdated(j) & vbTab & sgTitle(j) & vbTab & sgVideoURL(j) _
                                                                & vbTab & sgAuthorName(j) & vbTab & sgAuthorURI(j) & vbTab & sYouTubeUserHeaderInfo)
                End If
            End If
            sReadData = srInput.ReadLine
        End While
        srInput.Close()
        swOutputVideoInfoAndUserMatchInfo.Close()
    End Sub

    ''' <summary>
    ''' Parses one page of search results with XmlDocument. Each "entry" child of the root goes into
    ''' slot iVideos + 1 and is kept only if its ID is new; the openSearch:totalResults child sets
    ''' iMaxResults. The arrays are not grown here, so the caller's page limit keeps slots within
    ''' igVideoCountMax.
    ''' </summary>
    Private Sub ExtractVideoSearchResults(ByRef sXML As String, ByRef iMaxResults As Integer, ByRef iVideos As Integer, _
                                          ByRef sVideoID() As String, ByRef sPublished() As String, ByRef sUpdated() As String, ByRef sTitle() As String, ByRef sVideoURL() As String, _
                                          ByRef sAuthorName() As String, ByRef sAuthorURI() As String, ByRef iDislikes() As Integer, ByRef iLikes() As Integer, ByRef iCommentPermission() As Integer, ByRef iRatePermission() As Integer _
                                          , ByRef iFavouriteCount() As Integer, ByRef iViewCount() As Integer, ByRef iCommentCountHint() As Integer)
        'sXML represents a segment of XML giving details of multiple YouTube search results
        'This splits it up into components then extracts the relevant information for each video
        Static iShowXMLError As Integer
        Dim xndNode As XmlNode
        Dim iVideoIdx As Integer
        Dim i As Integer
        Dim bAlreadyThere As Boolean
        Dim xeEntry As XmlElement
        Dim xmlDoc As New XmlDocument()

        If sXML Is Nothing OrElse sXML = "" Then
            Exit Sub
        Else
            Try
                xmlDoc.LoadXml(sXML)
            Catch ex As Exception
                If iShowXMLError <> 7 Then iShowXMLError = MsgBox("ExtractVideoSearchResults: Error loading XML document. Length=" & sXML.Length & ". Show this message again?", MsgBoxStyle.YesNo, ex.Message)
                Exit Sub
            End Try
            If xmlDoc Is Nothing Then
                MsgBox("No xmldoc loaded")
            Else
                xeEntry = xmlDoc.DocumentElement
                For Each xndNode In xeEntry.ChildNodes
                    Select Case xndNode.Name.ToLower
                        Case "entry"
                            iVideoIdx = iVideos + 1
                            ' Duration goes straight into the module array igVideoDuration, since
                            ' no parameter carries it.
                            ExtractElementsOfVideo_xml(xndNode, sVideoID(iVideoIdx), sPublished(iVideoIdx), sUpdated(iVideoIdx), sTitle(iVideoIdx), sVideoURL(iVideoIdx), sAuthorName(iVideoIdx), sAuthorURI(iVideoIdx), iDislikes(iVideoIdx), iLikes(iVideoIdx), iCommentPermission(iVideoIdx), iRatePermission(iVideoIdx), iFavouriteCount(iVideoIdx), iViewCount(iVideoIdx), iCommentCountHint(iVideoIdx), igVideoDuration(iVideoIdx))
                            ' A duplicate stays in slot iVideos + 1 and is overwritten by the next
                            ' entry, because iVideos does not advance.
                            bAlreadyThere = False
                            For i = 1 To iVideos
                                'Check to see if the video has already been added; there seems to be a tendency to return duplicate results
                                If sVideoID(i) = sVideoID(iVideoIdx) Then
                                    bAlreadyThere = True
                                    Exit For
                                End If
                            Next
                            If Not bAlreadyThere Then
                                iVideos += 1
                            End If
                        Case "opensearch:totalresults"
                            iMaxResults = CInt(Val(xndNode.InnerText))
                    End Select
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Parses one video entry. String fields start as "", likes, dislikes and permissions as -1,
    ''' favourites and views as 0, so missing elements give those values. iCommentCountHint and
    ''' iVideoDuration are reset only inside their helpers, so they keep the slot's earlier value
    ''' when the entry lacks gd:comments or media:group.
    ''' </summary>
    Private Sub ExtractElementsOfVideo_xml(ByRef xeEntry As XmlElement, ByRef sVideoID As String, ByRef sPublished As String, ByRef sUpdated As String, _
                                      ByRef sTitle As String, ByRef sVideoURL As String, _
                                      ByRef sAuthorName As String, ByRef sAuthorURI As String, ByRef iDislikes As Integer, ByRef iLikes As Integer, ByRef iCommentPermission As Integer, ByRef iRatePermission As Integer, ByRef iFavoriteCount As Integer, ByRef iViewCount As Integer, ByRef iCommentCountHint As Integer, ByRef iVideoDuration As Integer)
        'Checks to see what video components are present and get each present one
        Dim iCharPos As Integer
        Dim i As Integer
        Dim iValue As Integer

        sVideoID = ""
        sPublished = ""
        sUpdated = ""
        sTitle = ""
        sVideoURL = ""
        sAuthorName = ""
        sAuthorURI = ""
        iDislikes = -1
        iLikes = -1
        iCommentPermission = -1
        iRatePermission = -1
        iFavoriteCount = 0
        iViewCount = 0
        For Each xn As XmlNode In xeEntry
            Select Case xn.Name.ToLower
                Case "id"
                    sVideoID = xn.InnerText
                    ' Only the part after "video:" is kept. Example: "tag:x:video:ABCDEFGHIJK"
                    ' gives "ABCDEFGHIJK"; an id without that text is kept whole.
                    iCharPos = sVideoID.IndexOf("video:")
                    If iCharPos > 0 Then sVideoID = sVideoID.Substring(iCharPos + 6)
                Case "published"
                    sPublished = xn.InnerText
                Case "updated"
                    sUpdated = xn.InnerText
                Case "title"
                    sTitle = xn.InnerText
                    If sTitle.IndexOf(vbTab) >= 0 Then sTitle = sTitle.Replace(vbTab, "     ")
                    If sTitle.IndexOf(vbLf) >= 0 Then sTitle = sTitle.Replace(vbLf, "")
                    If sTitle.IndexOf(vbCr) >= 0 Then sTitle = sTitle.Replace(vbCr, "<br>")
                Case "gd:comments" '<gd:comments><gd:feedLink rel='http://gdata.youtube.com/schemas/2007#comments' countHint='1525' href='...'/></gd:comments>
                    ExtractCommentCountHintFromNode(xn, iCommentCountHint)
                Case "author"
                    '<author><name>...</name><uri>...</uri></author>
                    ExtractAuthorInfoFromNode(xn, sAuthorName, sAuthorURI)
                ' Two passes over the attributes: the first turns the permission word into a code,
                ' the second applies it to the comment or rate action. iValue is declared once per
                ' call, so an element with an unrecognised permission reuses the code from the
                ' previous accessControl element.
                Case "yt:accesscontrol"
                    'Commenting and rating restrictions:
                    '<yt:accessControl action="comment" permission="denied"></yt:accessControl>
                    '<yt:accessControl action="rate" permission="allowed"></yt:accessControl>
                    For i = 0 To xn.Attributes.Count - 1
                        Select Case xn.Attributes(i).Name.ToLower
                            Case "permission"
                                Select Case xn.Attributes(i).Value.ToLower
                                    Case "allowed"
                                        iValue = YouTubePermisionAllowed
                                    Case "moderated"
                                        iValue = YouTubePermissionModerated
                                    Case "denied"
                                        iValue = YouTubePermissionDenied
                                End Select
                        End Select
                    Next
                    If iValue > 0 Then
                        For i = 0 To xn.Attributes.Count - 1
                            Select Case xn.Attributes(i).Name.ToLower
                                Case "action"
                                    Select Case xn.Attributes(i).Value.ToLower
                                        Case "comment"
                                            iCommentPermission = iValue
                                        Case "rate"
                                            iRatePermission = iValue
                                    End Select
                            End Select
                        Next
                    End If
                Case "yt:statistics" '<yt:statistics favoriteCount="20" viewCount="830"/>
                    For i = 0 To xn.Attributes.Count - 1
                        Select Case xn.Attributes(i).Name.ToLower
                            Case "favoritecount"
                                iFavoriteCount = CInt(Val(xn.Attributes(i).Value))
                            Case "viewcount"
                                iViewCount = CInt(Val(xn.Attributes(i).Value))
                        End Select
                    Next
                Case "yt:rating" '<yt:rating numDislikes="1" numLikes="4"/>
                    For i = 0 To xn.Attributes.Count - 1
                        Select Case xn.Attributes(i).Name.ToLower
                            Case "numdislikes"
                                iDislikes = CInt(Val(xn.Attributes(i).Value))
                            Case "numlikes"
                                iLikes = CInt(Val(xn.Attributes(i).Value))
                        End Select
                    Next
                Case "media:group"
                    ExtractMediaGroupInfoFromNode(xn, iVideoDuration)
            End Select
        Next
        ' The watch URL is built from the parsed ID, even when the ID is empty.
        sVideoURL = "http://www.youtube.com/watch?v=" & sVideoID
    End Sub

    '############################################################################################################
    '#################### ALL FUNCTIONS TO GET DATA FOR YOUTUBE USERS ... OTHER OPERATIONS TO PROCESS USER DATA
    '############################################################################################################

    Public Sub PrintAllYouTubeUsersInfo(ByRef sInputYouTubeUserNameFile As String, ByVal iCol As Integer, ByVal bArchiveUsers As Boolean, ByVal bSaveAPIXML As Boolean, ByVal iPause As Integer, ByRef sOutputYouTubeUserInfoFile As String, ByRef frmSearchClass As Search, Optional ByVal bPrintDateToo As Boolean = False)
        'Reads the list of YouTube users from file sInputYouTubeUserNameFile and for each gets the info about the user and saves it to file sOutputYouTubeUserInfoFile
        'iCol is the column of the user name in the input file, or -1 if the file has only one column
        Dim strInput As StreamReader
        ' Reads user names or profile URIs, one per line or from column iCol of a tab-separated
        ' file, and appends each user's profile row to the output file, optionally with the
        ' current date and with the raw XML logged.
        Dim swInfoOutput, swLogOutput As StreamWriter
        Dim sLineIn As String
        Dim sUserArray() As String
        Dim sParams As String
        Dim iAllFilesLength As Integer = i_CountLinesInFile(sInputYouTubeUserNameFile, False)
        Dim iLineCount As Integer
        Dim bAlreadyExists As Boolean

        Try
            strInput = New StreamReader(sInputYouTubeUserNameFile)
        Catch ex As Exception
            MsgBox("Could not open input file!" & sInputYouTubeUserNameFile, vbCritical, ex.Message)
            Exit Sub
        End Try
        ' Checked before opening, because append mode creates the file. With the date option the
        ' header is written only for a new file; without it the header is written on every run,
        ' even when appending.
        bAlreadyExists = File.Exists(sOutputYouTubeUserInfoFile)
        Try
            swInfoOutput = New StreamWriter(sOutputYouTubeUserInfoFile, True)
            Call GetYouTubeUserInfo("Header Row", bArchiveUsers, False, Nothing, iPause, sParams, frmSearchClass.Text)
            If bPrintDateToo Then
                If Not bAlreadyExists Then swInfoOutput.WriteLine(sParams & vbTab & "Date")
            Else
                swInfoOutput.WriteLine(sParams)
            End If
            ' The log is opened only when XML saving is on, and is closed under the same condition
            ' at the end.
            If bSaveAPIXML Then swLogOutput = New StreamWriter(sOutputYouTubeUserInfoFile & ".log.txt")
        Catch ex As Exception
            MsgBox("Could not open output file! " & sOutputYouTubeUserInfoFile, vbCritical, ex.Message)
            strInput.Close()
            End
        End Try

        sLineIn = strInput.ReadLine
        While sLineIn IsNot Nothing
            iLineCount += 1
            frmSearchClass.Text = iLineCount.ToString & "/" & iAllFilesLength.ToString & " " & sLineIn
            Application.DoEvents()
            If sLineIn <> "" Then
                ' iCol of -1 takes the whole line; otherwise a line too short for the column gives
                ' "", and that user is skipped.
                If iCol = -1 Then 'Only one column so no column division on username row
                    sParams = sLineIn
                Else
                    sUserArray = sLineIn.Split(vbTab)
                    If iCol <= UBound(sUserArray) Then
                        sParams = sUserArray(iCol)
                    Else
                        sParams = ""
                    End If
                End If
                If sParams <> "" Then Call PrintInfoForYouTubeUser(sParams, bArchiveUsers, bSaveAPIXML, iPause, swInfoOutput, swLogOutput, frmSearchClass, bPrintDateToo)
            End If
            sLineIn = strInput.ReadLine
        End While
        strInput.Close()
        swInfoOutput.Close()
        If bSaveAPIXML Then swLogOutput.Close()
    End Sub

    Public Sub PrintInfoForYouTubeUser(ByRef sUserName As String, ByVal bArchiveUsers As Boolean, ByVal bSaveAPIXML As Boolean, ByVal iPause As Integer, ByRef swInfoFile As StreamWriter, ByRef swLogFile As StreamWriter, ByRef frmSeachClass As Search, Optional ByVal bPrintDateToo As Boolean = False)
        'Gets the info for one user and prints it to swInfoFile, optionally with the current date
        Dim sUserInfo As String

        If sUserName = "" Then Exit Sub
        ' Lookups respect bArchiveUsers, so with caching on a repeated user costs no request and
        ' gets the same row.
        Call GetYouTubeUserInfo(sUserName, bArchiveUsers, bSaveAPIXML, swLogFile, iPause, sUserInfo, frmSeachClass.Text)
        If bPrintDateToo Then
            swInfoFile.WriteLine(sUserInfo & vbTab & Format(Now, "General Date"))
        Else
            swInfoFile.WriteLine(sUserInfo)
        End If
    End Sub

    ''' <summary>
    ''' Routes through GetYouTubeUserInfo because the profile cache lives in that routine's static
    ''' arrays; passing a file name selects the print-for-network mode.
    ''' </summary>
    Public Sub PrintAllKnownYouTubeUserNamesAndInfo(ByRef sNetFile As String, ByRef sUserInfoFilename As String)
        'Most recent collected information (no searches) is printed for the nodes in the network file
        Call GetYouTubeUserInfo("", False, False, Nothing, 0, "", Nothing, sNetFile, sUserInfoFilename)
    End Sub

    ''' <summary>
    ''' Empty file names make GetYouTubeUserInfo take the "Header Row" branch and return the column
    ''' titles.
    ''' </summary>
    Public Sub GetYouTubeUserInfo_HeaderRow(ByRef sHeaderRow As String)
        'Provides the header row for the user info
        Call GetYouTubeUserInfo("Header Row", False, False, Nothing, 0, sHeaderRow, Nothing, "", "")
    End Sub

    ''' <summary>
    ''' Has three modes. A non-empty sUserInfoFilename prints cached profiles for the nodes of a
    ''' network file. The name "Header Row" returns the column titles. Any other non-empty name or
    ''' URI fetches the profile, parses it, and returns twelve tab-separated fields. An empty name
    ''' with no file name changes nothing. With bArchiveData the result is cached for the program's
    ''' lifetime, keyed by the exact string passed, so a user name and a profile URI for the same
    ''' person are separate entries.
    ''' </summary>
    Public Sub GetYouTubeUserInfo(ByRef sUserNameOrURI As String, ByVal bArchiveData As Boolean, ByVal bSaveAPIXML As Boolean, ByRef swLogFile As StreamWriter, ByVal iPauseMillisecs As Integer, ByRef sUserInfoTabSeparated As String, ByRef sFrmSeachClassText As String, Optional ByRef sNetFilename As String = "", Optional ByRef sUserInfoFilename As String = "")
        'Collects the YouTube user information for a user name or URI.
        'bArchiveData means store the data for lookup if needed again and, if it is already there, don't go to the API and get it again
        'If sUserInfoFilename is given then the stored user info is printed for the nodes in network file sNetFilename instead
        Static igMaxStoreSize As Integer = 1000
        ' Static arrays survive between calls; capacity starts at 1000 and doubles when full.
        Static sgStoredUserName(igMaxStoreSize) As String
        Static sgStoredUserInfo(igMaxStoreSize) As String
        Static igUserSortIndex(igMaxStoreSize) As Integer
        Static igUserTriePtr(igMaxStoreSize) As Integer
        Static igStoredRowCount As Integer
        Dim sURL, sXMLResults As String
        ' Category, link and feed-link arrays have 101 slots, of which the parser fills at most
        ' slots 1 to 10.
        Dim sID, sPublished, sUpdated, sCategory(100), sTitle As String, sLink(100), sAuthorName, sAuthorURI As String
        Dim sFirstName, sLastName, sAboutMe, sAge, sUserName, sBooks, sGender, sCompany, sHobbies As String
        Dim sHometown, sLocation, sMovies, sMusic, sRelationship, sOccupation, sSchool, sThumbnail As String
        Dim sStatisticsViewCount, sStatisticsVideoWatchCount, sStatisticsSubscriberCount, sStatisticsLastWebAccess As String
        '<yt:statistics subscriberCount="85867" totalUploadViews="45718673" videoWatchCount="33285409" viewCount="40278019" lastWebAccess="2011-11-01T20:40:56.000Z"/>
        Dim sFeedLink(100) As String
        Dim iPos As Integer

        If sUserInfoFilename <> "" Then
            'Called just to print the stored user info for the nodes of a network
            Call PrintUserInfoForNetworkNodes(sgStoredUserName, sgStoredUserInfo, igUserSortIndex, igUserTriePtr, igStoredRowCount, sNetFilename, sUserInfoFilename)
        ElseIf sUserNameOrURI <> "" Then
            If sUserNameOrURI = "Header Row" Then
                ' Twelve titles; the fetched row at the end of this routine uses the same order,
                ' and s_GetUserAndInfo relies on index 6 being the location.
                sUserInfoTabSeparated = "UserName" & vbTab & "UserFirstName" & vbTab & "UserLastName" & vbTab & "UserPublished" & vbTab & "UserUpdated" & vbTab & "UserChannelTitle" & vbTab & "UserLocation" & vbTab _
                                         & "UserViewCount [if provided by YouTube]" & vbTab & "UserVideoWatchCount [if provided by YouTube]" & vbTab & "UserSubscriberCount" & vbTab & "UserLastWebAccess [if provided by YouTube]" & vbTab & "AuthorURI"

            Else
                'Get the URL to get the YouTube information for the user name or URL
                If sUserNameOrURI.IndexOf("://") >= 0 Then
                    sURL = sUserNameOrURI
                Else
                    sURL = "http://gdata.youtube.com/feeds/api/users/" & sUserNameOrURI
                End If
                If bArchiveData Then
                    ' The count before the tree insert tells a cached user apart: if it is
                    ' unchanged, the stored row is returned with no request and no pause.
                    Dim iStoredRowCountBefore As Integer = igStoredRowCount
                    ' The new key is inserted before the fetch, so its info is stored later at
                    ' index igStoredRowCount.
                    iPos = i_GetTriePositionForString(sUserNameOrURI, sgStoredUserName, igUserSortIndex, igUserTriePtr, igStoredRowCount, False)
                    If iStoredRowCountBefore = igStoredRowCount Then
                        'Already stored
                        sUserInfoTabSeparated = sgStoredUserInfo(iPos)
                        Exit Sub
                    Else
                        ' After the insert, a count equal to capacity doubles all four arrays so
                        ' the next insert has a slot.
                        If igStoredRowCount = igMaxStoreSize Then
                            igMaxStoreSize *= 2
                            ReDim Preserve sgStoredUserName(igMaxStoreSize), sgStoredUserInfo(igMaxStoreSize), igUserSortIndex(igMaxStoreSize), igUserTriePtr(igMaxStoreSize)
                        End If
                    End If
                End If
                sXMLResults = JSON.s_GetPageWaitAndTryAgainIfCantGetSimple(sURL, sFrmSeachClassText)
                If sXMLResults Is Nothing Or sXMLResults = "" Then
                    sXMLResults = JSON.s_GetPageWaitAndTryAgainIfCantGetSimple(sURL, sFrmSeachClassText)
                End If

                ' After two empty fetches the result is "", and with caching that "" is stored, so
                ' later calls for the same user return "" without trying again.
                If sXMLResults Is Nothing Or sXMLResults = "" Then
                    'Probably connectivity or server error
                    sUserInfoTabSeparated = ""
                Else
                    ' The locals start as Nothing for each call, so fields the profile lacks come
                    ' out empty in the concatenated row.
                    Call ExtractYouTubeUserProfileInfo_xml(sXMLResults, sID, sPublished, sUpdated, _
                                            sCategory, sTitle, sLink, sAuthorName, sAuthorURI, sFirstName, sLastName, sAboutMe, sAge, sUserName, sBooks, sGender, sCompany, sHobbies, sHometown, sLocation, _
                                            sMovies, sMusic, sRelationship, sOccupation, sSchool, sThumbnail, sStatisticsViewCount, sStatisticsVideoWatchCount, sStatisticsSubscriberCount, sStatisticsLastWebAccess, sFeedLink)
                    ' Location is stripped of tabs and double quotes because it is written into
                    ' tab-separated files.
                    Call CleanTextOfTabsAndDoubleQuotes(sLocation)
                    If bSaveAPIXML AndAlso swLogFile IsNot Nothing Then
                        swLogFile.WriteLine()
                        swLogFile.WriteLine("User info XML for " & sUserNameOrURI)
                        swLogFile.WriteLine(sXMLResults)
                    End If
                    sUserInfoTabSeparated = sUserName & vbTab & sFirstName & vbTab & sLastName & vbTab & sPublished & vbTab & sUpdated & vbTab & sTitle & vbTab & sLocation _
                                        & vbTab & sStatisticsViewCount & vbTab & sStatisticsVideoWatchCount & vbTab & sStatisticsSubscriberCount & vbTab & sStatisticsLastWebAccess & vbTab & sAuthorURI
                End If
                If bArchiveData Then sgStoredUserInfo(igStoredRowCount) = sUserInfoTabSeparated
                ' Pause only after a real request; cached and header calls return without
                ' sleeping.
                If iPauseMillisecs > 0 Then System.Threading.Thread.Sleep(iPauseMillisecs)
            End If
        End If
    End Sub

    Private Sub PrintUserInfoForNetworkNodes(ByRef sUserList() As String, ByRef sUserData() As String, ByRef iUserListLessPtr() As Integer, _
                                          ByRef iUserListMorePtr() As Integer, ByVal iUserListCount As Integer, ByRef sNetFilename As String, ByRef sUserInfoFilename As String)
        'Goes through the network file for the node names and prints the stored info for each node that is a known user
        If iUserListCount = 0 Then Exit Sub
        Dim i, iInfoCount, iPos, iComma As Integer
        Dim iAltNamePos As Integer
        Dim swUserInfo As New StreamWriter(sUserInfoFilename)
        Dim srNodeNets As New StreamReader(sNetFilename)
        Dim sUserNetID, sLineIn As String
        sLineIn = srNodeNets.ReadLine
        Do While sLineIn IsNot Nothing
            iPos = sLineIn.IndexOf(Chr(34)) '"
            ' A quote at position 0 is not accepted; node lines are expected to start with a
            ' number before the quoted label.
            If iPos > 0 Then
                iAltNamePos = sLineIn.IndexOf(Chr(34), iPos + 1) '"
                If iAltNamePos > 0 Then
                    sUserNetID = sLineIn.Substring(iPos + 1, iAltNamePos - iPos - 1)
                    'Get rid of anything before a tab
                    iComma = sUserNetID.IndexOf(vbTab)
                    If iComma > 0 Then sUserNetID = sUserNetID.Substring(iComma + 1)
                    ' Lookup only (last argument True); 0 means the node is not a cached user.
                    i = i_GetTriePositionForString(sUserNetID, sUserList, iUserListLessPtr, iUserListMorePtr, iUserListCount, True)
                    If i > 0 Then
                        swUserInfo.WriteLine(s_GetUserAndInfo(sUserData(i)))
                        iInfoCount += 1
                    End If
                End If
            End If
            sLineIn = srNodeNets.ReadLine
        Loop
        swUserInfo.Close()
        Application.DoEvents()
        srNodeNets.Close()
        If iInfoCount = 0 Then File.Delete(sUserInfoFilename)
    End Sub

    Private Function s_GetUserAndInfo(ByRef sUserData As String) As String
        Dim sUserInfo() As String
        Dim sReturn As String

        ' A failed lookup was cached as "", so such nodes get a blank line.
        If sUserData = "" Then Return ""
        sUserInfo = sUserData.Split(vbTab)
        ' The stored info has twelve fields, in the order of the "Header Row" text; 6 is the
        ' location. It holds no hometown or age.
        If UBound(sUserInfo) >= 11 Then
            ' Example: a stored row whose first field is "abc" and seventh is "Leeds" gives
            ' "abc<TAB>Loc:Leeds".
            sReturn = sUserInfo(0) & vbTab & "Loc:" & sUserInfo(6)
        Else
            sReturn = ""
        End If
        Return sReturn
    End Function

    ''' <summary>
    ''' Parses a user profile feed with XmlDocument, dispatching on each root child's lower-cased
    ''' name. Every child's inner text gets tabs replaced by five spaces, line feeds removed and
    ''' carriage returns turned into "&lt;br&gt;" before use. Outputs are not reset here; fields the
    ''' profile lacks keep the caller's values. The static counter is shared by the empty-input and
    ''' load-error prompts, so answering No to either silences both.
    ''' </summary>
    Public Sub ExtractYouTubeUserProfileInfo_xml(ByRef sXML As String, ByRef sID As String, ByRef sPublished As String, ByRef sUpdated As String, _
                                           ByRef sCategory() As String, ByRef sTitle As String, ByRef sLink() As String, _
                                           ByRef sAuthorName As String, ByRef sAuthorURI As String, ByRef sFirstName As String, ByRef sLastName As String, _
                                           ByRef sAboutMe As String, ByRef sAge As String, ByRef sUserName As String, ByRef sBooks As String, _
                                           ByRef sGender As String, ByRef sCompany As String, ByRef sHobbies As String, ByRef sHometown As String, _
                                           ByRef sLocation As String, ByRef sMovies As String, ByRef sMusic As String, ByRef sRelationship As String, ByRef sOccupation As String, _
                                           ByRef sSchool As String, ByRef sThumbnail As String, ByRef sStatisticsViewCount As String, ByRef sStatisticsVideoWatchCount As String, _
                                           ByRef sStatisticsSubscriberCount As String, ByRef sStatisticsLastWebAccess As String, ByRef sFeedLink() As String)
        'sXML represents a segment of XML giving details of a YouTube user
        'This splits it up into components then extracts the relevant information
        Static iNullCount As Integer
        Dim xmlDoc As New XmlDocument()
        Dim sValue As String
        Dim iCatPtr, iLinkPtr, iFeedLinkPtr As Integer
        Dim xeEntry As XmlElement

        If sXML Is Nothing OrElse sXML = "" Then
            If iNullCount <> 7 Then iNullCount = MsgBox("ExtractInfoFromYouTubeProfileXML_xml: XML document is null or empty. Show this message again?", MsgBoxStyle.YesNo)
            Exit Sub
        End If
        Try
            xmlDoc.LoadXml(sXML)
        Catch ex As Exception
            If iNullCount <> 7 Then iNullCount = MsgBox("ExtractInfoFromYouTubeProfileXML_xml: Error loading XML document. Length=" & sXML.Length & ". Show this message again?", MsgBoxStyle.YesNo, ex.Message)
            Exit Sub
        End Try

        If xmlDoc Is Nothing Then
            MsgBox("No xmldoc loaded")
        Else
            xeEntry = xmlDoc.DocumentElement
            For Each xn As XmlNode In xeEntry.ChildNodes
                sValue = xn.InnerText
                If sValue <> "" Then
                    If sValue.IndexOf(vbTab) >= 0 Then sValue = sValue.Replace(vbTab, "     ")
                    If sValue.IndexOf(vbLf) >= 0 Then sValue = sValue.Replace(vbLf, "")
                    If sValue.IndexOf(vbCr) >= 0 Then sValue = sValue.Replace(vbCr, "<br>")
                End If
                Select Case xn.Name.ToLower
                    Case "id"
                        sID = sValue
                    Case "published"
                        sPublished = sValue
                    Case "updated"
                        sUpdated = sValue
                    Case "category"
                        ' Repeating elements are stored as raw XML in slots 1 to 10; any beyond
                        ' the tenth are counted but dropped.
                        iCatPtr += 1
                        If iCatPtr <= 10 Then sCategory(iCatPtr) = xn.OuterXml
                    Case "title"
                        sTitle = sValue
                    Case "link" 'A potentially repeating link object
                        iLinkPtr += 1
                        If iLinkPtr <= 10 Then sLink(iLinkPtr) = xn.OuterXml
                    Case "author"
                        ExtractAuthorInfoFromNode(xn, sAuthorName, sAuthorURI)
                    Case "yt:firstname"
                        sFirstName = sValue
                    Case "yt:lastname"
                        sLastName = sValue
                    Case "yt:aboutme"
                        sAboutMe = sValue
                    Case "yt:age"
                        sAge = sValue
                    Case "yt:books"
                        sBooks = sValue
                    Case "yt:gender"
                        sGender = sValue
                    Case "yt:company"
                        sCompany = sValue
                    Case "yt:hobbiese"
                        sHobbies = sValue
                    Case "yt:hometown"
                        sHometown = sValue
                    Case "yt:location"
                        sLocation = sValue
                    Case "yt:movies"
                        sMovies = sValue
                    Case "yt:music"
                        sMusic = sValue
                    Case "yt:relationship"
                        sRelationship = sValue
                    Case "yt:occupation"
                        sOccupation = sValue
                    Case "yt:school"
                        sSchool = sValue
                    Case "yt:username"
                        sUserName = sValue
                    Case "media:thumbnail"
                        sThumbnail = sValue
                    Case "yt:statistics" 'Only one set of statistics here
                        Call ExtractStatisticsFromNode(xn, sStatisticsViewCount, sStatisticsVideoWatchCount, sStatisticsSubscriberCount, sStatisticsLastWebAccess)
                    Case "gd:feedlink" 'A potentially repeating link object
                        iFeedLinkPtr += 1
                        If iFeedLinkPtr <= 10 Then sFeedLink(iFeedLinkPtr) = xn.OuterXml
                End Select
            Next
        End If
    End Sub

    ''' <summary>
    ''' Resets the four statistics to "" and copies matching attributes as raw text, matching names
    ''' case-insensitively; no numeric conversion is done.
    ''' </summary>
    Private Sub ExtractStatisticsFromNode(ByRef xnStatisticsNode As XmlNode, ByRef sStatisticsViewCount As String, ByRef sStatisticsVideoWatchCount As String, _
                                        ByRef sStatisticsSubscriberCount As String, ByRef sStatisticsLastWebAccess As String)
        'Extracts the statistics attributes from an XML segment
        Dim i As Integer

        'Initialisation
        sStatisticsViewCount = ""
        sStatisticsVideoWatchCount = ""
        sStatisticsSubscriberCount = ""
        sStatisticsLastWebAccess = ""
        For i = 0 To xnStatisticsNode.Attributes.Count - 1
            Select Case xnStatisticsNode.Attributes(i).Name.ToLower
                Case "viewcount"
                    sStatisticsViewCount = xnStatisticsNode.Attributes(i).Value
                Case "videowatchcount"
                    sStatisticsVideoWatchCount = xnStatisticsNode.Attributes(i).Value
                Case "subscribercount"
                    sStatisticsSubscriberCount = xnStatisticsNode.Attributes(i).Value
                Case "lastwebaccess"
                    sStatisticsLastWebAccess = xnStatisticsNode.Attributes(i).Value
            End Select
        Next
    End Sub

    ''' <summary>
    ''' Reads a tab-separated file whose rows have more than 41 fields and builds frequency tables
    ''' and means and medians. The columns used are 1 published date, 24 uploader age, 27 gender, 31
    ''' location, 34 relationship, and 38 to 40 the view, video-watch and subscriber counts. The raw
    ''' count columns are also copied, one value per line, to three side files named after the
    ''' summary file.
    ''' </summary>
    Public Sub SummariseYouTubeInfo(ByRef sInputYouTubeVideoIDandURLFile As String, ByRef dDataCollectionDate As Date, ByRef sOutputSummaryFile As String, ByRef frmSeachClass As Search)
        'Reads the tab-delimited data and creates summary statistics:
        '- male count, female count, unknown
        '- table of locations and of relationship status values
        '- distribution of publisher ages at publication and of video ages
        '- mean and median of view count, video watch count and subscriber count
        Dim swSummaryView, swSummaryVideoWatch, swSummarySubscriber As StreamWriter
        Dim srYouTubeVideos As StreamReader
        Dim sVideoArray() As String
        Dim sInRow As String
        Dim dVideoDate As Date
        Dim tsVideoAge As TimeSpan
        Dim iVideoAgeDaysCount(10000) As Integer 'Count of videos by age in days
        Dim iPublisherAgeCount(2000) As Integer '= age of uploaders at upload
        Dim iLocationVideoCount(10000) As Integer 'Count of videos by location
        Dim iRelationshipVideoCount(1000) As Integer 'Count of videos by relationship
        Dim iCommaPos, iVideoAgeYear, i, iPublisherAgeAtPublication, j As Integer
        Dim iLocationCount As Integer
        Dim iRelITemCount As Integer
        Dim sLocText(10000) As String
        Dim sRelText(1000) As String
        Dim iLongest, iShortest, iTotal, iTotalWatch, iTotalSubscribers As Long
        Dim iVideoCount As Integer
        Dim iMale, iFemale As Integer
        Dim iAllFilesLength As Integer = i_CountLinesInFile(sInputYouTubeVideoIDandURLFile, False)
        ' Sized to the input line count so every data row has a slot; rows are stored from index
        ' 1.
        Dim iViewCountParam() As Integer = New Integer(iAllFilesLength) {}
        Dim iVideoWatchCountParam() As Integer = New Integer(iAllFilesLength) {}
        Dim iSubscriberCountParam() As Integer = New Integer(iAllFilesLength) {}

        srYouTubeVideos = New StreamReader(sInputYouTubeVideoIDandURLFile)
        swSummaryView = New StreamWriter(s_ChopFileNameExtension(sOutputSummaryFile) & "_ViewCount.txt")
        swSummaryVideoWatch = New StreamWriter(s_ChopFileNameExtension(sOutputSummaryFile) & "_VideoWatchCount.txt")
        swSummarySubscriber = New StreamWriter(s_ChopFileNameExtension(sOutputSummaryFile) & "_SubscriberCount.txt")

        'Read the videos from the input file and store the data in memory
        sInRow = srYouTubeVideos.ReadLine
        ' The first line is treated as a header; later rows starting with "VideoID" are skipped by
        ' the test below.
        If sInRow IsNot Nothing Then sInRow = srYouTubeVideos.ReadLine
        While sInRow IsNot Nothing
            If sInRow <> "" Then
                sVideoArray = sInRow.Split(vbTab)
                If UBound(sVideoArray) > 40 AndAlso sVideoArray(0) <> "VideoID" Then
                    'This should be a true video (not a header row)
                    iVideoCount += 1
                    'Save the data
                    dVideoDate = CDate(sVideoArray(1)) 'Column 1 is Published
                    tsVideoAge = dDataCollectionDate.Subtract(dVideoDate)
                    ' Age in years, rounded by adding half a year: 500 days gives Int(683 / 365) =
                    ' 1, 600 days gives Int(783 / 365) = 2.
                    iVideoAgeYear = CInt(Int((tsVideoAge.Days + 183) / 365))
                    If tsVideoAge.Days >= 0 AndAlso tsVideoAge.Days <= 10000 Then iVideoAgeDaysCount(tsVideoAge.Days) += 1
                    ' Age at publication is the age column minus the video's age in years, floored
                    ' at 0; a missing or zero age stays 0, and bucket 0 is not printed by the
                    ' report loop, which starts at 1.
                    iPublisherAgeAtPublication = CInt(Val(sVideoArray(24)))
                    If iPublisherAgeAtPublication > 0 Then
                        iPublisherAgeAtPublication -= iVideoAgeYear
                        If iPublisherAgeAtPublication < 0 Then iPublisherAgeAtPublication = 0
                    End If
                    iPublisherAgeCount(iPublisherAgeAtPublication) += 1
                    Select Case sVideoArray(27)
                        Case "m"
                            iMale += 1
                        Case "f"
                            iFemale += 1
                    End Select
                    If sVideoArray(31) <> "" Then
                        'Location
                        iCommaPos = sVideoArray(31).LastIndexOf(", ") 'for address detail location is after the last comma
                        ' "A, B, UK" becomes "UK", and "Paris,FR" becomes "FR".
                        If iCommaPos > 0 Then sVideoArray(31) = sVideoArray(31).Substring(iCommaPos + 2)
                        iCommaPos = sVideoArray(31).LastIndexOf(",")
                        If iCommaPos > 0 Then sVideoArray(31) = sVideoArray(31).Substring(iCommaPos + 1)
                        If sVideoArray(31).IndexOf(" ") >= 0 Then sVideoArray(31) = sVideoArray(31).Trim
                        'Find the location if it has already been logged or log it if it has not
                        For i = 1 To iLocationCount
                            If sVideoArray(31) = sLocText(i) Then
                                ' iLocationVideoCount counts the videos per location, with
                                ' sLocText holding the matching names.
                                iLocationVideoCount(i) += 1
                                Exit For
                            End If
                        Next
                        ' When the search loop finishes without Exit For, VB leaves i at
                        ' iLocationCount + 1, which marks a new location.
                        If i = iLocationCount + 1 AndAlso iLocationCount < 10000 Then 'Not yet got this one logged
                            iLocationCount += 1
                            sLocText(iLocationCount) = sVideoArray(31)
                            iLocationVideoCount(iLocationCount) = 1
                        End If
                    End If
                    If sVideoArray(34) <> "" Then
                        'Relationship
                        For i = 1 To iRelITemCount
                            If sVideoArray(34) = sRelText(i) Then
                                ' iRelationshipVideoCount counts the videos per relationship
                                ' value, with sRelText holding the values.
                                iRelationshipVideoCount(i) += 1
                                Exit For
                            End If
                        Next
                        If i = iRelITemCount + 1 AndAlso iRelITemCount < 10000 Then 'Not yet got this one logged
                            iRelITemCount += 1
                            sRelText(iRelITemCount) = sVideoArray(34)
                            iRelationshipVideoCount(iRelITemCount) = 1
                        End If
                    End If
                    'Save the view count statistics
                    If sVideoArray(38) <> "" Then
                        swSummaryView.WriteLine(sVideoArray(38))
                        iViewCountParam(iVideoCount) = CInt(Val(sVideoArray(38))) 'Column 38 is view count
                        iTotal += iViewCountParam(iVideoCount)
                    End If
                    If sVideoArray(39) <> "" Then
                        swSummaryVideoWatch.WriteLine(sVideoArray(39))
                        iVideoWatchCountParam(iVideoCount) = CInt(Val(sVideoArray(39))) 'Column 39 is video watch count
                        iTotalWatch += iVideoWatchCountParam(iVideoCount)
                    End If
                    If sVideoArray(40) <> "" Then
                        swSummarySubscriber.WriteLine(sVideoArray(40))
                        iSubscriberCountParam(iVideoCount) = CInt(Val(sVideoArray(40))) 'Column 40 is subscriber count
                        iTotalSubscribers += iSubscriberCountParam(iVideoCount)
                    End If
                End If
            End If
            sInRow = srYouTubeVideos.ReadLine
        End While
        swSummaryView.Close()
        swSummaryVideoWatch.Close()
        swSummarySubscriber.Close()
        srYouTubeVideos.Close()

        Dim swSummary As New StreamWriter(sOutputSummaryFile)
        swSummary.WriteLine("Summary statistics for " & CStr(iVideoCount) & " videos from file " & sInputYouTubeVideoIDandURLFile)
        swSummary.WriteLine()
        ' Unknown gender is every counted video not marked "m" or "f".
        swSummary.WriteLine("Male" & vbTab & CStr(iMale) & vbTab & "Female" & vbTab & CStr(iFemale) & vbTab & "Unknown" & vbTab & CStr(iVideoCount - iMale - iFemale))
        swSummary.WriteLine()
        swSummary.WriteLine("Location" & vbTab & "Count")
        For i = 1 To iLocationCount
            swSummary.WriteLine(sLocText(i) & vbTab & CStr(iLocationVideoCount(i)))
        Next
        swSummary.WriteLine()
        swSummary.WriteLine("Relationship" & vbTab & "Count")
        For i = 1 To iRelITemCount
            swSummary.WriteLine(sRelText(i) & vbTab & CStr(iRelationshipVideoCount(i)))
        Next
        swSummary.WriteLine()
        swSummary.WriteLine("Publisher age at publication" & vbTab & "Count")
        For i = 1 To 2000
            If iPublisherAgeCount(i) > 0 Then swSummary.WriteLine(CStr(i) & vbTab & CStr(iPublisherAgeCount(i)))
        Next
        swSummary.WriteLine()
        swSummary.WriteLine("Video age (days)" & vbTab & "Count")
        ' j starts at the video total and loses each printed day bucket, so what remains counts
        ' rows whose age in days fell outside 0 to 10000.
        j = iVideoCount
        For i = 0 To 10000
            If iVideoAgeDaysCount(i) > 0 Then
                swSummary.WriteLine(CStr(i) & vbTab & CStr(iVideoAgeDaysCount(i)))
                j -= iVideoAgeDaysCount(i)
            End If
        Next
        If j > 0 Then swSummary.WriteLine("Unknown" & vbTab & CStr(j))
        swSummary.WriteLine()
        ' The mean uses floating division of the Long total by the row count; the median comes
        ' from f_Median over the first iVideoCount entries.
        swSummary.WriteLine("ViewCount Mean" & vbTab & CStr(iTotal / iVideoCount) & vbTab & "Median" & vbTab & CStr(f_Median(iViewCountParam, iVideoCount)))
        swSummary.WriteLine("[Probably wrong due to YouTube Withholding info]VideoWatch Mean" & vbTab & CStr(iTotalWatch / iVideoCount) & vbTab & "Median" & vbTab & CStr(f_Median(iVideoWatchCountParam, iVideoCount)))
        swSummary.WriteLine("SubscriberCount Mean" & vbTab & CStr(iTotalSubscribers / iVideoCount) & vbTab & "Median" & vbTab & CStr(f_Median(iSubscriberCountParam, iVideoCount)))
        swSummary.Close()
    End Sub

    '######################################################################################################
    '#################### ALL FUNCTIONS TO GET DATA FOR YOUTUBE USER SUBSCRIPTIONS
    '######################################################################################################

    Public Sub GetSubscriptionsForYouTubeUser(ByRef sUserID As String, ByRef sSubscriberID() As String, ByRef sPublished() As String, ByRef sUpdated() As String, _
                                        ByRef sTitle() As String, ByRef iSubscriberIDCount As Integer, _
                                        ByRef frmSearchClass As Search, ByVal iPause As Integer)
        ' Fetches all subscriptions of one user: the first page without a start index, then
        ' start-index 26, 51 and so on, in steps of 25. Paging stops when a page adds nothing, the
        ' count reaches the reported total, or the first page gave none. Example: a total of 60
        ' gives 25, then 50 from 26, then 60 from 51, and stops.
        Dim sURL As String = "http://gdata.youtube.com/feeds/api/users/" & sUserID & "/subscriptions?v=2"
        Dim sXMLResults As String
        Dim iMaxDocCount As Integer
        Dim iOldDocCount As Integer
        Dim iStartIndex As Integer = 1

        ' The count is reset so the caller's arrays, reused for each user, are refilled from index
        ' 1.
        iSubscriberIDCount = 0
        sXMLResults = JSON.s_GetPageWaitAndTryAgainIfCantGetSimple(sURL, frmSearchClass.Text)
        System.Threading.Thread.Sleep(iPause)
        frmSearchClass.Text = sUserID
        Application.DoEvents()
        Call ExtractSubscriptionsFromYouTubeXML_xml(sXMLResults, sSubscriberID, sPublished, sUpdated, _
                        sTitle, iSubscriberIDCount, iMaxDocCount)
        ' And evaluates all three tests; iMaxDocCount is the total reported by the latest parsed
        ' page.
        While iSubscriberIDCount <> 0 And iSubscriberIDCount <> iOldDocCount And iSubscriberIDCount < iMaxDocCount
            sXMLResults = JSON.s_GetPageWaitAndTryAgainIfCantGetSimple(sURL & "&start-index=" & (25 * iStartIndex + 1), frmSearchClass.Text)
            frmSearchClass.Text = sUserID & " " & CStr(iSubscriberIDCount) & "/" & CStr(iMaxDocCount)
            System.Threading.Thread.Sleep(iPause)
            Application.DoEvents()
            iOldDocCount = iSubscriberIDCount
            Call ExtractSubscriptionsFromYouTubeXML_xml(sXMLResults, sSubscriberID, sPublished, sUpdated, _
                            sTitle, iSubscriberIDCount, iMaxDocCount)
            iStartIndex += 1
        End While
    End Sub

    ''' <summary>
    ''' Same paging scheme as GetSubscriptionsForYouTubeUser, applied to the contacts feed and to
    ''' status values instead of titles.
    ''' </summary>
    Public Sub GetFriendsForYouTubeUser_cancelled(ByRef sUserID As String, ByRef sFriendID() As String, ByRef sPublished() As String, ByRef sUpdated() As String, _
                                        ByRef sStatus() As String, ByRef iFriendIDCount As Integer, _
                                        ByRef frmSearchClass As Search, ByVal iPause As Integer)
        Dim sURL As String = "http://gdata.youtube.com/feeds/api/users/" & sUserID & "/contacts?v=2"
        Dim sXMLResults As String
        Dim iMaxDocCount As Integer
        Dim iOldDocCount As Integer
        Dim iStartIndex As Integer = 1

        iFriendIDCount = 0
        sXMLResults = JSON.s_GetPageWaitAndTryAgainIfCantGetSimple(sURL, frmSearchClass.Text)
        System.Threading.Thread.Sleep(iPause)
        frmSearchClass.Text = sUserID
        Application.DoEvents()
        Call ExtractFriendsFromYouTubeXML_xml_cancelled(sXMLResults, sFriendID, sPublished, sUpdated, _
                        sStatus, iFriendIDCount, iMaxDocCount)
        While iFriendIDCount <> 0 And iFriendIDCount <> iOldDocCount And iFriendIDCount < iMaxDocCount
            sXMLResults = JSON.s_GetPageWaitAndTryAgainIfCantGetSimple(sURL & "&start-index=" & (25 * iStartIndex + 1), frmSearchClass.Text)
            frmSearchClass.Text = sUserID & " " & CStr(iFriendIDCount) & "/" & CStr(iMaxDocCount)
            System.Threading.Thread.Sleep(iPause)
            Application.DoEvents()
            iOldDocCount = iFriendIDCount
            Call ExtractFriendsFromYouTubeXML_xml_cancelled(sXMLResults, sFriendID, sPublished, sUpdated, _
                            sStatus, iFriendIDCount, iMaxDocCount)
            iStartIndex += 1
        End While
    End Sub

    ''' <summary>
    ''' Parses one page of contacts: entries go to slot count + 1 and are kept only if the user name
    ''' is new. The arrays are doubled when the slot reaches sPublished's bound, and the total is
    ''' read from openSearch:totalResults.
    ''' </summary>
    Public Sub ExtractFriendsFromYouTubeXML_xml_cancelled(ByRef sXML As String, _
                                              ByRef sFriendID() As String, ByRef sPublished() As String, ByRef sUpdated() As String, _
                                              ByRef sStatus() As String, ByRef iFriendIDCount As Integer, _
                                              ByRef iTotalResults As Integer)
        'sXML represents a segment of XML giving details of multiple YouTube contacts
        'This splits it up into components then extracts the relevant information for each contact
        Dim xndNode As XmlNode
        Dim iEntryIndex As Integer
        Dim i As Integer
        Dim bAlreadyThere As Boolean
        Dim xeEntry As XmlElement
        Dim xmlDoc As New XmlDocument()
        Static iNullCount As Integer

        If sXML Is Nothing OrElse sXML = "" Then
            Exit Sub
        Else
            Try
                xmlDoc.LoadXml(sXML)
            Catch ex As Exception
                If iNullCount <> 7 Then iNullCount = MsgBox("ExtractFriendsFromYouTubeXML_xml: Error loading XML document. Length=" & sXML.Length & ". Show this message again?", MsgBoxStyle.YesNo, ex.Message)
                Exit Sub
            End Try
            If xmlDoc Is Nothing Then
                MsgBox("No xmldoc loaded")
            Else
                xeEntry = xmlDoc.DocumentElement
                For Each xndNode In xeEntry.ChildNodes
                    If xndNode.Name.ToLower = "entry" Then
                        iEntryIndex = iFriendIDCount + 1
                        If iEntryIndex >= UBound(sPublished) Then
                            ReDim Preserve sFriendID(iEntryIndex * 2), sPublished(iEntryIndex * 2), _
                                           sUpdated(iEntryIndex * 2), sStatus(iEntryIndex * 2)
                        End If
                        ExtractElementsOfFriend_xml(xndNode, sFriendID(iEntryIndex), sPublished(iEntryIndex), sUpdated(iEntryIndex), sStatus(iEntryIndex))
                        bAlreadyThere = False
                        For i = 1 To iFriendIDCount
                            If sFriendID(i) = sFriendID(iEntryIndex) Then
                                bAlreadyThere = True
                                Exit For
                            End If
                        Next
                        If Not bAlreadyThere Then
                            iFriendIDCount += 1
                        End If
                    ElseIf xndNode.Name.ToLower = "opensearch:totalresults" Then
                        iTotalResults = CInt(Val(xndNode.InnerText))
                    End If
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Parses one page of subscriptions like the contacts parser, but does not grow the arrays:
    ''' when the slot reaches sPublished's bound it shows a message and End stops the program. With
    ''' the 2001-bound arrays from GetSubscriptionsForYouTubeUsers that happens at slot 2001, after
    ''' 2000 subscriptions.
    ''' </summary>
    Public Sub ExtractSubscriptionsFromYouTubeXML_xml(ByRef sXML As String, _
                                              ByRef sSubscriberID() As String, ByRef sPublished() As String, ByRef sUpdated() As String, _
                                              ByRef sTitle() As String, ByRef iSubscriberIDCount As Integer, _
                                              ByRef iTotalResults As Integer)
        'sXML represents a segment of XML giving details of multiple YouTube subscriptions
        'This splits it up into components then extracts the relevant information for each subscription
        Dim xndNode As XmlNode
        Dim iEntryIndex As Integer
        Dim i As Integer
        Dim bAlreadyThere As Boolean
        Dim xeEntry As XmlElement
        Dim xmlDoc As New XmlDocument()
        Static iNullCount As Integer

        If sXML Is Nothing OrElse sXML = "" Then
            Exit Sub
        Else
            Try
                xmlDoc.LoadXml(sXML)
            Catch ex As Exception
                If iNullCount <> 7 Then iNullCount = MsgBox("ExtractSubscriptionsFromYouTubeXML_xml: Error loading XML document. Length=" & sXML.Length & ". Show this message again?", MsgBoxStyle.YesNo, ex.Message)
                Exit Sub
            End Try
            If xmlDoc Is Nothing Then
                MsgBox("No xmldoc loaded")
            Else
                xeEntry = xmlDoc.DocumentElement
                For Each xndNode In xeEntry.ChildNodes
                    If xndNode.Name.ToLower = "entry" Then
                        iEntryIndex = iSubscriberIDCount + 1
                        If iEntryIndex >= UBound(sPublished) Then
                            Dim sMessage As String = "Too many subscriptions!! Over 2000!!"
                            MsgBox(sMessage, MsgBoxStyle.Critical, "ExtractSubscriptionsFromYouTubeXML_xml")
                            End
                        End If
                        ' The subscription's identity is its yt:username child, which is also the
                        ' key for the duplicate check.
                        ExtractElementsOfSubscription_xml(xndNode, sSubscriberID(iEntryIndex), sPublished(iEntryIndex), sUpdated(iEntryIndex), sTitle(iEntryIndex))
                        bAlreadyThere = False
                        For i = 1 To iSubscriberIDCount
                            If sSubscriberID(i) = sSubscriberID(iEntryIndex) Then
                                bAlreadyThere = True
                                Exit For
                            End If
                        Next
                        If Not bAlreadyThere Then
                            iSubscriberIDCount += 1
                        End If
                    ElseIf xndNode.Name.ToLower = "opensearch:totalresults" Then
                        iTotalResults = CInt(Val(xndNode.InnerText))
                    End If
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Copies the user name, dates and title from a subscription entry; the title gets the usual
    ''' tab, line-feed and carriage-return cleaning. Fields the entry lacks keep the slot's earlier
    ''' values.
    ''' </summary>
    Private Sub ExtractElementsOfSubscription_xml(ByRef xeEntry As XmlElement, ByRef sSubscriberID As String, ByRef sPublished As String, ByRef sUpdated As String, _
                                         ByRef sTitle As String)
        'Checks to see what subscription components are present and get each present one
        For Each xn As XmlNode In xeEntry
            Select Case xn.Name.ToLower
                Case "yt:username"
                    sSubscriberID = xn.InnerText
                Case "published"
                    sPublished = xn.InnerText
                Case "updated"
                    sUpdated = xn.InnerText
                Case "title"
                    sTitle = xn.InnerText
                    If sTitle.IndexOf(vbTab) >= 0 Then sTitle = sTitle.Replace(vbTab, "     ")
                    If sTitle.IndexOf(vbLf) >= 0 Then sTitle = sTitle.Replace(vbLf, "")
                    If sTitle.IndexOf(vbCr) >= 0 Then sTitle = sTitle.Replace(vbCr, "<br>")
            End Select
        Next
    End Sub

    ''' <summary>
    ''' Copies the user name, dates and status from a contact entry; fields the entry lacks keep the
    ''' slot's earlier values.
    ''' </summary>
    Private Sub ExtractElementsOfFriend_xml(ByRef xeEntry As XmlElement, ByRef sFriendID As String, ByRef sPublished As String, ByRef sUpdated As String, _
                                         ByRef sStatus As String)
        'Checks to see what contact components are present and get each present one
        For Each xn As XmlNode In xeEntry
            Select Case xn.Name.ToLower
                Case "yt:username"
                    sFriendID = xn.InnerText
                Case "published"
                    sPublished = xn.InnerText
                Case "updated"
                    sUpdated = xn.InnerText
                Case "yt:status"
                    sStatus = xn.InnerText
            End Select
        Next
    End Sub

    ''' <summary>
    ''' For each non-empty line, the first tab-separated field is the user name; that user's
    ''' subscriptions are fetched and one row is written per subscription, preceded by one header
    ''' row for the whole file.
    ''' </summary>
    Public Sub GetSubscriptionsForYouTubeUsers(ByRef sUserIDList As String, ByRef sSubscriptionList As String, ByRef frmSearchClass As Search, ByVal iPause As Integer)
        'Gets the subscriptions of each user in the first column of sUserIDList and saves them to sSubscriptionList
        Dim sSubcriptionListRowParams() As String
        ' Bound 2001 fixes the subscription limit checked in
        ' ExtractSubscriptionsFromYouTubeXML_xml; the arrays are reused for every user.
        Dim sSubscribers(2001) As String
        Dim sPublished(2001) As String
        Dim sUpdated(2001) As String
        Dim sTitle(2001) As String
        Dim sUser As String
        Dim iSubscriberCount, iLoop As Integer
        Dim srUserList As StreamReader
        Dim swSubscriptionList As StreamWriter

        Try
            srUserList = New StreamReader(sUserIDList)
            swSubscriptionList = New StreamWriter(sSubscriptionList)
        Catch ex As Exception
            MsgBox("Can't open file!" & vbCrLf & ex.Message, MsgBoxStyle.Exclamation)
            Exit Sub
        End Try
        swSubscriptionList.WriteLine("UserID" & vbTab & "SubscriberID" & vbTab & "Published" & vbTab & "Updated" & vbTab & "Title")
        sUser = srUserList.ReadLine
        While sUser IsNot Nothing
            If sUser <> "" Then
                sSubcriptionListRowParams = sUser.Split(vbTab)
                sUser = sSubcriptionListRowParams(0)
                Call GetSubscriptionsForYouTubeUser(sUser, sSubscribers, sPublished, sUpdated, sTitle, iSubscriberCount, frmSearchClass, iPause)
                For iLoop = 1 To iSubscriberCount
                    swSubscriptionList.WriteLine(sUser & vbTab & sSubscribers(iLoop) & vbTab & sPublished(iLoop) & vbTab & sUpdated(iLoop) & vbTab & sTitle(iLoop))
                Next iLoop
            End If
            sUser = srUserList.ReadLine
        End While
        srUserList.Close()
        swSubscriptionList.Close()
    End Sub

    ''' <summary>
    ''' Same per-user loop as GetSubscriptionsForYouTubeUsers, over contacts; here the parser grows
    ''' the arrays as needed.
    ''' </summary>
    Public Sub GetFriendsForYouTubeUsers_cancelled(ByRef sUserIDList As String, ByRef sFriendList As String, ByRef frmSearchClass As Search, ByVal iPause As Integer)
        'Gets the contacts of each user in the first column of sUserIDList and saves them to sFriendList
        Dim sFriendListRowParams() As String
        Dim sFriends(2001) As String
        Dim sPublished(2001) As String
        Dim sUpdated(2001) As String
        Dim sStatus(2001) As String
        Dim sUser As String
        Dim iFriendCount, iLoop As Integer
        Dim srUserList As StreamReader
        Dim swFriendList As StreamWriter

        Try
            srUserList = New StreamReader(sUserIDList)
            swFriendList = New StreamWriter(sFriendList)
        Catch ex As Exception
            MsgBox("Can't open file!" & vbCrLf & ex.Message, MsgBoxStyle.Exclamation)
            Exit Sub
        End Try
        swFriendList.WriteLine("UserID" & vbTab & "sFriendID" & vbTab & "Published" & vbTab & "Updated" & vbTab & "Status")
        sUser = srUserList.ReadLine
        While sUser IsNot Nothing
            If sUser <> "" Then
                sFriendListRowParams = sUser.Split(vbTab)
                sUser = sFriendListRowParams(0)
                Call GetFriendsForYouTubeUser_cancelled(sUser, sFriends, sPublished, sUpdated, sStatus, iFriendCount, frmSearchClass, iPause)
                For iLoop = 1 To iFriendCount
                    swFriendList.WriteLine(sUser & vbTab & sFriends(iLoop) & vbTab & sPublished(iLoop) & vbTab & sUpdated(iLoop) & vbTab & sStatus(iLoop))
                Next iLoop
            End If
            sUser = srUserList.ReadLine
        End While
        srUserList.Close()
        swFriendList.Close()
    End Sub

    ''' <summary>
    ''' Has an empty body; calling it does nothing.
    ''' </summary>
    Public Sub GetPlaylistsForYouTubeUsers_notuseful(ByRef sUserIdList As String, ByRef sPlaylistList As String, ByRef frmSearchClass As Search, ByVal iPause As Integer)
        'Cancelled because the data returned does not get to the playlist members - just the names of the playlists in the user's account
    End Sub

    ''' <summary>
    ''' Has an empty body; calling it does nothing.
    ''' </summary>
    Public Sub GetSubscribersForYouTubeUsers_NotPossible(ByRef sUserIdList As String, ByRef sSubscriberList As String)
        'No there is no way to get subscriber ID data!
    End Sub

    ''' <summary>
    ''' Works on a comments file whose rows are grouped by VideoID, since a video is recognised as a
    ''' run of consecutive rows with the same column 0. Pass 1 keys commenters by column 7, writes
    ''' only each commenter's first row per video to sCommenterByVideo, keeps each commenter's first
    ''' row overall, and counts the videos per commenter. The iCommenterNetworkSize commenters with
    ''' the most videos are then chosen. Pass 2 re-reads the per-video file to count, for every pair
    ''' of them, the videos both commented on, and the matrix is saved as a Pajek network.
    ''' </summary>
    Public Sub ListCommenterInfo(ByVal sCommentsFile As String, ByVal iCommenterNetworkSize As Integer, ByVal sCommenterByVideo As String, ByVal sCommentersAll As String, ByRef sNetworkFile As String)
        'Lists each commenter with the number of videos commented on, and saves the comments file with one comment per commenter per video
        'Then makes a network of the iCommenterNetworkSize commenters who commented on the most videos,
        'counting for each pair the number of videos that both commented on
        Dim iUserListSize As Integer = 10000
        Dim sCommenter(iUserListSize), sComment(iUserListSize) As String
        Dim iCommenterLessPtr(iUserListSize), iCommenterMorePtr(iUserListSize) As Integer
        Dim iCommenterCount As Integer
        Dim iPreviousCommenterCount As Integer
        Dim sLine, sSplitLine(), sCurrentVideoID As String
        Dim srCommentsFile As New StreamReader(sCommentsFile)
        Dim swCommenterByVideo As New StreamWriter(sCommenterByVideo)
        Dim swCommentersAll As New StreamWriter(sCommentersAll)
        Dim bNewCommenterCount(iUserListSize) As Boolean
        Dim iCommenter, iCommenterCountFrom As Integer
        Dim iCommenterNumFromToNum(iUserListSize) As Integer
        Dim i As Integer
        Dim iOrderedCommenters() As Integer
        Dim bTop() As Boolean
        Dim sColinks() As String
        Dim iColinksID() As Integer
        Dim iColinksCommentCount() As Integer
        Dim iColinks(,) As Integer
        Dim iColinksCount As Integer

        sLine = srCommentsFile.ReadLine
        ' The header is copied to the per-video file, and prefixed with a count column for the
        ' all-commenters file.
        swCommenterByVideo.WriteLine(sLine)
        swCommentersAll.WriteLine("Videos commmented on" & vbTab & sLine)
        'Each comment line has fields separated by tabs:
        'VideoID, CommentID, Published, Updated, Title, Content, AuthorName, AuthorURI, CommenterInfo...
        sLine = srCommentsFile.ReadLine
        While sLine IsNot Nothing
            If sLine <> "" Then
                sSplitLine = sLine.Split(vbTab)
                If UBound(sSplitLine) >= 7 Then
                    ' On a change of video, every commenter flagged for the previous video gets
                    ' one more video counted and the flag is cleared.
                    If sSplitLine(0) <> sCurrentVideoID Then
                        If sCurrentVideoID <> "" Then 'Not the first video
                            'Count the commenters of the previous video
                            For i = 1 To iCommenterCount
                                If bNewCommenterCount(i) Then
                                    iCommenterNumFromToNum(i) += 1
                                    bNewCommenterCount(i) = False
                                End If
                            Next
                        End If
                        sCurrentVideoID = sSplitLine(0)
                    End If
                    If iCommenterCount = iUserListSize Then
                        iUserListSize *= 2
                        ReDim Preserve sCommenter(iUserListSize), iCommenterLessPtr(iUserListSize), iCommenterMorePtr(iUserListSize), bNewCommenterCount(iUserListSize), iCommenterNumFromToNum(iUserListSize), sComment(iUserListSize)
                    End If
                    iPreviousCommenterCount = iCommenterCount
                    i = i_GetTriePositionForString(sSplitLine(7), sCommenter, iCommenterLessPtr, iCommenterMorePtr, iCommenterCount, False)
                    If iPreviousCommenterCount <> iCommenterCount Then
                        'New commenter
                        sComment(i) = sLine
                    End If
                    ' True for a new commenter or one not yet seen in this video, so one row per
                    ' commenter per video is kept. Example: three comments by one person on one
                    ' video write only the first.
                    If iPreviousCommenterCount <> iCommenterCount OrElse Not bNewCommenterCount(i) Then
                        bNewCommenterCount(i) = True
                        swCommenterByVideo.WriteLine(sLine)
                    End If
                End If
            End If
            sLine = srCommentsFile.ReadLine
        End While
        ' The last video's flags are flushed here, because no further change of VideoID triggers
        ' it.
        For i = 1 To iCommenterCount
            If bNewCommenterCount(i) Then
                iCommenterNumFromToNum(i) += 1
            End If
        Next
        srCommentsFile.Close()
        swCommenterByVideo.Close()
        For i = 1 To iCommenterCount
            swCommentersAll.WriteLine(CStr(iCommenterNumFromToNum(i)) & vbTab & sComment(i))
        Next
        swCommentersAll.Close()

        'Create an ordered pointer to the commenters
        ReDim iOrderedCommenters(iCommenterCount), bTop(iCommenterCount)
        For iCommenter = 1 To iCommenterCount
            iOrderedCommenters(iCommenter) = iCommenter
        Next
        ' The top commenters are taken from the end of iOrderedCommenters, which relies on this
        ' sort placing the largest video counts last.
        Call QuickSortNumbersViaIndex(iCommenterNumFromToNum, iOrderedCommenters, 1, iCommenterCount)

        'Get the top n commenters and flag the ones that are to be in the network
        If iCommenterNetworkSize > iCommenterCount Then iCommenterNetworkSize = iCommenterCount
        For iCommenter = iCommenterCount - iCommenterNetworkSize + 1 To iCommenterCount
            bTop(iOrderedCommenters(iCommenter)) = True
        Next
        ReDim iColinksID(iCommenterNetworkSize), iColinksCommentCount(iCommenterNetworkSize), sColinks(iCommenterNetworkSize)
        iColinksCount = 0
        ' Network members are listed in commenter index order, not rank, and iColinksID maps each
        ' network position back to its commenter index.
        For iCommenter = 1 To iCommenterCount
            If bTop(iCommenter) Then
                iColinksCount += 1
                iColinksID(iColinksCount) = iCommenter
                sColinks(iColinksCount) = sCommenter(iCommenter)
                iColinksCommentCount(iColinksCount) = iCommenterNumFromToNum(iCommenter)
            End If
        Next

        'Check the comments per video for commenters in the network, counting each video once
        For i = 1 To iCommenterCount
            bNewCommenterCount(i) = False
        Next
        ReDim iColinks(iCommenterNetworkSize, iCommenterNetworkSize)
        srCommentsFile = New StreamReader(sCommenterByVideo)
        'Skip the header line
        sLine = srCommentsFile.ReadLine
        sLine = srCommentsFile.ReadLine
        sCurrentVideoID = ""
        While sLine IsNot Nothing
            If sLine <> "" Then
                sSplitLine = sLine.Split(vbTab)
                If UBound(sSplitLine) >= 7 Then
                    If sSplitLine(0) <> sCurrentVideoID Then
                        If sCurrentVideoID <> "" Then 'Not the first video
                            'Add links between the network commenters of the previous video
                            For iCommenter = 1 To iCommenterNetworkSize
                                ' Every ordered pair of members present on the video gets 1,
                                ' including a member with itself, so the diagonal is that member's
                                ' video count. Example: A and B on V1, A alone on V2 gives (A,B) =
                                ' (B,A) = 1, (A,A) = 2, (B,B) = 1.
                                If bNewCommenterCount(iColinksID(iCommenter)) Then
                                    For iCommenterCountFrom = 1 To iCommenterNetworkSize
                                        If bNewCommenterCount(iColinksID(iCommenterCountFrom)) Then
                                            iColinks(iCommenter, iCommenterCountFrom) += 1
                                        End If
                                    Next
                                End If
                            Next

                            For i = 1 To iCommenterCount
                                bNewCommenterCount(i) = False
                            Next
                        End If
                        sCurrentVideoID = sSplitLine(0)
                    End If
                    ' All names were stored in pass 1, so this call only finds the existing index.
                    i = i_GetTriePositionForString(sSplitLine(7), sCommenter, iCommenterLessPtr, iCommenterMorePtr, iCommenterCount, False)
                    'Save this commenter as a potential link to other commenters
                    bNewCommenterCount(i) = True
                End If
            End If
            sLine = srCommentsFile.ReadLine
        End While
        srCommentsFile.Close()
        'Add the links for the last video
        For iCommenter = 1 To iCommenterNetworkSize
            If bNewCommenterCount(iColinksID(iCommenter)) Then
                For iCommenterCountFrom = 1 To iCommenterNetworkSize
                    If bNewCommenterCount(iColinksID(iCommenterCountFrom)) Then
                        iColinks(iCommenter, iCommenterCountFrom) += 1
                    End If
                Next
            End If
        Next
        Call SaveMatrixToPajekFile2("colinks", sColinks, iColinksCommentCount, iColinks, iCommenterNetworkSize, sNetworkFile, False, False, False, False, True)
    End Sub

    ''' <summary>
    ''' Links videos by shared commenters in three passes over a comments file grouped by VideoID,
    ''' with commenters keyed by column 7. Pass 1 counts the videos each commenter appears on, and
    ''' commenters on more than one video get compact numbers. Pass 2 counts each such commenter's
    ''' comments per video and lists each commenter-video pair once. Pass 3 adds 1 to a pair of
    ''' videos for every multi-video commenter on both, and the matrix is saved as a Pajek network
    ''' weighted by comments per video.
    ''' </summary>
    Public Sub MakeVideoNetworkFromComments(ByVal sCommentsFile As String, ByVal sCommentersPerVideoFile As String, ByRef sNetworkFile As String)
        'Makes a network of videos from a comments file, linking videos by the number of commenters that they share
        'Only commenters who commented on more than one video are used, and each commenter counts once per video
        'Also saves a list of these commenters with the videos that they commented on
        Dim iUserListMaxSize As Integer = 100000
        Dim sUser(iUserListMaxSize) As String
        Dim iUserLessPtr(iUserListMaxSize), iUserMorePtr(iUserListMaxSize) As Integer
        Dim iUserCount As Integer
        Dim bNewUserCount(iUserListMaxSize) As Boolean
        Dim iUserVideoCount(iUserListMaxSize) As Integer
        Dim sCurrentLine, sSplitLine(), sCurrentVideoID As String
        Dim iVideoCount, iPreviousUserCount As Integer
        Dim i, i1, i2 As Integer
        Dim iMoreThanOneCommenterCount As Integer
        Dim iMultiVideoUser() As Integer
        Dim iVideoCountOnCommenterInCommenterVideo(,) As Integer
        Dim sCommenterNetFileBitVideoIDs() As String
        Dim iVideoCommentCount() As Integer
        Dim swCommentersPerVideoFile As StreamWriter
        Dim iVideoLinks(,) As Integer
        Dim srCommentsFile As New StreamReader(sCommentsFile)

        'Count the number of videos that each commenter commented on
        sCurrentLine = srCommentsFile.ReadLine
        sCurrentLine = srCommentsFile.ReadLine
        While sCurrentLine IsNot Nothing
            If sCurrentLine <> "" Then
                sSplitLine = sCurrentLine.Split(vbTab)
                If UBound(sSplitLine) >= 7 Then
                    If sSplitLine(0) <> sCurrentVideoID Then
                        If sCurrentVideoID <> "" Then 'Not the first video
                            iVideoCount += 1
                            For i = 1 To iUserCount
                                If bNewUserCount(i) Then
                                    iUserVideoCount(i) += 1
                                    bNewUserCount(i) = False
                                End If
                            Next
                        End If
                        sCurrentVideoID = sSplitLine(0)
                    End If
                    If iUserCount = iUserListMaxSize Then
                        iUserListMaxSize *= 2
                        ReDim Preserve sUser(iUserListMaxSize), iUserLessPtr(iUserListMaxSize), iUserMorePtr(iUserListMaxSize), bNewUserCount(iUserListMaxSize), iUserVideoCount(iUserListMaxSize)
                    End If
                    iPreviousUserCount = iUserCount
                    i = i_GetTriePositionForString(sSplitLine(7), sUser, iUserLessPtr, iUserMorePtr, iUserCount, False)
                    ' The flag marks the commenter as present on the current video; it is turned
                    ' into a video count when the video changes.
                    If iPreviousUserCount <> iUserCount OrElse Not bNewUserCount(i) Then
                        bNewUserCount(i) = True
                    End If
                End If
            End If
            sCurrentLine = srCommentsFile.ReadLine
        End While
        ' The final run of rows is counted as a video, and its commenters' flags are flushed here.
        iVideoCount += 1
        For i = 1 To iUserCount
            If bNewUserCount(i) Then
                iUserVideoCount(i) += 1
            End If
        Next
        srCommentsFile.Close()

        'Index the commenters who commented on more than one video
        ReDim iMultiVideoUser(iUserCount)
        For i = 1 To iUserCount
            If iUserVideoCount(i) > 1 Then
                iMoreThanOneCommenterCount += 1
                ' Compact numbering keeps the commenter-by-video matrix to multi-video commenters
                ' only.
                iMultiVideoUser(i) = iMoreThanOneCommenterCount
            End If
        Next

        ReDim iVideoCountOnCommenterInCommenterVideo(iMoreThanOneCommenterCount, iVideoCount), sCommenterNetFileBitVideoIDs(iVideoCount), iVideoCommentCount(iVideoCount)
        swCommentersPerVideoFile = New StreamWriter(sCommentersPerVideoFile)
        swCommentersPerVideoFile.WriteLine("CommenterID" & vbTab & "VideoID")
        iVideoCount = 0
        'Count the comments of each multi-video commenter per video
        sCurrentVideoID = ""
        srCommentsFile = New StreamReader(sCommentsFile)
        sCurrentLine = srCommentsFile.ReadLine
        sCurrentLine = srCommentsFile.ReadLine
        While sCurrentLine IsNot Nothing
            If sCurrentLine <> "" Then
                sSplitLine = sCurrentLine.Split(vbTab)
                If UBound(sSplitLine) >= 7 Then
                    If sSplitLine(0) <> sCurrentVideoID Then
                        iVideoCount += 1
                        sCurrentVideoID = sSplitLine(0)
                        sCommenterNetFileBitVideoIDs(iVideoCount) = sSplitLine(0)
                    End If
                    ' Comments per video, including those by single-video commenters, become the
                    ' node values in the saved network.
                    iVideoCommentCount(iVideoCount) += 1
                    i = i_GetTriePositionForString(sSplitLine(7), sUser, iUserLessPtr, iUserMorePtr, iUserCount, False)
                    If iMultiVideoUser(i) > 0 Then
                        iVideoCountOnCommenterInCommenterVideo(iMultiVideoUser(i), iVideoCount) += 1
                        'Print a list of commenters by video
                        If iVideoCountOnCommenterInCommenterVideo(iMultiVideoUser(i), iVideoCount) = 1 Then
                            swCommentersPerVideoFile.WriteLine(sSplitLine(7) & vbTab & sCommenterNetFileBitVideoIDs(iVideoCount))
                        End If
                    End If
                End If
            End If
            sCurrentLine = srCommentsFile.ReadLine()
        End While
        srCommentsFile.Close()
        swCommentersPerVideoFile.Close()

        'Link each pair of videos once for each commenter who commented on both
        ReDim iVideoLinks(iVideoCount, iVideoCount)
        ' Symmetric update over i1 < i2: a commenter on videos 1, 3 and 4 adds 1 to links (1,3),
        ' (1,4) and (3,4) and their mirrors.
        For i = 1 To iMoreThanOneCommenterCount
            For i1 = 1 To iVideoCount
                If iVideoCountOnCommenterInCommenterVideo(i, i1) > 0 Then
                    For i2 = i1 + 1 To iVideoCount
                        If iVideoCountOnCommenterInCommenterVideo(i, i2) > 0 Then
                            iVideoLinks(i1, i2) += 1
                            iVideoLinks(i2, i1) += 1
                        End If
                    Next
                End If
            Next
        Next
        Call SaveMatrixToPajekFile2("colinks", sCommenterNetFileBitVideoIDs, iVideoCommentCount, iVideoLinks, iVideoCount, sNetworkFile, False, False, False, False, True)
    End Sub

    ''' <summary>
    ''' Reads the rows written by GetRandomCommentPerQuery: 0 search, 1 videos, 2 matches, 5
    ''' comments got, 6 all comments, 7 replies, 8 matching replies, 9 comment text, 10 to 21 the
    ''' commenter's user info. The first line is skipped as a header.
    ''' </summary>
    Public Sub GetRandomCommentPerQuerySummarise(ByVal sInputFileName As String, ByVal sDiscussionSummaryFile As String, ByVal sCommenterSummaryFile As String)
        'Gives descriptive stats of the discussions and of the commenters
        'Processes the file from GetRandomCommentPerQuery()
        Dim srInputFile As New StreamReader(sInputFileName)
        Dim swDiscussionFile As New StreamWriter(sDiscussionSummaryFile)
        Dim swCommenterFile As New StreamWriter(sCommenterSummaryFile)
        Dim sLine() As String
        Dim sRow As String

        ' The discussion file adds a density column; the commenter file adds text length, age,
        ' gender, view count and subscriber count.
        swDiscussionFile.WriteLine("Search" & vbTab & "VideosReturned" & vbTab & "TotalMatches" & vbTab & "CommentsGot" & vbTab & "AllComments" & vbTab & "Replies" & vbTab & "MatchingReplies" & vbTab & "Density")
        swCommenterFile.Write("Search" & vbTab & "VideosReturned" & vbTab & "TotalMatches" & vbTab & "CommentsGot" & vbTab & "AllComments" & vbTab & "Replies" & vbTab & "MatchingReplies" & vbTab)
        swCommenterFile.WriteLine("Chars" & vbTab & "Age" & vbTab & "Gender" & vbTab & "StatisticsViewCount" & vbTab & "StatisticsSubscriberCount")

        sRow = srInputFile.ReadLine
        'Skip the header row
        If sRow IsNot Nothing Then sRow = srInputFile.ReadLine
        While sRow IsNot Nothing
            If sRow <> "" Then
                sLine = sRow.Split(vbTab)
                'GET THE DISCUSSION INFO
                If UBound(sLine) >= 8 Then
                    swDiscussionFile.Write(sLine(0) & vbTab & sLine(1) & vbTab & sLine(2) & vbTab & sLine(5) & vbTab & sLine(6) & vbTab & sLine(7) & vbTab & sLine(8) & vbTab)
                    If Val(sLine(5)) > 0 Then
                        swDiscussionFile.WriteLine(Format(Val(sLine(8)) / Val(sLine(5)), "0.0000"))
                    Else
                        swDiscussionFile.WriteLine(-1)
                    End If
                End If
                'GET THE COMMENTER INFO
                If UBound(sLine) >= 21 Then
                    ' Requires all 22 columns so that the user-info fields exist; Chars is the
                    ' length of the comment text in column 9.
                    swCommenterFile.Write(sLine(0) & vbTab & sLine(1) & vbTab & sLine(2) & vbTab & sLine(5) & vbTab & sLine(6) & vbTab & sLine(7) & vbTab & sLine(8) & vbTab)
                    ' The twelve user info columns (10 to 21) hold no age or gender, so both are
                    ' written as -1 (unknown). The view count is column 17 and subscribers 19.
                    swCommenterFile.WriteLine(sLine(9).Length & vbTab & "-1" & vbTab & "-1" & vbTab & sLine(17) & vbTab & sLine(19))
                End If
            End If
            sRow = srInputFile.ReadLine
        End While
        srInputFile.Close()
        swDiscussionFile.Close()
        swCommenterFile.Close()
    End Sub

    ''' <summary>
    ''' For each non-empty line, a video ID or watch URL, fetches that video's entry and appends one
    ''' row of counts and text fields to the output file. The header row is written on every run, so
    ''' appending to an existing file adds another header.
    ''' </summary>
    Public Sub GetYouTubeVideoInfoForAllIDsInFile(ByVal sInputYouTubeVideoIDFile As String, _
                                               ByVal bSaveXML As Boolean, _
                                               ByVal iPause As Integer, ByRef sOutputYouTubeVideoIDandInfoFile As String, ByRef frmSearchClass As Search)
        'For each video ID in the input file, gets the information for the video and appends it to the output file
        Dim swOutputYouTubeVideoIDandInfoFile, swLogOutput As StreamWriter
        Dim iAllFilesLength As Integer = i_CountLinesInFile(sInputYouTubeVideoIDFile, False)
        Dim iLineCount As Integer
        Dim bAlreadyExists As Boolean
        Dim strInput As StreamReader
        Dim sLineIn As String

        Try
            strInput = New StreamReader(sInputYouTubeVideoIDFile)
        Catch ex As Exception
            MsgBox("Error, can't open file " & sInputYouTubeVideoIDFile & vbCrLf & ex.Message)
            Exit Sub
        End Try
        bAlreadyExists = File.Exists(sOutputYouTubeVideoIDandInfoFile)
        Try
            swOutputYouTubeVideoIDandInfoFile = New StreamWriter(sOutputYouTubeVideoIDandInfoFile, True)
            swOutputYouTubeVideoIDandInfoFile.WriteLine("VideoID" & vbTab & "ViewCount" & vbTab & "CommentHint" & vbTab & "CommentAllowed" & vbTab & "TitleWords" & vbTab & "DescriptionWords" & vbTab & "TitleWords + DescriptionWord" & vbTab & _
                                                        "Title" & vbTab & "Description" & vbTab & "Category" & vbTab & "Author" & vbTab & "Likes" & vbTab & "Dislikes" & vbTab & "Favourites" & vbTab & "Uploaded" & vbTab & "Duration (secs)")
            If bSaveXML Then swLogOutput = New StreamWriter(s_ChopFileNameExtension(sOutputYouTubeVideoIDandInfoFile) & "_allXML.txt", True) 'APPENDS ALL YOUTUBE FILES TOGETHER FOR INSPECTION
        Catch ex As Exception
            MsgBox("Can't open results files!", vbOKOnly, ex.Message)
            Exit Sub
        End Try
        sLineIn = strInput.ReadLine
        While sLineIn IsNot Nothing
            If sLineIn <> "" Then
                iLineCount += 1
                ' Progress counts only non-empty lines; 3 of 40 shows "7.500%".
                frmSearchClass.Text = iLineCount & "/" & iAllFilesLength & " " & Format(iLineCount / iAllFilesLength, "0.000%") & " " & sLineIn
                Application.DoEvents()
                Call GetYouTubeVideoViewersForOneVideo(s_YouTubeVideoID(sLineIn), bSaveXML, swOutputYouTubeVideoIDandInfoFile, swLogOutput, iPause, frmSearchClass)
            End If
            sLineIn = strInput.ReadLine()
        End While
        strInput.Close()
        swOutputYouTubeVideoIDandInfoFile.Close()
        If bSaveXML Then swLogOutput.Close()
    End Sub

    ''' <summary>
    ''' Fetches one video entry and pulls fields out by plain string search for fixed attribute or
    ''' tag text, so it relies on the feed writing attributes with single quotes in that form.
    ''' Numeric values are -1 when their marker is missing; title and description word counts are
    ''' set to 0 instead. Comment permission becomes "1" only for the exact word "allowed", else
    ''' "0".
    ''' </summary>
    Private Sub GetYouTubeVideoViewersForOneVideo(ByVal sYouTubeID As String, ByVal bSaveXML As Boolean, ByRef swVideoInfo As StreamWriter, ByRef swLog As StreamWriter, ByVal iPause As Integer, ByRef frmSearchClass As Search)
        'Looks up the info for one video and saves it as one row of swVideoInfo
        Dim sVideoInfo As String
        Dim sVideoURL, sHead, sTail As String
        Dim sValue As String
        Dim sTitle, sDescription, sCategory, sAuthor, sCommentAllowed, sUploaded As String
        Dim iViewCount, iCommentHintCount, iTitleWordCount, iDescriptionWordCount, iTitleDescriptionCount, iLikes, iDislikes, iFavourites, iVideoDuration As Integer

        sTitle = ""
        sDescription = ""
        sCategory = ""
        sUploaded = ""
        sHead = "http://gdata.youtube.com/feeds/api/videos/"
        sTail = "?v=2"
        sVideoURL = sHead & sYouTubeID & sTail
        sVideoInfo = JSON.s_GetPageWaitAndTryAgainIfCantGetSimple(sVideoURL, frmSearchClass.Text)
        System.Threading.Thread.Sleep(iPause)
        If bSaveXML Then swLog.WriteLine(sVideoInfo)
        ' Category text is the first category term with that scheme; the word count argument here
        ' is overwritten by the next call.
        Call ExtractTextAndCountWords(sVideoInfo, "<category scheme='http://gdata.youtube.com/schemas/2007/categories.cat' term='", "' ", sCategory, iTitleDescriptionCount)
        Call ExtractTextAndCountWords(sVideoInfo, "<yt:accessControl action='comment' permission='", "'/>", sCommentAllowed, iTitleDescriptionCount)
        If sCommentAllowed = "allowed" Then
            sCommentAllowed = "1"
        Else
            sCommentAllowed = "0"
        End If
        ' sValue is scratch text reused by each call; only the integer outputs are written to the
        ' row.
        Call ExtractTextAndValue(sVideoInfo, " viewCount='", "'", sValue, iViewCount)
        Call ExtractTextAndValue(sVideoInfo, " countHint='", "'", sValue, iCommentHintCount)
        Call ExtractTextAndValue(sVideoInfo, " numLikes='", "'", sValue, iLikes)
        Call ExtractTextAndValue(sVideoInfo, " numDislikes='", "'", sValue, iDislikes)
        Call ExtractTextAndValue(sVideoInfo, " favoriteCount='", "'", sValue, iFavourites)
        Call ExtractTextAndValue(sVideoInfo, "yt:duration seconds='", "'", sValue, iVideoDuration)
        ' Author is the first name element anywhere in the page, then cleaned of line breaks and
        ' tabs.
        Call ExtractText(sVideoInfo, "<name>", "</name>", sAuthor)
        Call CleanAndStandardiseWhitespace(sAuthor)
        Call ExtractText(sVideoInfo, "<yt:uploaded>", "</yt:uploaded>", sUploaded)
        Call CleanAndStandardiseWhitespace(sUploaded)
        Call ExtractTextAndCountWords(sVideoInfo, "<media:description type='plain'>", "</media:description>", sDescription, iDescriptionWordCount)
        Call CleanAndStandardiseWhitespace(sDescription)
        If iDescriptionWordCount = -1 Then iDescriptionWordCount = 0
        Call ExtractTextAndCountWords(sVideoInfo, "<media:title type='plain'>", "</media:title>", sTitle, iTitleWordCount)
        If iTitleWordCount = -1 Then iTitleWordCount = 0
        If sTitle.IndexOf(vbTab) >= 0 Then sTitle = sTitle.Replace(vbTab, "     ")
        If sTitle.IndexOf(vbLf) >= 0 Then sTitle = sTitle.Replace(vbLf, "")
        If sTitle.IndexOf(vbCr) >= 0 Then sTitle = sTitle.Replace(vbCr, "<br>")
        ' Sixteen fields in the same order as the header written by
        ' GetYouTubeVideoInfoForAllIDsInFile.
        swVideoInfo.WriteLine(sYouTubeID _
                            & vbTab & iViewCount _
                            & vbTab & iCommentHintCount _
                            & vbTab & sCommentAllowed _
                            & vbTab & iTitleWordCount _
                            & vbTab & iDescriptionWordCount _
                            & vbTab & (iTitleWordCount + iDescriptionWordCount) _
                            & vbTab & sTitle _
                            & vbTab & sDescription _
                            & vbTab & sCategory _
                            & vbTab & sAuthor _
                            & vbTab & iLikes _
                            & vbTab & iDislikes _
                            & vbTab & iFavourites _
                            & vbTab & sUploaded _
                            & vbTab & iVideoDuration)
    End Sub

    ''' <summary>
    ''' Nothing becomes "". Tabs become spaces, line feeds are removed and carriage returns become
    ''' ". ", so "a" CR LF "b" gives "a. b".
    ''' </summary>
    Public Sub CleanAndStandardiseWhitespace(ByRef sText As String)
        'Useful for eliminating any formatting whitespace from text extracted from XML and standardising other whitespace
        If sText Is Nothing Then
            sText = ""
        Else
            If sText.IndexOf(vbTab) >= 0 Then sText = sText.Replace(vbTab, " ")
            If sText.IndexOf(vbLf) >= 0 Then sText = sText.Replace(vbLf, "")
            If sText.IndexOf(vbCr) >= 0 Then sText = sText.Replace(vbCr, ". ")
        End If
    End Sub

    ''' <summary>
    ''' Same as CleanAndStandardiseWhitespace, then any run of two or more spaces is shortened by
    ''' s_RemoveDuplicateWhitespace.
    ''' </summary>
    Public Sub CleanAndStandardiseWhitespaceEnhanced(ByRef sText As String)
        'Useful for eliminating any formatting whitespace from text extracted from XML and standardising other whitespace
        'Extended to reduce multiple spaces
        If sText Is Nothing Then
            sText = ""
        Else
            If sText.IndexOf(vbTab) >= 0 Then sText = sText.Replace(vbTab, " ")
            If sText.IndexOf(vbLf) >= 0 Then sText = sText.Replace(vbLf, "")
            If sText.IndexOf(vbCr) >= 0 Then sText = sText.Replace(vbCr, ". ")
            If sText.IndexOf("  ") >= 0 Then sText = s_RemoveDuplicateWhitespace(sText)
        End If
    End Sub

    ''' <summary>
    ''' Replaces runs of 12, 8, 4, 3 and then 2 spaces with one space, left to right and without
    ''' overlap. Example: 7 spaces become 4 after the 4-space step, 2 after the 3-space step, and 1
    ''' after the 2-space step.
    ''' </summary>
    Public Function s_RemoveDuplicateWhitespace(ByRef sText As String) As String
        Dim sProcessText As String

        sProcessText = sText
        If sProcessText.IndexOf("            ") >= 0 Then sProcessText = sProcessText.Replace("            ", " ")
        If sProcessText.IndexOf("        ") >= 0 Then sProcessText = sProcessText.Replace("        ", " ")
        If sProcessText.IndexOf("    ") >= 0 Then sProcessText = sProcessText.Replace("    ", " ")
        If sProcessText.IndexOf("   ") >= 0 Then sProcessText = sProcessText.Replace("   ", " ")
        If sProcessText.IndexOf("  ") >= 0 Then sProcessText = sProcessText.Replace("  ", " ")
        If sProcessText.IndexOf("  ") >= 0 Then sProcessText = sProcessText.Replace("  ", " ")
        Return sProcessText
    End Function

    ''' <summary>
    ''' Finds the first start marker at a position above 0, then the first end marker from one
    ''' character past the value's start, and returns the text between them with its Val as an
    ''' integer. Example: " viewCount='830'" gives "830" and 830. If the marker is not found, the
    ''' value stays -1, sExtractedText is unchanged, and exceptions are swallowed.
    ''' </summary>
    Public Sub ExtractTextAndValue(ByRef sInput As String, ByRef sStartText As String, ByRef sEndText As String, ByRef sExtractedText As String, ByRef iExtractedTextValue As Integer)
        Dim iEndPos, iLength, iStartPos As Integer

        iExtractedTextValue = -1
        Try
            iStartPos = sInput.IndexOf(sStartText)
            If iStartPos > 0 Then
                iStartPos += sStartText.Length
                iEndPos = sInput.IndexOf(sEndText, iStartPos + 1)
                If iEndPos > 0 Then
                    iLength = iEndPos - iStartPos
                    sExtractedText = sInput.Substring(iStartPos, iLength)
                    iExtractedTextValue = CInt(Val(sExtractedText))
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Same search as ExtractTextAndValue without the number; when a marker is not found,
    ''' sExtractedText keeps the caller's value, which is why the callers set it to "" first.
    ''' </summary>
    Public Sub ExtractText(ByRef sInput As String, ByRef sStartText As String, ByRef sEndText As String, ByRef sExtractedText As String)
        Dim iEndPos, iLength, iStartPos As Integer

        Try
            iStartPos = sInput.IndexOf(sStartText)
            If iStartPos > 0 Then
                iStartPos += sStartText.Length
                iEndPos = sInput.IndexOf(sEndText, iStartPos + 1)
                If iEndPos > 0 Then
                    iLength = iEndPos - iStartPos
                    sExtractedText = sInput.Substring(iStartPos, iLength)
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Same search, then counts words by splitting on single spaces: "one two" gives 2, and an
    ''' empty value gives 0. A missing marker leaves -1.
    ''' </summary>
    Private Sub ExtractTextAndCountWords(ByRef sInput As String, ByRef sStartText As String, ByRef sEndText As String, ByRef sExtractedText As String, ByRef iExtractedTextWords As Integer)
        Dim iEndPos, iLength, iStartPos As Integer
        Dim sText() As String

        iExtractedTextWords = -1
        Try
            iStartPos = sInput.IndexOf(sStartText)
            If iStartPos > 0 Then
                iStartPos += sStartText.Length
                iEndPos = sInput.IndexOf(sEndText, iStartPos + 1)
                If iEndPos > 0 Then
                    iLength = iEndPos - iStartPos
                    sExtractedText = sInput.Substring(iStartPos, iLength)
                    If sExtractedText = "" Then
                        iExtractedTextWords = 0
                    Else
                        sText = sExtractedText.Split(" ")
                        iExtractedTextWords = UBound(sText) + 1
                    End If
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Collects the tail of every file in the folder (not its subfolders) whose name ends in
    ''' "Comments.txt" into one output file.
    ''' </summary>
    Public Sub ExtractLastNLinesInEachYouTubeCommenterFile(ByRef sFolder As String, ByRef sSaveFile As String)
        'Saves the last lines of each comments file in the folder to one file
        Dim swOut As New StreamWriter(sSaveFile)
        Dim sFiles() As String = Directory.GetFiles(sFolder, "*Comments.txt")
        For Each sFile As String In sFiles
            Call ExtractLastNLinesInYouTubeCommenterFile(sFile, swOut)
        Next
        swOut.Close()
    End Sub

    Public Sub ExtractLastNLinesInYouTubeCommenterFile(ByRef sFile As String, ByRef swOut As StreamWriter)
        'Saves the last 15 lines of the file, each preceded by the file name
        Dim iLoop As Integer
        Dim iLineCount As Integer = i_CountLinesInFile(sFile, False)
        Dim sInLine As String
        Dim sSubfile As String = s_FileNameOfFile(sFile)
        Dim srIn As StreamReader

        sSubfile = s_ChopFileNameExtension(sSubfile)
        srIn = New StreamReader(sFile)
        sInLine = srIn.ReadLine
        While sInLine IsNot Nothing
            iLoop += 1
            If iLineCount - iLoop < 15 Then
                swOut.WriteLine(sSubfile & vbTab & sInLine)
            End If
            sInLine = srIn.ReadLine()
        End While
        srIn.Close()
    End Sub

End Module
