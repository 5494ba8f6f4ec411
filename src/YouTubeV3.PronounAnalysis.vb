Partial Module YouTubeV3

    Public Sub YouTubePronounsTimeSeriesAnalysis(ByRef sPronounsByVideoFile As String, ByVal iMinComments As Integer, ByRef sSaveFile As String)
        'Read in the data about pronouns from the by video file created in YouTubePronounAnalysis()
        Dim iVideoMax As Integer = i_CountLinesInFile(sPronounsByVideoFile, False) + 1
        Dim iVideoCommentCount(iVideoMax) As Integer
        Dim iVideoCount As Integer
        Dim sVideoChannelId(iVideoMax) As String
        Dim sVideoChannelName(iVideoMax) As String
        Dim fPronounProp(iVideoMax) As Double
        Dim dPublished(iVideoMax) As Date
        YouTubeReadPronounResults(sPronounsByVideoFile, iVideoCommentCount, iVideoCount, sVideoChannelId, sVideoChannelName, dPublished, fPronounProp)

        'Index and sort the videos
        Dim iIndex(iVideoMax) As Integer
        ' Every later read goes through iIndex, so after the sort the videos are visited in
        ' channel then date order.
        For i As Integer = 1 To iVideoCount
            iIndex(i) = i
        Next i
        'sort the videos by channel and then by publication date
        QuickSortStringWithDateViaIndex(sVideoChannelId, dPublished, iIndex, 1, iVideoCount)

        'Now Spearman each channel's videos as a time-series
        Dim iChannelCount As Integer 'this counts only videos passing the iMinComments threshold
        ' These arrays are reused for every channel. Only the first iChannelCount slots are
        ' refilled, and later slots keep values from earlier channels.
        Dim fRank(iVideoCount) As Double
        Dim fRankPron(iVideoCount) As Double
        Dim oStream As System.IO.StreamWriter = New System.IO.StreamWriter(sSaveFile)
        oStream.WriteLine("ChannelId" & vbTab & "ChannelName" & vbTab & "VideosWith" & iMinComments & "Comments" & vbTab & "Spearman")
        For i As Integer = 1 To iVideoCount
            If iVideoCommentCount(iIndex(i)) >= iMinComments Then
                iChannelCount += 1
                ' Within a channel the videos are in date order, so the rank is the video's
                ' position in time among the qualifying videos. The correlation therefore measures
                ' a trend in the pronoun share over time and is positive when the share rises.
                fRank(iChannelCount) = iChannelCount
                fRankPron(iChannelCount) = fPronounProp(iIndex(i))
            End If
            ' This boundary test relies on the sort keeping each channel's videos next to each
            ' other. OrElse stops the look-ahead at the last video, so the final channel is always
            ' written.
            If i = iVideoCount OrElse sVideoChannelId(iIndex(i)) <> sVideoChannelId(iIndex(i + 1)) Then
                'a new channel, so calculate and save the Spearman for the last one
                Dim fSpearman As Double
                ' At least three qualifying videos are needed. A channel with none still gets a
                ' row, with count 0 and Spearman 0.
                If iChannelCount > 2 Then
                    fSpearman = Stats.f_SpearmanCorrelation(fRank, fRankPron, iChannelCount, -1)
                Else
                    'Too many missing values to produce a meaningful Spearman, so set it as zero
                    fSpearman = 0
                End If
                oStream.WriteLine(sVideoChannelId(iIndex(i)) & vbTab & sVideoChannelName(iIndex(i)) & vbTab & iChannelCount & vbTab & Format(fSpearman, "0.000000"))
                iChannelCount = 0
            End If
        Next i
        oStream.Close()
    End Sub

    Private Sub YouTubeReadPronounResults(ByRef sPronounsByVideoFile As String, ByRef iVidCommentCount() As Integer, ByRef iVidCount As Integer, ByRef sVidChannelId() As String, ByRef sVidChannelName() As String, ByRef dPublished() As Date, ByRef fVidPronounProp() As Double)
        Dim iChannelIdColumn As Integer = 4
        Dim iChannelNameColumn As Integer = 5
        Dim iNonTrivialCommentsColumn As Integer = 15
        ' These are zero-based positions in the header written by YouTubeSavePronounsByVid: 1 is
        ' Posted, 4 Channel, 5 ChannelName, 15 NonTrivialComments and 16 IProp. The time series
        ' therefore follows the first-person singular share.
        Dim iPronounPropColumn As Integer = 16
        Dim iPublishedColumn As Integer = 1

        Dim sPronounsByVideoStream As System.IO.StreamReader = New System.IO.StreamReader(sPronounsByVideoFile)
        ' The first line is the header and is discarded.
        Dim sLine As String = sPronounsByVideoStream.ReadLine()
        Dim sField() As String
        sLine = sPronounsByVideoStream.ReadLine()
        Do Until sLine Is Nothing
            sField = sLine.Split(vbTab)
            ' Rows with fewer than 17 fields are skipped rather than raising an error.
            If UBound(sField) >= iPronounPropColumn Then
                iVidCount += 1
                iVidCommentCount(iVidCount) = CInt(sField(iNonTrivialCommentsColumn))
                sVidChannelId(iVidCount) = sField(iChannelIdColumn)
                sVidChannelName(iVidCount) = sField(iChannelNameColumn)
                ' Posted was written with the "General date" format, which depends on the current
                ' culture, so the file must be read under the same culture settings.
                dPublished(iVidCount) = Date.Parse(sField(iPublishedColumn))
                ' This is an implicit string-to-Double conversion. It also uses the current
                ' culture and throws on non-numeric text.
                fVidPronounProp(iVidCount) = sField(iPronounPropColumn)
            End If
            sLine = sPronounsByVideoStream.ReadLine
        Loop
        sPronounsByVideoStream.Close()
    End Sub
    Public Sub YouTubePronounAnalysis(ByRef sCommentFileList() As String, ByRef sVideoFile As String, ByVal iMinComments As Integer, ByRef sBaseSaveFile As String, ByRef frmSearch As Search)
        'Counts the 1st, 2nd, and 3rd-person singular and plural pronouns used in the comments
        '1) Read in the video file and build an array on video published date and ID for indexing 
        '2) Loop through sCommentFileList, loading each batch of comments and keeping a running tally for each video of the number of uses of pronouns that are non-trivial, i.e., more than just the pronoun
        '3) Save the total non-trivial comments for each video plus the proportion of uses of I, you, he, she, it, we, they of the total non-trivial uses, by video and by channel

        'Read in the video IDs to a trie for indexing
        Dim iVideoMax As Integer = 100000
        ' Without a video file the arrays start at a fixed 100000 slots and no video info is
        ' loaded, so titles, channels and dates stay empty.
        If sVideoFile <> "" Then
            ' The +100 leaves slack beyond the line count.
            iVideoMax = (i_CountLinesInFile(sVideoFile, False)) + 100
        End If
        Dim sVideoId(iVideoMax) As String
        Dim iVideoIdLessPtr(iVideoMax) As Integer
        Dim iVideoIdMorePtr(iVideoMax) As Integer
        Dim iVideoIdCount As Integer

        'Read in the info on each video, indexing by VideoId
        Dim sVideoTitle(iVideoMax) As String
        Dim sVideoDescription(iVideoMax) As String
        Dim sVideoChannel(iVideoMax) As String
        Dim sVideoChannelName(iVideoMax) As String
        Dim dVideoDate(iVideoMax) As Date
        frmSearch.Text = "Reading video info..."
        System.Windows.Forms.Application.DoEvents()
        If sVideoFile <> "" Then
            YouTubeLoadVideoInfo(sVideoFile, sVideoId, iVideoIdLessPtr, iVideoIdMorePtr, iVideoIdCount, iVideoMax, sVideoTitle, sVideoDescription, sVideoChannel, sVideoChannelName, dVideoDate)
        End If

        'Now loop through the comments, categorising them by pronouns
        'These variables store values on the numbers of uses of pronouns that are non-trivial, i.e., more than just the pronoun
        Dim iVideoIComments(iVideoMax) As Integer
        Dim iVideoYouComments(iVideoMax) As Integer
        Dim iVideoYouAndVocComments(iVideoMax) As Integer
        Dim iVideoHeComments(iVideoMax) As Integer
        Dim iVideoSheComments(iVideoMax) As Integer
        Dim iVideoItComments(iVideoMax) As Integer
        Dim iVideoWeComments(iVideoMax) As Integer
        Dim iVideoTheyComments(iVideoMax) As Integer
        Dim iVideoNonTrivialComments(iVideoMax) As Integer
        Dim iVideoComments(iVideoMax) As Integer
        ' The starting size is kept so that growth during comment classification can be detected
        ' below.
        Dim iVideoMaxLast As Integer = iVideoMax
        frmSearch.Text = "Classifying comments on " & iVideoIdCount & " videos..."
        System.Windows.Forms.Application.DoEvents()
        For i As Integer = 0 To UBound(sCommentFileList)
            YouTubeRecordPronouns(sCommentFileList(i), sVideoId, iVideoIdLessPtr, iVideoIdMorePtr, iVideoIdCount, iVideoMax, iVideoComments, iVideoIComments, iVideoYouComments, iVideoYouAndVocComments, iVideoHeComments, iVideoSheComments, iVideoItComments, iVideoWeComments, iVideoTheyComments, iVideoNonTrivialComments, frmSearch)
        Next i
        ' iVideoMax is passed ByRef to YouTubeRecordPronouns and may have grown there. The info
        ' arrays it was not given are resized here so every index up to iVideoIdCount stays valid
        ' in the save routines.
        If iVideoMax > iVideoMaxLast Then
            ReDim Preserve sVideoTitle(iVideoMax), sVideoDescription(iVideoMax), sVideoChannel(iVideoMax), sVideoChannelName(iVideoMax), dVideoDate(iVideoMax)
        End If

        'Set up a file to record the non-trivial counts for each video
        Dim dMostRecentVideo As Date = d_MostRecentDate(dVideoDate, 1, iVideoIdCount)
        'Produce two versions, one with no time threshold and one with a threshold set one month before the most recent video
        Dim sByVideoFile As String = sBaseSaveFile & "ByVideo.txt"
        Dim sByVideo1MonthsFile As String = sBaseSaveFile & "ByVideo1Months.txt"
        ' Days from now to 31 days before the newest video, usually negative. With now on day 100
        ' and the newest video on day 90, the cut-off is day 59 and this gives -41. The save
        ' routines then keep only videos dated no more than 41 days before now, that is, the last
        ' 31 days up to the newest video. With no video date known there is no cut-off (0).
        Dim iOneMonth As Integer = If(dMostRecentVideo = Nothing, 0, DateDiff(DateInterval.Day, Now(), dMostRecentVideo.AddDays(-31)))


        YouTubeSavePronounsByVid(sVideoId, iVideoIdCount, iVideoComments, iVideoIComments, iVideoYouComments, iVideoYouAndVocComments, iVideoHeComments, iVideoSheComments, iVideoItComments, iVideoWeComments, iVideoTheyComments, iVideoNonTrivialComments, sVideoTitle, sVideoDescription, sVideoChannel, sVideoChannelName, dVideoDate, 0, sByVideoFile, frmSearch)
        YouTubeSavePronounsByVid(sVideoId, iVideoIdCount, iVideoComments, iVideoIComments, iVideoYouComments, iVideoYouAndVocComments, iVideoHeComments, iVideoSheComments, iVideoItComments, iVideoWeComments, iVideoTheyComments, iVideoNonTrivialComments, sVideoTitle, sVideoDescription, sVideoChannel, sVideoChannelName, dVideoDate, iOneMonth, sByVideo1MonthsFile, frmSearch)

        'Now round up the videos into channels
        Dim sByChannelFile As String = sBaseSaveFile & "ByChannel.txt"
        Dim sByChannel1MonthsFile As String = sBaseSaveFile & "ByChannel1Months.txt"
        YouTubeSavePronounsByChannel(sVideoId, iVideoIdCount, iVideoComments, iVideoIComments, iVideoYouComments, iVideoYouAndVocComments, iVideoHeComments, iVideoSheComments, iVideoItComments, iVideoWeComments, iVideoTheyComments, iVideoNonTrivialComments, sVideoChannel, sVideoChannelName, dVideoDate, iMinComments, 0, sByChannelFile, frmSearch)
        YouTubeSavePronounsByChannel(sVideoId, iVideoIdCount, iVideoComments, iVideoIComments, iVideoYouComments, iVideoYouAndVocComments, iVideoHeComments, iVideoSheComments, iVideoItComments, iVideoWeComments, iVideoTheyComments, iVideoNonTrivialComments, sVideoChannel, sVideoChannelName, dVideoDate, iMinComments, iOneMonth, sByChannel1MonthsFile, frmSearch)
    End Sub
    Public Function d_MostRecentDate(ByRef dDate() As Date, ByVal iFirst As Integer, ByVal iLast As Integer) As Date
        'Find the most recent date in the array dDate()
        If iLast < iFirst Then
            ' For a Date, Nothing is Date.MinValue. It is returned for an empty range, for example
            ' when no video file was loaded and iVideoIdCount is 0.
            Return Nothing
        End If
        Dim dMostRecentDate As Date = dDate(iFirst)
        For i As Integer = iFirst + 1 To iLast
            If dDate(i) > dMostRecentDate Then
                dMostRecentDate = dDate(i)
            End If
        Next i
        Return dMostRecentDate
    End Function
    Private Sub YouTubeLoadVideoInfo(ByRef sVideoFile As String, ByRef sVideoId() As String, ByRef iVideoIdLessPtr() As Integer, ByRef iVideoIdMorePtr() As Integer, ByRef iVideoIdCount As Integer, ByRef iVideoMax As Integer, ByRef sVideoTitle() As String, ByRef sVideoDescription() As String, ByRef sVideoChannel() As String, ByRef sVideoChannelName() As String, ByRef dVideoDate() As Date)
        'Set up a trie to index the videoId and then assign all the attributes to the array by index 
        '1 VideoId
        '2 Posted
        '3 Channel
        '4 ChannelName
        '5 Title
        '6 Description
        Dim sVideoStream As System.IO.StreamReader = New System.IO.StreamReader(sVideoFile)
        ' The first line is the header and is discarded.
        Dim sLine As String = sVideoStream.ReadLine
        Dim sField() As String
        Dim iVideoIndex As Integer
        sLine = sVideoStream.ReadLine()
        Do Until sLine Is Nothing
            sField = sLine.Split(vbTab)
            ' Fields 1 to 6 are needed, and field 0 is not used. Shorter rows are skipped.
            If UBound(sField) >= 6 Then
                'store the attributes that we need
                If iVideoIdCount = iVideoMax Then
                    'double the size of the relevant arrays
                    iVideoMax = iVideoMax * 2
                    ReDim Preserve sVideoId(iVideoMax), iVideoIdLessPtr(iVideoMax), iVideoIdMorePtr(iVideoMax), sVideoTitle(iVideoMax), sVideoDescription(iVideoMax), sVideoChannel(iVideoMax), sVideoChannelName(iVideoMax), dVideoDate(iVideoMax)
                End If

                ' This is the video's position in the id tree, and the same index addresses all
                ' the parallel attribute arrays.
                iVideoIndex = i_GetTriePositionForString(sField(1), sVideoId, iVideoIdLessPtr, iVideoIdMorePtr, iVideoIdCount, False)
                sVideoTitle(iVideoIndex) = sField(5)
                ReplaceEscapedCharactersInWordFairlyComplete(sVideoTitle(iVideoIndex))
                sVideoDescription(iVideoIndex) = sField(6)
                ReplaceEscapedCharactersInWordFairlyComplete(sVideoDescription(iVideoIndex))
                sVideoChannel(iVideoIndex) = sField(3)
                sVideoChannelName(iVideoIndex) = sField(4)
                ReplaceEscapedCharactersInWordFairlyComplete(sVideoChannelName(iVideoIndex))
                dVideoDate(iVideoIndex) = d_GetISO8601Date(sField(2))
            End If
            sLine = sVideoStream.ReadLine
        Loop
        sVideoStream.Close()
    End Sub
    ''' <summary>
    ''' This is the same as the Date version but keeps Posted as raw text with no date parsing. The
    ''' two overloads differ only in the type of the last parameter.
    ''' </summary>
    Private Sub YouTubeLoadVideoInfo(ByRef sVideoFile As String, ByRef sVideoId() As String, ByRef iVideoIdLessPtr() As Integer, ByRef iVideoIdMorePtr() As Integer, ByRef iVideoIdCount As Integer, ByRef iVideoMax As Integer, ByRef sVideoTitle() As String, ByRef sVideoDescription() As String, ByRef sVideoChannel() As String, ByRef sVideoChannelName() As String, ByRef sVideoDate() As String)
        'Set up a trie to index the videoId and then assign all the attributes to the array by index 
        '1 VideoId
        '2 Posted
        '3 Channel
        '4 ChannelName
        '5 Title
        '6 Description
        Dim sVideoStream As System.IO.StreamReader = New System.IO.StreamReader(sVideoFile)
        Dim sLine As String = sVideoStream.ReadLine
        Dim sField() As String
        Dim iVideoIndex As Integer
        sLine = sVideoStream.ReadLine()
        Do Until sLine Is Nothing
            sField = sLine.Split(vbTab)
            If UBound(sField) >= 6 Then
                'store the attributes that we need
                If iVideoIdCount = iVideoMax Then
                    'double the size of the relevant arrays
                    iVideoMax = iVideoMax * 2
                    ReDim Preserve sVideoId(iVideoMax), iVideoIdLessPtr(iVideoMax), iVideoIdMorePtr(iVideoMax), sVideoTitle(iVideoMax), sVideoDescription(iVideoMax), sVideoChannel(iVideoMax), sVideoChannelName(iVideoMax), sVideoDate(iVideoMax)
                End If

                iVideoIndex = i_GetTriePositionForString(sField(1), sVideoId, iVideoIdLessPtr, iVideoIdMorePtr, iVideoIdCount, False)
                sVideoTitle(iVideoIndex) = sField(5)
                ReplaceEscapedCharactersInWordFairlyComplete(sVideoTitle(iVideoIndex))
                sVideoDescription(iVideoIndex) = sField(6)
                ReplaceEscapedCharactersInWordFairlyComplete(sVideoDescription(iVideoIndex))
                sVideoChannel(iVideoIndex) = sField(3)
                sVideoChannelName(iVideoIndex) = sField(4)
                ReplaceEscapedCharactersInWordFairlyComplete(sVideoChannelName(iVideoIndex))
                sVideoDate(iVideoIndex) = sField(2)
            End If
            sLine = sVideoStream.ReadLine
        Loop
        sVideoStream.Close()
    End Sub
    Private Sub YouTubeSavePronounsByVid(ByRef sVideoId() As String, ByRef iVideoIdCount As Integer, ByRef iVideoComments() As Integer, ByRef iVideoIComments() As Integer, ByRef iVideoYouComments() As Integer, ByRef iVideoYouAndVocComments() As Integer, ByRef iVideoHeComments() As Integer, ByRef iVideoSheComments() As Integer, ByRef iVideoItComments() As Integer, ByRef iVideoWeComments() As Integer, ByRef iVideoTheyComments() As Integer, ByRef iVideoNonTrivialComments() As Integer, ByRef sVideoTitle() As String, ByRef sVideoDescription() As String, ByRef sVideoChannel() As String, ByRef sVideoChannelName() As String, ByRef dVideoDate() As Date, ByVal iVideoAgeDaysMin As Integer, ByRef sSaveFile As String, ByRef frmSearch As Search)
        'Save pronoun use by video
        Dim oStream As System.IO.StreamWriter = New System.IO.StreamWriter(sSaveFile)     'the proportions of use of each pronoun are worked out as % of non-trivial comments
        ' YouTubeReadPronounResults reads these columns back by position, so the order here must
        ' stay in step with it.
        oStream.WriteLine("VideoId" & vbTab & "Posted" & vbTab & "Title" & vbTab & "Description" & vbTab & "Channel" & vbTab & "ChannelName" & vbTab & "Comments" & vbTab & "IComments" & vbTab & "YouComments" & vbTab & "YouAndVocativeComments" & vbTab & "HeComments" & vbTab & "SheComments" & vbTab & "ItComments" & vbTab & "WeComments" & vbTab & "TheyComments" & vbTab & "NonTrivialComments" & vbTab & "IProp" & vbTab & "YouProp" & vbTab & "YouAndVocProp" & vbTab & "HeProp" & vbTab & "SheProp" & vbTab & "ItProp" & vbTab & "WeProp" & vbTab & "TheyProp")
        For i As Integer = 1 To iVideoIdCount
            'iVideoAgeDaysMin can impose a date limit on the videos included
            If iVideoAgeDaysMin = 0 OrElse (DateDiff(DateInterval.Day, Now(), dVideoDate(i)) >= iVideoAgeDaysMin AndAlso DateDiff(DateInterval.Year, Now(), dVideoDate(i)) < 20) Then
                ' Videos with no non-trivial comments are left out, which also keeps the
                ' proportions below from dividing by zero.
                If iVideoNonTrivialComments(i) > 0 Then
                    'This video had some non-trivial pronoun comments
                    oStream.WriteLine(sVideoId(i) & vbTab & Format(dVideoDate(i), "General date") & vbTab & sVideoTitle(i) & vbTab & sVideoDescription(i) & vbTab & sVideoChannel(i) & vbTab & sVideoChannelName(i) & vbTab & iVideoComments(i) & vbTab & iVideoIComments(i) & vbTab & iVideoYouComments(i) & vbTab & iVideoYouAndVocComments(i) & vbTab & iVideoHeComments(i) & vbTab & iVideoSheComments(i) & vbTab & iVideoItComments(i) & vbTab & iVideoWeComments(i) & vbTab & iVideoTheyComments(i) & vbTab & iVideoNonTrivialComments(i) & vbTab & Format(CDbl(iVideoIComments(i)) / iVideoNonTrivialComments(i), "0.00000") & vbTab & Format(CDbl(iVideoYouComments(i)) / iVideoNonTrivialComments(i), "0.00000") & vbTab & Format(CDbl(iVideoYouAndVocComments(i)) / iVideoNonTrivialComments(i), "0.00000") & vbTab & Format(CDbl(iVideoHeComments(i)) / iVideoNonTrivialComments(i), "0.00000") & vbTab & Format(CDbl(iVideoSheComments(i)) / iVideoNonTrivialComments(i), "0.00000") & vbTab & Format(CDbl(iVideoItComments(i)) / iVideoNonTrivialComments(i), "0.00000") & vbTab & Format(CDbl(iVideoWeComments(i)) / iVideoNonTrivialComments(i), "0.00000") & vbTab & Format(CDbl(iVideoTheyComments(i)) / iVideoNonTrivialComments(i), "0.00000"))
                    If i Mod 1000 = 0 Then
                        frmSearch.Text = i & " comments processed"
                        Application.DoEvents()
                    End If
                End If
            End If
        Next i
        oStream.Close()
    End Sub

End Module
