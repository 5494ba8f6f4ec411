' Builds commenter statistics from tab-separated YouTube comment and video listing files.
' YouTubeCommenterStats runs a four-stage pipeline: count comments per author, copy the rows of
' frequent authors, sort them, then summarise each author. YouTubeMergeSummaryVideoDateTitle loads
' every video file into one shared trie with parallel detail arrays, then appends those details to
' each row of a comment file. YouTubeCommenterLongTermStats reads such a merged file, sorted so
' that each commenter's rows are contiguous, and writes one line per commenter. The trie arrays
' and their count are passed ByRef throughout, so a count is only valid alongside the arrays it
' was built with.
Imports System.IO

Partial Module YouTubeV3

    ''' <summary>
    ''' Returns True only when sWord occurs with no letter directly before or after it. For example,
    ''' with "cats and cat" and "cat", the match at 0 is rejected because "s" follows it; the search
    ''' then resumes from 1, finds 9, sees a space before it and the end of the string after it, and
    ''' returns True.
    ''' </summary>
    Public Function b_CommentContainsExactWord(ByRef sComment As String, ByRef sWord As String) As Boolean

        'Assumes that sComment and sWord have been cleaned and lower cased  
        Dim iWordLen As Integer = sWord.Length
        ' An empty comment, or one that does not contain the word at all, is rejected before the
        ' scan starts.
        If sComment.Length < 1 OrElse sComment.IndexOf(sWord) < 0 Then Return False
        Dim iPos As Integer = sComment.IndexOf(sWord)
        Do While iPos >= 0
            If iPos = 0 Then
                '0, so nothing at the start to check
            Else
                ' Only letters block a match, so digits, punctuation and spaces all count as word
                ' boundaries.
                If Char.IsLetter(sComment, iPos - 1) Then
                    'something letter before, so no match here
                    GoTo SkipNext
                End If
            End If
            'check end
            If iPos + iWordLen = sComment.Length Then
                'end of line so success
                Return True
            Else
                ' Any exception while checking the following character ends the whole search with
                ' False rather than trying later matches.
                Try
                    If Not Char.IsLetter(sComment, iPos + iWordLen) Then
                        'something other than letter after, so success
                        Return True
                    End If
                Catch ex As Exception
                    Return False
                End Try
            End If
' Each retry searches from one past the current start, so overlapping occurrences are also tested.
SkipNext:
            iPos = sComment.IndexOf(sWord, iPos + 1)
        Loop
        Return False

    End Function
    ''' <summary>
    ''' Writes one row per commenter, with comment, video and channel counts, the days from first to
    ''' last comment and the median gap in days between video publication and comment. Because a row
    ''' is flushed only when the author ID changes, the input must already be grouped by author.
    ''' </summary>
    Sub YouTubeCommenterLongTermStats(ByRef sCommentSortedWithVidInfoFile As String, ByRef sSaveFile As String, ByRef frmSearch As Search)
        'Commenter file must be joined with video info so that the video codes are in the first three columns 
        Const iVideoIdCol As Integer = 2
        ' The column numbers assume the layout produced by YouTubeAddVidInfoToFile, where the
        ' video date and channel columns are appended after the original comment columns.
        Const iCommentDateCol As Integer = 4
        Const iAuthorNameCol As Integer = 7
        Const iAuthorUrlCol As Integer = 8
        Const iVideoDateCol As Integer = 15
        Const iVChannelIdCol As Integer = 18
        Const iVChannelNameCol As Integer = 19
        ' Rows need more than 19 fields, so index 19, the channel name, exists.
        Const iMinColCount As Integer = 19
        Dim sLine As String
        Dim sLineParts() As String
        Dim sFirstDate As String, sLastDate As String
        Dim sCommenterName As String, sCommenterFirstChannel As String, sCommenterId As String
        Dim iGapCount As Integer
        ' The gap array and both tries begin at fixed sizes and are doubled on demand below, so
        ' one prolific commenter cannot overrun them.
        Dim iGapMax As Integer = 100000
        Dim iGapDays(iGapMax) As Integer
        Dim dtPubDate As DateTime
        Dim dtCommentDate As DateTime
        Dim tsGap As TimeSpan
        Dim iChannelMax As Integer = 1000
        Dim sChannelId(iChannelMax) As String
        Dim iChannelLessPtr(iChannelMax) As Integer
        Dim iChannelMorePtr(iChannelMax) As Integer
        Dim iChannelCount As Integer
        Dim iVideoMax As Integer = 100000
        Dim sVideoId(iVideoMax) As String
        Dim iVideoLessPtr(iVideoMax) As Integer
        Dim iVideoMorePtr(iVideoMax) As Integer
        Dim iVideoCount As Integer
        Dim tsrIn As New StreamReader(sCommentSortedWithVidInfoFile)
        Dim tswOut As New StreamWriter(sSaveFile)
        'Output header
        tswOut.WriteLine("CommenterName" & ControlChars.Tab & "CommenterID" & ControlChars.Tab & "FirstChannel" & ControlChars.Tab &
                         "Comments" & ControlChars.Tab & "Videos" & ControlChars.Tab &
                         "Channels" & ControlChars.Tab & "DaysCommentingFirstToLast" & ControlChars.Tab & "MedianPublishCommentGap")

        sLine = tsrIn.ReadLine
        ' Skips the header only when the file is not empty.
        If sLine IsNot Nothing Then sLine = tsrIn.ReadLine  'Remove header row
        Do While sLine IsNot Nothing
            sLineParts = sLine.Split(ControlChars.Tab)
            If UBound(sLineParts) >= iMinColCount Then
                ' Stripping the channel URL prefix leaves the bare ID, so it can be compared with
                ' the video's channel ID in column 18.
                sLineParts(iAuthorUrlCol) = sLineParts(iAuthorUrlCol).Replace("http://www.youtube.com/channel/", "")
                ' On the first row sCommenterId is Nothing, which VB compares as an empty string,
                ' so this branch runs and the write call finds a zero gap count and outputs
                ' nothing.
                If sCommenterId <> sLineParts(iAuthorUrlCol) Then
                    YouTubeCommenterLongTermStatsWriteDataLine(iGapDays, iGapCount, sFirstDate, sLastDate, sCommenterId, iChannelCount, iVideoCount, sCommenterName, sCommenterFirstChannel, tswOut)
                    sCommenterName = sLineParts(iAuthorNameCol)
                    sCommenterFirstChannel = sLineParts(iVChannelNameCol)
                    sCommenterId = sLineParts(iAuthorUrlCol)
                    sFirstDate = ""
                    sLastDate = ""
                    iGapCount = 0
                    ' The tries are cleared rather than reallocated, so any capacity gained for an
                    ' earlier commenter is kept.
                    SetTrieToZero(iVideoLessPtr, iVideoMorePtr, iVideoCount)
                    SetTrieToZero(iChannelLessPtr, iChannelMorePtr, iChannelCount)
                End If
                ' Comments on the commenter's own channel are left out of every statistic, but the
                ' commenter's name and first channel still come from the first row even if that
                ' row is such a comment.
                If sLineParts(iVChannelIdCol) <> sCommenterId Then
                    'Comment is not on own video
                    If sFirstDate = "" OrElse String.Compare(sFirstDate, sLineParts(iCommentDateCol)) > 0 Then sFirstDate = sLineParts(iCommentDateCol)
                    ' First and last dates are chosen by text comparison, so they match
                    ' chronological order only for date strings that sort as text.
                    If sLastDate = "" OrElse String.Compare(sLastDate, sLineParts(iCommentDateCol)) < 0 Then sLastDate = sLineParts(iCommentDateCol)
                    ' The check comes before the increment because entries are stored from index 1
                    ' and slot 0 is never used.
                    If iGapCount = iGapMax Then
                        iGapMax = iGapMax * 2
                        ReDim Preserve iGapDays(iGapMax)
                    End If
                    dtCommentDate = DateTime.Parse(sLineParts(iCommentDateCol))
                    dtPubDate = DateTime.Parse(sLineParts(iVideoDateCol))
                    ' TimeSpan.Days drops the fractional day, so a comment made 1 day 23 hours
                    ' after publication gives a gap of 1.
                    tsGap = dtCommentDate.Subtract(dtPubDate)
                    iGapCount += 1
                    iGapDays(iGapCount) = tsGap.Days
                    ' Capacity is checked before the trie call, because that call may add an entry
                    ' and advance iChannelCount.
                    If iChannelCount = iChannelMax Then
                        iChannelMax = iChannelMax * 2
                        ReDim Preserve sChannelId(iChannelMax)
                        ReDim Preserve iChannelLessPtr(iChannelMax)
                        ReDim Preserve iChannelMorePtr(iChannelMax)
                    End If
                    ' Called for its side effect of recording the channel; the returned position
                    ' is not needed, only the distinct count.
                    i_GetTriePositionForString(sLineParts(iVChannelIdCol), sChannelId, iChannelLessPtr, iChannelMorePtr, iChannelCount, False)
                    If iVideoCount = iVideoMax Then
                        iVideoMax = iVideoMax * 2
                        ReDim Preserve sVideoId(iVideoMax)
                        ReDim Preserve iVideoLessPtr(iVideoMax)
                        ReDim Preserve iVideoMorePtr(iVideoMax)
                    End If
                    i_GetTriePositionForString(sLineParts(iVideoIdCol), sVideoId, iVideoLessPtr, iVideoMorePtr, iVideoCount, False)

                End If
            End If
            sLine = tsrIn.ReadLine
        Loop
        ' The last commenter has no following author change to trigger its row, so it is flushed
        ' here.
        YouTubeCommenterLongTermStatsWriteDataLine(iGapDays, iGapCount, sFirstDate, sLastDate, sCommenterId, iChannelCount, iVideoCount, sCommenterName, sCommenterFirstChannel, tswOut)
        tsrIn.Close()
        tswOut.Close()
    End Sub


    ''' <summary>
    ''' Writes nothing when iGapCount is zero, which covers the initial call and commenters whose
    ''' only comments were on their own channel.
    ''' </summary>
    Private Sub YouTubeCommenterLongTermStatsWriteDataLine(ByRef iGapDays() As Integer, ByRef iGapCount As Integer, ByRef sFirstDate As String, ByRef sLastDate As String, ByRef sCommenterId As String, ByRef iChannelCount As Integer, ByRef iVideoCount As Integer, ByRef sCommenterName As String, ByRef sCommenterFirstChannel As String, ByRef swOut As StreamWriter)

        ' A positive gap count guarantees both date strings were set, so the parses below receive
        ' real values.
        If iGapCount > 0 Then
            Dim dtFirstDate As DateTime = DateTime.Parse(sFirstDate)
            Dim dtLastDate As DateTime = DateTime.Parse(sLastDate)
            Dim tsCommentingTimeSpan As TimeSpan = dtLastDate.Subtract(dtFirstDate)
            ' The Comments column is the gap count, because exactly one gap is recorded for each
            ' counted comment; the median is computed by Stats.f_Median over the first iGapCount
            ' entries and shown with two decimals.
            swOut.WriteLine(sCommenterName & ControlChars.Tab & sCommenterId & ControlChars.Tab & sCommenterFirstChannel & ControlChars.Tab &
                            iGapCount & ControlChars.Tab & iVideoCount & ControlChars.Tab &
                            iChannelCount & ControlChars.Tab & tsCommentingTimeSpan.Days & ControlChars.Tab & Format(Stats.f_Median(iGapDays, iGapCount), "0.00"))
        End If

    End Sub

    ''' <summary>
    ''' Loads every video file in the folder into one set of parallel arrays keyed by a trie, then
    ''' appends each video's date, title, description and channel to the matching rows of the
    ''' comment summary file.
    ''' </summary>
    Sub YouTubeMergeSummaryVideoDateTitle(ByRef sCommentSummaryFile As String, ByRef sVideoFolder As String, ByRef sSaveFile As String, ByRef frmSearch As Search)
        Const iVideoIDCol As Integer = 2
        ' iVideoMax is passed ByRef to the loader with the arrays, so capacity changes made while
        ' loading are kept together.
        Dim iVideoMax As Integer = 1000000
        Dim sVideoId(iVideoMax) As String
        Dim iLessPtr(iVideoMax) As Integer, iMorePtr(iVideoMax) As Integer
        Dim iIndex As Integer
        Dim sVideoDate(iVideoMax) As String, sVideoTitle(iVideoMax) As String, sVideoDescription(iVideoMax) As String
        Dim sVideoChannelId(iVideoMax) As String, sVideoChannelName(iVideoMax) As String

        YouTubeLoadVideoInfoAllFiles(sVideoFolder, sVideoId, iLessPtr, iMorePtr, iIndex, iVideoMax, sVideoTitle, sVideoDescription, sVideoChannelId, sVideoChannelName, sVideoDate, frmSearch)
        YouTubeAddVidInfoToFile(sCommentSummaryFile, iVideoIDCol, sVideoId, iLessPtr, iMorePtr, iIndex, sVideoTitle, sVideoDescription, sVideoChannelId, sVideoChannelName, sVideoDate, sSaveFile, frmSearch)

    End Sub


    ''' <summary>
    ''' Copies the input to sSaveFile, adding five video columns from the lookup arrays to each row
    ''' whose video ID is found.
    ''' </summary>
    Sub YouTubeAddVidInfoToFile(ByRef sFileWithVideoIdCol As String, ByVal iVideoIDCol As Integer, ByRef sVideoId() As String, ByRef iVideoIdLessPtr() As Integer, ByRef iVideoIdMorePtr() As Integer, ByRef iVideoIdCount As Integer, ByRef sVideoTitle() As String, ByRef sVideoDescription() As String, ByRef sVideoChannelId() As String, ByRef sVideoChannelName() As String, ByRef sVideoDate() As String, ByRef sSaveFile As String, ByRef frmSearch As Search)
        Dim tsrIn As New StreamReader(sFileWithVideoIdCol)
        Dim tswOut As New StreamWriter(sSaveFile)
        Dim sLine As String
        Dim sLineParts() As String
        Dim iLoc As Integer
        Dim i As Integer = 0
        sLine = tsrIn.ReadLine
        If sLine IsNot Nothing Then
            ' The header gets five new column names to match the five values appended to matched
            ' rows.
            tswOut.WriteLine(sLine & ControlChars.Tab & "VidDate" & ControlChars.Tab & "Title" & ControlChars.Tab & "Descr" & ControlChars.Tab & "ChannelId" & ControlChars.Tab & "ChannelName")
            sLine = tsrIn.ReadLine
        End If
        Do While sLine IsNot Nothing
            i += 1
            ' The form title is refreshed every 1000 rows, and DoEvents keeps the window
            ' responsive during long files.
            If frmSearch IsNot Nothing AndAlso i Mod 1000 = 0 Then
                frmSearch.Text = i & " videos checked "
                Application.DoEvents()
            End If
            sLineParts = sLine.Split(ControlChars.Tab)
            ' Only rows whose video field is exactly 11 characters are written at all; other rows
            ' are dropped from the output.
            If UBound(sLineParts) >= iVideoIDCol AndAlso sLineParts(iVideoIDCol).Length = 11 Then
                ' The True flag makes this a lookup, and the position returned indexes the
                ' parallel detail arrays filled while loading.
                iLoc = i_GetTriePositionForString(sLineParts(iVideoIDCol), sVideoId, iVideoIdLessPtr, iVideoIdMorePtr, iVideoIdCount, True)
                If iLoc > 0 Then
                    tswOut.WriteLine(sLine & ControlChars.Tab & sVideoDate(iLoc) & ControlChars.Tab & sVideoTitle(iLoc) & ControlChars.Tab & sVideoDescription(iLoc) & ControlChars.Tab & sVideoChannelId(iLoc) & ControlChars.Tab & sVideoChannelName(iLoc))
                Else
                    ' Rows with a well-formed but unknown video ID are kept unchanged, so the
                    ' output can have rows of different widths.
                    tswOut.WriteLine(sLine)
                End If
            End If
            sLine = tsrIn.ReadLine
        Loop
        tsrIn.Close()
        tswOut.Close()


    End Sub
    ''' <summary>
    ''' Every file matching "*videos.txt" is loaded into the same arrays, and the ByRef count
    ''' carries on from file to file.
    ''' </summary>
    Sub YouTubeLoadVideoInfoAllFiles(ByRef sVideoFolder As String, ByRef sVideoId() As String, ByRef iVideoIdLessPtr() As Integer, ByRef iVideoIdMorePtr() As Integer, ByRef iVideoIdCount As Integer, ByRef iVideoMax As Integer, ByRef sVideoTitle() As String, ByRef sVideoDescription() As String, ByRef sVideoChannelId() As String, ByRef sVideoChannelName() As String, ByRef sVideoDate() As String, ByRef frmSearch As Search)
        Dim sFiles() As String
        Dim i As Integer

        sFiles = Directory.GetFiles(sVideoFolder, "*videos.txt")
        For i = 0 To UBound(sFiles)
            If frmSearch IsNot Nothing Then
                ' Progress is shown as a one-based file number out of the total.
                frmSearch.Text = i + 1 & "/" & UBound(sFiles) + 1 & ": Reading " & sFiles(i)
                Application.DoEvents()
            End If
            YouTubeLoadVideoInfo(sFiles(i), sVideoId, iVideoIdLessPtr, iVideoIdMorePtr, iVideoIdCount, iVideoMax, sVideoTitle, sVideoDescription, sVideoChannelId, sVideoChannelName, sVideoDate)
        Next


    End Sub


    ''' <summary>
    ''' Each stage writes a file named from sBaseSaveFile without its extension, and the next stage
    ''' reads that file.
    ''' </summary>
    Sub YouTubeCommenterStats(ByRef sFolder As String, ByRef iCommentFreqMin As Integer, ByRef sBaseSaveFile As String, ByRef frmSearch As Search)
        Const iAuthorURLCol As Integer = 8
        Dim sFiles() As String
        Dim sCommSelectSaveFile As String
        Dim sCommSelectSortedSaveFile As String
        Dim sCommSelectSummaSaveFile As String
        Dim i As Integer
        sFiles = Directory.GetFiles(sFolder, "*comments.txt")
        ' Returning early here means the form is not touched when there are no comment files.
        If sFiles.Length = 0 Then Exit Sub
        Dim iCommentMax As Integer = 1000000
        Dim sCommenter(iCommentMax) As String, iLessPtr(iCommentMax) As Integer, iMorePtr(iCommentMax) As Integer, iFreq(iCommentMax) As Integer
        ' Output a general commenter frequency table
        frmSearch.Text = "1) Read commenter files and count commenter frequencies"
        Application.DoEvents()
        Dim iCommentCount As Integer
        For i = 0 To UBound(sFiles)
            ' Column 8 is the same author URL column as iAuthorURLCol, so the frequency table and
            ' the later selection use the same key.
            ReadColumnOfFileAndCountFreq(sFiles(i), 8, sCommenter, iLessPtr, iMorePtr, iFreq, iCommentCount, iCommentMax)
        Next
        SortAndWriteFrequencyTable(sCommenter, "Commenter", iFreq, iCommentCount, s_ChopFileNameExtension(sBaseSaveFile) & "CommenterFreq.txt")
        ' Save all comments of frequent commenters
        frmSearch.Text = "2) Save selected commenters"
        Application.DoEvents()
        sCommSelectSaveFile = s_ChopFileNameExtension(sBaseSaveFile) & "SelectedCommenters.txt"
        ' The frequency trie from stage 1 is reused as a read-only lookup to keep only authors
        ' with at least iCommentFreqMin comments.
        YouTubeSaveSelectedCommenters(sFiles, iAuthorURLCol, iCommentFreqMin, sCommenter, iLessPtr, iMorePtr, iFreq, iCommentCount, sCommSelectSaveFile)
        frmSearch.Text = "3) Sort selected commenters"
        Application.DoEvents()
        sCommSelectSortedSaveFile = s_ChopFileNameExtension(sBaseSaveFile) & "SelectedCommentersSorted.txt"
        ' Sorts the selected rows by the author column, then by column 4, the comment date, so
        ' each author's rows are contiguous for summarising.
        ReadFileSortSaveFileStringDate(sCommSelectSaveFile, iAuthorURLCol, 4, sCommSelectSortedSaveFile)
        frmSearch.Text = "4) Summarise selected commenters"
        Application.DoEvents()
        sCommSelectSummaSaveFile = s_ChopFileNameExtension(sBaseSaveFile) & "SelectedCommentersSummary.txt"
        ' Passes column 0 as the channel or search column, 2 as video, 4 as published date and 7
        ' as author name.
        SummariseCommenters(sCommSelectSortedSaveFile, iAuthorURLCol, 4, 0, 2, 7, sCommSelectSummaSaveFile)

    End Sub
    ''' <summary>
    ''' Expects rows grouped by author, and writes one row per author when the author changes and
    ''' once more at the end.
    ''' </summary>
    Sub SummariseCommenters(ByRef sSortedSelectedCommentersFile As String, ByVal iAuthorURLCol As Integer, ByVal iCommentPublishedCol As Integer, ByVal iChannelOrSearchCol As Integer, ByVal iVideoCol As Integer, ByVal iCommentAuthorNameCol As Integer, ByRef sSelectedCommentersSummaryFile As String)
        ' Summarises commenters calculating the longevity and channel and video diversity
        ' Input columns have different defaults in YouTube versions 2 and 3
        Dim sLine As String
        Dim sParts() As String
        ' The author name column is not part of this check; with the caller's values, column 8
        ' already covers column 7.
        Dim iMinColCount As Integer = System.Math.Max(System.Math.Max(System.Math.Max(iAuthorURLCol, iCommentPublishedCol), iChannelOrSearchCol), iVideoCol)
        Dim iVideoMax As Integer = 1000
        Dim sVideos(iVideoMax) As String, iVideoLessPtr(iVideoMax) As Integer, iVideoMorePtr(iVideoMax) As Integer
        Dim iVideoCount As Integer
        Dim iChannelMax As Integer = 1000
        Dim sChannels(iChannelMax) As String, iChannelLessPtr(iChannelMax) As Integer, iChannelMorePtr(iChannelMax) As Integer
        Dim iChannelCount As Integer
        Dim sFirstCommenting As String, sLastCommenting As String, sAuthorName As String, sAuthorLink As String
        Dim iCommentContributions As Integer
        Dim tsrIn As New StreamReader(sSortedSelectedCommentersFile)
        Dim tswOut As New StreamWriter(sSelectedCommentersSummaryFile)

        sLine = tsrIn.ReadLine
        ' Discards the header; the second read gets the first data row.
        sLine = tsrIn.ReadLine
        tswOut.WriteLine("Commenter" & ControlChars.Tab & "CommenterName" & ControlChars.Tab & "Comments" & ControlChars.Tab & "Videos" & ControlChars.Tab & "Channels" & ControlChars.Tab & "First" & ControlChars.Tab & "Last")
        Do While sLine IsNot Nothing
            sParts = sLine.Split(ControlChars.Tab)
            If UBound(sParts) >= iMinColCount Then
                ' sAuthorLink starts as Nothing, which VB compares as an empty string, so the
                ' first row always enters this branch.
                If sParts(iAuthorURLCol) <> sAuthorLink Then
                    'The if condition reports the data to this point as a record and resets all totals and flags for a new author
                    'The first time through the row variables are "" so nothing is reported
                    If iCommentContributions > 0 Then
                        tswOut.WriteLine(sAuthorLink & ControlChars.Tab & sAuthorName & ControlChars.Tab & iCommentContributions & ControlChars.Tab & iVideoCount & ControlChars.Tab & iChannelCount & ControlChars.Tab & sFirstCommenting & ControlChars.Tab & sLastCommenting)
                        ' Counts and dates are reset only after a report, so on the first author
                        ' change the initial zero state is used as it is.
                        SetTrieToZero(iChannelLessPtr, iChannelMorePtr, iChannelCount)
                        SetTrieToZero(iVideoLessPtr, iVideoMorePtr, iVideoCount)
                        sFirstCommenting = "" : sLastCommenting = ""
                        iCommentContributions = 0
                    End If
                    sAuthorLink = sParts(iAuthorURLCol)
                    sAuthorName = sParts(iCommentAuthorNameCol)
                End If
                'Each row is a comment by the current author
                iCommentContributions += 1
                If iChannelCount = iChannelMax Then
                    iChannelMax = iChannelMax * 2
                    ReDim Preserve sChannels(iChannelMax)
                    ReDim Preserve iChannelLessPtr(iChannelMax)
                    ReDim Preserve iChannelMorePtr(iChannelMax)
                End If
                ' Capacity was doubled just before this call, because the call may add a distinct
                ' value and advance the count.
                i_GetTriePositionForString(sParts(iChannelOrSearchCol), sChannels, iChannelLessPtr, iChannelMorePtr, iChannelCount, False)
                If iVideoCount = iVideoMax Then
                    iVideoMax = iVideoMax * 2
                    ReDim Preserve sVideos(iVideoMax)
                    ReDim Preserve iVideoLessPtr(iVideoMax)
                    ReDim Preserve iVideoMorePtr(iVideoMax)
                End If
                i_GetTriePositionForString(sParts(iVideoCol), sVideos, iVideoLessPtr, iVideoMorePtr, iVideoCount, False)
                ' The earliest and latest dates are taken by text comparison, so the date format
                ' must sort as text.
                If sFirstCommenting = "" OrElse String.Compare(sParts(iCommentPublishedCol), sFirstCommenting) < 0 Then sFirstCommenting = sParts(iCommentPublishedCol)
                If sLastCommenting = "" OrElse String.Compare(sParts(iCommentPublishedCol), sLastCommenting) > 0 Then sLastCommenting = sParts(iCommentPublishedCol)
            End If
            sLine = tsrIn.ReadLine
        Loop
        ' The final author is not reported in the loop, so report it here
        If iCommentContributions > 0 Then tswOut.WriteLine(sAuthorLink & ControlChars.Tab & sAuthorName & ControlChars.Tab & iCommentContributions & ControlChars.Tab & iVideoCount & ControlChars.Tab & iChannelCount & ControlChars.Tab & sFirstCommenting & ControlChars.Tab & sLastCommenting)
        tsrIn.Close()
        tswOut.Close()
    End Sub

    ''' <summary>
    ''' Streams every comment file again and copies rows whose author has at least iCommentFreqMin
    ''' comments in the frequency table.
    ''' </summary>
    Sub YouTubeSaveSelectedCommenters(ByRef sFiles() As String, ByVal iAuthorURLCol As Integer, ByVal iCommentFreqMin As Integer, ByRef sAuthorChannel() As String, ByRef iAuthorChannelLessPtr() As Integer, ByRef iAuthorChannelMorePtr() As Integer, ByRef iAuthorChannelFreq() As Integer, ByVal iAuthorChannelCount As Integer, ByRef sSelectedCommentersFile As String)
        'Saves all comments by frequent commenters to the given file
        Dim tswOut As New StreamWriter(sSelectedCommentersFile)
        Dim sLine As String
        Dim sLineParts() As String
        ' iAuthorChannelCount is taken ByVal, so lookups here cannot change the caller's count.
        Dim tsrIn As StreamReader, iAuthorId As Integer
        Dim i As Integer
        For i = 0 To UBound(sFiles)
            tsrIn = New StreamReader(sFiles(i))
            sLine = tsrIn.ReadLine
            ' The header comes from the first file only, with the CommentPosterInfo column name
            ' removed; headers of later files are skipped.
            If sLine IsNot Nothing AndAlso i = 0 Then tswOut.WriteLine(sLine.Replace(ControlChars.Tab & "CommentPosterInfo", ""))
            If sLine IsNot Nothing Then sLine = tsrIn.ReadLine
            Do While sLine IsNot Nothing
                sLineParts = sLine.Split(ControlChars.Tab)
                If UBound(sLineParts) >= iAuthorURLCol Then
                    ' A lookup with True; a position of zero or less means the author is not in
                    ' the frequency table and the row is skipped.
                    iAuthorId = i_GetTriePositionForString(sLineParts(iAuthorURLCol), sAuthorChannel, iAuthorChannelLessPtr, iAuthorChannelMorePtr, iAuthorChannelCount, True)
                    If iAuthorId > 0 Then
                        If iAuthorChannelFreq(iAuthorId) >= iCommentFreqMin Then tswOut.WriteLine(sLine)
                    End If
                End If
                sLine = tsrIn.ReadLine
            Loop
            tsrIn.Close()
            ' DoEvents runs once per file, keeping the form responsive between files without
            ' slowing the row loop.
            Application.DoEvents()
        Next
        tswOut.Close()
    End Sub

End Module
