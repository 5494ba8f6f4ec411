Imports System.IO
Imports System.Math

Partial Module YouTubeV3

    ''' <summary>
    ''' Reads the first input line twice: once to choose the two extra header columns, and again as
    ''' the first data line in the loop. A header row is only skipped because its ID column usually
    ''' fails the URL/11-character test. Waits 1000 ms after each processed video, on top of the
    ''' per-page pause used inside the inner routine.
    ''' </summary>
    Public Sub GetCommentThreads(ByRef sInputYouTubeVideoIDFile As String,
                             ByVal iVideoIDCol As Integer,
                             ByVal iMaxCommentsPerVid As Integer,
                             ByVal bSaveJson As Boolean,
                             ByVal iPause As Integer,
                             ByRef sOutputYouTubeCommentsFile As String,
                             ByRef frmSeachClass As Search)
        '
        'This sub takes a list of YouTube Video IDs (or URLs which contain Video IDs) and iMaxCommentsPerVid
        '   it calls sub GetCommentThreadsForYouTubeVideo() for each video and writes the results to the output comments file
        '
        iVideoIDCol = iVideoIDCol - 1                                               'convert from 1 base to 0 base
        '
        'bookkeeping
        Dim saInputLines() As String
        ' Each input line is split on tabs. Column 0 and column 5 become the leading "row start"
        ' columns of every comment row for that video.
        Dim sLine As String
        Dim sRowStart As String = ""
        Dim sVideoID As String
        Dim iLineCount As Integer
        ' Start time for the hours-left estimate on the status bar.
        Dim dStartTime As Date = Now
        Dim iLinesRead As Integer
        '
        'Read input list of YouTube Video IDs
        iLineCount = modBasicFileOperations.i_CountLinesInFile(sInputYouTubeVideoIDFile, False)
        '
        Dim srVideoInfo As StreamReader                                    'do the files need to be opened to count the lines?
        ' If the input cannot be opened, a message box is shown and the sub returns without
        ' creating any output file.
        Try
            srVideoInfo = New StreamReader(sInputYouTubeVideoIDFile)
        Catch er As Exception
            MsgBox("Could not open input file!" & sInputYouTubeVideoIDFile, MsgBoxStyle.Critical, er.Message)
            Exit Sub
        End Try

        ' An empty input file ends the sub here, before the output file is created.
        sLine = srVideoInfo.ReadLine
        If sLine Is Nothing Then
            srVideoInfo.Close()
            Exit Sub
        End If
        '
        'try to open output file - so if output file is open transgressor can be discovered earlier.
        Dim swCommentFile As StreamWriter '
        Dim swLogFile As StreamWriter '
        Try
            swCommentFile = New StreamWriter(sOutputYouTubeCommentsFile)
            saInputLines = sLine.Split(vbTab)
            If Not ((iVideoIDCol >= 0) AndAlso (UBound(saInputLines) >= 5)) Then
                PrintAllCommentsToCommentFileHeader(swCommentFile, "Blank" & vbTab & "Blank")
            Else
                PrintAllCommentsToCommentFileHeader(swCommentFile, saInputLines(0) & vbTab & saInputLines(5))
            End If
            ' The JSON log file sits beside the output as "<output>.log.txt" and is opened only
            ' when raw JSON is saved. The close at the end uses the same flag.
            If bSaveJson Then
                swLogFile = New StreamWriter(sOutputYouTubeCommentsFile & ".log.txt")
            End If
        Catch er As Exception
            MsgBox("Could not open output file!" & sOutputYouTubeCommentsFile, MsgBoxStyle.Critical, er.Message)
            srVideoInfo.Close()
            End         '<---don't want to end program in the middle of a list!
        End Try

        '
        While Not (sLine Is Nothing)                                        'read each line of Video ID list
            'Extract Video ID into "sVideoID".
            iLinesRead = iLinesRead + 1
            ' A column number of 0 or less, which is -1 after the shift above, means the whole
            ' line is the video ID or URL. A line with too few fields gives an empty ID and is
            ' skipped.
            If iVideoIDCol >= 0 Then
                saInputLines = sLine.Split(vbTab)
                If UBound(saInputLines) >= iVideoIDCol Then
                    sVideoID = saInputLines(iVideoIDCol)
                Else
                    sVideoID = ""
                End If
            Else
                sVideoID = sLine
            End If
            ' Only candidates containing "://" after their first character, or exactly 11
            ' characters once trimmed, are passed to s_YouTubeVideoID. Anything else is blanked
            ' and skipped, but still counted in the progress.
            If sVideoID.IndexOf("://") > 0 OrElse sVideoID.Trim.Length = 11 Then
                sVideoID = s_YouTubeVideoID(sVideoID)
            Else
                sVideoID = ""
            End If
            '
            frmSeachClass.Text = iLinesRead.ToString & "/" & iLineCount.ToString & " " & sVideoID
            ' Progress shows lines read out of the pre-counted total. For example, 3 of 200
            ' formats as "1.50%", followed by the estimated hours left.
            frmSeachClass.sbrStatusBar.Text = iLinesRead.ToString & "/" & iLineCount.ToString & " " & Format(iLinesRead / iLineCount, "0.00%") & ": " & Format(modBasicFileOperations.f_HoursLeft(dStartTime, iLinesRead, iLineCount), "0.0") & " hours left"
            ' DoEvents lets the form repaint its caption and status bar during this long,
            ' single-threaded loop.
            System.Windows.Forms.Application.DoEvents()
            '
            If sVideoID <> "" Then
                '
                'Construct row start so each line of comment lists for this list has its source data from the input video list, in case that information was needed.
                If (iVideoIDCol >= 0) AndAlso (UBound(saInputLines) >= 5) Then
                    ' Every output row for this video begins with input columns 0 and 5, so the
                    ' comment file can be joined back to the video list.
                    sRowStart = saInputLines(0) & vbTab & saInputLines(5)
                Else
                    ' With no usable source columns, the row start is a single tab. Combined with
                    ' the tab added before the video ID, this gives two empty leading columns,
                    ' which line up with the two header columns.
                    sRowStart = "" & vbTab
                End If
                '
                'Call inner sub
                GetCommentThreadsForYouTubeVideo(sVideoID, sRowStart, iMaxCommentsPerVid, bSaveJson, iPause, swCommentFile, swLogFile, frmSeachClass)
                ' One-second gap between videos, separate from the per-page pause.
                System.Threading.Thread.Sleep(1000)
            End If
            '
            sLine = srVideoInfo.ReadLine
        End While
        '
        'Close files
        srVideoInfo.Close()
        ' Both writers are closed here only after the full list has been processed.
        swCommentFile.Close()
        If bSaveJson Then
            swLogFile.Close()
        End If
    End Sub

    ''' <summary>
    ''' Builds the commentThreads request for one video, fetches the first page, and then follows
    ''' nextPageToken for later pages. Every page is parsed into the shared comment arrays, and all
    ''' collected comments are printed at once at the end. The first page's text is logged under a
    ''' header line naming the video; later pages are logged raw.
    ''' </summary>
    Private Sub GetCommentThreadsForYouTubeVideo(ByRef sVideoID As String,
                                            ByRef sRowStart As String,
                                            ByVal iMaxCommentsPerVid As Integer,
                                            ByVal bSaveAPIJson As Boolean,
                                            ByVal iPause As Integer,
                                            ByRef swCommentFile As StreamWriter,
                                            ByRef swLogFile As StreamWriter,
                                            ByRef frmSearchClass As Search)
        '
        Dim sbFirstPageOfJSON As String
        ' Starts as Nothing. VB string comparison treats Nothing as "", so if the first page sets
        ' no token, the paging loop never runs.
        Dim sNextPageToken As String
        ' Holds the form caption set by the outer loop, so the final caption can show it after the
        ' per-page captions overwrite it.
        Dim sOldStatusText As String
        Dim sbJSON As String
        Dim iNewComments As Integer
        Dim iPageCount As Integer
        Dim iPrevCommentCount As Integer
        ' Requests up to 100 threads per page, including replies, in plain text. The key comes
        ' from the module-level sgYouTubeV3BrowserKey. Only the video ID is URL-encoded.
        Dim sCommentsURL As String = "https://www.googleapis.com/youtube/v3/commentThreads?videoId=" & zPARSEURL.s_URLEncode(sVideoID) & "&part=replies,snippet&textFormat=plainText&maxResults=100&key=" & sgYouTubeV3BrowserKey
        '
        'get first page of JSON
        igCommentCount = 0
        sbFirstPageOfJSON = s_GetYouTubePageWaitAndTryAgainIfCantGet(sCommentsURL, False, frmSearchClass)
        ' iPause milliseconds are waited after every page request, including this first one.
        System.Threading.Thread.Sleep(iPause)
        sOldStatusText = frmSearchClass.Text

        ' A missing or empty first page ends the routine, so nothing is written for this video and
        ' the caption is left unchanged.
        If (sbFirstPageOfJSON Is Nothing) Or (sbFirstPageOfJSON = "") Then Exit Sub

        ExtractCommentsFromYouTubeJson(sbFirstPageOfJSON, sNextPageToken)
        '
        If bSaveAPIJson Then
            swLogFile.WriteLine()
            swLogFile.WriteLine("Comment Json for video " & sVideoID)
            swLogFile.WriteLine(sbFirstPageOfJSON)
        End If
        '
        'get subsequent pages of JSON
        While igCommentCount < iMaxCommentsPerVid AndAlso sNextPageToken <> "" AndAlso iPageCount < 999 AndAlso igCommentCount > iPrevCommentCount
            'next line ensures that loop terminates when no new comments can be found
            iPageCount = iPageCount + 1
            ' The count is recorded before parsing. A page with no "youtube#comment" entries
            ' leaves both the count and the old token unchanged, which ends the loop instead of
            ' requesting the same page again.
            iPrevCommentCount = igCommentCount
            '
            frmSearchClass.Text = iPageCount & " " & sVideoID
            System.Windows.Forms.Application.DoEvents()
            '
            sbJSON = s_GetYouTubePageWaitAndTryAgainIfCantGet(sCommentsURL & "&pageToken=" & sNextPageToken, False, frmSearchClass)
            System.Threading.Thread.Sleep(iPause)
            ExtractCommentsFromYouTubeJson(sbJSON, sNextPageToken)
            '
            If bSaveAPIJson Then
                swLogFile.WriteLine(sbJSON)
            End If
        End While
        '
        'Output comments to comment file.
        PrintAllCommentsToCommentFile(sVideoID, sRowStart, swCommentFile)
        iNewComments = igCommentCount
        '
        frmSearchClass.Text = iNewComments.ToString & "/" & igCommentCount.ToString & " comments for video " & sOldStatusText
        System.Windows.Forms.Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Writes one tab-separated row for each comment slot from 1 to igCommentCount. Each row begins
    ''' with the row start and the video ID, so its column order follows the header written by
    ''' PrintAllCommentsToCommentFileHeader. Slot 0 of the arrays is never written.
    ''' </summary>
    Private Sub PrintAllCommentsToCommentFile(ByRef sVideoID As String,
                                              ByRef sRowStart As String,
                                              ByRef swCommentFile As StreamWriter)
        'adapted from GetCommentThreadsForYouTubeVideo
        Dim iComment As Integer
        '
        For iComment = 1 To igCommentCount
            ' A Nothing writer makes the loop write nothing, rather than fail.
            If Not (swCommentFile Is Nothing) Then
                swCommentFile.WriteLine(sRowStart & vbTab & sVideoID & vbTab &
                        sgCommentID(iComment) & vbTab &
                        sgCommentPublished(iComment) & vbTab &
                        sgCommentUpdated(iComment) & vbTab &
                        sgCommentTextDisplay(iComment) & vbTab &
                        sgCommentAuthorName(iComment) & vbTab &
                        sgCommentAuthorURI(iComment) & vbTab &
                        sgCommentCanReply(iComment) & vbTab &
                        sgCommentTotalReplyCount(iComment) & vbTab &
                        sgCommentisPublic(iComment) & vbTab &
                        sgCommentLikeCount(iComment) & vbTab &
                        sgCommentVewerRating(iComment) & vbTab &
                        igCommentIsReply(iComment) &
                        sgCommentPosterInfo(iComment))
            End If
        Next
    End Sub

    ''' <summary>
    ''' Writes the column-name row for the comment file. When a non-empty prefix is given, it is
    ''' placed before "VideoID". With the two-column prefix used by GetCommentThreads, "VideoID"
    ''' lands in field 2, which is what ReadCommentNetwork checks for to shift its column indexes by
    ''' 2.
    ''' </summary>
    Private Sub PrintAllCommentsToCommentFileHeader(ByRef swCommentFile As StreamWriter,
                                                    ByRef sExtraFirstColumnHeader As String)
        'adapted from GetCommentThreadsForYouTubeVideo
        '
        If Not (swCommentFile Is Nothing) Then
            ' These 14 names give the default column positions ReadCommentNetwork uses: CommentID
            ' 1, CommentPublished 2, CommentTextDisplay 4, CommentAuthorName 5, CommentAuthorURI
            ' 6, CommentLikeCount 10 and IsReply 12.
            Dim sHeader As String = "VideoID" & vbTab &
            "CommentID" & vbTab &
            "CommentPublished" & vbTab &
            "CommentUpdated" & vbTab &
            "CommentTextDisplay" & vbTab &
            "CommentAuthorName" & vbTab &
            "CommentAuthorURI" & vbTab &
            "CommentCanReply" & vbTab &
            "CommentTotalReplyCount" & vbTab &
            "CommentisPublic" & vbTab &
            "CommentLikeCount" & vbTab &
            "CommentVewerRating" & vbTab &
            "IsReply" & vbTab &
            "CommentPosterInfo"
            '
            If sExtraFirstColumnHeader <> "" Then
                swCommentFile.WriteLine(sExtraFirstColumnHeader & vbTab & sHeader)
            Else
                swCommentFile.WriteLine(sHeader)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Splits one API response into pieces starting at each "youtube#comment" marker and appends
    ''' one entry per piece to the shared arrays, starting at igCommentCount + 1. Top-level comments
    ''' and replies are stored alike, and the nextPageToken is updated on the way. Fields are read
    ''' by name within each piece, so a field missing from a piece is read as whatever the JSON
    ''' helper returns for it.
    ''' </summary>
    Private Sub ExtractCommentsFromYouTubeJson(ByRef sJson As String,
                                               ByRef sNextPageToken As String)
        '
        'This sub is called multiple times when downloading comments for a given video.
        '
        'adapted from GetCommentThreadsForYouTubeVideo
        Dim sJsonOneComment As String
        Dim iOpenCurly As Integer
        Dim iStartNextComment As Integer
        '
        If (sJson Is Nothing) OrElse (sJson = "") Then Exit Sub
        '
        iStartNextComment = sJson.IndexOf("""youtube#comment""")
        If iStartNextComment < 0 Then Exit Sub
        '
        sNextPageToken = JSON.s_GetValueForQuotedNameQuotedValuePair(sJson, "nextPageToken", 1, -1)
        '
        While iStartNextComment < sJson.Length
            ' Each piece runs from 21 characters past the start of the current marker to the start
            ' of the next marker, or to the end of the text. The next search also starts 21
            ' characters in, so the current marker itself is not found again.
            iOpenCurly = iStartNextComment
            iStartNextComment = sJson.IndexOf("""youtube#comment""", iOpenCurly + 21)
            If iStartNextComment < 0 Then iStartNextComment = sJson.Length
            sJsonOneComment = sJson.Substring(iOpenCurly + 21, iStartNextComment - iOpenCurly - 21)
            '
            igCommentCount = igCommentCount + 1
            ' Storage is grown before any field is written. Growth happens once the new count
            ' reaches the current maximum, so the slot being filled always exists.
            If igCommentCount >= igCommentCountMax Then Call IncreaseCommentArrayDimensions()

            sgCommentPublished(igCommentCount) = JSON.s_GetValueForQuotedNameQuotedValuePair(sJsonOneComment, "publishedAt", 1, -1)
            sgCommentUpdated(igCommentCount) = JSON.s_GetValueForQuotedNameQuotedValuePair(sJsonOneComment, "updatedAt", 1, -1)
            sgCommentLikeCount(igCommentCount) = JSON.s_GetValueForQuotedNameUnquotedValuePair(sJsonOneComment, "likeCount", 1)
            sgCommentVewerRating(igCommentCount) = JSON.s_GetValueForQuotedNameQuotedValuePair(sJsonOneComment, "viewerRating", 1, -1)
            sgCommentID(igCommentCount) = JSON.s_GetValueForQuotedNameQuotedValuePair(sJsonOneComment, "id", 1, -1)
            sgCommentAuthorName(igCommentCount) = JSON.s_GetValueForQuotedNameQuotedValuePair(sJsonOneComment, "authorDisplayName", 1, -1)
            sgCommentAuthorURI(igCommentCount) = JSON.s_GetValueForQuotedNameQuotedValuePair(sJsonOneComment, "authorChannelUrl", 1, -1)
            sgCommentCanReply(igCommentCount) = JSON.s_GetValueForQuotedNameUnquotedValuePair(sJsonOneComment, "canReply", 1)
            sgCommentTotalReplyCount(igCommentCount) = JSON.s_GetValueForQuotedNameUnquotedValuePair(sJsonOneComment, "totalReplyCount", 1)
            ' Only isPublic is trimmed. The other unquoted values are stored exactly as the helper
            ' returns them.
            sgCommentisPublic(igCommentCount) = JSON.s_GetValueForQuotedNameUnquotedValuePair(sJsonOneComment, "isPublic", 1).Trim
            ' A comment ID with a "." after its first character is marked as a reply (1).
            ' ReadCommentNetwork later uses the part before the "." to find the parent comment.
            If sgCommentID(igCommentCount).IndexOf(".") > 0 Then igCommentIsReply(igCommentCount) = 1 Else igCommentIsReply(igCommentCount) = 0

            ' Escaped quotes are turned into apostrophes only now, just before textDisplay is
            ' read. Fields read above come from the unmodified piece.
            If sJsonOneComment.IndexOf("\""") >= 0 Then
                sJsonOneComment = sJsonOneComment.Replace("\""", "'")
            End If
            sgCommentTextDisplay(igCommentCount) = JSON.s_GetValueForQuotedNameQuotedValuePair(sJsonOneComment, "textDisplay", 1, -1)
            ' The text is cleaned in place through ByRef, so the stored array slot itself changes.
            CleanCommentText(sgCommentTextDisplay(igCommentCount))
        End While
    End Sub

    ''' <summary>
    ''' Works on the literal backslash sequences as they appear in the text, not on real control
    ''' characters. Nothing or an empty string is returned unchanged.
    ''' </summary>
    Public Sub CleanCommentText(ByRef sYouTubeComment As String)
        '
        'This sub removes a trailing \ufeff code and replaces \n codes in a YouTube comment
        Dim iPos As Integer
        '
        If (sYouTubeComment Is Nothing) OrElse (sYouTubeComment = "") Then
            Exit Sub
        End If

        ' The literal six-character escape, as it appears in the text, is removed at its
        ' position. A match only at position 0 is left in place.
        iPos = sYouTubeComment.LastIndexOf("\ufeff")
        If iPos > 0 Then
            sYouTubeComment = sYouTubeComment.Remove(iPos, 6)
        End If
        ' Replacement is skipped only when the sole or last "\n" sits at position 0. Otherwise
        ' every "\n" in the text becomes two spaces. For example, "a\nb\nc" becomes "a  b  c".
        iPos = sYouTubeComment.LastIndexOf("\n")
        If iPos > 0 Then
            sYouTubeComment = sYouTubeComment.Replace("\n", "  ")
        End If
    End Sub

    ''' <summary>
    ''' Loads a comment file into the local arrays and then writes one network file for each run of
    ''' consecutive comment slots that share a video ID. A final network is built over all slots. It
    ''' returns the path of the first per-video network file found on disk afterwards, or "" if none
    ''' exists.
    ''' </summary>
    Public Function s_MakeReplyNetworksFromComments(ByRef sYT3CommentFile As String,
                                                    ByRef iNetworkExistCount As Integer) As String        'makes comment networks from the parts in sYT3CommentFile
        ' Starting capacities only. ReadCommentNetwork doubles these arrays, and the ByRef
        ' maximums, as rows arrive.
        Dim iMaxAuthors As Integer = 20000
        Dim iMaxComments As Integer = 20000
        Dim sAuthorUsername(iMaxAuthors) As String
        Dim sAuthorDisplayName(iMaxAuthors) As String
        Dim iAuthorUsernameLessPtr(iMaxAuthors) As Integer
        Dim iAuthorUsernameMorePtr(iMaxAuthors) As Integer
        Dim iAuthorComments(iMaxAuthors) As Integer
        Dim iAuthorCount As Integer
        Dim sCommentID(iMaxComments) As String
        Dim dCommentDate(iMaxComments) As Date
        Dim sCommentVideoID(iMaxComments) As String
        Dim bIsReply(iMaxComments) As Boolean
        Dim iCommentIDLessPtr(iMaxComments) As Integer
        Dim iCommentIDMorePtr(iMaxComments) As Integer
        Dim sCommentText(iMaxComments) As String
        Dim iCommentAuthor(iMaxComments) As Integer
        Dim iCommentLikes(iMaxComments) As Integer
        Dim iCommentIsReplyToComment(iMaxComments) As Integer
        Dim iCommentCount As Integer
        '
        Dim iVideo As Integer
        Dim sOneVideoNetworkFile As String
        Dim sNetFileOfBiggestNetwork As String = ""
        Dim iSingleVideoNetworkExistCount As Integer
        '
        Dim iFirstVideo As Integer
        Dim iLastVideo As Integer

        ' Everything, including the counts and the possibly grown arrays, comes back through ByRef
        ' parameters.
        ReadCommentNetwork(sYT3CommentFile, sAuthorUsername, sAuthorDisplayName, iAuthorUsernameLessPtr, iAuthorUsernameMorePtr, iAuthorComments, iAuthorCount, iMaxAuthors,
                                    sCommentID, dCommentDate, sCommentVideoID, bIsReply, iCommentIDLessPtr, iCommentIDMorePtr, sCommentText, iCommentAuthor, iCommentLikes, iCommentIsReplyToComment, iCommentCount, iMaxComments)

        '//////////
        'go through each video
        iFirstVideo = 1
        ' Runs are found by comparing each slot's video ID with the first slot of the current run.
        ' For example, IDs A, A, B give a network for slots 1–2 in the loop and one for slot 3
        ' after it.
        iLastVideo = iCommentCount
        '
        For iVideo = 2 To iLastVideo
            If sCommentVideoID(iFirstVideo) <> sCommentVideoID(iVideo) Then
                iSingleVideoNetworkExistCount = iSingleVideoNetworkExistCount + 1
                ' File names are the input path without its extension, then a running counter, a
                ' space, the video ID and " Replies.net".
                sOneVideoNetworkFile = modSiteNameExtractionAndSiteADMs.s_ChopFileNameExtension(sYT3CommentFile) & iSingleVideoNetworkExistCount.ToString & " " & sCommentVideoID(iFirstVideo) & " Replies.net"
                MakePajekCommentNetwork(sAuthorUsername, sAuthorDisplayName, iAuthorUsernameLessPtr, iAuthorUsernameMorePtr, iAuthorComments, iAuthorCount,
                                           sCommentID, dCommentDate, sCommentVideoID, bIsReply, iCommentIDLessPtr, iCommentIDMorePtr, sCommentText, iCommentAuthor, iCommentLikes, iCommentIsReplyToComment, iCommentCount, iFirstVideo, iVideo - 1, sOneVideoNetworkFile)
                If sNetFileOfBiggestNetwork = "" AndAlso File.Exists(sOneVideoNetworkFile) Then sNetFileOfBiggestNetwork = sOneVideoNetworkFile
                ' The slot that broke the run starts the next run.
                iFirstVideo = iVideo
            End If
        Next
        '
        iSingleVideoNetworkExistCount = iSingleVideoNetworkExistCount + 1
        sOneVideoNetworkFile = modSiteNameExtractionAndSiteADMs.s_ChopFileNameExtension(sYT3CommentFile) & iSingleVideoNetworkExistCount.ToString & " " & sCommentVideoID(iFirstVideo) & " Replies.net"
        MakePajekCommentNetwork(sAuthorUsername, sAuthorDisplayName, iAuthorUsernameLessPtr, iAuthorUsernameMorePtr, iAuthorComments, iAuthorCount,
                                   sCommentID, dCommentDate, sCommentVideoID, bIsReply, iCommentIDLessPtr, iCommentIDMorePtr, sCommentText, iCommentAuthor, iCommentLikes, iCommentIsReplyToComment, iCommentCount, iFirstVideo, iVideo - 1, sOneVideoNetworkFile)
        If sNetFileOfBiggestNetwork = "" AndAlso File.Exists(sOneVideoNetworkFile) Then sNetFileOfBiggestNetwork = sOneVideoNetworkFile
        '
        Try
            ' The combined network covers slots 1 through the last slot and goes to "<input
            ' without extension>_AllVideos_Replies.net". Any exception while building it is
            ' reported with a message box and does not stop the function.
            MakePajekCommentNetwork(sAuthorUsername, sAuthorDisplayName, iAuthorUsernameLessPtr, iAuthorUsernameMorePtr, iAuthorComments, iAuthorCount,
                               sCommentID, dCommentDate, sCommentVideoID, bIsReply, iCommentIDLessPtr, iCommentIDMorePtr, sCommentText, iCommentAuthor, iCommentLikes, iCommentIsReplyToComment, iCommentCount, 1, iVideo - 1, modSiteNameExtractionAndSiteADMs.s_ChopFileNameExtension(sYT3CommentFile) & "_AllVideos_Replies.net")
        Catch ex As Exception
            MsgBox("Could not make single network with all comments - network too big.")
        End Try
        '
        Return sNetFileOfBiggestNetwork
    End Function

    ''' <summary>
    ''' Reads a tab-separated comment file written by GetCommentThreads into trie-indexed parallel
    ''' arrays, appending after the existing iCommentCount. Each comment ID and each author key gets
    ''' a trie slot. Once the file is read, reply comments are linked to their parent slots. All
    ''' arrays, counts and maximums are ByRef and may be grown here, so callers must keep using the
    ''' returned references.
    ''' </summary>
    Private Sub ReadCommentNetwork(ByRef sYT3CommentFile As String,
                               ByRef sAuthorUsername() As String,
                               ByRef sAuthorDisplayName() As String,
                               ByRef iAuthorUsernameLessPtr() As Integer,
                               ByRef iAuthorUsernameMorePtr() As Integer,
                               ByRef iAuthorComments() As Integer,
                               ByRef iAuthorCount As Integer,
                               ByRef iAuthorMax As Integer,
                               ByRef sCommentID() As String,
                               ByRef dCommentDate() As Date,
                               ByRef sCommentVideoID() As String,
                               ByRef bIsReply() As Boolean,
                               ByRef iCommentIDLessPtr() As Integer,
                               ByRef iCommentIDMorePtr() As Integer,
                               ByRef sCommentText() As String,
                               ByRef iCommentAuthor() As Integer,
                               ByRef iCommentLikes() As Integer,
                               ByRef iCommentIsReplyToComment() As Integer,
                               ByRef iCommentCount As Integer,
                               ByRef iCommentMax As Integer)
        Dim saTSVLines() As String                                  'TSV = tab separated values
        Dim sTSVLine As String
        '
        Dim iColVideoID As Integer = 0
        ' Default 0-based columns for a file without leading extra columns, matching the header
        ' layout written by PrintAllCommentsToCommentFileHeader.
        Dim iColAuthorURI As Integer = 6
        Dim iColCommentID As Integer = 1
        Dim iColCommentText As Integer = 4
        Dim iColAuthorName As Integer = 5
        Dim iColCommentLikes As Integer = 10
        Dim iColIsReply As Integer = 12
        Dim iColCommentDate As Integer = 2
        '
        Dim iAuthorID As Integer
        Dim iCommentID As Integer
        Dim iAuthorURIStartInJSON As Integer
        '
        Dim iFirstNewCommentID As Integer = iCommentCount

        Dim srComments As StreamReader
        srComments = New StreamReader(sYT3CommentFile)
        sTSVLine = srComments.ReadLine
        If Not (sTSVLine Is Nothing) Then
            saTSVLines = sTSVLine.Split(vbTab)
            ' A header with at least 16 fields and "VideoID" in field 2 marks a file with two
            ' leading row-start columns, so every column index moves right by 2. For example,
            ' IsReply moves from 12 to 14. The header line itself is never stored as a comment.
            If (Microsoft.VisualBasic.UBound(saTSVLines) >= 15) AndAlso saTSVLines(2) = "VideoID" Then
                iColVideoID = iColVideoID + 2
                iColAuthorURI = iColAuthorURI + 2
                iColCommentID = iColCommentID + 2
                iColCommentText = iColCommentText + 2
                iColAuthorName = iColAuthorName + 2
                iColCommentLikes = iColCommentLikes + 2
                iColIsReply = iColIsReply + 2
                iColCommentDate = iColCommentDate + 2
            End If
            sTSVLine = srComments.ReadLine
        End If

        While Not (sTSVLine Is Nothing)
            saTSVLines = sTSVLine.Split(vbTab)
            ' Rows with fewer fields than the IsReply column needs are ignored completely.
            If Microsoft.VisualBasic.UBound(saTSVLines) >= iColIsReply Then
                'This IF block is called when the arrays need more space for a new value
                If iCommentCount = iCommentMax Then
                    iCommentMax = iCommentMax * 2
                    ReDim Preserve sCommentID(iCommentMax)
                    ReDim Preserve iCommentIDLessPtr(iCommentMax)
                    ReDim Preserve iCommentIDMorePtr(iCommentMax)
                    ReDim Preserve dCommentDate(iCommentMax)
                    ReDim Preserve sCommentVideoID(iCommentMax)
                    ReDim Preserve bIsReply(iCommentMax)
                    ReDim Preserve sCommentText(iCommentMax)
                    ReDim Preserve iCommentAuthor(iCommentMax)
                    ReDim Preserve iCommentLikes(iCommentMax)
                    ReDim Preserve iCommentIsReplyToComment(iCommentMax)
                End If

                'Remember the contents of the row
                iCommentID = Trie.i_GetTriePositionForString(saTSVLines(iColCommentID), sCommentID, iCommentIDLessPtr, iCommentIDMorePtr, iCommentCount, False)

                sCommentVideoID(iCommentID) = saTSVLines(iColVideoID)
                sCommentText(iCommentID) = saTSVLines(iColCommentText)
                ' Only the exact text "1" counts as a reply. Any other value is stored as False.
                If saTSVLines(iColIsReply) = "1" Then
                    bIsReply(iCommentID) = True
                Else
                    bIsReply(iCommentID) = False
                End If
                Try
                    ' Val reads the leading number. If the conversion to Integer throws, the like
                    ' count falls back to 0.
                    iCommentLikes(iCommentID) = CInt(Val(saTSVLines(iColCommentLikes)))
                Catch ex As Exception
                    iCommentLikes(iCommentID) = 0
                End Try
                Try
                    ' The date text is normalised by the twitterMonitor helper before parsing. An
                    ' unparseable date is replaced by the current time, not left empty.
                    dCommentDate(iCommentID) = Date.Parse(twitterMonitor.s_StandardiseTwitterDate(saTSVLines(iColCommentDate)))
                Catch ex As Exception
                    dCommentDate(iCommentID) = Now
                End Try

                'Remember the author name, for posters (the major contributors in this sheet)
                iAuthorURIStartInJSON = saTSVLines(iColAuthorURI).LastIndexOf("/")
                If iAuthorURIStartInJSON > 0 Then saTSVLines(iColAuthorURI) = saTSVLines(iColAuthorURI).Substring(iAuthorURIStartInJSON + 1)

                ' Author arrays are grown the same way, before the author trie may add a slot.
                If iAuthorCount = iAuthorMax Then
                    iAuthorMax = iAuthorMax * 2
                    ReDim Preserve sAuthorUsername(iAuthorMax)
                    ReDim Preserve iAuthorUsernameLessPtr(iAuthorMax)
                    ReDim Preserve iAuthorUsernameMorePtr(iAuthorMax)
                    ReDim Preserve iAuthorComments(iAuthorMax)
                    ReDim Preserve sAuthorDisplayName(iAuthorMax)
                End If
                iAuthorID = Trie.i_GetTriePositionForString(saTSVLines(iColAuthorURI), sAuthorUsername, iAuthorUsernameLessPtr, iAuthorUsernameMorePtr, iAuthorCount, False)

                iCommentAuthor(iCommentID) = iAuthorID
                ' Each stored row adds one to its author's comment count. The display name kept
                ' for the author is the one from that author's most recent row.
                iAuthorComments(iAuthorID) += 1
                sAuthorDisplayName(iAuthorID) = saTSVLines(iColAuthorName)
                ' The parent link starts at 0 and is set only by the reply pass below.
                iCommentIsReplyToComment(iCommentID) = 0
                '
            End If
            '
            sTSVLine = srComments.ReadLine
        End While
        srComments.Close()
        'Need to go through the rest of the new comments, to see if any can be found in the comment ids.
        For iCommentID = iFirstNewCommentID + 1 To iCommentCount
            'Check for reply
            If bIsReply(iCommentID) AndAlso sCommentID(iCommentID).IndexOf(".") > 0 Then
                ' For a reply ID such as "p.q", the parent ID is the "p" part.
                saTSVLines = sCommentID(iCommentID).Split("."c)
                ' Capacity is checked again here, as in the row loop, before the trie call.
                If iCommentCount = iCommentMax Then
                    iCommentMax = iCommentMax * 2
                    ReDim Preserve sCommentID(iCommentMax)
                    ReDim Preserve iCommentIDLessPtr(iCommentMax)
                    ReDim Preserve iCommentIDMorePtr(iCommentMax)
                    ReDim Preserve dCommentDate(iCommentMax)
                    ReDim Preserve sCommentVideoID(iCommentMax)
                    ReDim Preserve bIsReply(iCommentMax)
                    ReDim Preserve sCommentText(iCommentMax)
                    ReDim Preserve iCommentAuthor(iCommentMax)
                    ReDim Preserve iCommentLikes(iCommentMax)
                    ReDim Preserve iCommentIsReplyToComment(iCommentMax)
                End If

                ' The lookup passes True, unlike the row loop. The position it returns, which can
                ' be 0, is stored directly as the parent slot.
                iCommentIsReplyToComment(iCommentID) = Trie.i_GetTriePositionForString(saTSVLines(0), sCommentID, iCommentIDLessPtr, iCommentIDMorePtr, iCommentCount, True)

            End If
        Next
    End Sub

    ''' <summary>
    ''' Checks whether sCommentID already appears in the ring of iMaxComments IDs kept in row iVideo
    ''' of sCommentIDs. The loop visits indexes (iNewestComment + k) Mod iMaxComments for k = 1 to
    ''' iMaxComments, which covers every index 0 to iMaxComments - 1 once. If the ID is not found,
    ''' it moves iNewestComment forward by one with wrap-around and returns True; the ID itself is
    ''' not stored here, so the caller writes it into the new slot. For example, with size 5 and
    ''' newest 4, it checks 0, 1, 2, 3, 4, and newest becomes 0.
    ''' </summary>
    Private Function b_AddCommentToListIfNotKnown(ByRef sCommentID As String,
                                                  ByRef sCommentIDs(,) As String,
                                                  ByVal iVideo As Integer,
                                                  ByVal iMaxComments As Integer,
                                                  ByRef iNewestComment As Integer) As Boolean
        Dim iComment As Integer
        For iComment = 1 To iMaxComments
            If sCommentID = sCommentIDs(iVideo, (iNewestComment + iComment) Mod iMaxComments) Then Return False
        Next
        '
        iNewestComment = (iNewestComment + 1) Mod iMaxComments
        Return True
    End Function

    ''' <summary>
    ''' Rewrites each listed comment file in place, replacing the author-URI column with the query
    ''' name of that row's video, looked up from a video-info file. Column arguments are 1-based and
    ''' are shifted to 0-based first. Each original file is moved to "&lt;name without
    ''' extension&gt;.bak" and read from there.
    ''' </summary>
    Public Sub YouTubeConvertCommentIDsToQueryNames(ByRef sCommentFileList() As String,
                                                    ByVal iCommentVideoIDCol As Integer,
                                                    ByVal iCommentAuthorURICol As Integer,
                                                    ByRef sVidInfoFile As String,
                                                    ByVal iVideoInfoQueryCol As Integer,
                                                    ByVal iVideoInfoVideoIDCol As Integer)

        iCommentVideoIDCol = iCommentVideoIDCol - 1
        iCommentAuthorURICol = iCommentAuthorURICol - 1
        iVideoInfoQueryCol = iVideoInfoQueryCol - 1
        iVideoInfoVideoIDCol = iVideoInfoVideoIDCol - 1
        '
        Dim iMaxCol As Integer = Max(iCommentVideoIDCol, iCommentAuthorURICol)
        Dim iMaxVideoCol As Integer = Max(iVideoInfoQueryCol, iVideoInfoVideoIDCol)

        'read video info file into trie with query name linked to video
        Dim iVideoInfoLineCount As Integer = modBasicFileOperations.i_CountLinesInFile(sVidInfoFile, False)
        ' The trie arrays are sized by the line count of the video-info file, which includes its
        ' header line, so there is at least one slot per data row.
        Dim sVideoIDNames(iVideoInfoLineCount) As String
        Dim sQueryNames(iVideoInfoLineCount) As String
        Dim iVideoIDNamesLessPtr(iVideoInfoLineCount) As Integer
        Dim iVideoIDNamesMorePtr(iVideoInfoLineCount) As Integer
        Dim iVideoIDNamesTrieLast As Integer
        Dim srReader As StreamReader
        Dim sLine As String
        Dim saRowValues() As String
        Dim iVideoInfoIDPtr As Integer
        Dim swWriter As StreamWriter
        Dim iFile As Integer
        Dim sBakupFile As String

        srReader = New StreamReader(sVidInfoFile)
        ' The first line is treated as a header and never stored.
        sLine = srReader.ReadLine 'header row
        If Not (sLine Is Nothing) Then sLine = srReader.ReadLine
        '
        While Not (sLine Is Nothing)
            saRowValues = sLine.Split(vbTab)
            If Microsoft.VisualBasic.UBound(saRowValues) >= iMaxVideoCol Then
                iVideoInfoIDPtr = Trie.i_GetTriePositionForString(saRowValues(iVideoInfoVideoIDCol), sVideoIDNames, iVideoIDNamesLessPtr, iVideoIDNamesMorePtr, iVideoIDNamesTrieLast, False)
                ' Double quotes are removed from query names before they are stored against the
                ' video ID's trie slot.
                sQueryNames(iVideoInfoIDPtr) = saRowValues(iVideoInfoQueryCol).Replace("""", "")
            End If
            sLine = srReader.ReadLine
        End While
        srReader.Close()
        System.Windows.Forms.Application.DoEvents()

        For iFile = 0 To UBound(sCommentFileList)
            sBakupFile = modSiteNameExtractionAndSiteADMs.s_ChopFileNameExtension(sCommentFileList(iFile)) & ".bak"
            ' File.Move throws if the ".bak" target already exists. The original path is then
            ' recreated by the writer below.
            File.Move(sCommentFileList(iFile), sBakupFile)
            System.Windows.Forms.Application.DoEvents()
            srReader = New StreamReader(sBakupFile)                                     'read file
            swWriter = New StreamWriter(sCommentFileList(iFile))

            ' The header row is copied unchanged.
            sLine = srReader.ReadLine                                                   'read header row
            If Not (sLine Is Nothing) Then
                swWriter.WriteLine(sLine)
                sLine = srReader.ReadLine
            End If

            While Not (sLine Is Nothing)
                saRowValues = sLine.Split(vbTab)
                If Microsoft.VisualBasic.UBound(saRowValues) >= iMaxCol Then
                    ' The lookup passes True. A result above zero is treated as a known video, and
                    ' only those rows are rebuilt through SaveArrayToFile with the replaced
                    ' column. Other rows are copied exactly as read.
                    iVideoInfoIDPtr = Trie.i_GetTriePositionForString(saRowValues(iCommentVideoIDCol), sVideoIDNames, iVideoIDNamesLessPtr, iVideoIDNamesMorePtr, iVideoIDNamesTrieLast, True)
                    If iVideoInfoIDPtr > 0 Then
                        saRowValues(iCommentAuthorURICol) = sQueryNames(iVideoInfoIDPtr)
                        modBasicFileOperations.SaveArrayToFile(saRowValues, swWriter)
                    Else
                        swWriter.WriteLine(sLine)
                    End If
                End If
                sLine = srReader.ReadLine
            End While
            srReader.Close()
            swWriter.Close()
            System.Windows.Forms.Application.DoEvents()
        Next
    End Sub

End Module
