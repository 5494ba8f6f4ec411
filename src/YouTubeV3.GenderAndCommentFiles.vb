' Turns tab-separated YouTube video and comment files into summary tables. One path reads a video
' file into parallel per-video arrays and derives likes, dislikes and comments per view, plus
' dislikes per like. It then writes rows under Geomean, L95, U95 and N headers for categories 1 to
' 44 and for each loaded topic name, as a combined row and as F and M rows. A second path counts
' commenters whose first names appear in male or female name lists, for each run of comment lines
' sharing an 11-character video ID. The remaining methods filter or number comment lines by video
' ID, or replace the first two columns of comment lines with a channel ID and name found in a trie
' built from a video-to-channel file. Progress goes to the Search form's Text, and
' Application.DoEvents keeps that form responsive during long loops.
Imports System.IO
Imports System.Math

Partial Module YouTubeV3



    ''' <summary>
    ''' Entry point for the video analysis. Arrays are sized from the source file's line count,
    ''' filled by ReadYouTubeVideoInfoByChannel and then handed to
    ''' SummariseYouTubeVideoInfoByChannel, which writes the table to sTargetFile and reports
    ''' progress on frmSearch.
    ''' </summary>
    Public Sub YouTubeVideoInfoGenderByChannelTopicAnalysis(ByRef sSourceFile As String, _
                                                            ByVal iGenderCol As Integer, _
                                                            ByVal iViewsCol As Integer, _
                                                            ByVal iTopicIdsCol As Integer, _
                                                            ByVal iCategoryCol As Integer, _
                                                            ByRef sTargetFile As String, _
                                                            ByRef frmSearch As Search)
        'Analyses video information by channel/category/topic

        Dim iCount As Integer = i_CountLinesInFile(sSourceFile, False)
        ' Every per-video array is filled from index 1 up to the number of videos kept and slot 0
        ' stays unused; Dim x(iCount) gives indices 0 to iCount.
        Dim iViews(iCount) As Long
        Dim iGender(iCount) As Integer
        Dim iComments(iCount) As Integer
        Dim iLikes(iCount) As Integer
        Dim iDislikes(iCount) As Integer
        Dim iCategory(iCount) As Integer
        Dim sTitle(iCount) As String
        Dim sDescription(iCount) As String
        Dim sMainTopics(iCount) As String
        Dim sRelatedTopics(iCount) As String
        Dim fLikesPerView(iCount) As Double
        Dim fDislikesPerView(iCount) As Double
        Dim fCommentsPerView(iCount) As Double
        Dim fDislikesPerLike(iCount) As Double

        ' iCount is passed ByRef as iYouTubeVids, so after this call it holds the number of videos
        ' actually stored, not the line count, and the summary below scans only that many slots.
        ReadYouTubeVideoInfoByChannel(sSourceFile, iGenderCol, iViewsCol, iTopicIdsCol, iCategoryCol, iGender, iViews, iComments, iLikes, iDislikes, iCategory, sTitle, sDescription, sMainTopics, sRelatedTopics, fLikesPerView, fDislikesPerView, fCommentsPerView, fDislikesPerLike, iCount)
        SummariseYouTubeVideoInfoByChannel(iGender, iViews, iComments, iLikes, iDislikes, iCategory, sTitle, sDescription, sMainTopics, sRelatedTopics, fLikesPerView, fDislikesPerView, fCommentsPerView, fDislikesPerLike, iCount, sTargetFile, frmSearch)
    End Sub

    ''' <summary>
    ''' Parses the tab-separated source after its header and fills slot n of every array for the nth
    ''' accepted row. Missing numeric fields become -1, and each ratio is -1 unless both of its
    ''' inputs are usable, so the arrays can go straight to the summary.
    ''' </summary>
    Private Sub ReadYouTubeVideoInfoByChannel(ByRef sSourceFile As String, ByVal iGenderCol As Integer, ByVal iViewsCol As Integer, ByVal iTopicIdsCol As Integer, ByVal iCategoryCol As Integer, ByRef iGender() As Integer, ByRef iViews() As Long, ByRef iComments() As Integer, ByRef iLikes() As Integer, ByRef iDislikes() As Integer, ByRef iCategory() As Integer, ByRef sTitle() As String, ByRef sDescription() As String, ByRef sMainTopics() As String, ByRef sRelatedTopics() As String, ByRef fLikesPerView() As Double, ByRef fDislikesPerView() As Double, ByRef fCommentsPerView() As Double, ByRef fDislikesPerLike() As Double, ByRef iYouTubeVids As Integer)
        'iYouTubeVids returned as the number of IDs

        'iCategory is not compulsory, change result to zero if not present.
        Dim sLine As String
        Dim sLineParts() As String

        ' Likes, dislikes and comments are read from the three columns right after views, and
        ' related topics from the column right after main topics; title and description are fixed
        ' at columns 4 and 5.
        Dim iLikesViewsCol As Integer = iViewsCol + 1
        Dim iDislikesViewsCol As Integer = iViewsCol + 2
        Dim iCommentsViewsCol As Integer = iViewsCol + 3
        Dim iRelatedTopicIdsCol As Integer = iTopicIdsCol + 1
        Dim iTitleCol As Integer = 4
        Dim iDescriptionCol As Integer = 5

        ' The reader is closed at TidyUpAndExit on both the empty-file path and the normal path.
        Dim swIn As New StreamReader(sSourceFile)

        iYouTubeVids = 0
        sLine = swIn.ReadLine 'read header
        ' An empty file leaves iYouTubeVids at 0 and jumps straight to closing the reader.
        If sLine Is Nothing Then GoTo TidyUpAndExit
        sLine = swIn.ReadLine

        'Each YouTube video
        Do Until sLine Is Nothing
            sLineParts = sLine.Split(vbTab)
            ' A row with no related-topics field is skipped without taking a slot, so the filled
            ' slots stay contiguous from 1.
            If UBound(sLineParts) < iRelatedTopicIdsCol Then GoTo ReadNextLine

            iYouTubeVids = iYouTubeVids + 1
            ' Gender is +1 for "F" and -1 for "M". Any other value leaves the slot at its initial
            ' 0, so such videos appear only in the combined rows of the summary.
            Select Case sLineParts(iGenderCol)
                Case "F"
                    iGender(iYouTubeVids) = +1
                Case "M"
                    iGender(iYouTubeVids) = -1
            End Select
            ' Val reads the leading number, so "1234" gives 1234. An empty field gives the -1
            ' marker, which stays distinct from a real count of 0.
            If sLineParts(iViewsCol) <> "" Then
                iViews(iYouTubeVids) = Val(sLineParts(iViewsCol))
            Else
                iViews(iYouTubeVids) = -1
            End If
            If sLineParts(iLikesViewsCol) <> "" Then
                iLikes(iYouTubeVids) = Val(sLineParts(iLikesViewsCol))
            Else
                iLikes(iYouTubeVids) = -1
            End If
            If sLineParts(iDislikesViewsCol) <> "" Then
                iDislikes(iYouTubeVids) = Val(sLineParts(iDislikesViewsCol))
            Else
                iDislikes(iYouTubeVids) = -1
            End If
            If sLineParts(iCommentsViewsCol) <> "" Then
                iComments(iYouTubeVids) = Val(sLineParts(iCommentsViewsCol))
            Else
                iComments(iYouTubeVids) = -1
            End If
            ' A ratio needs views above zero and a count that is not the -1 marker. For example,
            ' 200 views and 10 likes give 0.05, while 0 views or an empty likes field give -1.
            If iViews(iYouTubeVids) > 0 And iLikes(iYouTubeVids) > -1 Then
                fLikesPerView(iYouTubeVids) = iLikes(iYouTubeVids) / iViews(iYouTubeVids)
            Else
                fLikesPerView(iYouTubeVids) = -1
            End If
            If iViews(iYouTubeVids) > 0 And iDislikes(iYouTubeVids) > -1 Then
                fDislikesPerView(iYouTubeVids) = iDislikes(iYouTubeVids) / iViews(iYouTubeVids)
            Else
                fDislikesPerView(iYouTubeVids) = -1
            End If
            If iViews(iYouTubeVids) > 0 And iComments(iYouTubeVids) > -1 Then
                fCommentsPerView(iYouTubeVids) = iComments(iYouTubeVids) / iViews(iYouTubeVids)
            Else
                fCommentsPerView(iYouTubeVids) = -1
            End If
            ' Dislikes per like divides by likes, so at least one like is required: 4 dislikes and
            ' 50 likes give 0.08, and 0 likes give -1.
            If iLikes(iYouTubeVids) > 0 And iDislikes(iYouTubeVids) > -1 Then
                fDislikesPerLike(iYouTubeVids) = iDislikes(iYouTubeVids) / iLikes(iYouTubeVids)
            Else
                fDislikesPerLike(iYouTubeVids) = -1
            End If

            ' An empty category keeps the slot at 0, which lies outside the 1 to 44 range scanned
            ' later, so such videos are counted only in topic rows.
            If sLineParts(iCategoryCol) <> "" Then
                iCategory(iYouTubeVids) = Val(sLineParts(iCategoryCol))
            End If
            ' Trim(Chr(34)) strips double quotes from both ends of each text field.
            sTitle(iYouTubeVids) = sLineParts(iTitleCol).Trim(Chr(34))
            sDescription(iYouTubeVids) = sLineParts(iDescriptionCol).Trim(Chr(34))
            sMainTopics(iYouTubeVids) = sLineParts(iTopicIdsCol).Trim(Chr(34))
            ' Topic lists are rewritten ByRef into the ",a,b," form that the summary's ",name,"
            ' search depends on.
            YouTubeTopicIdListConsolidate(sMainTopics(iYouTubeVids))

            sRelatedTopics(iYouTubeVids) = sLineParts(iRelatedTopicIdsCol).Trim(Chr(34))
            YouTubeTopicIdListConsolidate(sRelatedTopics(iYouTubeVids))


ReadNextLine:
            sLine = swIn.ReadLine()
        Loop
TidyUpAndExit:
        swIn.Close()
    End Sub


    ''' <summary>
    ''' Normalises a comma-separated topic ID list in place, so each ID is wrapped in commas and
    ''' listed once; an empty list stays empty. For example, "a, b,a" splits to "a", " b", "a",
    ''' trims to "a", "b", "a", blanks the first "a" because a later copy exists, and rebuilds as
    ''' ",b,a,".
    ''' </summary>
    Private Sub YouTubeTopicIdListConsolidate(ByRef sYouTubeTopicIDList As String)
        Dim iCounter1, iCounter2 As Integer
        Dim sTopicIDs() As String

        If sYouTubeTopicIDList = "" Then Exit Sub

        ' Without a comma the whole list is one ID, so it is trimmed and wrapped: " abc " becomes
        ' ",abc,".
        If sYouTubeTopicIDList.IndexOf(",") < 0 Then
            sYouTubeTopicIDList = "," & sYouTubeTopicIDList.Trim & ","
        Else
            sTopicIDs = sYouTubeTopicIDList.Split(",")
            For iCounter1 = 0 To UBound(sTopicIDs)
                ' Only entries containing a space are trimmed; all others are compared exactly as
                ' they are.
                If sTopicIDs(iCounter1).IndexOf(" ") >= 0 Then
                    sTopicIDs(iCounter1) = sTopicIDs(iCounter1).Trim
                End If
            Next
            ' An entry is blanked when any later entry equals it, so the last copy of each ID is
            ' kept and the order follows last occurrences.
            For iCounter1 = 0 To UBound(sTopicIDs) - 1
                For iCounter2 = iCounter1 + 1 To UBound(sTopicIDs)
                    If sTopicIDs(iCounter1) = sTopicIDs(iCounter2) Then
                        sTopicIDs(iCounter1) = ""
                        Exit For
                    End If
                Next iCounter2
            Next iCounter1
            ' Starting with a comma and adding one after each ID encloses every ID in commas.
            ' Empty entries, both those from ",," and the duplicates blanked above, are left out.
            sYouTubeTopicIDList = ","
            For iCounter1 = 0 To UBound(sTopicIDs)
                If sTopicIDs(iCounter1) <> "" Then
                    sYouTubeTopicIDList = sYouTubeTopicIDList & sTopicIDs(iCounter1) & ","
                End If
            Next iCounter1
        End If
    End Sub

    ''' <summary>
    ''' Writes the summary table: a header, then rows for categories 1 to 44, then rows for every
    ''' loaded topic name. For each group, matching videos with more than zero views are copied into
    ''' the scratch arrays from index 1. The number copied is passed with those arrays to
    ''' SummariseYouTubeVideoInfoForTopicByChannel, which writes one row.
    ''' </summary>
    Private Sub SummariseYouTubeVideoInfoByChannel(ByRef iGender() As Integer, _
                                                   ByRef iViews() As Long, _
                                                   ByRef iComments() As Integer, _
                                                   ByRef iLikes() As Integer, _
                                                   ByRef iDislikes() As Integer, _
                                                   ByRef iCategory() As Integer, _
                                                   ByRef sTitle() As String, _
                                                   ByRef sDescription() As String, _
                                                   ByRef sMainTopics() As String, _
                                                   ByRef sRelatedTopics() As String, _
                                                   ByRef fLikesPerView() As Double, _
                                                   ByRef fDislikesPerView() As Double, _
                                                   ByRef fCommentsPerView() As Double, _
                                                   ByRef fDislikesPerLike() As Double, _
                                                   ByVal iYouTubeVids As Integer, _
                                                   ByRef sTargetFile As String, _
                                                   ByRef frmSearch As Search)


        'Analyses video information by channel/category/topic
        Dim iTopicViews(iYouTubeVids) As Long
        ' The scratch arrays are sized to the video count because one group can hold every video.
        ' They are reused for each group; entries past the group's count are ignored, because only
        ' that count is passed on.
        Dim fTopicLikesPerView(iYouTubeVids) As Double
        Dim fTopicDislikesPerView(iYouTubeVids) As Double
        Dim fTopicCommentsPerView(iYouTubeVids) As Double
        Dim fTopicDislikesPerLike(iYouTubeVids) As Double
        Dim iCategoryCounter, iCounter2, iCounter1, iYouTubeVidsCounter As Integer
        Dim sTopicCode As String

        Dim swOut As New StreamWriter(sTargetFile)
        ' The 22 header columns are the group label, the gender, and four values (mean, lower,
        ' upper, N) for each of the five measures written per row.
        swOut.WriteLine("Cat/topic" & _
                        vbTab & "Gender" & _
                        vbTab & "ViewsGeomean" & _
                        vbTab & "ViewsL95" & _
                        vbTab & "ViewsU95" & _
                        vbTab & "ViewsN" & _
                        vbTab & "LikesPerViewGeomean" & _
                        vbTab & "LikesL95" & _
                        vbTab & "LikesU95" & _
                        vbTab & "LikesN" & vbTab & "DislikesPerViewGeomean" & _
                        vbTab & "DislikesL95" & _
                        vbTab & "DislikesU95" & _
                        vbTab & "DislikesN" & _
                        vbTab & "CommentsPerViewGeomean" & _
                        vbTab & "CommentsL95" & _
                        vbTab & "CommentsU95" & _
                        vbTab & "CommentsN" & _
                        vbTab & "DislikesPerLikeGeomean" & _
                        vbTab & "DislikesPerLikeL95" & _
                        vbTab & "DislikesPerLikeU95" & _
                        vbTab & "DislikesPerLikeN")

        'Ones above level of broad videos collections
        For iCategoryCounter = 1 To 44
            ' The count is reset before each category, so the scratch arrays are refilled from
            ' index 1.
            iYouTubeVidsCounter = 0
            ' Showing the category number and calling DoEvents lets the form repaint during the
            ' long scan.
            frmSearch.Text = iCategoryCounter
            Application.DoEvents()
            ' A video enters any group only with views above zero; the gender splits and the topic
            ' rows apply the same filter.
            For iCounter1 = 1 To iYouTubeVids
                If iCategory(iCounter1) = iCategoryCounter Then

                    If iViews(iCounter1) > 0 Then
                        iYouTubeVidsCounter = iYouTubeVidsCounter + 1
                        iTopicViews(iYouTubeVidsCounter) = iViews(iCounter1)
                        fTopicLikesPerView(iYouTubeVidsCounter) = fLikesPerView(iCounter1)
                        fTopicDislikesPerView(iYouTubeVidsCounter) = fDislikesPerView(iCounter1)
                        fTopicCommentsPerView(iYouTubeVidsCounter) = fCommentsPerView(iCounter1)
                        fTopicDislikesPerLike(iYouTubeVidsCounter) = fDislikesPerLike(iCounter1)
                    End If
                End If
            Next
            ' F and M rows for a category are written only when the combined group found at least
            ' one video, so an empty category produces no rows. The split rows themselves are
            ' written even when their own count is 0.
            If iYouTubeVidsCounter > 0 Then
                ' The label ends in a tab with nothing after it, so combined rows have an empty
                ' Gender column, while split rows carry "F" or "M".
                sTopicCode = CStr(iCategoryCounter) & vbTab
                SummariseYouTubeVideoInfoForTopicByChannel(sTopicCode, iTopicViews, fTopicLikesPerView, fTopicDislikesPerView, fTopicCommentsPerView, fTopicDislikesPerLike, iYouTubeVidsCounter, swOut)

                'FEMALE
                iYouTubeVidsCounter = 0
                For iCounter1 = 1 To iYouTubeVids
                    If iCategory(iCounter1) = iCategoryCounter Then
                        If iViews(iCounter1) > 0 Then
                            ' Only videos coded +1 (source value "F") go into the female group;
                            ' the male pass below selects -1.
                            If iGender(iCounter1) = 1 Then
                                iYouTubeVidsCounter = iYouTubeVidsCounter + 1
                                iTopicViews(iYouTubeVidsCounter) = iViews(iCounter1)
                                fTopicLikesPerView(iYouTubeVidsCounter) = fLikesPerView(iCounter1)
                                fTopicDislikesPerView(iYouTubeVidsCounter) = fDislikesPerView(iCounter1)
                                fTopicCommentsPerView(iYouTubeVidsCounter) = fCommentsPerView(iCounter1)
                                fTopicDislikesPerLike(iYouTubeVidsCounter) = fDislikesPerLike(iCounter1)
                            End If
                        End If
                    End If
                Next
                sTopicCode = CStr(iCategoryCounter) & vbTab & "F"
                SummariseYouTubeVideoInfoForTopicByChannel(sTopicCode, iTopicViews, fTopicLikesPerView, fTopicDislikesPerView, fTopicCommentsPerView, fTopicDislikesPerLike, iYouTubeVidsCounter, swOut)


                'MALE
                iYouTubeVidsCounter = 0
                For iCounter1 = 1 To iYouTubeVids
                    If iCategory(iCounter1) = iCategoryCounter Then
                        If iViews(iCounter1) > 0 Then
                            If iGender(iCounter1) = -1 Then
                                iYouTubeVidsCounter = iYouTubeVidsCounter + 1
                                iTopicViews(iYouTubeVidsCounter) = iViews(iCounter1)
                                fTopicLikesPerView(iYouTubeVidsCounter) = fLikesPerView(iCounter1)
                                fTopicDislikesPerView(iYouTubeVidsCounter) = fDislikesPerView(iCounter1)
                                fTopicCommentsPerView(iYouTubeVidsCounter) = fCommentsPerView(iCounter1)
                                fTopicDislikesPerLike(iYouTubeVidsCounter) = fDislikesPerLike(iCounter1)
                            End If
                        End If
                    End If
                Next
                sTopicCode = CStr(iCategoryCounter) & vbTab & "M"
                SummariseYouTubeVideoInfoForTopicByChannel(sTopicCode, iTopicViews, fTopicLikesPerView, fTopicDislikesPerView, fTopicCommentsPerView, fTopicDislikesPerLike, iYouTubeVidsCounter, swOut)

            End If
        Next iCategoryCounter

        ' The topic loop reads the module-level igYouTubeTopicCount and sgYouTubeTopicName, and
        ' depends on LoadYouTubeTopicIDLists being called just before it.
        Dim sTopicSearch As String


        'Load in the topic name array
        LoadYouTubeTopicIDLists()

        'Now look at the topic lists
        For iCounter2 = 1 To igYouTubeTopicCount
            ' Wrapping the name in commas matches whole IDs in the normalised lists: ",abc," is
            ' found in ",abc,def," but not in ",abcd,".
            sTopicSearch = "," & sgYouTubeTopicName(iCounter2) & ","
            frmSearch.Text = sgYouTubeTopicName(iCounter2)
            Application.DoEvents()

            iYouTubeVidsCounter = 0

            For iCounter1 = 1 To iYouTubeVids
                ' A video joins the topic group if the name is in either its main or its related
                ' list; a video listing it in both is still copied once.
                If (sMainTopics(iCounter1).IndexOf(sTopicSearch) >= 0 _
                        Or sRelatedTopics(iCounter1).IndexOf(sTopicSearch) >= 0) _
                        And iViews(iCounter1) > 0 Then
                    iYouTubeVidsCounter = iYouTubeVidsCounter + 1
                    iTopicViews(iYouTubeVidsCounter) = iViews(iCounter1)
                    fTopicLikesPerView(iYouTubeVidsCounter) = fLikesPerView(iCounter1)
                    fTopicDislikesPerView(iYouTubeVidsCounter) = fDislikesPerView(iCounter1)
                    fTopicCommentsPerView(iYouTubeVidsCounter) = fCommentsPerView(iCounter1)
                    fTopicDislikesPerLike(iYouTubeVidsCounter) = fDislikesPerLike(iCounter1)
                End If
            Next
            ' Unlike categories, topic rows are written for every topic, including topics with no
            ' matching videos, so each topic yields exactly three rows.
            sTopicCode = sgYouTubeTopicName(iCounter2) & vbTab
            SummariseYouTubeVideoInfoForTopicByChannel(sTopicCode, iTopicViews, fTopicLikesPerView, fTopicDislikesPerView, fTopicCommentsPerView, fTopicDislikesPerLike, iYouTubeVidsCounter, swOut)


            'FEMALE
            iYouTubeVidsCounter = 0


            For iCounter1 = 1 To iYouTubeVids
                If (sMainTopics(iCounter1).IndexOf(sTopicSearch) >= 0 _
                   Or sRelatedTopics(iCounter1).IndexOf(sTopicSearch) >= 0) _
                   And iViews(iCounter1) > 0 Then
                    If iGender(iCounter1) = 1 Then
                        iYouTubeVidsCounter = iYouTubeVidsCounter + 1
                        iTopicViews(iYouTubeVidsCounter) = iViews(iCounter1)
                        fTopicLikesPerView(iYouTubeVidsCounter) = fLikesPerView(iCounter1)
                        fTopicDislikesPerView(iYouTubeVidsCounter) = fDislikesPerView(iCounter1)
                        fTopicCommentsPerView(iYouTubeVidsCounter) = fCommentsPerView(iCounter1)
                        fTopicDislikesPerLike(iYouTubeVidsCounter) = fDislikesPerLike(iCounter1)
                    End If
                End If
            Next
            sTopicCode = sgYouTubeTopicName(iCounter2) & vbTab & "F"
            SummariseYouTubeVideoInfoForTopicByChannel(sTopicCode, iTopicViews, fTopicLikesPerView, fTopicDislikesPerView, fTopicCommentsPerView, fTopicDislikesPerLike, iYouTubeVidsCounter, swOut)


            'MALE
            iYouTubeVidsCounter = 0
            For iCounter1 = 1 To iYouTubeVids
                If (sMainTopics(iCounter1).IndexOf(sTopicSearch) >= 0 _
                   Or sRelatedTopics(iCounter1).IndexOf(sTopicSearch) >= 0) _
                   And iViews(iCounter1) > 0 Then
                    If iGender(iCounter1) = -1 Then
                        iYouTubeVidsCounter = iYouTubeVidsCounter + 1
                        iTopicViews(iYouTubeVidsCounter) = iViews(iCounter1)
                        fTopicLikesPerView(iYouTubeVidsCounter) = fLikesPerView(iCounter1)
                        fTopicDislikesPerView(iYouTubeVidsCounter) = fDislikesPerView(iCounter1)
                        fTopicCommentsPerView(iYouTubeVidsCounter) = fCommentsPerView(iCounter1)
                        fTopicDislikesPerLike(iYouTubeVidsCounter) = fDislikesPerLike(iCounter1)
                    End If
                End If
            Next
            sTopicCode = sgYouTubeTopicName(iCounter2) & vbTab & "M"
            SummariseYouTubeVideoInfoForTopicByChannel(sTopicCode, iTopicViews, fTopicLikesPerView, fTopicDislikesPerView, fTopicCommentsPerView, fTopicDislikesPerLike, iYouTubeVidsCounter, swOut)

        Next iCounter2
        ' Closing the writer flushes the buffered rows to sTargetFile.
        swOut.Close()
        'End of topic analysis

    End Sub

    ''' <summary>
    ''' Passes the first iTopicVidsCount entries of each scratch array to
    ''' WoSandScopus.GeometricMeanCI64 (views, as Long) or WoSandScopus.GeometricMeanCI (the four
    ''' ratios). Each call gets the range 1 to the count, 0.05 and 0, and the values it returns are
    ''' written as one tab-separated row prefixed by sInfo.
    ''' </summary>
    Private Sub SummariseYouTubeVideoInfoForTopicByChannel(ByRef sInfo As String, ByRef iTopicViews() As Long, ByRef fTopicLikesPerView() As Double, ByRef fTopicDislikesPerView() As Double, ByRef fTopicCommentsPerView() As Double, ByRef fTopicDislikesPerLike() As Double, ByRef iTopicVidsCount As Integer, ByRef swOut As StreamWriter)

        ' 0.05 is the complement of the 95% level named in the L95 and U95 headers.
        Const dblConf95 As Double = 0.05 '95%

        Dim fMeanVideoViews As Double
        Dim fMeanVideoViews_L95 As Double
        Dim fMeanVideoViews_U95 As Double
        Dim iMeanVideoViews_N As Integer

        Dim fMeanLikesPerViewTopic As Double
        Dim fMeanLikesPerViewTopic_L95 As Double
        Dim fMeanLikesPerViewTopic_U95 As Double
        Dim iMeanLikesPerViewTopic_N As Integer

        Dim fMeanDislikesPerViewTopic As Double
        Dim fMeanDislikesPerViewTopic_L95 As Double
        Dim fMeanDislikesPerViewTopic_U95 As Double
        Dim iMeanDislikesPerViewTopic_N As Integer

        Dim fMeanCommentsPerViewTopic As Double
        Dim fMeanCommentsPerViewTopic_L95 As Double
        Dim fMeanCommentsPerViewTopic_U95 As Double
        Dim iMeanCommentsPerViewTopic_N As Integer

        Dim fMeanDislikesPerLikeTopic As Double
        Dim fMeanDislikesPerLikeTopic_L95 As Double
        Dim fMeanDislikesPerLikeTopic_U95 As Double
        Dim iMeanDislikesPerLikeTopic_N As Integer

        WoSandScopus.GeometricMeanCI64(iTopicViews, 1, iTopicVidsCount, dblConf95, 0, fMeanVideoViews, fMeanVideoViews_L95, fMeanVideoViews_U95, iMeanVideoViews_N)
        'Mean likes per view
        WoSandScopus.GeometricMeanCI(fTopicLikesPerView, 1, iTopicVidsCount, dblConf95, 0, fMeanLikesPerViewTopic, fMeanLikesPerViewTopic_L95, fMeanLikesPerViewTopic_U95, iMeanLikesPerViewTopic_N)
        'Mean dislikes per view
        WoSandScopus.GeometricMeanCI(fTopicDislikesPerView, 1, iTopicVidsCount, dblConf95, 0, fMeanDislikesPerViewTopic, fMeanDislikesPerViewTopic_L95, fMeanDislikesPerViewTopic_U95, iMeanDislikesPerViewTopic_N)
        'Mean comments per view
        WoSandScopus.GeometricMeanCI(fTopicCommentsPerView, 1, iTopicVidsCount, dblConf95, 0, fMeanCommentsPerViewTopic, fMeanCommentsPerViewTopic_L95, fMeanCommentsPerViewTopic_U95, iMeanCommentsPerViewTopic_N)
        'Mean dislikes per like
        WoSandScopus.GeometricMeanCI(fTopicDislikesPerLike, 1, iTopicVidsCount, dblConf95, 0, fMeanDislikesPerLikeTopic, fMeanDislikesPerLikeTopic_L95, fMeanDislikesPerLikeTopic_U95, iMeanDislikesPerLikeTopic_N)

        ' Views are written with two decimals and ratios with five, because ratios are small
        ' fractions such as 0.00312; each N is written as a whole number.
        swOut.WriteLine(sInfo & vbTab & Format(fMeanVideoViews, "0.00") & vbTab & _
                        Format(fMeanVideoViews_L95, "0.00") & vbTab & _
                        Format(fMeanVideoViews_U95, "0.00") & vbTab & _
                        iMeanVideoViews_N & vbTab & _
                        Format(fMeanLikesPerViewTopic, "0.00000") & vbTab & _
                        Format(fMeanLikesPerViewTopic_L95, "0.00000") & vbTab & _
                        Format(fMeanLikesPerViewTopic_U95, "0.00000") & vbTab & _
                        iMeanLikesPerViewTopic_N & vbTab & _
                        Format(fMeanDislikesPerViewTopic, "0.00000") & vbTab & _
                        Format(fMeanDislikesPerViewTopic_L95, "0.00000") & vbTab & _
                        Format(fMeanDislikesPerViewTopic_U95, "0.00000") & vbTab & _
                        iMeanDislikesPerViewTopic_N & vbTab & _
                        Format(fMeanCommentsPerViewTopic, "0.00000") & vbTab & _
                        Format(fMeanCommentsPerViewTopic_L95, "0.00000") & vbTab & _
                        Format(fMeanCommentsPerViewTopic_U95, "0.00000") & vbTab & _
                        iMeanCommentsPerViewTopic_N & vbTab & _
                        Format(fMeanDislikesPerLikeTopic, "0.00000") & vbTab & _
                        Format(fMeanDislikesPerLikeTopic_L95, "0.00000") & vbTab & _
                        Format(fMeanDislikesPerLikeTopic_U95, "0.00000") & vbTab & _
                        iMeanDislikesPerLikeTopic_N)
    End Sub

    ''' <summary>
    ''' Loads the female and male name lists once. It then classifies commenters for a single file,
    ''' or for every .txt file in the source file's folder, with all files sharing the loaded lists.
    ''' </summary>
    Public Sub GenderVideosByCommenters(ByRef sSourceFile As String, ByVal iCommenterNameCol As Integer, ByVal iVideoIdCol As Integer, ByRef sMaleFile As String, ByRef sFemaleFile As String, ByVal bRepeatForAllFilesInFolder As Boolean, ByRef sTargetFile As String, ByRef frmSearch As Search)

        'Updated 1-7-2018
        Dim sMaleNamesSortedLc(), sFemaleNamesSortedLc() As String
        Dim iMaleNamesCount, iFemaleNamesCount As Integer

        ReadAndSortTextFileLcTrim(sFemaleFile, sFemaleNamesSortedLc, iFemaleNamesCount)
        ReadAndSortTextFileLcTrim(sMaleFile, sMaleNamesSortedLc, iMaleNamesCount)

        ' In folder mode sTargetFile is not used. Each output path is the input's name without
        ' extension plus ".GenVids.txt", so "a.txt" gives "a.GenVids.txt".
        If bRepeatForAllFilesInFolder = True Then
            Dim iFileCounter As Integer
            Dim sFiles() As String

            'Get list of files
            sFiles = Directory.GetFiles(s_FolderOfFile(sSourceFile), "*.txt")

            For iFileCounter = 0 To UBound(sFiles)
                GenderVideosByCommenters(sFiles(iFileCounter), iCommenterNameCol, iVideoIdCol, sMaleNamesSortedLc, iMaleNamesCount, sFemaleNamesSortedLc, iFemaleNamesCount, s_ChopFileNameExtension(sFiles(iFileCounter)) & ".GenVids.txt", frmSearch)
                ' The form shows each file name after that file has been processed.
                frmSearch.Text = sFiles(iFileCounter)
                Application.DoEvents()
            Next iFileCounter
        Else
            GenderVideosByCommenters(sSourceFile, iCommenterNameCol, iVideoIdCol, sMaleNamesSortedLc, iMaleNamesCount, sFemaleNamesSortedLc, iFemaleNamesCount, sTargetFile, frmSearch)
        End If

    End Sub

    ''' <summary>
    ''' Streams a comment file grouped by video ID and collects the commenter names for each run of
    ''' consecutive lines with the same ID. It writes one row for a run when the ID changes, and
    ''' once more at the end. A video whose lines are not consecutive therefore produces more than
    ''' one row.
    ''' </summary>
    Private Sub GenderVideosByCommenters(ByRef sSourceFile As String, ByVal iCommenterNameCol As Integer, ByVal iVideoIdCol As Integer, ByRef sMaleNamesSortedLc() As String, ByVal iMaleNamesCount As Integer, ByRef sFemaleNamesSortedLc() As String, ByVal iFemaleNamesCount As Integer, ByRef sTargetFile As String, ByRef frmSearch As Search)

        ' Initial capacity of the name arrays; it doubles whenever a video's name count reaches
        ' it.
        Dim i_MaxCommentersPerVideo As Integer = 10000
        Dim sCommenterName(i_MaxCommentersPerVideo) As String
        Dim iCommenterNameLessPtr(i_MaxCommentersPerVideo), iCommenterNameMorePtr(i_MaxCommentersPerVideo) As Integer
        Dim iCommenterNameCount As Integer
        ' The highest column index a line must have for both the name and the video ID to be read.
        Dim iReqColCount As Integer = Max(iCommenterNameCol, iVideoIdCol)
        Dim sLine As String
        Dim sLineParts() As String
        Dim sLastVideoID As String

        Dim R As New StreamReader(sSourceFile)
        Dim W As New StreamWriter(sTargetFile)

        W.WriteLine("Video ID" & vbTab & "Female" & vbTab & "Male" & vbTab & "Unknown" & vbTab & "Gender" & vbTab & "FemaleP")
        sLine = R.ReadLine 'read header

        If sLine Is Nothing Then GoTo TidyUpAndExit
        sLine = R.ReadLine
        Do Until sLine Is Nothing

            sLineParts = sLine.Split(vbTab)
            If UBound(sLineParts) < iReqColCount Then GoTo NextLine
            ' Only video IDs exactly 11 characters long are accepted; every other line is skipped.
            If sLineParts(iVideoIdCol).Length <> 11 Then GoTo NextLine

            ' sLastVideoID starts as Nothing, which VB compares as equal to "", so the first ID
            ' only records itself and no empty row is written.
            If sLineParts(iVideoIdCol) <> sLastVideoID Then
                'New video
                If sLastVideoID <> "" Then
                    'Process previous video
                    YouTubeWriteVideoCommenterGenders(sLastVideoID, sCommenterName, iCommenterNameCount, sMaleNamesSortedLc, iMaleNamesCount, sFemaleNamesSortedLc, iFemaleNamesCount, W)
                    SetTrieToZero(iCommenterNameLessPtr, iCommenterNameMorePtr, iCommenterNameCount)

                End If
                sLastVideoID = sLineParts(iVideoIdCol)
            End If
            ' Checked before each insertion. When the count has reached capacity, all three arrays
            ' grow together with ReDim Preserve, for example from 10000 to 20000 slots, keeping
            ' the existing names and links.
            If iCommenterNameCount = i_MaxCommentersPerVideo Then
                i_MaxCommentersPerVideo = i_MaxCommentersPerVideo * 2
                ReDim Preserve sCommenterName(i_MaxCommentersPerVideo), iCommenterNameLessPtr(i_MaxCommentersPerVideo), iCommenterNameMorePtr(i_MaxCommentersPerVideo)
            End If
            ' The name, the trie arrays and iCommenterNameCount are passed ByRef.
            ' YouTubeWriteVideoCommenterGenders later reads entries 1 to iCommenterNameCount of
            ' sCommenterName as this video's names.
            i_GetTriePositionForString(sLineParts(iCommenterNameCol), sCommenterName, iCommenterNameLessPtr, iCommenterNameMorePtr, iCommenterNameCount, False)

NextLine:
            sLine = R.ReadLine
        Loop

        ' Writes the last run, since no ID change follows it.
        If sLastVideoID <> "" Then
            'Process previous video
            YouTubeWriteVideoCommenterGenders(sLastVideoID, sCommenterName, iCommenterNameCount, sMaleNamesSortedLc, iMaleNamesCount, sFemaleNamesSortedLc, iFemaleNamesCount, W)
        End If


TidyUpAndExit:
        ' Both files are closed on every path, including the empty-file jump.
        R.Close()
        W.Close()
    End Sub

    ''' <summary>
    ''' Classifies each collected commenter by first name: male list first, then female, otherwise
    ''' unknown, so a name in both lists counts as male. For example, 3 female, 1 male and 2 unknown
    ''' give Female 3, Male 1, Unknown 2, Gender 4 and FemaleP 0.7500; with no gendered names
    ''' FemaleP is -1.
    ''' </summary>
    Private Sub YouTubeWriteVideoCommenterGenders(ByRef sVideoId As String, ByRef sCommenterName() As String, ByRef iCommenterNameCount As Integer, ByRef sMaleNamesSortedLc() As String, ByVal iMaleNamesCount As Integer, ByRef sFemaleNamesSortedLc() As String, ByVal iFemaleNamesCount As Integer, ByRef swOut As StreamWriter)

        Dim iMale, iFemale, iUnknown, iCounter As Integer
        Dim fFemaleP As Double
        Dim sName As String

        For iCounter = 1 To iCommenterNameCount
            ' Lowercasing the extracted first name lets it be compared with the sorted lists
            ' loaded through ReadAndSortTextFileLcTrim.
            sName = s_ExtractFirstnameFromText(sCommenterName(iCounter), False).ToLower
            ' A position above 0 means the name was found; only entries 1 to the list count are
            ' searched.
            If i_FindStringPositionInSortedArray(sName, sMaleNamesSortedLc, 1, iMaleNamesCount) > 0 Then
                iMale = iMale + 1
            ElseIf i_FindStringPositionInSortedArray(sName, sFemaleNamesSortedLc, 1, iFemaleNamesCount) > 0 Then
                iFemale = iFemale + 1
            Else
                iUnknown = iUnknown + 1
            End If

        Next


        If (iMale + iFemale) > 0 Then
            fFemaleP = iFemale / (iMale + iFemale)
        Else
            fFemaleP = -1
        End If

        ' The Gender column holds the number of commenters of known gender (male plus female), not
        ' a label.
        swOut.WriteLine(sVideoId & vbTab & iFemale & vbTab & iMale & vbTab & iUnknown & vbTab & (iMale + iFemale) & vbTab & Format(fFemaleP, "0.0000"))

    End Sub

    ''' <summary>
    ''' Copies comment lines that begin with a listed video ID (v2 comments) or hold it as a whole
    ''' column (v3 comments, after two source columns) to sSaveFile. Every other non-blank line goes
    ''' to sSaveFile with "_bad.txt" appended, for example "out.txt_bad.txt".
    ''' </summary>
    Public Sub SelectOnlyValidComments(ByRef sIDFile As String, ByRef sCommentsFile As String, ByRef sSaveFile As String)

        '30 Oct 2009 Extracts comments from files downloaded from
        'API http://gdata.youtube.com/feeds/api/videos/"+apikey+"/comments?max-results=50&start-index="+startindex+"&v=1
        'if they are not here then they are put into a bad file.
        'These are then excluded from any future downloads

        Dim sVideoIDs() As String
        ' IDs are stored from index 1, and the array doubles when full, so 1001 IDs grow it to
        ' 2002 slots.
        ReDim sVideoIDs(1000)
        Dim sLine As String
        Dim iVideoIDCounter, iVideoIDs As Integer

        Dim sw1 As New StreamReader(sIDFile)
        sLine = sw1.ReadLine
        Do Until sLine Is Nothing
            ' Blank lines in the ID file are not stored as IDs.
            If sLine <> "" Then
                iVideoIDs = iVideoIDs + 1
                If iVideoIDs > UBound(sVideoIDs) Then ReDim Preserve sVideoIDs(iVideoIDs * 2)
                sVideoIDs(iVideoIDs) = sLine
            End If
            sLine = sw1.ReadLine
        Loop
        sw1.Close()
        Application.DoEvents()


        Dim sw2 As New StreamWriter(sSaveFile)
        Dim sw3 As New StreamWriter(sSaveFile & "_bad.txt")
        sw1 = New StreamReader(sCommentsFile)

        sLine = sw1.ReadLine
        Do Until sLine Is Nothing
            If sLine <> "" Then
                'Does line not contain a comment not already downloaded and thus duplicated
                For iVideoIDCounter = 1 To iVideoIDs
                    ' The ID must start the line or be a whole column. At the start, the ID may also be
                    ' only the start of a longer one. Each line is checked against every ID in turn.
                    If sLine.IndexOf(sVideoIDs(iVideoIDCounter)) = 0 OrElse sLine.IndexOf(vbTab & sVideoIDs(iVideoIDCounter) & vbTab) > 0 Then
                        sw2.WriteLine(sLine)
                        Exit For
                    End If
                Next iVideoIDCounter
                ' After Exit For the counter stays at the matching index; only a loop that ran to
                ' completion leaves it at iVideoIDs + 1. With no IDs loaded the loop never runs,
                ' the counter is 1, and every non-blank line goes to the bad file.
                If iVideoIDCounter = (iVideoIDs + 1) Then
                    sw3.WriteLine(sLine)
                End If
            End If
            sLine = sw1.ReadLine
        Loop
        sw1.Close()
        sw2.Close()
        sw3.Close()

    End Sub

    ''' <summary>
    ''' Prefixes each comment line with the number paired with the first listed video ID found in
    ''' it, and sends lines with no listed ID to a "_bad.txt" file named after sSaveFile. Each
    ''' non-blank line of the ID file must hold a number and an ID as its first two tab-separated
    ''' fields.
    ''' </summary>
    Public Sub NumberLinesInFileBasedOnVideoIDInLine(ByRef sCommentsFile As String, ByRef sNumberIDFile As String, ByRef sSaveFile As String)

        Dim sVideoIDs(), sNumbers() As String
        Dim sLine As String
        ReDim sVideoIDs(1000), sNumbers(1000)
        Dim sLineParts() As String

        Dim iVideoIDCounter, iVideoIDs As Integer

        Dim sw1 As New StreamReader(sNumberIDFile)
        sLine = sw1.ReadLine
        Do Until sLine Is Nothing
            If sLine <> "" Then
                sLineParts = sLine.Split(vbTab)
                iVideoIDs = iVideoIDs + 1
                ' Both arrays grow together, so a number and its ID keep the same index.
                If iVideoIDs > UBound(sVideoIDs) Then ReDim Preserve sVideoIDs(iVideoIDs * 2), sNumbers(iVideoIDs * 2)
                sNumbers(iVideoIDs) = sLineParts(0)
                sVideoIDs(iVideoIDs) = sLineParts(1)
            End If
            sLine = sw1.ReadLine
        Loop
        sw1.Close()
        Application.DoEvents()


        Dim sw2 As New StreamWriter(sSaveFile)
        Dim sw3 As New StreamWriter(sSaveFile & "_bad.txt")
        sw1 = New StreamReader(sCommentsFile)

        sLine = sw1.ReadLine
        Do Until sLine Is Nothing
            If sLine <> "" Then
                'Does line contain a video ID?
                For iVideoIDCounter = 1 To iVideoIDs
                    ' IndexOf > 0 requires the ID to occur after the first character, so an ID at
                    ' the very start of a line does not count. IDs are tried in file order and the
                    ' first found wins: with "7 abc" listed before "9 abcd", the line "x\tabcd" is
                    ' written as "7\tx\tabcd".
                    If sLine.IndexOf(sVideoIDs(iVideoIDCounter)) > 0 Then
                        sw2.WriteLine(sNumbers(iVideoIDCounter) & vbTab & sLine)
                        Exit For
                    End If
                Next iVideoIDCounter
                ' As in SelectOnlyValidComments, a counter of iVideoIDs + 1 means no ID matched.
                If iVideoIDCounter = (iVideoIDs + 1) Then
                    sw3.WriteLine(sLine) 'No video ID corresponding to ID number.
                End If
            End If
            sLine = sw1.ReadLine
        Loop
        sw1.Close()
        sw2.Close()
        sw3.Close()

    End Sub

    ''' <summary>
    ''' Rewrites a comment file so that its first two columns carry the channel ID and channel name
    ''' of each line's video, looked up from a video-to-channel file. The header's first two columns
    ''' are renamed ChannelId and ChannelName.
    ''' </summary>
    Public Sub YouTubeMatchVideoIDsWithChannelNames(ByRef sCommentsFile As String, _
                                                                               ByVal iComVideoIDCol As Integer, _
                                                                               ByRef sVideosAndChannelsFile As String, _
                                                                               ByVal iVidVideoIDCol As Integer, _
                                                                               ByVal iVidChanIDCol As Integer, _
                                                                               ByVal iVidChanNameCol As Integer, _
                                                                               ByRef sSaveFile As String, _
                                                                               ByRef frmSearch As Search)

        'Does not use arrays as key positions for trie as this does not scale
        Dim sVideoID(), sVideoChannelID(), sVideoChannelName() As String, iVideoIDLessPtr(), iVideoIDMorePtr() As Integer

        'Array sizes
        Dim iVideoIDCount, iVideoIDMax As Integer

        ' The form text reports the current phase, and DoEvents lets it repaint before the long
        ' load.
        frmSearch.Text = "Reading channels"
        Application.DoEvents()

        ' The video ID trie built here is searched below, and sVideoChannelID and sVideoChannelName
        ' are read at the positions that search returns.
        ReadTextIntoTriePlusTwoExtraColumns(sVideosAndChannelsFile, iVidVideoIDCol, iVidChanIDCol, iVidChanNameCol, sVideoID, iVideoIDLessPtr, iVideoIDMorePtr, iVideoIDCount, iVideoIDMax, sVideoChannelID, sVideoChannelName)

        Dim sLine As String
        Dim sLineParts() As String
        Dim iCounter, iCounter2 As Integer

        Dim R As New StreamReader(sCommentsFile)
        Dim W As New StreamWriter(sSaveFile)

        frmSearch.Text = "Matching channels..."
        Application.DoEvents()

        'Read and write header
        sLine = R.ReadLine
        ' The header must have at least two columns, since its first two fields are overwritten.
        ' For an empty file the loop below never runs and the output file is left empty.
        If sLine Is Nothing = False Then
            sLineParts = sLine.Split(vbTab)
            sLineParts(0) = "ChannelId"
            sLineParts(1) = "ChannelName"
            WriteArrayToTabSeparatedFile(sLineParts, W)
            sLine = R.ReadLine
        End If

        'Read main data
        Do Until sLine Is Nothing
            ' Lines with no field at the video ID column are left out of the output entirely,
            ' unlike unmatched lines, which are still written.
            sLineParts = sLine.Split(vbTab)

            'Only do if there are enough values on the line
            If UBound(sLineParts) >= iComVideoIDCol Then
                'Get trie position from video ID column
                iCounter = i_GetTriePositionForString(sLineParts(iComVideoIDCol), sVideoID, iVideoIDLessPtr, iVideoIDMorePtr, iVideoIDCount, True)


                ' A position above 0 indexes sVideoChannelID and sVideoChannelName for this video.
                ' Unmatched lines are still written, with their first two columns unchanged.
                If iCounter > 0 Then
                    'Copy channel ID and name into first two cols of file and write to the new file
                    sLineParts(0) = sVideoChannelID(iCounter)
                    sLineParts(1) = sVideoChannelName(iCounter)
                Else
                    'New and not yet in the trie
                    iCounter2 = iCounter2 + 1
                    ' iCounter2 counts unmatched lines, not distinct IDs, so an ID repeated on
                    ' five lines adds five; only the latest missing ID is shown.
                    frmSearch.Text = iCounter2 & " video IDs not found, including " & sLineParts(iComVideoIDCol)
                    Application.DoEvents()

                End If
                'Write line
                WriteArrayToTabSeparatedFile(sLineParts, W)
            End If
            sLine = R.ReadLine()
        Loop
        ' Closing the writer flushes all rewritten lines to sSaveFile.
        R.Close()
        W.Close()
    End Sub


End Module
