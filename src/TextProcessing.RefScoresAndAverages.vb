' Pulls a numeric quality score out of free-text model completions, shows scores as star labels,
' and cuts completion wrappers down to the message text. It also holds batch jobs that walk units
' numbered 1 to 34. These jobs average scores per institution within each unit and correlate each
' article's score with its institution's mean, turn per-unit text folders into jsonl files, and
' build per-unit json samples. The averaging job runs in two stages. The public sub loads a
' tab-separated file into parallel arrays, then calls the private per-unit sub, which appends one
' row to a shared summary writer and writes its own per-unit file.
Option Strict Off
Option Explicit On
Imports System.IO


Partial Module TextProcessing


    'Extract ref score for article from the top level score or the summary in the report
    Public Function f_ChatGPTExtractRefScoresFromReport35(ByRef sCompletion As String, ByVal iScoreMinPos As Integer) As Double
        ' Phrase patterns are tried in a fixed order, and the first section whose number is above
        ' zero is returned, so an earlier pattern wins over a later one when both occur. The
        ' result is that positive score, the mean of three ratings, or, when nothing matches, a
        ' value of zero or below.
        Dim sSection As String
        Dim fScore As Double = 0
        Dim iScoreMinPosition As Integer = iScoreMinPos 'iScoreMinPos = top level score
        ' Each of four summary headings may move the search start later. Only its first occurrence
        ' counts, and only if it sits past index 0 and past the current start. Example:
        ' iScoreMinPos 200, "Overall," at 1500 and "In summary," at 900 leave iScoreMinPosition at
        ' 1500. Only the second pattern block uses this later start.
        If sCompletion.IndexOf("Overall,") > 0 And sCompletion.IndexOf("Overall,") > iScoreMinPosition Then iScoreMinPosition = sCompletion.IndexOf("Overall,")
        If sCompletion.IndexOf("In conclusion,") > 0 And sCompletion.IndexOf("In conclusion,") > iScoreMinPosition Then iScoreMinPosition = sCompletion.IndexOf("In conclusion,")
        If sCompletion.IndexOf("In summary,") > 0 And sCompletion.IndexOf("In summary,") > iScoreMinPosition Then iScoreMinPosition = sCompletion.IndexOf("In summary,")
        If sCompletion.IndexOf("Overall Assessment") > 0 And sCompletion.IndexOf("Overall Assessment") > iScoreMinPosition Then iScoreMinPosition = sCompletion.IndexOf("Overall Assessment")

        ' This block runs only when "* to " occurs nowhere in the text, and it searches from the
        ' caller's iScoreMinPos, not the adjusted start. Val stops at the first character it
        ' cannot parse, so a section "3.5" gives 3.5. Text beginning with a word gives 0, and the
        ' next pattern is tried.
        If sCompletion.IndexOf("* to ") < 0 Then
            sSection = s_TextInMiddle(sCompletion, "warrants a quality rating of ", "* based on", iScoreMinPos)
            fScore = f_ExtractRefScoreFromSection(sSection)
            If fScore > 0 Then Return fScore
            sSection = s_TextInMiddle(sCompletion, "warrants a quality rating of ", "*.", iScoreMinPos)
            fScore = f_ExtractRefScoreFromSection(sSection)
            If fScore > 0 Then Return fScore
            sSection = s_TextInMiddle(sCompletion, "warrant a rating of **", "*", iScoreMinPos)
            fScore = f_ExtractRefScoreFromSection(sSection)
            If fScore > 0 Then Return fScore
            sSection = s_TextInMiddle(sCompletion, "warrants a score of ", "* based on", iScoreMinPos)
            fScore = f_ExtractRefScoreFromSection(sSection)
            If fScore > 0 Then Return fScore
            sSection = s_TextInMiddle(sCompletion, "warrants an overall score of ", "*", iScoreMinPos)
            fScore = f_ExtractRefScoreFromSection(sSection)
            If fScore > 0 Then Return fScore
            sSection = s_TextInMiddle(sCompletion, "warranting a score of ", "* overall", iScoreMinPos)
            fScore = f_ExtractRefScoreFromSection(sSection)
            If fScore > 0 Then Return fScore
            sSection = s_TextInMiddle(sCompletion, "positioned at a ", "* level overall", iScoreMinPos)
            fScore = f_ExtractRefScoreFromSection(sSection)
            If fScore > 0 Then Return fScore
            sSection = s_TextInMiddle(sCompletion, "positioned at a ", "* level overall", iScoreMinPos)
            fScore = f_ExtractRefScoreFromSection(sSection)
            If fScore > 0 Then Return fScore
            ' Closing markers built with vbCrLf match only where the star is followed directly by
            ' a carriage return and line feed.
            sSection = s_TextInMiddle(sCompletion, "Final Score: ", "*" & vbCrLf, iScoreMinPos)
            fScore = f_ExtractRefScoreFromSection(sSection)
            If fScore > 0 Then Return fScore
            sSection = s_TextInMiddle(sCompletion, "Overall Score: ", "*" & vbCrLf, iScoreMinPos)
            fScore = f_ExtractRefScoreFromSection(sSection)
            If fScore > 0 Then Return fScore
            ' VB strings have no backslash escapes, so "\\*" and "\n" here are literal backslash
            ' and letter characters. They match only text that holds them as written, such as
            ' escaped JSON.
            sSection = s_TextInMiddle(sCompletion, "Overall Score:** **", "\\*" & vbCrLf, iScoreMinPos)
            fScore = f_ExtractRefScoreFromSection(sSection)
            If fScore > 0 Then Return fScore
            sSection = s_TextInMiddle(sCompletion, "Overall score:** ", "*" & vbCrLf, iScoreMinPos)
            fScore = f_ExtractRefScoreFromSection(sSection)
            If fScore > 0 Then Return fScore
            sSection = s_TextInMiddle(sCompletion, "Total Score: ", "*" & vbCrLf, iScoreMinPos)
            fScore = f_ExtractRefScoreFromSection(sSection)
            If fScore > 0 Then Return fScore
            sSection = s_TextInMiddle(sCompletion, "Composite Score: ", "*" & vbCrLf, iScoreMinPos)
            fScore = f_ExtractRefScoreFromSection(sSection)
            If fScore > 0 Then Return fScore
            sSection = s_TextInMiddle(sCompletion, "Composite Score: *", "*" & vbCrLf, iScoreMinPos)
            fScore = f_ExtractRefScoreFromSection(sSection)
            If fScore > 0 Then Return fScore
            sSection = s_TextInMiddle(sCompletion, "Final Evaluation\n**Score: ", "*" & vbCrLf, iScoreMinPos)
            fScore = f_ExtractRefScoreFromSection(sSection)
            If fScore > 0 Then Return fScore
            sSection = s_TextInMiddle(sCompletion, "Overall, the article is assessed as **", "*" & vbCrLf, iScoreMinPos)
            fScore = f_ExtractRefScoreFromSection(sSection)
            If fScore > 0 Then Return fScore
            sSection = s_TextInMiddle(sCompletion, "Overall Score: ", "\\*\n" & vbCrLf, iScoreMinPos)
            fScore = f_ExtractRefScoreFromSection(sSection)
            If fScore > 0 Then Return fScore
            sSection = s_TextInMiddle(sCompletion, "Overall Assessment: ", "\\*" & vbCrLf, iScoreMinPos)
            fScore = f_ExtractRefScoreFromSection(sSection)
            If fScore > 0 Then Return fScore
            sSection = s_TextInMiddle(sCompletion, "Overall Assessment: ", "* " & vbCrLf, iScoreMinPos)
            fScore = f_ExtractRefScoreFromSection(sSection)
            If fScore > 0 Then Return fScore
            sSection = s_TextInMiddle(sCompletion, "Overall Score:\n**", "*" & vbCrLf, iScoreMinPos)
            fScore = f_ExtractRefScoreFromSection(sSection)
            If fScore > 0 Then Return fScore
        End If

        ' The second block looks from iScoreMinPosition, so phrases in the concluding part of the
        ' report are the ones found. It is skipped when "* to " appears at or after that start.
        If sCompletion.IndexOf("* to ", iScoreMinPosition) < 0 Then
            sSection = s_TextInMiddle(sCompletion, "aligns closely with a ", "* rating", iScoreMinPosition)
            fScore = f_ExtractRefScoreFromSection(sSection)
            If fScore > 0 Then Return fScore
            sSection = s_TextInMiddle(sCompletion, "aligns closely with a rating of ", "*", iScoreMinPosition)
            fScore = f_ExtractRefScoreFromSection(sSection)
            If fScore > 0 Then Return fScore
            sSection = s_TextInMiddle(sCompletion, "assign a rating of ", "* to", iScoreMinPosition)
            fScore = f_ExtractRefScoreFromSection(sSection)
            If fScore > 0 Then Return fScore
            sSection = s_TextInMiddle(sCompletion, "achieves a ", "*", iScoreMinPosition)
            fScore = f_ExtractRefScoreFromSection(sSection)
            If fScore > 0 Then Return fScore
            sSection = s_TextInMiddle(sCompletion, "merits a score of ", "* across", iScoreMinPosition)
            fScore = f_ExtractRefScoreFromSection(sSection)
            If fScore > 0 Then Return fScore
            sSection = s_TextInMiddle(sCompletion, "merits a score of ", "* based on", iScoreMinPosition)
            fScore = f_ExtractRefScoreFromSection(sSection)
            If fScore > 0 Then Return fScore
            sSection = s_TextInMiddle(sCompletion, "the article scores a ", "* rating", iScoreMinPosition)
            fScore = f_ExtractRefScoreFromSection(sSection)
            If fScore > 0 Then Return fScore
            sSection = s_TextInMiddle(sCompletion, "receives a score of ", "*", iScoreMinPosition)
            fScore = f_ExtractRefScoreFromSection(sSection)
            If fScore > 0 Then Return fScore
            sSection = s_TextInMiddle(sCompletion, "deserving of a rating of ", "*", iScoreMinPosition)
            fScore = f_ExtractRefScoreFromSection(sSection)
            If fScore > 0 Then Return fScore
            sSection = s_TextInMiddle(sCompletion, "deserves a quality rating of ", "*", iScoreMinPosition)
            fScore = f_ExtractRefScoreFromSection(sSection)
            If fScore > 0 Then Return fScore
            sSection = s_TextInMiddle(sCompletion, "receives a rating of ", "*", iScoreMinPosition)
            fScore = f_ExtractRefScoreFromSection(sSection)
            If fScore > 0 Then Return fScore
            sSection = s_TextInMiddle(sCompletion, "qualifies for a rating of ", "*", iScoreMinPosition)
            fScore = f_ExtractRefScoreFromSection(sSection)
            If fScore > 0 Then Return fScore
            sSection = s_TextInMiddle(sCompletion, "earning a rating of ", "*", iScoreMinPosition)
            fScore = f_ExtractRefScoreFromSection(sSection)
            If fScore > 0 Then Return fScore
            sSection = s_TextInMiddle(sCompletion, "rate this journal article as **", "*", iScoreMinPosition)
            fScore = f_ExtractRefScoreFromSection(sSection)
            If fScore > 0 Then Return fScore
            sSection = s_TextInMiddle(sCompletion, "aligns with the criteria for a score of **", "*", iScoreMinPosition)
            fScore = f_ExtractRefScoreFromSection(sSection)
            If fScore > 0 Then Return fScore
            sSection = s_TextInMiddle(sCompletion, "journal article at a level of ", "*", iScoreMinPosition)
            fScore = f_ExtractRefScoreFromSection(sSection)
            If fScore > 0 Then Return fScore
            sSection = s_TextInMiddle(sCompletion, "journal article scores a ", "*", iScoreMinPosition)
            fScore = f_ExtractRefScoreFromSection(sSection)
            If fScore > 0 Then Return fScore
            sSection = s_TextInMiddle(sCompletion, "falling within the ", "* rating", iScoreMinPosition)
            fScore = f_ExtractRefScoreFromSection(sSection)
            If fScore > 0 Then Return fScore
            sSection = s_TextInMiddle(sCompletion, "would be approximately ", "*", iScoreMinPosition)
            fScore = f_ExtractRefScoreFromSection(sSection)
            If fScore > 0 Then Return fScore
            sSection = s_TextInMiddle(sCompletion, "would likely be classified as ", "* quality", iScoreMinPosition)
            fScore = f_ExtractRefScoreFromSection(sSection)
            If fScore > 0 Then Return fScore
            sSection = s_TextInMiddle(sCompletion, "would be scored as ", "*.", iScoreMinPosition)
            fScore = f_ExtractRefScoreFromSection(sSection)
            If fScore > 0 Then Return fScore
            sSection = s_TextInMiddle(sCompletion, "article likely falls within the ", "* category", iScoreMinPosition)
            fScore = f_ExtractRefScoreFromSection(sSection)
            If fScore > 0 Then Return fScore
            sSection = s_TextInMiddle(sCompletion, "could be rated as a ", "* article", iScoreMinPosition)
            fScore = f_ExtractRefScoreFromSection(sSection)
            If fScore > 0 Then Return fScore
            sSection = s_TextInMiddle(sCompletion, "the article is allocated a score of ", "*.", iScoreMinPosition)
            fScore = f_ExtractRefScoreFromSection(sSection)
            If fScore > 0 Then Return fScore
            sSection = s_TextInMiddle(sCompletion, "would be an overall score of ", "*", iScoreMinPosition)
            fScore = f_ExtractRefScoreFromSection(sSection)
            If fScore > 0 Then Return fScore
        End If

        ' When "Rating: " is counted exactly three times, the three ratings are averaged instead
        ' of taking one; any other count skips this step.
        If i_CountMatchingStringsInString(sCompletion, "Rating: ") = 3 Then
            Dim iPos As Integer = sCompletion.IndexOf("Rating: ")
            Try
                sSection = s_TextInMiddle(sCompletion, "Rating: ", "*", iPos)
                Dim fScore1 As Double = f_ExtractRefScoreFromSection(sSection)
                ' Searching again from iPos + 5, inside the 8-character marker just used, finds
                ' the next occurrence. Example: markers at 100, 300 and 500 give iPos 100, then
                ' 300 (searched from 105), then 500 (from 305).
                iPos = sCompletion.IndexOf("Rating: ", iPos + 5)
                sSection = s_TextInMiddle(sCompletion, "Rating: ", "*", iPos)
                Dim fScore2 As Double = f_ExtractRefScoreFromSection(sSection)
                iPos = sCompletion.IndexOf("Rating: ", iPos + 5)
                sSection = s_TextInMiddle(sCompletion, "Rating: ", "*", iPos)
                Dim fScore3 As Double = f_ExtractRefScoreFromSection(sSection)
                ' All three must be above zero; ratings 3, 4 and 3 return 10 / 3, about 3.33. An
                ' exception anywhere in the Try drops through to the next check.
                If fScore1 > 0 And fScore2 > 0 And fScore3 > 0 Then Return (fScore1 + fScore2 + fScore3) / 3
            Catch ex As Exception

            End Try

        End If

        ' Same three-way averaging as above, keyed on "can be rated as ".
        If i_CountMatchingStringsInString(sCompletion, "can be rated as ") = 3 Then
            Dim iPos As Integer = sCompletion.IndexOf("can be rated as ")
            Try
                sSection = s_TextInMiddle(sCompletion, "can be rated as ", "*", iPos)
                Dim fScore1 As Double = f_ExtractRefScoreFromSection(sSection)
                iPos = sCompletion.IndexOf("can be rated as ", iPos + 5)
                sSection = s_TextInMiddle(sCompletion, "can be rated as ", "*", iPos)
                Dim fScore2 As Double = f_ExtractRefScoreFromSection(sSection)
                iPos = sCompletion.IndexOf("can be rated as ", iPos + 5)
                sSection = s_TextInMiddle(sCompletion, "can be rated as ", "*", iPos)
                Dim fScore3 As Double = f_ExtractRefScoreFromSection(sSection)
                If fScore1 > 0 And fScore2 > 0 And fScore3 > 0 Then Return (fScore1 + fScore2 + fScore3) / 3
            Catch ex As Exception

            End Try

        End If

        ' Reached when nothing returned earlier. fScore then holds the last section value from the
        ' pattern blocks, which is zero or below, or 0 if neither block ran.
        Return fScore
    End Function

    ''' <summary>
    ''' Whole scores 1 to 4 become "1*" to "4*". Any other value is shown with one decimal, so 3.333
    ''' gives "3.3*", 4.5 gives "4.5*" and 0 gives "0.0*".
    ''' </summary>
    Public Function s_RefStars(ByVal fScore As Double) As String

        Select Case fScore
            Case 1 : Return "1*"
            Case 2 : Return "2*"
            Case 3 : Return "3*"
            Case 4 : Return "4*"
            Case Else : Return Format(fScore, "0.0") & "*"
        End Select

    End Function

    'format chatgpt message for text field
    Public Function s_ChatGptCompletionFormatMessage(ByRef sCompletion As String) As String

        ' Text under 40 characters is returned untouched.
        If sCompletion.Length < 40 Then Return sCompletion

        ' Two start markers are tried, and the later computed start wins. A missing marker yields
        ' -1 plus its offset (12 or 11), so with neither marker the message starts at index 11.
        Dim iStartMessageText As Integer = sCompletion.IndexOf("(content=") + 12
        Dim iStartMessage As Integer = sCompletion.IndexOf("""content"":") + 11
        If iStartMessage > iStartMessageText Then iStartMessageText = iStartMessage

        ' The ", role='assistant'" marker is preferred, and the JSON logprobs marker is used only
        ' when that one is absent. Both use the last occurrence.
        Dim iMessageEnd As Integer = sCompletion.LastIndexOf(", role='assistant'")
        Dim iMessageEnd2 As Integer = sCompletion.LastIndexOf("""}, ""logprobs""")
        If iMessageEnd2 > 0 And iMessageEnd < 0 Then iMessageEnd = iMessageEnd2

        ' With no usable end after the start, the message runs to two characters before the end.
        ' Example: 100 characters and no markers give Substring(11, 87).
        If iMessageEnd < iStartMessageText Then iMessageEnd = sCompletion.Length - 2

        ' "\n\n" here is four literal characters, the escaped blank line in the raw text, and each
        ' such run becomes a real line break.
        Return sCompletion.Substring(iStartMessageText, iMessageEnd - iStartMessageText).Replace("\n\n", vbCrLf)

    End Function

    ''' <summary>
    ''' Empty input gives 0. Otherwise Val reads the leading number of the trimmed text, and any
    ''' exception Val raises also gives 0.
    ''' </summary>
    Private Function f_ExtractNumberFromSection(ByRef sSection As String) As Double

        If sSection = "" Then Return 0
        Try
            Dim fScore As Double = Val(sSection.Trim)
            Return fScore
        Catch ex As Exception
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Reads a number the same way as f_ExtractNumberFromSection. Every section tried by the score
    ''' extractor passes through here, and the extractor treats a result of 0 or less as no match.
    ''' </summary>
    Private Function f_ExtractRefScoreFromSection(ByRef sSection As String) As Double

        If sSection = "" Then Return 0
        Try
            Dim fScore As Double = Val(sSection.Trim)
            Return fScore
        Catch ex As Exception
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Loads every article row of the tab-separated file into parallel arrays. It then hands the
    ''' arrays to the per-unit sub for each unit 1 to 34, and each unit adds one line to the summary
    ''' file named by sCorrelations.
    ''' </summary>
    Public Sub CalculateInstitutionalAverageScoresByUoA(ByRef sRutraFile As String, ByRef sCorrelations As String)

        ' Zero-based column indexes after splitting on tabs; a row needs at least 77 fields to be
        ' read.
        Dim iColScore As Integer = 76
        Dim iColInst As Integer = 33
        Dim iColUoa As Integer = 30

        ' These are fixed capacities, and more than 200000 readable rows run past the article
        ' arrays and raise an exception.
        Dim lMaxDynamicArticleCount As Integer = 200000
        Dim iMaxDynamicInstitutionCount As Integer = 1000

        Dim sInstitution(iMaxDynamicInstitutionCount) As String
        Dim iInstTrieSequence(iMaxDynamicInstitutionCount) As Integer
        Dim iInstTrieEndLink(iMaxDynamicInstitutionCount) As Integer
        Dim iInstTrieStringLength As Integer

        ' Parallel arrays indexed from 1 by article number; index 0 is never filled.
        Dim iInstitution(lMaxDynamicArticleCount) As Integer
        Dim iScore(lMaxDynamicArticleCount) As Integer
        Dim iUoa(lMaxDynamicArticleCount) As Integer
        Dim iArticleCount As Integer

        Dim srRutra As New System.IO.StreamReader(sRutraFile)
        Try
        Dim sLine = srRutra.ReadLine
        ' The first line is read and discarded as the header.
        If Not sLine Is Nothing Then sLine = srRutra.ReadLine

        Do Until sLine Is Nothing
            Dim sSplit() As String = sLine.Split(vbTab)
            If UBound(sSplit) >= iColScore Then
                iArticleCount += 1
                ' Trie.i_GetTriePositionForString turns the institution name into an integer
                ' position, using the institution arrays. iInstTrieStringLength is later passed to
                ' the per-unit sub as the institution count, bounding its loops.
                iInstitution(iArticleCount) = Trie.i_GetTriePositionForString(sSplit(iColInst), sInstitution, iInstTrieSequence, iInstTrieEndLink, iInstTrieStringLength, False)
                ' CInt rounds half to even, so a field of "3.5" is stored as 4 and "2.5" as 2;
                ' non-numeric text becomes 0.
                iScore(iArticleCount) = CInt(Val(sSplit(iColScore)))
                iUoa(iArticleCount) = CInt(Val(sSplit(iColUoa)))
            End If
            sLine = srRutra.ReadLine
        Loop
        Finally
            srRutra.Close()
        End Try

        Dim swRecords As New StreamWriter(sCorrelations)
        swRecords.WriteLine("UoA" & vbTab & "Institutions" & vbTab & "Articles" & vbTab & "Spearman with average score" & vbTab & "Pearson with average score")

        ' Each unit's institution list goes to a file whose name is built from sCorrelations with
        ' the ending "_UoA_" and the unit number.
        For i = 1 To 34
            CalculateInstitutionalAverageScoresForUoA(i, iInstitution, iScore, iUoa, iArticleCount, sInstitution, iInstTrieStringLength, s_FilenameNewEnding(sCorrelations, "_UoA_" & i & ".txt"), swRecords)
        Next

        swRecords.Close()

    End Sub

    ''' <summary>
    ''' Makes three passes over the loaded articles for one unit: totals per institution, then
    ''' means, then two aligned arrays. Those arrays hold each article's score and its institution's
    ''' mean, and they feed the Spearman and Pearson calls.
    ''' </summary>
    Private Sub CalculateInstitutionalAverageScoresForUoA(ByVal iUoaSelected As Integer, ByRef iInstitution() As Integer, ByRef iScore() As Integer, ByRef iUoa() As Integer, ByVal iArticleCount As Integer, ByRef sInstitution() As String, ByVal iInstitutionCount As Integer, ByRef sSaveFile As String, ByRef swOutRecord As StreamWriter)

        Dim iArticles(iInstitutionCount) As Integer
        Dim fAverageScore(iInstitutionCount) As Double
        Dim i, iInst, iArticleCountForUoA, iInstitutionCountForUoA As Integer

        ' Pass one sums scores and counts articles per institution for the selected unit only.
        For i = 1 To iArticleCount
            If iUoa(i) = iUoaSelected Then
                iInst = iInstitution(i)
                iArticles(iInst) += 1
                fAverageScore(iInst) += iScore(i)
                iArticleCountForUoA += 1
            End If
        Next

        ' Pass two turns sums into means and counts institutions that have at least one article;
        ' institutions with none keep 0.
        For iInst = 1 To iInstitutionCount
            If iArticles(iInst) > 0 Then
                fAverageScore(iInst) = fAverageScore(iInst) / iArticles(iInst)
                iInstitutionCountForUoA += 1
            End If
        Next

        ' Pass three refills the arrays in the same article order. Example: institution A with
        ' scores 4 and 3 has mean 3.5, and B with 2 has mean 2. That gives scores 4, 3, 2 against
        ' means 3.5, 3.5, 2.
        Dim fScoreForUoA(iArticleCountForUoA) As Double
        Dim fAverageInstitutionalScoreForUoA(iArticleCountForUoA) As Double
        iArticleCountForUoA = 0
        For i = 1 To iArticleCount
            If iUoa(i) = iUoaSelected Then
                iArticleCountForUoA += 1
                iInst = iInstitution(i)
                fAverageInstitutionalScoreForUoA(iArticleCountForUoA) = fAverageScore(iInst)
                fScoreForUoA(iArticleCountForUoA) = iScore(i)
            End If
        Next

        ' One summary row is written per unit, even when the unit has no articles, with both
        ' coefficients to six decimals.
        swOutRecord.WriteLine(iUoaSelected & vbTab & iInstitutionCountForUoA & vbTab & iArticleCountForUoA & vbTab & Format(f_SpearmanCorrelation(fAverageInstitutionalScoreForUoA, fScoreForUoA, iArticleCountForUoA), "0.000000") & vbTab & Format(f_PearsonCorrelation(fAverageInstitutionalScoreForUoA, 1, iArticleCountForUoA, fScoreForUoA, 1, iArticleCountForUoA), "0.000000"))

        ' Only institutions with articles in this unit are listed.
        Dim swRecords As New StreamWriter(sSaveFile)
        swRecords.WriteLine("Institution" & vbTab & "Articles" & vbTab & "Average Score")
        For iInst = 1 To iInstitutionCount
            If iArticles(iInst) > 0 Then swRecords.WriteLine(sInstitution(iInst) & vbTab & iArticles(iInst) & vbTab & Format(fAverageScore(iInst), "0.000000"))
        Next
        swRecords.Close()

    End Sub

    ''' <summary>
    ''' Returns up to 2 × iWidth characters centred on iMidPos, clipped to the text. Example: length
    ''' 50, iMidPos 5 and iWidth 10 give characters 0 to 14. iMidPos 70 gives an empty string
    ''' because the clipped span is negative.
    ''' </summary>
    Public Function s_textaround(ByRef sText As String, ByVal iMidPos As Integer, ByVal iWidth As Integer) As String

        Dim iStart As Integer = iMidPos - iWidth
        If iStart < 0 Then iStart = 0
        Dim iEnd As Integer = iMidPos + iWidth
        If iEnd > sText.Length Then iEnd = sText.Length
        If iEnd - iStart < 1 Then Return ""
        Return sText.Substring(iStart, iEnd - iStart)

    End Function

    ''' <summary>
    ''' For each unit 1 to 34, converts the abstract and title text folders to jsonl files in the
    ''' root folder. It may then delete the unit's truncatedCleaned folder, depending on the user's
    ''' answer.
    ''' </summary>
    Public Sub ConvertRefFoldersToJsonl(ByRef sAbstract1File As String, ByVal bDeleteTruncatedAbstractFolders As Boolean, ByRef frmSearch As Search)

        ' Static, so the answer persists across calls: 0 means not yet asked, 1 means delete every
        ' such folder, and -1 means never delete.
        Static iDelete As Integer = 0
        Dim sTextFolder, sJsonl As String

        ' s_FolderOfFile is applied three times to reach the root that holds the numbered unit
        ' folders.
        Dim sUoaFolder As String = s_FolderOfFile(sAbstract1File)
        sUoaFolder = s_FolderOfFile(sUoaFolder)
        sUoaFolder = s_FolderOfFile(sUoaFolder)
        For i = 1 To 34
            sTextFolder = sUoaFolder & "\" & i & "\abstract"
            sJsonl = sUoaFolder & "\" & "UoA" & i & "_abstract_jsonl.txt"
            ConvertTextsToJsonl(sTextFolder, "*.txt", sJsonl, frmSearch)
            sTextFolder = sUoaFolder & "\" & i & "\title"
            sJsonl = sUoaFolder & "\" & "UoA" & i & "_title_jsonl.txt"
            ConvertTextsToJsonl(sTextFolder, "*.txt", sJsonl, frmSearch)

            sTextFolder = sUoaFolder & "\" & i & "\truncatedCleaned"
            If System.IO.Directory.Exists(sTextFolder) Then
                ' Cancel leaves iDelete at 0, so nothing is deleted this time and the question is
                ' asked again at the next existing folder.
                If iDelete = 0 Then
                    Dim iAns As MsgBoxResult = MsgBox("Delete full text cleaned truncated folders and files? Yes (all) or No (never) or cancel (give up now)", MsgBoxStyle.YesNoCancel)
                    If iAns = MsgBoxResult.Yes Then iDelete = 1
                    If iAns = MsgBoxResult.No Then iDelete = -1
                End If
                If iDelete = 1 Then
                    Try
                        ' The delete is recursive. A failure is ignored, and the loop moves on to
                        ' the next unit.
                        System.IO.Directory.Delete(sTextFolder, True)
                    Catch ex As Exception
                    End Try
                End If
            End If

        Next
    End Sub

    ''' <summary>
    ''' Builds an abstract sample and a title sample for each unit 1 to 34 from the same text file
    ''' and sample size. Every path is derived from the unit-1 paths.
    ''' </summary>
    Public Sub DraneliaCreateJsonSamples(ByRef sUoa1File As String, ByVal iSampleSize As Integer, ByRef sJson1File As String, ByRef frmSearch As Search)

        Static iSampled As Integer = 0
        Dim sTextFile, sJson, sJsonTitle As String
        For i = 1 To 34
            ' Replace changes every occurrence. Example for unit 12: "UoA_1" becomes "UoA_12",
            ' "UoA1_abstract_jsonl.txt" becomes "UoA12_abstract_jsonl.txt", and its title path
            ' becomes "UoA12_title_jsonl.txt". For unit 1, only the title path differs from the
            ' paths given.
            sTextFile = sUoa1File.Replace("UoA_1", "UoA_" & i)
            sJson = sJson1File.Replace("UoA1", "UoA" & i)
            sJsonTitle = sJson1File.Replace("UoA1_abstract", "UoA" & i & "_title")
            DraneliaCreateJsonSample(sTextFile, iSampleSize, sJson)
            DraneliaCreateJsonSample(sTextFile, iSampleSize, sJsonTitle)
        Next

    End Sub


End Module
