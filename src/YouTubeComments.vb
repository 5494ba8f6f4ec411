''' <summary>
''' Loads tab-separated comment and video listings into parallel arrays, turns commenter, uploader
''' and video ids into array positions through the Trie lookup, and writes per-user and frequency
''' reports as tab-separated files. Initialise loads comments first, then videos, then links each
''' comment to its video's uploader channel and counts comments per user. The Count and IndexedSort
''' routines are lazy: each builds its result once, guarded by a Boolean flag or by its index array
''' still being Nothing, and the report methods call the ones they need. Commenters and uploaders
''' share one user table, so a comment is a self-comment when its commenter position equals its
''' video's channel position.
''' </summary>
Public Class YouTubeComments

    'Const for initial array sizes
    Private igUsersMax As Integer = 100000
    'User arrays
    Private sgUserChannel(igUsersMax) As String
    Private sgUserName(igUsersMax) As String
    ''' <summary>
    ''' These two pointer arrays go with sgUserChannel and igUserCount into every user lookup, so
    ''' all four must stay together and grow together in RedimensionMainArraysIfNecessary.
    ''' </summary>
    Private igUserChannelLessPtr(igUsersMax) As Integer
    Private igUserChannelMorePtr(igUsersMax) As Integer
    ''' <summary>
    ''' The three per-user totals stay zero until the matching Count routine runs, and each total
    ''' leaves out self-comments.
    ''' </summary>
    Private igUserCommentCount(igUsersMax) As Integer
    Private igUserVideoCount(igUsersMax) As Integer
    Private igUserChannelCount(igUsersMax) As Integer
    ''' <summary>
    ''' Passed to every user lookup, and no line in this class increments it, so the loops over
    ''' users 1 to igUserCount depend on the lookup advancing it.
    ''' </summary>
    Private igUserCount As Integer

    'Additional arrays for tracking videos (for the current filter)
    Private igVideosMax As Integer = 1000000
    Private sgVideoId(igVideosMax) As String
    ''' <summary>
    ''' Stays at the default Date when the upload field is short or fails to parse, and
    ''' TotalCommentVideoGaps then sees a very large delay and counts it in its last bin.
    ''' </summary>
    Private dgVideoDate(igVideosMax) As Date
    Private sgVideoTitle(igVideosMax) As String
    'A set of "pointers" used to control the binary search through the positions in the sgvideoId string array
    Private igVideoIdLessPtr(igVideosMax) As Integer
    Private igVideoIdMorePtr(igVideosMax) As Integer
    ''' <summary>
    ''' User-table position of the video's uploader channel. A value of 0 means not yet assigned,
    ''' and LoadVideoInfoFromVideoFile tests for 0 before setting it.
    ''' </summary>
    Private igVideoChannel(igVideosMax) As Integer
    Private igVideoIdCount As Integer

    'Additional arrays for tracking comments (for the current filter)
    Private igCommentsMax As Integer = 10000000
    Private dgCommentDate(igCommentsMax) As Date
    ''' <summary>
    ''' The comment arrays are parallel and are filled at indexes 1 to igCommentCount, because the
    ''' loader increments the count before writing, so slot 0 is never written by it.
    ''' </summary>
    Private igCommentCommenter(igCommentsMax) As Integer
    Private igCommentVideo(igCommentsMax) As Integer
    ''' <summary>
    ''' Copy of igVideoChannel for each comment's video, filled by RecordCommenterChannels so that
    ''' the sort and the self-comment test can read it directly per comment.
    ''' </summary>
    Private igCommentVideoChannel(igCommentsMax) As Integer
    Private igCommentCount As Integer
    Private sgCommentText(igCommentsMax) As String
    'Sort orders
    Private igCommentUserChannelVideoSortIndex() As Integer
    Private igCommentUserDateSortIndex() As Integer
    'Inverted sort orders
    Private igCommentUserDateSortIndexInverted() As Integer


    'Flags for process tracking
    Private bgCommenterCommentsCounted As Boolean
    ''' <summary>
    ''' Each flag is set once its routine has run, and the routine exits early while it is set, so
    ''' its results reflect the data present at that first call.
    ''' </summary>
    Private bgCommenterVideosCounted As Boolean
    Private bgCommenterChannelsCounted As Boolean
    Private bgRecordCommenterChannelsDone As Boolean

    ''' <summary>
    ''' RecordCommenterChannels copies each video's channel into its comments and then never runs
    ''' again, so it has to follow both loads. The comment count calls it itself, which makes the
    ''' explicit call afterwards return at once.
    ''' </summary>
    Public Sub Initialise(ByRef sCommentFolder As String, ByRef sVideoFolder As String, ByRef frmSearch As Search)
        LoadCommentInfoFromFolder(sCommentFolder, "*.comments.txt", frmSearch)
        LoadVideoInfoFromFolder(sVideoFolder, "*Videos.txt", frmSearch)
        CountCommentsPerUserIgnoringSelfcommentsAndMultiples()
        RecordCommenterChannels()
    End Sub

    ''' <summary>
    ''' Lists the files that match the pattern. When none match, it asks whether to fall back to
    ''' every .txt file, and End stops the whole application on No, or when the fallback also finds
    ''' nothing.
    ''' </summary>
    Private Sub LoadCommentInfoFromFolder(ByRef sFolder As String, ByRef sFileNamePattern As String, ByRef frmSearch As Search)
        Dim sCommentFile() As String

        sCommentFile = System.IO.Directory.GetFiles(sFolder, sFileNamePattern)
        If sCommentFile.Length = 0 Then
            If MsgBox("Process all *.txt files in folder " & sFolder & "?", MsgBoxStyle.YesNo) = MsgBoxResult.No Then
                End
            End If
        End If
        If sCommentFile.Length = 0 Then
            sCommentFile = System.IO.Directory.GetFiles(sFolder, "*.txt")
            If sCommentFile.Length = 0 Then
                End
            End If
        End If
        ' Files are loaded in the order GetFiles returns them, and for a user met in several files
        ' the first name seen is kept.
        For i As Integer = 0 To UBound(sCommentFile)
            LoadCommentInfoFromCommentFile(sCommentFile(i), frmSearch)
        Next

    End Sub

    ''' <summary>
    ''' Applies the same folder handling as LoadCommentInfoFromFolder to the video listings,
    ''' including ending the application when no file is found.
    ''' </summary>
    Private Sub LoadVideoInfoFromFolder(ByRef sFolder As String, ByRef sFileNamePattern As String, ByRef frmSearch As Search)
        Dim sVideoFile() As String

        sVideoFile = System.IO.Directory.GetFiles(sFolder, sFileNamePattern)
        If sVideoFile.Length = 0 Then
            If MsgBox("Process all *.txt files in folder " & sFolder & "?", MsgBoxStyle.YesNo) = MsgBoxResult.No Then
                End
            End If
        End If
        If sVideoFile.Length = 0 Then
            sVideoFile = System.IO.Directory.GetFiles(sFolder, "*.txt")
            If sVideoFile.Length = 0 Then
                End
            End If
        End If
        For i As Integer = 0 To UBound(sVideoFile)
            LoadVideoInfoFromVideoFile(sVideoFile(i), frmSearch)
        Next

    End Sub

    ''' <summary>
    ''' Called before each record is added. When a count has reached its capacity, all arrays of
    ''' that group are doubled together, which keeps them parallel. The arrays run from 0 to max, so
    ''' a count of max-1 can still take an entry at index max, and at a user count of 100000 the
    ''' user arrays grow to 0..200000. Each row adds at most one comment, one video and one user, so
    ''' one check per row keeps every write in range.
    ''' </summary>
    Private Sub RedimensionMainArraysIfNecessary()
        If igUsersMax = igUserCount Then
            igUsersMax *= 2
            ReDim Preserve sgUserChannel(igUsersMax)
            ReDim Preserve sgUserName(igUsersMax)
            ReDim Preserve igUserChannelLessPtr(igUsersMax)
            ReDim Preserve igUserChannelMorePtr(igUsersMax)
            ReDim Preserve igUserCommentCount(igUsersMax)
            ReDim Preserve igUserVideoCount(igUsersMax)
            ReDim Preserve igUserChannelCount(igUsersMax)
        End If
        If igVideosMax = igVideoIdCount Then
            igVideosMax *= 2
            ReDim Preserve sgVideoId(igVideosMax)
            ReDim Preserve dgVideoDate(igVideosMax)
            ReDim Preserve sgVideoTitle(igVideosMax)
            ReDim Preserve igVideoIdLessPtr(igVideosMax)
            ReDim Preserve igVideoIdMorePtr(igVideosMax)
            ReDim Preserve igVideoChannel(igVideosMax)
        End If
        If igCommentsMax = igCommentCount Then
            igCommentsMax *= 2
            ReDim Preserve dgCommentDate(igCommentsMax)
            ReDim Preserve igCommentCommenter(igCommentsMax)
            ReDim Preserve igCommentVideo(igCommentsMax)
            ReDim Preserve igCommentVideoChannel(igCommentsMax)
            ReDim Preserve sgCommentText(igCommentsMax)
        End If

    End Sub

    ''' <summary>
    ''' Reads one tab-separated comment file, skips its header line, and appends each usable row as
    ''' a comment. A row is used only if it has at least nine fields, an 11-character video id, a
    ''' non-empty commenter channel and a non-empty date. Other rows, and blank lines, are skipped
    ''' without notice.
    ''' </summary>
    Public Sub LoadCommentInfoFromCommentFile(ByRef sCommentFile As String, ByRef frmSearch As Search)
        Dim sLine As String
        Dim sLineDetail() As String
        Const iCommentIdField = 1
        Const iVideoIdField = 2
        Const iCommentDateCreatedField = 4
        Const iCommentTextField = 6
        Const iCommentUserNameField = 7
        Const iCommentUserChannelField = 8
        Dim InFile As System.IO.StreamReader

        InFile = New System.IO.StreamReader(sCommentFile)
        frmSearch.Text = "Loading " & sCommentFile
        ' DoEvents lets the form repaint its caption while the load runs on the UI thread.
        Application.DoEvents()
        sLine = InFile.ReadLine()

        If Not sLine Is Nothing Then
            'Read past header line
            sLine = InFile.ReadLine()
        End If
        While Not sLine Is Nothing
            If sLine <> "" Then
                sLineDetail = sLine.Split(ControlChars.Tab)
                If UBound(sLineDetail) >= iCommentUserChannelField AndAlso sLineDetail(iVideoIdField).Length = 11 AndAlso sLineDetail(iCommentUserChannelField) <> "" AndAlso sLineDetail(iCommentDateCreatedField) <> "" Then
                    RedimensionMainArraysIfNecessary()
                    'Collect the user info some pointers
                    igCommentCount += 1
                    ' Stripping the channel URL prefix lets a full channel URL and a bare channel
                    ' id resolve to the same user position.
                    igCommentCommenter(igCommentCount) = Trie.i_GetTriePositionForString(sLineDetail(iCommentUserChannelField).Replace("http://www.youtube.com/channel/", ""), sgUserChannel, igUserChannelLessPtr, igUserChannelMorePtr, igUserCount, False)
                    ' The video id is registered here as well, so a comment's video has a position
                    ' even when no video file lists it. Its title, channel and date then stay
                    ' empty, 0 and the default Date.
                    igCommentVideo(igCommentCount) = Trie.i_GetTriePositionForString(sLineDetail(iVideoIdField), sgVideoId, igVideoIdLessPtr, igVideoIdMorePtr, igVideoIdCount, False)
                    'This is so that the username in the video list will overwrite the username in the comments list
                    If sgUserName(igCommentCommenter(igCommentCount)) = "" Then sgUserName(igCommentCommenter(igCommentCount)) = sLineDetail(iCommentUserNameField)
                    sgCommentText(igCommentCount) = sLineDetail(iCommentTextField)
                    Try
                        ' When the date fails to parse, the count is stepped back so the next row
                        ' reuses this slot. The user and the video looked up above stay
                        ' registered.
                        dgCommentDate(igCommentCount) = Date.Parse(sLineDetail(iCommentDateCreatedField))
                    Catch ex As Exception
                        'Some commenting dates are in the format 05-Aug-07. These will be handled, but are rare, so need to be added. Meantime we indeed such comments, and reduce igCommentCount
                        igCommentCount -= 1
                    End Try
                End If
            End If
            sLine = InFile.ReadLine()
        End While
        InFile.Close()
    End Sub

    ''' <summary>
    ''' Reads one tab-separated video listing, skips its header, and fills in the title, uploader
    ''' channel, uploader name and upload date for each video. A row needs at least seven fields, an
    ''' 11-character id and a non-empty upload date. Each value is set only while it is still empty
    ''' or 0, so the first file that lists a video fixes its title and channel.
    ''' </summary>
    Public Sub LoadVideoInfoFromVideoFile(ByRef sVideoFile As String, ByRef frmSearch As Search)
        Dim sLine As String
        Dim sLineDetail() As String
        Const iVideoIdField = 1
        Const iVideoDateUploadedField = 2
        Const iVideoChannelIdField = 3
        Const iVideoChannelNameField = 4
        Const iVideoTitleField = 5
        Dim InFile As System.IO.StreamReader
        Dim iVideoIdPtr As Integer

        InFile = New System.IO.StreamReader(sVideoFile)
        frmSearch.Text = "Loading " & sVideoFile
        Application.DoEvents()
        sLine = InFile.ReadLine()

        If Not sLine Is Nothing Then
            'Read past header line
            sLine = InFile.ReadLine()
        End If
        While Not sLine Is Nothing
            If sLine <> "" Then
                sLineDetail = sLine.Split(ControlChars.Tab)
                If UBound(sLineDetail) >= 6 AndAlso sLineDetail(iVideoIdField).Length = 11 AndAlso sLineDetail(iVideoDateUploadedField) <> "" Then
                    RedimensionMainArraysIfNecessary()
                    'Collect the user info some pointers
                    iVideoIdPtr = Trie.i_GetTriePositionForString(sLineDetail(iVideoIdField), sgVideoId, igVideoIdLessPtr, igVideoIdMorePtr, igVideoIdCount, False)
                    If sgVideoTitle(iVideoIdPtr) = "" Then
                        sgVideoTitle(iVideoIdPtr) = sLineDetail(iVideoTitleField)
                        TextProcessing.ReplaceEscapedCharactersInWordFairlyComplete(sgVideoTitle(iVideoIdPtr))
                    End If
                    ' Uploader channel ids go into the same user table as commenters, which is
                    ' what lets b_CommentIsSelfComment compare positions directly.
                    If igVideoChannel(iVideoIdPtr) = 0 Then igVideoChannel(iVideoIdPtr) = Trie.i_GetTriePositionForString(sLineDetail(iVideoChannelIdField), sgUserChannel, igUserChannelLessPtr, igUserChannelMorePtr, igUserCount, False)
                    'This is so that the username in the commenters list will overwrite the username as seen for posters in the video list
                    If sgUserName(igVideoChannel(iVideoIdPtr)) = "" Then
                        sgUserName(igVideoChannel(iVideoIdPtr)) = sLineDetail(iVideoChannelNameField)
                        TextProcessing.ReplaceEscapedCharactersInWordFairlyComplete(sgUserName(igVideoChannel(iVideoIdPtr)))
                    End If
                    Try
                        ' Field 2 holds the upload date, and it is parsed only when it is longer
                        ' than nine characters. Shorter values and parse failures leave the
                        ' default Date in place.
                        If sLineDetail(2).Length > 9 Then
                            dgVideoDate(iVideoIdPtr) = Date.Parse(sLineDetail(iVideoDateUploadedField))
                        End If
                    Catch ex As Exception

                    End Try
                End If
            End If
            sLine = InFile.ReadLine()
        End While
        InFile.Close()
    End Sub

    Public Function s_About() As String
        ' Reports the totals of users, videos and comments held so far, one per line, with
        ' thousands separators.
        s_About = "Loaded so far:" & vbCrLf & Format(igUserCount, "#,###,###") & " users (commenters or posters)" & vbCrLf & Format(igVideoIdCount, "#,###,###") & " videos (with or wo titles)" & vbCrLf & Format(igCommentCount, "#,###,###") & " comments"
    End Function

    ''' <summary>
    ''' Zeroes the comment totals of users 1 to igUserCount and leaves bgCommenterCommentsCounted as
    ''' it is.
    ''' </summary>
    Private Sub CountCommentsPerUser_Reset()
        For i As Integer = 1 To igUserCount
            igUserCommentCount(i) = 0
        Next
    End Sub

    ''' <summary>
    ''' Returns the upload date of the comment's video, which is the default Date if no video file
    ''' supplied one.
    ''' </summary>
    Private Function d_CommentVideoPublishDate(ByRef iComment As Integer) As Date
        Return dgVideoDate(igCommentVideo(iComment))
    End Function

    ''' <summary>
    ''' Makes sure comment channels are recorded, then compares the commenter's user position with
    ''' the uploader position of the video. Both positions come from the same user table, so equal
    ''' positions mean the same channel id.
    ''' </summary>
    Private Function b_CommentIsSelfComment(ByVal iComment As Integer) As Boolean
        RecordCommenterChannels()
        If igCommentCommenter(iComment) = igCommentVideoChannel(iComment) Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Builds the inverse of the user-then-date order over comments 1 to igCommentCount. It reads
    ''' igCommentUserDateSortIndex, so that sort must exist first.
    ''' </summary>
    Private Sub CommentUserDateSortIndexInvert()
        ReDim igCommentUserDateSortIndexInverted(igCommentsMax)
        Sort.InvertIndex(igCommentUserDateSortIndex, 1, igCommentCount, igCommentUserDateSortIndexInverted)
    End Sub

    ''' <summary>
    ''' Builds the inverse on first use and returns the comment's 1-based position in user-then-date
    ''' order.
    ''' </summary>
    Private Function i_UserDateSortIndexValueForComment(ByVal iComment As Integer) As Integer
        If igCommentUserDateSortIndexInverted Is Nothing Then CommentUserDateSortIndexInvert()
        Return igCommentUserDateSortIndexInverted(iComment)
    End Function

    ''' <summary>
    ''' Sorting by user then date puts each user's comments in time order, so the entry one position
    ''' earlier is either that user's previous comment or another user's, which the commenter test
    ''' rules out. For example, one user commenting on videos X, X, Y, X gives True only for the
    ''' second X, so three of the four comments are counted.
    ''' </summary>
    Private Function b_CommentOnSameVideoAndFromSameUserAsPreviousComment(ByVal iComment As Integer) As Boolean
        Dim iIndexPtr As Integer
        IndexedSortCommentsByUserThenDate()
        iIndexPtr = i_UserDateSortIndexValueForComment(iComment)
        ' Position 1 has no comment before it in the order.
        If iIndexPtr = 1 Then
            Return False
        ElseIf igCommentVideo(iComment) = igCommentVideo(igCommentUserDateSortIndex(iIndexPtr - 1)) AndAlso igCommentCommenter(iComment) = igCommentCommenter(igCommentUserDateSortIndex(iIndexPtr - 1)) Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Returns the comment date minus the video's upload date, which is negative when the comment
    ''' is dated before the upload.
    ''' </summary>
    Private Function ts_CommenterVideoDelay(ByVal iComment As Integer) As TimeSpan
        Return dgCommentDate(iComment).Subtract(d_CommentVideoPublishDate(iComment))
    End Function

    ''' <summary>
    ''' Triggers the one-time video count before reading the commenter's total.
    ''' </summary>
    Private Function i_CommenterVideoCount(ByVal iComment As Integer) As Integer
        CountVideosPerUserIgnoringSelfVideos()
        Return igUserVideoCount(igCommentCommenter(iComment))
    End Function

    Private Function i_CommenterChannelCount(ByVal iComment As Integer) As Integer
        CountChannelsPerUserIgnoringSelfChannels()
        Return igUserChannelCount(igCommentCommenter(iComment))
    End Function

    ''' <summary>
    ''' TimeSpan.Days truncates toward zero, so a delay of 1 day 23 hours gives 1, and a delay of -5
    ''' hours gives 0.
    ''' </summary>
    Private Function i_CommenterVideoDelayDays(ByVal iComment As Integer) As Integer
        Return ts_CommenterVideoDelay(iComment).Days
    End Function

    ''' <summary>
    ''' Counts, per commenter, the comments that are neither on the commenter's own channel nor a
    ''' repeat on the same video straight after their previous comment. The first call also builds
    ''' the user-then-date sort and its inverse through the repeat test.
    ''' </summary>
    Private Sub CountCommentsPerUserIgnoringSelfcommentsAndMultiples()
        If bgCommenterCommentsCounted Then Exit Sub
        RecordCommenterChannels()
        For iComment As Integer = 1 To igCommentCount
            If Not b_CommentIsSelfComment(iComment) Then
                If Not b_CommentOnSameVideoAndFromSameUserAsPreviousComment(iComment) Then
                    igUserCommentCount(igCommentCommenter(iComment)) += 1
                End If
            End If
        Next
        bgCommenterCommentsCounted = True
    End Sub

    ''' <summary>
    ''' Applies the same zeroing of users 1 to igUserCount as CountCommentsPerUser_Reset.
    ''' </summary>
    Private Sub CountCommentsPerUserIgnoringSelfcommentsAndMultiples_Reset()
        For i As Integer = 1 To igUserCount
            igUserCommentCount(i) = 0
        Next
    End Sub

    ''' <summary>
    ''' Fills an identity index over every slot up to igCommentsMax, then sorts positions 1 to
    ''' igCommentCount by commenter, then video channel, then video, so each user's comments on one
    ''' channel and one video sit next to each other. RecordCommenterChannels must run first because
    ''' igCommentVideoChannel is one of the sort keys.
    ''' </summary>
    Private Sub IndexedSortCommentsByUserThenChannelThenVideo()
        Dim iIndex As Integer
        If Not igCommentUserChannelVideoSortIndex Is Nothing Then Exit Sub
        RecordCommenterChannels()
        ReDim igCommentUserChannelVideoSortIndex(igCommentsMax)
        For iIndex = 1 To igCommentsMax
            igCommentUserChannelVideoSortIndex(iIndex) = iIndex
        Next
        Sort.QuickSort3IntegersViaIndex(igCommentCommenter, igCommentVideoChannel, igCommentVideo, igCommentUserChannelVideoSortIndex, 1, igCommentCount)

    End Sub

    ''' <summary>
    ''' Follows the same pattern keyed on commenter and then comment date. TotalBurstLengthCounts
    ''' and the repeat-comment test both read this order.
    ''' </summary>
    Private Sub IndexedSortCommentsByUserThenDate()
        Dim iIndex As Integer
        If Not igCommentUserDateSortIndex Is Nothing Then Exit Sub
        RecordCommenterChannels()
        ReDim igCommentUserDateSortIndex(igCommentsMax)
        For iIndex = 1 To igCommentsMax
            igCommentUserDateSortIndex(iIndex) = iIndex
        Next
        Sort.QuickSortIntegerWithDateViaIndex(igCommentCommenter, dgCommentDate, igCommentUserDateSortIndex, 1, igCommentCount)
    End Sub

    ''' <summary>
    ''' Loops over every slot up to igCommentsMax, not just the loaded comments. Unused slots hold
    ''' video 0 and take whatever channel sits at video position 0.
    ''' </summary>
    Private Sub RecordCommenterChannels()
        'Ensure that the commenter channels are indexed
        If bgRecordCommenterChannelsDone Then Exit Sub
        For iComment As Integer = 1 To igCommentsMax
            igCommentVideoChannel(iComment) = igVideoChannel(igCommentVideo(iComment))
        Next
        bgRecordCommenterChannelsDone = True
    End Sub

    Private Sub IndexCommenterChannels_old_delete()

    End Sub


    ''' <summary>
    ''' Walks the user-channel-video order and counts a video each time the commenter or the video
    ''' differs from the previous entry, so repeated comments on one video count once, and
    ''' self-comments are skipped. For example, comments by one user on v1, v1 and v2 of channel C
    ''' and on v3 of channel D give a video count of 3.
    ''' </summary>
    Private Sub CountVideosPerUserIgnoringSelfVideos()
        If bgCommenterVideosCounted Then Exit Sub
        IndexedSortCommentsByUserThenChannelThenVideo()
        For iComment As Integer = 1 To igCommentCount
            If igCommentVideo(igCommentUserChannelVideoSortIndex(iComment)) <> igCommentVideo(igCommentUserChannelVideoSortIndex(iComment - 1)) OrElse igCommentCommenter(igCommentUserChannelVideoSortIndex(iComment)) <> igCommentCommenter(igCommentUserChannelVideoSortIndex(iComment - 1)) Then
                If Not b_CommentIsSelfComment(igCommentUserChannelVideoSortIndex(iComment)) Then
                    igUserVideoCount(igCommentCommenter(igCommentUserChannelVideoSortIndex(iComment))) += 1
                End If
            End If
        Next
        bgCommenterVideosCounted = True
    End Sub

    ''' <summary>
    ''' Zeroes the channel totals of users 1 to igUserCount.
    ''' </summary>
    Private Sub CountChannelsPerUserIgnoringSelfChannels_Reset()
        For i As Integer = 1 To igUserCount
            igUserChannelCount(i) = 0
        Next
    End Sub



    ''' <summary>
    ''' Does the same walk as CountVideosPerUserIgnoringSelfVideos, but starts a new entry when the
    ''' channel changes. The sort groups by channel before video, so all of a user's comments on one
    ''' channel are adjacent and each channel counts once. The v1, v1, v2 on C plus v3 on D example
    ''' gives a channel count of 2.
    ''' </summary>
    Private Sub CountChannelsPerUserIgnoringSelfChannels()

        'Not safe if comments are checked using data index from earlier call
        'Unless the ChannelVideoPart of the comment IndexSort is also expanded in this function
        If bgCommenterChannelsCounted Then Exit Sub
        IndexedSortCommentsByUserThenChannelThenVideo()
        For iComment As Integer = 1 To igCommentCount
            If igCommentVideoChannel(igCommentUserChannelVideoSortIndex(iComment)) <> igCommentVideoChannel(igCommentUserChannelVideoSortIndex(iComment - 1)) OrElse igCommentCommenter(igCommentUserChannelVideoSortIndex(iComment)) <> igCommentCommenter(igCommentUserChannelVideoSortIndex(iComment - 1)) Then
                If Not b_CommentIsSelfComment(igCommentUserChannelVideoSortIndex(iComment)) Then
                    igUserChannelCount(igCommentCommenter(igCommentUserChannelVideoSortIndex(iComment))) += 1
                End If
            End If

        Next
        bgCommenterChannelsCounted = True
    End Sub

    ''' <summary>
    ''' Runs the three one-time counts, then writes one tab-separated row for each of users 1 to
    ''' igUserCount with the channel id, name and three totals. Users who appear only as uploaders
    ''' get rows of zeros.
    ''' </summary>
    Public Sub ReportChannelsAndVideosPerUser(ByRef sSaveFile As String)
        CountCommentsPerUserIgnoringSelfcommentsAndMultiples()
        CountChannelsPerUserIgnoringSelfChannels()
        CountVideosPerUserIgnoringSelfVideos()

        Dim OutFile As New System.IO.StreamWriter(sSaveFile)
        OutFile.WriteLine("CommenterID" & vbTab & "Commenter [Data excludes self-comments]" & vbTab & "Comments [ignoring consecutive same-video]" & vbTab & "Videos" & vbTab & "Channels")
        For iCommentUser As Integer = 1 To igUserCount
            OutFile.WriteLine(sgUserChannel(iCommentUser) & vbTab & sgUserName(iCommentUser) & vbTab & igUserCommentCount(iCommentUser) & vbTab & igUserVideoCount(iCommentUser) & vbTab & igUserChannelCount(iCommentUser))
        Next
        OutFile.Close()
    End Sub

    ''' <summary>
    ''' Builds a histogram of per-user video totals. A count below UBound-1 goes into its own bin
    ''' and can raise iLargestVideoCountFound, while a count of UBound-1 or more, or a negative one,
    ''' goes into the last bin. With the 0 to 50000 array from SaveVideoCountFrequencyList, a count
    ''' of 49998 gets its own bin and 49999 goes to bin 50000.
    ''' </summary>
    Private Sub TotalUserVideoCounts(ByRef iVideoCountFrequency() As Integer, ByRef iLargestVideoCountFound As Integer)
        Dim iUserVideoCount As Integer
        Dim iMaxBin As Integer
        CountVideosPerUserIgnoringSelfVideos()
        iMaxBin = UBound(iVideoCountFrequency) - 1
        For iUser As Integer = 1 To igUserCount
            iUserVideoCount = igUserVideoCount(iUser)
            If iUserVideoCount < iMaxBin AndAlso iUserVideoCount >= 0 Then
                iVideoCountFrequency(iUserVideoCount) += 1
                If iUserVideoCount > iLargestVideoCountFound Then iLargestVideoCountFound = iUserVideoCount
            Else
                iVideoCountFrequency(UBound(iVideoCountFrequency)) += 1
            End If
        Next
    End Sub

    ''' <summary>
    ''' iLongestBurst is only ever raised and never reset here, so across several calls it ends as
    ''' the longest burst seen in any of them. With bOnlyCountSameChannel set, a change of uploader
    ''' channel ends a burst just as a change of user does.
    ''' </summary>
    Private Sub TotalBurstLengthCounts(ByVal iMaxBurstLengthHours As Integer, ByVal bOnlyCountSameChannel As Boolean, ByRef iBurstLengthFrequency() As Integer, ByRef iLongestBurst As Integer)
        Dim iMaxBin As Integer
        Dim iBurstLength As Integer
        Dim iPreviousComment, iCurrentComment As Integer
        Dim tsElapsedTime As TimeSpan
        IndexedSortCommentsByUserThenDate()
        iMaxBin = UBound(iBurstLengthFrequency) - 1
        iBurstLength = 1
        ' Walks the comments in user-then-date order. A burst grows while successive comments by
        ' the same user, on different videos, are at most iMaxBurstLengthHours apart. A burst is
        ' written out when it breaks, and the one still open when the loop ends is written after it.
        iPreviousComment = igCommentUserDateSortIndex(1)
        ' Example with a 1-hour limit: one user comments on X at 10:00, X at 10:20, Y at 10:50 and
        ' Z at 12:30. The second X changes nothing, and Y comes 30 minutes after 10:20, so the
        ' burst becomes 2. Z comes 100 minutes later, so 2 is recorded and a new burst of 1
        ' starts, and that 1 is recorded after the loop.
        For iUserDateSortIndex As Integer = 2 To igCommentCount
            iCurrentComment = igCommentUserDateSortIndex(iUserDateSortIndex)
            'If previous and current comments are not from the same user burst ends;
            'If also selection of posts on a single channel only, and current and previous channels differ burst ends
            If igCommentCommenter(iCurrentComment) <> igCommentCommenter(iPreviousComment) OrElse (bOnlyCountSameChannel AndAlso igCommentVideoChannel(iCurrentComment) <> igCommentVideoChannel(iPreviousComment)) Then
                RecordBurstLengthFrequency(iBurstLength, iMaxBin, iBurstLengthFrequency, iLongestBurst)
                iBurstLength = 1
            Else
                ' A comment on the same video as the previous one neither extends nor breaks the
                ' burst, but it still becomes iPreviousComment, so the next gap is measured from
                ' it.
                If igCommentVideo(iCurrentComment) <> igCommentVideo(iPreviousComment) Then
                    tsElapsedTime = dgCommentDate(iCurrentComment).Subtract(dgCommentDate(iPreviousComment))
                    If tsElapsedTime.TotalHours <= iMaxBurstLengthHours Then
                        iBurstLength += 1
                    Else
                        RecordBurstLengthFrequency(iBurstLength, iMaxBin, iBurstLengthFrequency, iLongestBurst)
                        iBurstLength = 1
                    End If
                End If
            End If
            iPreviousComment = iCurrentComment
        Next
        ' With no comments the loop does not run, and this guard keeps an empty load from
        ' recording a burst.
        If igCommentCount > 0 Then RecordBurstLengthFrequency(iBurstLength, iMaxBin, iBurstLengthFrequency, iLongestBurst)
    End Sub

    ''' <summary>
    ''' Uses the same binning as the totals: lengths below iMaxFreq get their own bin and may raise
    ''' iLongestBurst, while longer ones go to the last bin without raising it.
    ''' </summary>
    Private Sub RecordBurstLengthFrequency(ByVal iBurstLength As Integer, ByVal iMaxFreq As Integer, ByRef iBurstLengthFrequency() As Integer, ByRef iLongestBurst As Integer)
        If iBurstLength < iMaxFreq Then
            iBurstLengthFrequency(iBurstLength) += 1
            If iBurstLength > iLongestBurst Then
                iLongestBurst = iBurstLength
            End If
        Else
            iBurstLengthFrequency(UBound(iBurstLengthFrequency)) += 1
        End If
    End Sub

    ''' <summary>
    ''' Builds the same histogram as TotalUserVideoCounts, applied to the per-user channel totals.
    ''' </summary>
    Private Sub TotalUserChannelCounts(ByRef iChannelCountFrequency() As Integer, ByRef iLargestChannelCountFound As Integer)
        Dim iUserChannelCount As Integer
        Dim iMaxBin As Integer
        CountChannelsPerUserIgnoringSelfChannels()
        iMaxBin = UBound(iChannelCountFrequency) - 1
        For iUser As Integer = 1 To igUserCount
            iUserChannelCount = igUserChannelCount(iUser)
            If iUserChannelCount < iMaxBin AndAlso iUserChannelCount >= 0 Then
                iChannelCountFrequency(iUserChannelCount) += 1
                If iUserChannelCount > iLargestChannelCountFound Then iLargestChannelCountFound = iUserChannelCount
            Else
                iChannelCountFrequency(UBound(iChannelCountFrequency)) += 1
            End If
        Next
    End Sub

    ''' <summary>
    ''' Bins each comment that is not a self-comment by the whole days between upload and comment.
    ''' Negative delays, and delays of 499,999 days or more, go to the last bin. A video without an
    ''' upload date keeps the default Date of year 1, so a comment dated in any recent century is
    ''' over 500,000 days after it and lands in that bin as well.
    ''' </summary>
    Private Sub TotalCommentVideoGaps(ByRef iGapDurationFrequency() As Integer, ByRef iLargestGapFound As Integer)
        Dim iDelayDays As Integer
        Dim iMaxBin As Integer
        iMaxBin = UBound(iGapDurationFrequency) - 1
        For iComment As Integer = 1 To igCommentCount
            If Not b_CommentIsSelfComment(iComment) Then
                iDelayDays = i_CommenterVideoDelayDays(iComment)
                If iDelayDays < iMaxBin AndAlso iDelayDays >= 0 Then
                    iGapDurationFrequency(iDelayDays) += 1
                    If iDelayDays > iLargestGapFound Then iLargestGapFound = iDelayDays
                Else
                    iGapDurationFrequency(UBound(iGapDurationFrequency)) += 1
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Writes one row per loaded comment with its text, commenter id and name, video id, and the
    ''' uploader's id and name. The uploader is found through igVideoChannel of the comment's video.
    ''' </summary>
    Public Sub SaveCommentListPlusInfo(ByRef sSaveFile As String)
        Dim OutFile As System.IO.StreamWriter

        RecordCommenterChannels()
        OutFile = New System.IO.StreamWriter(sSaveFile)
        OutFile.WriteLine("Comment" & vbTab & "CommenterID" & vbTab & "CommenterName" & vbTab & "VideoID" & vbTab & "ChannelId" & vbTab & "ChannelName")
        For iComment As Integer = 1 To igCommentCount
            OutFile.WriteLine(sgCommentText(iComment) & vbTab & sgUserChannel(igCommentCommenter(iComment)) & vbTab & sgUserName(igCommentCommenter(iComment)) & vbTab & sgVideoId(igCommentVideo(iComment)) & vbTab & sgUserChannel(igVideoChannel(igCommentVideo(iComment))) & vbTab & sgUserName(igVideoChannel(igCommentVideo(iComment))))
        Next

        OutFile.Close()

    End Sub

    ''' <summary>
    ''' The bins run from 0 to 500000, and index 500000 is the last bin read below. Only non-zero
    ''' bins up to the largest in-range delay are written, so an empty load produces just the
    ''' header.
    ''' </summary>
    Public Sub SaveGapFrequencyList(ByRef sSaveFile As String)
        Dim iGapDayFrequency(500000) As Integer
        Dim iLargestGapFound As Integer
        Dim OutFile As System.IO.StreamWriter

        RecordCommenterChannels()
        TotalCommentVideoGaps(iGapDayFrequency, iLargestGapFound)
        OutFile = New System.IO.StreamWriter(sSaveFile)
        OutFile.WriteLine("Days between comment and video" & vbTab & "Frequency [excluding self-comments]")
        For i As Integer = 0 To iLargestGapFound
            If iGapDayFrequency(i) > 0 Then OutFile.WriteLine(i & vbTab & iGapDayFrequency(i))
        Next
        If iGapDayFrequency(500000) > 0 Then OutFile.WriteLine("Unknonwn/missing" & vbTab & iGapDayFrequency(500000))
        OutFile.Close()

    End Sub

    ''' <summary>
    ''' The bins run from 0 to 50000, and bin 50000 holds the overflow printed as 50000+. Bins with
    ''' zero users are skipped.
    ''' </summary>
    Public Sub SaveVideoCountFrequencyList(ByRef sSaveFile As String)
        Dim iVideoCountFrequency(50000) As Integer
        Dim iLargestVideoCountFound As Integer
        Dim OutFile As System.IO.StreamWriter

        RecordCommenterChannels()
        TotalUserVideoCounts(iVideoCountFrequency, iLargestVideoCountFound)
        OutFile = New System.IO.StreamWriter(sSaveFile)
        OutFile.WriteLine("Videos" & vbTab & "Number of users [excluding self-comments]")
        For i As Integer = 0 To iLargestVideoCountFound
            If iVideoCountFrequency(i) > 0 Then OutFile.WriteLine(i & vbTab & iVideoCountFrequency(i))
        Next
        If iVideoCountFrequency(50000) > 0 Then OutFile.WriteLine("50000+" & vbTab & iVideoCountFrequency(50000))
        OutFile.Close()

    End Sub

    ''' <summary>
    ''' Writes the same layout as SaveVideoCountFrequencyList for the per-user channel totals.
    ''' </summary>
    Public Sub SaveChannelCountFrequencyList(ByRef sSaveFile As String)
        Dim iChannelCountFrequency(50000) As Integer
        Dim iLargestChannelCountFound As Integer
        Dim OutFile As System.IO.StreamWriter

        RecordCommenterChannels()
        TotalUserChannelCounts(iChannelCountFrequency, iLargestChannelCountFound)
        OutFile = New System.IO.StreamWriter(sSaveFile)
        OutFile.WriteLine("Channels" & vbTab & "Number of users [excluding self-comments]")
        For i As Integer = 0 To iLargestChannelCountFound
            If iChannelCountFrequency(i) > 0 Then OutFile.WriteLine(i & vbTab & iChannelCountFrequency(i))
        Next
        If iChannelCountFrequency(50000) > 0 Then OutFile.WriteLine("50000+" & vbTab & iChannelCountFrequency(50000))
        OutFile.Close()

    End Sub
    ''' <summary>
    ''' Builds four burst histograms from one user-then-date order: 1-hour and 24-hour gaps, each
    ''' counted for any channel and for a single channel. The shared iLongestBurst bounds the output
    ''' loop, so every column is written up to the longest burst in any of the four, and rows where
    ''' all four are zero are skipped.
    ''' </summary>
    Public Sub SaveWatchBurstFrequencies(ByRef ssavefile As String)
        Const iMaxBursts = 50000
        Dim iBurstFrequency(iMaxBursts) As Integer
        Dim iBurstLengthFrequency24Hours(iMaxBursts) As Integer
        Dim iBurstFrequencySingleChannel(iMaxBursts) As Integer
        Dim iBurstLengthFrequencySingleChannel24Hours(iMaxBursts) As Integer
        Dim iLongestBurst As Integer
        Dim OutFile As System.IO.StreamWriter

        IndexedSortCommentsByUserThenDate()
        TotalBurstLengthCounts(1, False, iBurstFrequency, iLongestBurst)
        TotalBurstLengthCounts(24, False, iBurstLengthFrequency24Hours, iLongestBurst)
        TotalBurstLengthCounts(1, True, iBurstFrequencySingleChannel, iLongestBurst)
        TotalBurstLengthCounts(24, True, iBurstLengthFrequencySingleChannel24Hours, iLongestBurst)
        OutFile = New System.IO.StreamWriter(ssavefile)
        OutFile.WriteLine("BurstLength [excluding self-comments]" & vbTab & "1 hour gap burst frequency" & vbTab & "1 day gap burst frequency" & vbTab & "1 hour gap, single channel burst frequency" & vbTab & "1 day gap, single channel burst frequency")
        For i As Integer = 0 To iLongestBurst
            If (iBurstFrequency(i) + iBurstLengthFrequency24Hours(i) + iBurstFrequencySingleChannel(i) + iBurstLengthFrequencySingleChannel24Hours(i)) > 0 Then OutFile.WriteLine(i & vbTab & iBurstFrequency(i) & vbTab & iBurstLengthFrequency24Hours(i) & vbTab & iBurstFrequencySingleChannel(i) & vbTab & iBurstLengthFrequencySingleChannel24Hours(i))
        Next
        ' The overflow row is written only when the 24-hour, any-channel column has an overflow
        ' count, and it then carries all four overflow bins.
        If iBurstLengthFrequency24Hours(iMaxBursts) > 0 Then OutFile.WriteLine(iMaxBursts & "+" & vbTab & iBurstFrequency(iMaxBursts) & vbTab & iBurstLengthFrequency24Hours(iMaxBursts) & vbTab & iBurstFrequencySingleChannel(iMaxBursts) & vbTab & iBurstLengthFrequencySingleChannel24Hours(iMaxBursts))
        OutFile.Close()

    End Sub

End Class
