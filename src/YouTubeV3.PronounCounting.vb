' Counts pronoun use in YouTube comments and summarises it per channel. YouTubeRecordPronouns
' reads a tab-separated comment file and finds each comment's video through a trie over parallel
' per-video arrays. It then hands the text to CountPronounsInText, which raises per-video counters
' for comments containing I, you, he, she, it, we or they forms. YouTubeSavePronounsByChannel
' reads those counters, turns them into per-video shares of non-trivial comments, groups videos by
' channel, and writes one tab-separated row of statistics per channel. The word tests go through
' b_CommentContainsExactWord overloads, which try fixed casings of each word.
Partial Module YouTubeV3

    ''' <summary>
    ''' Writes one row per channel, built only from videos that pass the age and comment-count
    ''' filters, so a channel whose videos all fail gets no row. Every index from 1 to iVideoIdCount
    ''' must have a channel string, because the sort and the boundary test read all of them.
    ''' </summary>
    Private Sub YouTubeSavePronounsByChannel(ByRef sVideoId() As String, ByRef iVideoIdCount As Integer, ByRef iVideoComments() As Integer, ByRef iVideoIComments() As Integer, ByRef iVideoYouComments() As Integer, ByRef iVideoYouAndVocComments() As Integer, ByRef iVideoHeComments() As Integer, ByRef iVideoSheComments() As Integer, ByRef iVideoItComments() As Integer, ByRef iVideoWeComments() As Integer, ByRef iVideoTheyComments() As Integer, ByRef iVideoNonTrivialComments() As Integer, ByRef sVideoChannel() As String, ByRef sVideoChannelName() As String, ByRef dVideoDate() As Date, iNonTrivialCommentsMin As Integer, iVideoAgeDaysMin As Integer, ByRef sSaveFile As String, ByRef frmSearch As Search)
        'Me prepares an output file saving information about the percentage of comments concerning the observation of pronoun use, for groups of videos from the same channel.

        If iVideoIdCount < 1 Then Exit Sub

        ' iComC counts the qualifying videos of the current channel and is the 1-based slot used
        ' in the da arrays; it must be 0 at each channel start, which the reset after each written
        ' row ensures.
        Dim i, j, k, iChan, iChanC, iComC, iNonTriv As Integer

        'Sort the videos in channel order:
        Dim iIndx(iVideoIdCount) As Integer
        ' iIndx starts as the identity 1..n and is then reordered by channel, so sVideoChannel
        ' stays in place and iIndx(iCount) names the video at sorted position iCount; the loop
        ' relies on equal channels ending up next to each other.
        For i = 1 To iVideoIdCount
            iIndx(i) = i
        Next i
        Sort.QuickSortStringsViaIndex(sVideoChannel, iIndx, 1, iVideoIdCount)

        ' This StreamWriter constructor overwrites any existing file at sSaveFile.
        Dim srOutput As New System.IO.StreamWriter(sSaveFile)
        ' The column order here must match the WriteLine for each channel row, field for field.
        srOutput.WriteLine("Channel" & vbTab & "ChannelName" & vbTab & "Videos100Comments" & vbTab & "ICommentsSpCor" & vbTab & "YouCommentsSpCor" & vbTab & "YouAndVocCommentsSpCor" & vbTab & "HeCommentsSpCor" & vbTab & "SheCommentsSpCor" & vbTab & "ItCommentsSpCor" & vbTab & "WeCommentsSpCor" & vbTab & "TheyCommentsSpCor" & vbTab & "NonTrivialCommentsGeo" & vbTab & "IProp" & vbTab & "YouProp" & vbTab & "YouAndVocProp" & vbTab & "HeProp" & vbTab & "SheProp" & vbTab & "ItProp" & vbTab & "WeProp" & vbTab & "TheyProp" & vbTab & "NonTrivL95" & vbTab & "NonTrivU95" & vbTab & "IL95" & vbTab & "IU95" & vbTab & "YouL95" & vbTab & "YouU95" & vbTab & "YouAndVocL95" & vbTab & "YouAndVocU95" & vbTab & "HeL95" & vbTab & "HeU95" & vbTab & "SheL95" & vbTab & "SheU95" & vbTab & "ItL95" & vbTab & "ItU95" & vbTab & "WeL95" & vbTab & "WeU95" & vbTab & "TheyL95" & vbTab & "TheyU95" & vbTab & "NonTrivLogSD" & vbTab & "ISD" & vbTab & "YouSD" & vbTab & "YouAndVocSD" & vbTab & "HeSD" & vbTab & "SheSD" & vbTab & "ItSD" & vbTab & "WeSD" & vbTab & "TheySD")

        ' Slots are filled from 1 by iComC and reused for every channel, so entries past iComC can
        ' still hold an earlier channel's values; every Stats call is given iComC as the count.
        Dim daVidNonTrivComs(iVideoIdCount), daVidIProp(iVideoIdCount), daVidYou(iVideoIdCount), daVidYouAndVoc(iVideoIdCount) As Double
        Dim daVidVidHe(iVideoIdCount), daVidShe(iVideoIdCount), daVidIt(iVideoIdCount), daVidWe(iVideoIdCount), daVidThey(iVideoIdCount) As Double

        For iCount = 1 To iVideoIdCount
            i = iIndx(iCount)
            ' Every 1000 videos the form title shows progress, and DoEvents lets the form repaint
            ' and handle input during a long run.
            If iCount Mod 1000 = 0 Then
                frmSearch.Text = iCount & " videos processed"
                Application.DoEvents()
            End If
            'The restrictions on the days since the video is uploaded are dead easy:
            If iVideoAgeDaysMin = 0 OrElse (DateDiff(DateInterval.Day, dVideoDate(i), Now) >= iVideoAgeDaysMin AndAlso DateDiff(DateInterval.Year, dVideoDate(i), Now) < 20) Then
                ' Reached only when iVideoAgeDaysMin is 0 (age filter off), or when the video is
                ' at least that many days old and DateDiff counts fewer than 20 calendar-year
                ' boundaries since its date. The > 0 test keeps the divisions below from dividing
                ' by zero even when iNonTrivialCommentsMin is 0.
                If iVideoNonTrivialComments(i) >= iNonTrivialCommentsMin AndAlso iVideoNonTrivialComments(i) > 0 Then
                    iComC += 1
                    daVidNonTrivComs(iComC) = iVideoNonTrivialComments(i)
                    ' Each share is pronoun comments over non-trivial comments: 40 non-trivial
                    ' comments with 10 containing an I-word gives 0.25. Because
                    ' CountPronounsInText raises pronoun counters only for comments it also counts
                    ' as non-trivial, these shares stay between 0 and 1.
                    daVidIProp(iComC) = iVideoIComments(i) / iVideoNonTrivialComments(i)
                    daVidYou(iComC) = iVideoYouComments(i) / iVideoNonTrivialComments(i)
                    daVidYouAndVoc(iComC) = iVideoYouAndVocComments(i) / iVideoNonTrivialComments(i)
                    daVidVidHe(iComC) = iVideoHeComments(i) / iVideoNonTrivialComments(i)
                    daVidShe(iComC) = iVideoSheComments(i) / iVideoNonTrivialComments(i)
                    daVidIt(iComC) = iVideoItComments(i) / iVideoNonTrivialComments(i)
                    daVidWe(iComC) = iVideoWeComments(i) / iVideoNonTrivialComments(i)
                    daVidThey(iComC) = iVideoTheyComments(i) / iVideoNonTrivialComments(i)
                End If
            End If
            ' A channel group ends at the last sorted video or where the next sorted video's
            ' channel differs; for sorted channels A, A, B, rows are written after positions 2 and
            ' 3. OrElse stops iIndx(iCount + 1) from being read past the end.
            If iCount = iVideoIdCount OrElse sVideoChannel(i) <> sVideoChannel(iIndx(iCount + 1)) Then
                If iComC > 0 Then
                    Dim dNonTrivGeo, dIProp, dYouProp, dYouAndVocProp, dHeProp, dSheProp, dItProp, dWeProp, dTheyProp As Double
                    Dim dNonTrivCoL95, dNonTrivCoU95, dICoL95, dICoU95, dYouCoL95, dYouCoU95, dYouAndVocCoL95, dYouAndVocCoU95, dHeCoL95, dHeCoU95, dSheCoL95, dSheCoU95, dItCoL95, dItCoU95, dWeCoL95, dWeCoU95, dTheyCoL95, dTheyCoU95 As Double
                    Dim dNonTrivLogSD, dIpropSD, dYouPropSD, dYouAndVocSD, dHeSD, dSheSD, dItSD, dWeSD, dTheySD As Double
                    ' The non-trivial comment counts go through the geometric variant, whose
                    ' spread the header labels as a log SD, while the proportions use the plain
                    ' ConfidenceInterval; each call fills its own centre, SD and 95% limit
                    ' variables.
                    Stats.ConfidenceIntervalGeometric(daVidNonTrivComs, iComC, dNonTrivGeo, dNonTrivLogSD, dNonTrivCoL95, dNonTrivCoU95)
                    Stats.ConfidenceInterval(daVidIProp, iComC, dIProp, dIpropSD, dICoL95, dICoU95)
                    Stats.ConfidenceInterval(daVidYou, iComC, dYouProp, dYouPropSD, dYouCoL95, dYouCoU95)
                    Stats.ConfidenceInterval(daVidYouAndVoc, iComC, dYouAndVocProp, dYouAndVocSD, dYouAndVocCoL95, dYouAndVocCoU95)
                    Stats.ConfidenceInterval(daVidVidHe, iComC, dHeProp, dHeSD, dHeCoL95, dHeCoU95)
                    Stats.ConfidenceInterval(daVidShe, iComC, dSheProp, dSheSD, dSheCoL95, dSheCoU95)
                    ' We and It are computed in the opposite order to the header, which is
                    ' harmless because each has its own variables and the row below follows the
                    ' header order.
                    Stats.ConfidenceInterval(daVidWe, iComC, dWeProp, dWeSD, dWeCoL95, dWeCoU95)
                    Stats.ConfidenceInterval(daVidIt, iComC, dItProp, dItSD, dItCoL95, dItCoU95)
                    Stats.ConfidenceInterval(daVidThey, iComC, dTheyProp, dTheySD, dTheyCoL95, dTheyCoU95)
                    Dim dNonTrivISpCor, dNonTrivYouSpCor, dNonTrivYouAndVocSpCor, dNonTrivHeSpCor, dNonTrivSheSpCor, dNonTrivWeSpCor, dNonTrivItSpCor, dNonTrivTheySpCor As Double
                    ' Spearman rank correlation across this channel's qualifying videos between
                    ' the number of non-trivial comments and each pronoun share, showing whether
                    ' busier videos tend to have a higher or lower share.
                    dNonTrivISpCor = Stats.f_SpearmanCorrelation(daVidNonTrivComs, daVidIProp, iComC)
                    dNonTrivYouSpCor = Stats.f_SpearmanCorrelation(daVidNonTrivComs, daVidYou, iComC)
                    dNonTrivYouAndVocSpCor = Stats.f_SpearmanCorrelation(daVidNonTrivComs, daVidYouAndVoc, iComC)
                    dNonTrivHeSpCor = Stats.f_SpearmanCorrelation(daVidNonTrivComs, daVidVidHe, iComC)
                    dNonTrivSheSpCor = Stats.f_SpearmanCorrelation(daVidNonTrivComs, daVidShe, iComC)
                    dNonTrivItSpCor = Stats.f_SpearmanCorrelation(daVidNonTrivComs, daVidIt, iComC)
                    dNonTrivWeSpCor = Stats.f_SpearmanCorrelation(daVidNonTrivComs, daVidWe, iComC)
                    dNonTrivTheySpCor = Stats.f_SpearmanCorrelation(daVidNonTrivComs, daVidThey, iComC)
                    ' Channel id and name come from the group's last video (i), the third field is
                    ' iComC (the number of qualifying videos), and every statistic is printed with
                    ' six decimals in the current culture's number format.
                    srOutput.WriteLine(sVideoChannel(i) & vbTab & sVideoChannelName(i) & vbTab & iComC & vbTab & Format(dNonTrivISpCor, "0.000000") & vbTab & Format(dNonTrivYouSpCor, "0.000000") & vbTab & Format(dNonTrivYouAndVocSpCor, "0.000000") & vbTab & Format(dNonTrivHeSpCor, "0.000000") & vbTab & Format(dNonTrivSheSpCor, "0.000000") & vbTab & Format(dNonTrivItSpCor, "0.000000") & vbTab & Format(dNonTrivWeSpCor, "0.000000") & vbTab & Format(dNonTrivTheySpCor, "0.000000") & vbTab & Format(dNonTrivGeo, "0.000000") & vbTab & Format(dIProp, "0.000000") & vbTab & Format(dYouProp, "0.000000") & vbTab & Format(dYouAndVocProp, "0.000000") & vbTab & Format(dHeProp, "0.000000") & vbTab & Format(dSheProp, "0.000000") & vbTab & Format(dItProp, "0.000000") & vbTab & Format(dWeProp, "0.000000") & vbTab & Format(dTheyProp, "0.000000") & vbTab & Format(dNonTrivCoL95, "0.000000") & vbTab & Format(dNonTrivCoU95, "0.000000") & vbTab & Format(dICoL95, "0.000000") & vbTab & Format(dICoU95, "0.000000") & vbTab & Format(dYouCoL95, "0.000000") & vbTab & Format(dYouCoU95, "0.000000") & vbTab & Format(dYouAndVocCoL95, "0.000000") & vbTab & Format(dYouAndVocCoU95, "0.000000") & vbTab & Format(dHeCoL95, "0.000000") & vbTab & Format(dHeCoU95, "0.000000") & vbTab & Format(dSheCoL95, "0.000000") & vbTab & Format(dSheCoU95, "0.000000") & vbTab & Format(dItCoL95, "0.000000") & vbTab & Format(dItCoU95, "0.000000") & vbTab & Format(dWeCoL95, "0.000000") & vbTab & Format(dWeCoU95, "0.000000") & vbTab & Format(dTheyCoL95, "0.000000") & vbTab & Format(dTheyCoU95, "0.000000") & vbTab & Format(dNonTrivLogSD, "0.000000") & vbTab & Format(dIpropSD, "0.000000") & vbTab & Format(dYouPropSD, "0.000000") & vbTab & Format(dYouAndVocSD, "0.000000") & vbTab & Format(dHeSD, "0.000000") & vbTab & Format(dSheSD, "0.000000") & vbTab & Format(dItSD, "0.000000") & vbTab & Format(dWeSD, "0.000000") & vbTab & Format(dTheySD, "0.000000"))
                    ' Clears the count so the next channel fills its slots from 1 again.
                    iComC = 0
                End If
            End If
        Next iCount
        ' Close flushes the buffered rows to disk.
        srOutput.Close()
    End Sub

    ''' <summary>
    ''' Counts add onto whatever the per-video arrays already hold, so repeated calls with several
    ''' comment files accumulate. iVideoMax must track the arrays' upper bound, because growth is
    ''' decided only by comparing it with iVideoIdCount.
    ''' </summary>
    Private Sub YouTubeRecordPronouns(ByRef sCommentFile As String, ByRef sVideoId() As String, ByRef iVideoIdLessPtr() As Integer, ByRef iVideoIdMorePtr() As Integer, ByRef iVideoIdCount As Integer, ByRef iVideoMax As Integer, ByRef iVideoComments() As Integer, ByRef iVideoIComments() As Integer, ByRef iVideoYouComments() As Integer, ByRef iVideoYouAndVocComments() As Integer, ByRef iVideoHeComments() As Integer, ByRef iVideoSheComments() As Integer, ByRef iVideoItComments() As Integer, ByRef iVideoWeComments() As Integer, ByRef iVideoTheyComments() As Integer, ByRef iVideoNonTrivialComments() As Integer, ByRef frmSearch As Search)
        'Me adds comment pronoun use information to the list of videos already built, in the list being partly xmade elsewhere.

        Dim srCom As New System.IO.StreamReader(sCommentFile)
        ' The first line is a header; when the file is empty sLine stays Nothing and the loop
        ' never runs.
        Dim sLine As String = srCom.ReadLine 'Read and discard the header
        If sLine IsNot Nothing Then sLine = srCom.ReadLine
        Dim iVideoIdP, iCommentCount As Integer
        Dim sVideoIdC() As String

        Do Until sLine Is Nothing
            sVideoIdC = sLine.Split(ControlChars.Tab)
            ' Rows need at least nine tab-separated fields (UBound of 8 or more); field 2 is the
            ' video id and field 6 the comment text. Shorter rows are skipped without counting
            ' toward the progress figure.
            If UBound(sVideoIdC) >= 8 Then
                iCommentCount += 1
                If iCommentCount Mod 1000 = 0 Then frmSearch.Text = iCommentCount & " comments processed for pronouns from " & modBasicFileOperations.s_FileNameOfFile(sCommentFile)
                ' Doubling happens before the trie lookup, so the arrays always have room beyond
                ' iVideoIdCount when the lookup runs; with iVideoMax at 1000 every listed array
                ' grows to indexes 0 through 2000.
                If iVideoIdCount = iVideoMax Then
                    'Increase the size of the arrays.
                    iVideoMax *= 2
                    ReDim Preserve sVideoId(iVideoMax), iVideoIdLessPtr(iVideoMax), iVideoIdMorePtr(iVideoMax), iVideoComments(iVideoMax), iVideoIComments(iVideoMax), iVideoYouComments(iVideoMax), iVideoYouAndVocComments(iVideoMax), iVideoHeComments(iVideoMax), iVideoSheComments(iVideoMax), iVideoItComments(iVideoMax), iVideoWeComments(iVideoMax), iVideoTheyComments(iVideoMax), iVideoNonTrivialComments(iVideoMax)
                End If
                ' The returned position selects the slot in every parallel array used below.
                iVideoIdP = Trie.i_GetTriePositionForString(sVideoIdC(2), sVideoId, iVideoIdLessPtr, iVideoIdMorePtr, iVideoIdCount, False)

                ' Counts every well-formed row, trivial or not; the non-trivial count is raised
                ' separately inside CountPronounsInText.
                iVideoComments(iVideoIdP) += 1
                TextProcessing.ReplaceAFewEscapedCharacters(sVideoIdC(6)) 'Gets rid of some unicode characters that otherwise mess with some words that should have word break as their boundaries.
                ' Array elements passed ByRef are passed by reference in VB, so the increments
                ' made by CountPronounsInText land directly in this video's slots.
                CountPronounsInText(sVideoIdC(6), iVideoIComments(iVideoIdP), iVideoYouComments(iVideoIdP), iVideoYouAndVocComments(iVideoIdP), iVideoHeComments(iVideoIdP), iVideoSheComments(iVideoIdP), iVideoItComments(iVideoIdP), iVideoWeComments(iVideoIdP), iVideoTheyComments(iVideoIdP), iVideoNonTrivialComments(iVideoIdP))

            End If
            sLine = srCom.ReadLine
        Loop
        srCom.Close()
    End Sub

    ''' <summary>
    ''' Each counter works as a per-comment flag: it rises by at most 1 per call, however many
    ''' matching words the comment has.
    ''' </summary>
    Public Sub CountPronounsInText(ByRef sText As String, ByRef iI As Integer, ByRef iYou As Integer, ByRef iYouPlusVocative As Integer, ByRef iHe As Integer, ByRef iShe As Integer, ByRef iIt As Integer, ByRef iWe As Integer, ByRef iThey As Integer, ByRef iNonTrivial As Integer)
        'Me checks whether the object comment is/are, including a pronoun and/or vocative, and if so, increments the appropriate variable.

        If sText Is Nothing OrElse sText.Length < 4 OrElse sText.IndexOf(" ") < 0 OrElse Not b_ContainsAlphabeticalChar(sText) Then Exit Sub
        ' Text that is Nothing, shorter than four characters, has no space or has no letter
        ' returns before this line, so single words such as "first" and letterless text are
        ' neither counted as non-trivial nor scanned for pronouns.
        iNonTrivial += 1
        If b_CommentContainsExactWord(sText, "i", "I") OrElse b_CommentContainsExactWord(sText, "me", "ME", "Me") OrElse b_CommentContainsExactWord(sText, "myself", "MYSELF", "Myself") OrElse b_CommentContainsExactWord(sText, "mine", "MINE", "Mine") Then iI += 1
        Dim bFoundYou As Boolean = False
        ' bFoundYou carries this result to the next line so the you-words are not searched twice.
        If b_CommentContainsExactWord(sText, "you", "YOU", "You") OrElse b_CommentContainsExactWord(sText, "yourself", "YOURSELF", "Yourself") OrElse b_CommentContainsExactWord(sText, "yourselves", "YOURSELVES", "Yourselves") OrElse b_CommentContainsExactWord(sText, "yours", "YOURS", "Yours") OrElse b_CommentContainsExactWord(sText, "u", "U") OrElse b_CommentContainsExactWord(sText, "ur", "UR", "Ur") Then iYou += 1 : bFoundYou = True
        ' Raised for any you-form or for mate, matey, bro or bruh, so per comment it is never
        ' below the you count; "nice one bro" raises iYouPlusVocative but not iYou.
        If bFoundYou OrElse b_CommentContainsExactWord(sText, "mate", "MATE", "Mate") OrElse b_CommentContainsExactWord(sText, "matey", "MATEY", "Matey") OrElse b_CommentContainsExactWord(sText, "bro", "Bro", "BRO") OrElse b_CommentContainsExactWord(sText, "bruh", "BRUH", "Bruh") Then iYouPlusVocative += 1
        ' Only the three listed casings are tried, and IndexOf with a string argument is
        ' case-sensitive, so a form such as "hE" is not matched.
        If b_CommentContainsExactWord(sText, "he", "HE", "He") OrElse b_CommentContainsExactWord(sText, "him", "HIM", "Him") OrElse b_CommentContainsExactWord(sText, "himself", "HIMSELF", "Himself") OrElse b_CommentContainsExactWord(sText, "his", "HIS", "His") Then iHe += 1
        If b_CommentContainsExactWord(sText, "she", "SHE", "She") OrElse b_CommentContainsExactWord(sText, "herself", "HERSELF", "Herself") OrElse b_CommentContainsExactWord(sText, "hers", "HERS", "Hers") Then iShe += 1
        If b_CommentContainsExactWord(sText, "it", "IT", "It") OrElse b_CommentContainsExactWord(sText, "itself", "ITSELF", "Itself") OrElse b_CommentContainsExactWord(sText, "its", "ITS", "Its") Then iIt += 1
        If b_CommentContainsExactWord(sText, "we", "WE", "We") OrElse b_CommentContainsExactWord(sText, "us", "US", "Us") OrElse b_CommentContainsExactWord(sText, "ourselves", "OURSELVES", "Ourselves") OrElse b_CommentContainsExactWord(sText, "ours", "OURS", "Ours") Then iWe += 1
        If b_CommentContainsExactWord(sText, "they", "THEY", "They") OrElse b_CommentContainsExactWord(sText, "them", "THEM", "Them") OrElse b_CommentContainsExactWord(sText, "themselves", "THEMSELVES", "Themselves") OrElse b_CommentContainsExactWord(sText, "theirs", "THEIRS", "Theirs") Then iThey += 1
    End Sub

    ''' <summary>
    ''' Scans one UTF-16 char at a time and returns True at the first letter found.
    ''' </summary>
    Public Function b_ContainsAlphabeticalChar(ByRef sText As String) As Boolean
        'Me returns True if sText contains at least one alphabetical character.

        If sText Is Nothing OrElse sText.Length = 0 Then Return False
        For i As Integer = 0 To sText.Length - 1
            If Char.IsLetter(sText, i) Then Return True
        Next i
        Return False
    End Function

    ''' <summary>
    ''' sComment must not be Nothing, because its Length is read first. The early return needs "ou"
    ''' or "YOU" somewhere in the comment.
    ''' </summary>
    Public Function b_CommentContainsYouOrYourOrYoursOrYourself(ByRef sComment As String) As Boolean
        'Me checks whether the comment contains either the word You or Your.

        If sComment.Length < 3 OrElse (sComment.IndexOf("ou") < 0 AndAlso sComment.IndexOf("YOU") < 0) Then Return False
        ' Any "YOU" or "You" sends the whole comment through once more in lowercase; the
        ' lowercased copy contains neither, so the recursion stops after one level.
        If sComment.IndexOf("YOU") < 0 AndAlso sComment.IndexOf("You") < 0 Then
            Dim iLoc As Integer = sComment.IndexOf("you")
            Do Until iLoc < 0
                If iLoc = 0 OrElse Not Char.IsLetter(sComment, iLoc - 1) Then
                    'One letter before is blank or a symbol or a number.
                    If iLoc + 3 = sComment.Length Then Return True
                    ' Looks at the character after "you": a letter other than r, as in "young",
                    ' means no match here and scanning goes on; a space, digit, symbol or the end
                    ' of the text counts as a match.
                    Select Case sComment.Substring(iLoc + 3, 1)
                        Case "a" To "q", "s" To "z", "A" To "Z" 'First letter after keyword excludes some common words starting with You...
                            'Nothing.
                        Case "r"
                            If iLoc + 4 = sComment.Length Then Return True
                            ' Looks at the character after "your": lowercase "e" is in none of the
                            ' skipped ranges, so "youre" falls to Case Else and matches; "s" goes
                            ' on to check "yours" and "yourself".
                            Select Case sComment.Substring(iLoc + 4, 1)
                                Case "a" To "d", "f" To "r", "t" To "z", "A" To "Z" 'Third letter after keyword excludes Your____
                                    'Nothings.
                                Case "E"
                                    ' "yourE" counts only when followed by a non-letter or the end
                                    ' of the text.
                                    If iLoc + 5 = sComment.Length Then Return True
                                    Select Case sComment.Substring(iLoc + 5, 1)
                                        Case "a" To "z", "A" To "Z"
                                            'Nothing.
                                        Case Else
                                            Return True
                                    End Select
                                Case "s"
                                    If iLoc + 5 = sComment.Length Then Return True
                                    Select Case sComment.Substring(iLoc + 5, 1)
                                        Case "a" To "d", "f" To "z", "A" To "Z"
                                            'Nothing.
                                        Case "e"
                                            ' For "yourse..." the result is True only if
                                            ' "yourself" appears anywhere in the comment;
                                            ' otherwise the loop moves on, so "yourselves" alone
                                            ' does not match here.
                                            If sComment.IndexOf("yourself") >= 0 Then Return True
                                        Case Else
                                            Return True
                                    End Select
                                Case Else
                                    Return True
                            End Select
                        Case Else
                            Return True
                    End Select
                End If
                ' The next search starts one character past the previous hit.
                iLoc = sComment.IndexOf("you", iLoc + 1)
            Loop
            Return False
        Else
            Return b_CommentContainsYouOrYourOrYoursOrYourself(sComment.ToLower)
        End If
    End Function

    ''' <summary>
    ''' Word length is taken from the lowercase form.
    ''' </summary>
    Public Function b_CommentContainsExactWord_old(ByRef sComment As String, ByRef sWordLc As String, ByRef sWordUc As String, ByRef sWordMc As String) As Boolean
        'Me checks whether the comment contains either the lowercase, uppercase, or odd case word.
        Dim iLen As Integer = sWordLc.Length
        If sComment.Length < 1 OrElse (sComment.IndexOf(sWordLc) < 0 AndAlso sComment.IndexOf(sWordUc) < 0 AndAlso sComment.IndexOf(sWordMc) < 0) Then Return False

        ' If the uppercase or mixed-case form occurs, the lowercased comment is handed to the
        ' current three-casing overload, not to this one, and that overload gives the result.
        If sComment.IndexOf(sWordUc) >= 0 OrElse sComment.IndexOf(sWordMc) >= 0 Then
            Return b_CommentContainsExactWord(sComment.ToLower, sWordLc, sWordUc, sWordMc)
        Else
            ' Each hit must have a non-letter or the start of the text before it and a non-letter
            ' or the end after it; searching "is" in "this is his" skips the hit inside "this" and
            ' matches the standalone "is".
            Dim iLoc As Integer = sComment.IndexOf(sWordLc)
            Do Until iLoc < 0
                If iLoc = 0 OrElse Not Char.IsLetter(sComment, iLoc - 1) Then
                    'One letter before is blank or a symbol or a number.
                    If iLoc + iLen = sComment.Length Then
                        Return True
                    Else
                        Try
                            'Need to allow symbols or numbers after the searched word only.
                            If Not Char.IsLetter(sComment, iLoc + iLen) Then Return True
                        Catch ex As Exception
                            Return False
                        End Try
                    End If
                End If
                iLoc = sComment.IndexOf(sWordLc, iLoc + 1)
            Loop
            Return False
        End If
    End Function

    ''' <summary>
    ''' Casings are tried in the order lowercase, mixed, uppercase; each one is screened with
    ''' IndexOf before the two-argument overload confirms it, and the first confirmed casing returns
    ''' True.
    ''' </summary>
    Public Function b_CommentContainsExactWord(ByRef sComment As String, ByRef sWordLc As String, ByRef sWordUc As String, ByRef sWordMc As String) As Boolean
        'Me checks whether the comment contains either the lowercase, uppercase, or odd case word.

        If sComment.Length < 1 Then Return False Else If sComment.IndexOf(sWordLc) >= 0 AndAlso b_CommentContainsExactWord(sComment, sWordLc) Then Return True Else If sComment.IndexOf(sWordMc) >= 0 AndAlso b_CommentContainsExactWord(sComment, sWordMc) Then Return True Else If sComment.IndexOf(sWordUc) >= 0 AndAlso b_CommentContainsExactWord(sComment, sWordUc) Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Same chain with only two casings, used for words like "i"/"I" and "u"/"U" that have no
    ''' separate mixed-case form.
    ''' </summary>
    Public Function b_CommentContainsExactWord(ByRef sComment As String, ByRef sWordLc As String, ByRef sWordUc As String) As Boolean
        'Me checks whether the comment contains either the lowercase or uppercase word.
        If sComment.Length < 1 Then Return False Else If sComment.IndexOf(sWordLc) >= 0 AndAlso b_CommentContainsExactWord(sComment, sWordLc) Then Return True Else If sComment.IndexOf(sWordUc) >= 0 AndAlso b_CommentContainsExactWord(sComment, sWordUc) Then Return True
        Return False
    End Function

End Module
