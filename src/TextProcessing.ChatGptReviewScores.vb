' Turns free-text model completions into numeric scores for several review schemes, and writes
' scored records to a tab-separated file. The schemes are a positive/negative strength pair, four
' SciPost-style dimensions, a single ICLR-style score and a three-level F1000 recommendation. Each
' extractor tries a fixed, ordered list of phrases or label-plus-separator markers and keeps the
' first hit. A zero result means nothing was found yet, so only zero values move on to later
' patterns. Values still zero at the end go to f_ChatGPTCheckScore with a default and a prompt
' text. ChatGptSaveResults is independent of the extractors and orders its rows by a number parsed
' from each record name.
Imports System.IO

Partial Module TextProcessing

    ''' <summary>
    ''' Writes one header line and then one "name&lt;TAB&gt;score" line per record, ordered by a
    ''' number taken from each name. Both arrays are read from index 1 to iScoreCount, so callers
    ''' must fill them 1-based.
    ''' </summary>
    Private Sub ChatGptSaveResults(ByRef sFilenameOrRecordID() As String, ByRef fScore() As Double, _
                                   ByVal iScoreCount As Integer, ByRef sSaveFile As String)

        Dim sFileNameBest As String = s_FileNameOfFileWithoutExtension(sSaveFile)
        ' Strips the last "_gem_scores" marker and any text after it, and keeps only the text after the last
        ' remaining underscore for the score column label. For example, "run_model_gem_scores"
        ' becomes "run_model" and then "model". A match at position 0 is not counted.
        If sFileNameBest.IndexOf("_gem_scores") > 0 Then
            sFileNameBest = sFileNameBest.Substring(0, sFileNameBest.LastIndexOf("_gem_scores"))
            If sFileNameBest.IndexOf("_") > 0 Then
                sFileNameBest = sFileNameBest.Substring(sFileNameBest.LastIndexOf("_") + 1)
            End If
        End If

        ' The column label is worked out first, but an empty or negative count exits before the
        ' file is opened, so no file is created or overwritten.
        If iScoreCount < 1 Then Exit Sub
        ' Arrays are sized iScoreCount + 1 so that indexes 1..iScoreCount match the input arrays;
        ' element 0 is never used.
        Dim i, iPos, j(), iOrderNo() As Integer
        ReDim j(iScoreCount)
        ReDim iOrderNo(iScoreCount)
        For i = 1 To iScoreCount
            ' j starts as the identity permutation. After the sort, the write loop reads records
            ' through j, so the input arrays themselves are never reordered.
            j(i) = i
            Try
                ' Val reads the leading number of the text that s_TextAtStart returns for the
                ' space separator. Text that does not start with a digit gives 0, and the Double
                ' result is stored as an Integer. For example, "12 notes.txt" gives 12.
                iOrderNo(i) = Val(s_TextAtStart(sFilenameOrRecordID(i), " "))
            Catch ex As Exception
            End Try
            ' Fallback for names without a leading number: take the number after the last hyphen,
            ' so "review-37" gives 37. A name that yields 0 both ways keeps order number 0.
            If iOrderNo(i) = 0 Then
                iPos = sFilenameOrRecordID(i).LastIndexOf("-")
                ' A hyphen at position 0 is skipped, so "-5" does not get order number 5. A
                ' trailing hyphen gives Val("") = 0 rather than an exception.
                If iPos > 0 Then
                    Try
                        iOrderNo(i) = Val(sFilenameOrRecordID(i).Substring(iPos + 1))
                    Catch ex As Exception
                    End Try
                End If
            End If
        Next i
        ' Sorts elements 1..iScoreCount of iOrderNo together with the index array j. Afterwards,
        ' j(i) is the original position of the i-th row to write.
        QuickSortNumbersViaIndex(iOrderNo, j, 1, iScoreCount)
        ' Opening a StreamWriter on the path replaces any existing file of that name.
        Dim sw As New System.IO.StreamWriter(sSaveFile)
        sw.WriteLine("File/record" & ControlChars.Tab & "Score_" & sFileNameBest)
        For i = 1 To iScoreCount
            ' Scores are written with three decimals, so 3.14159 becomes "3.142".
            sw.WriteLine(sFilenameOrRecordID(j(i)) & ControlChars.Tab & Format(fScore(j(i)), "0.000"))
        Next i
        sw.Close()
    End Sub


    ''' <summary>
    ''' Maps a completion onto a 1 to 5 scale for each side, where 1 means none and 5 means very
    ''' strong. Refusals are marked -1/-1, and anything unresolved is passed to f_ChatGPTCheckScore
    ''' with default -1.
    ''' </summary>
    Private Sub ChatGPTExtractSentistrengthScoresFromReport(ByVal sCompletion As String, _
                    ByRef fPositive As Double, ByRef fNegative As Double)
        fPositive = 0 : fNegative = 0
        ' Lowercasing lets the English phrases match whatever capitalisation the completion used.
        ' The non-English patterns in the later blocks are also written in lowercase.
        sCompletion = sCompletion.ToLower

        ' Longer phrases are tested first because "very strong positive" contains "strong
        ' positive". With the order reversed, a very strong answer would score 4 instead of 5.
        ' "weak" and "mild" both map to 2.
        If sCompletion.IndexOf("very strong positive") >= 0 Then
            fPositive = 5
        ElseIf sCompletion.IndexOf("strong positive") >= 0 Then
            fPositive = 4
        ElseIf sCompletion.IndexOf("moderate positive") >= 0 Then
            fPositive = 3
        ElseIf sCompletion.IndexOf("weak positive") >= 0 Then
            fPositive = 2
        ElseIf sCompletion.IndexOf("mild positive") >= 0 Then
            fPositive = 2
        ElseIf sCompletion.IndexOf("no positive") >= 0 Then
            fPositive = 1
        End If

        ' This second chain always runs and only assigns on a match. A hit here overrides the
        ' English result above, while a miss leaves that result in place.
        If sCompletion.IndexOf("\u5f88\u5f3a\u7684\u79ef\u6781\u60c5\u7eea") >= 0 Then
            fPositive = 5
        ElseIf sCompletion.IndexOf("\u5f88\u5f3a\u7684\u6b63\u9762\u60c5\u7eea") >= 0 Then
            fPositive = 5
        ElseIf sCompletion.IndexOf("\u5f3a\u7684\u79ef\u6781\u60c5\u7eea") >= 0 Then
            fPositive = 4
        ElseIf sCompletion.IndexOf("\u5f3a\u70c8\u79ef\u6781\u60c5\u7eea") >= 0 Then
            fPositive = 4
        ElseIf sCompletion.IndexOf("moderate positive") >= 0 Then
            fPositive = 3
        ElseIf sCompletion.IndexOf("\u5f31\u79ef\u6781\u60c5\u7eea") >= 0 Then
            fPositive = 2
        ElseIf sCompletion.IndexOf("\u5f31\u7a4d\u6975\u60c5\u7dd2") >= 0 Then
            fPositive = 2
        ElseIf sCompletion.IndexOf("\u5f31\u79ef\u6781\u60c5\u611f\uff0c") >= 0 Then
            fPositive = 2
        ElseIf sCompletion.IndexOf("no positive") >= 0 Then
            fPositive = 1
        End If

        ' Same ordering rule as the positive side: "very strong negative" must be tested before
        ' "strong negative". For example, "strong positive, no negative" gives positive 4 and
        ' negative 1.
        If sCompletion.IndexOf("very strong negative") >= 0 Then
            fNegative = 5
        ElseIf sCompletion.IndexOf("strong negative") >= 0 Then
            fNegative = 4
        ElseIf sCompletion.IndexOf("moderate negative") >= 0 Then
            fNegative = 3
        ElseIf sCompletion.IndexOf("weak negative") >= 0 Then
            fNegative = 2
        ElseIf sCompletion.IndexOf("mild negative") >= 0 Then
            fNegative = 2
        ElseIf sCompletion.IndexOf("no negative") >= 0 Then
            fNegative = 1
        End If
        ' Independent second chain for the negative side. As with the positive side, it replaces
        ' the earlier value only when one of its patterns is found.
        If sCompletion.IndexOf("\u5f88\u5f3a\u6d88\u6781\u60c5") >= 0 Then
            fNegative = 5
        ElseIf sCompletion.IndexOf("\u5f3a\u6d88\u6781\u60c5") >= 0 Then
            fNegative = 4
        ElseIf sCompletion.IndexOf("\u5f3a\u70c8\u6d88\u6781\u60c5\u611f") >= 0 Then
            fNegative = 4
        ElseIf sCompletion.IndexOf("moderate negative") >= 0 Then
            fNegative = 3
        ElseIf sCompletion.IndexOf("weak negative") >= 0 Then
            fNegative = 2
        ElseIf sCompletion.IndexOf("\u6ca1\u6709\u8d1f\u9762\u60c5\u7eea") >= 0 Then
            fNegative = 1
        ElseIf sCompletion.IndexOf("\u6ca1\u6709\u8d1f\u9762\u60c5") >= 0 Then
            fNegative = 1
        ElseIf sCompletion.IndexOf("\u6ca1\u6709\u6d88\u6781\u60c5") >= 0 Then
            fNegative = 1
        ElseIf sCompletion.IndexOf("\u6682\u65e0\u6d88\u6781\u60c5\u7eea\u3002") >= 0 Then
            fNegative = 1
        End If

        ' When neither side matched, a completion containing "please" or "sorry" together with
        ' "provide" is treated as a request for more input. Both sides are then set to -1, so they
        ' skip the prompt below.
        If fPositive = 0 And fNegative = 0 Then
            If sCompletion.ToLower.IndexOf("please") >= 0 Or sCompletion.ToLower.IndexOf("sorry") >= 0 Then
                If sCompletion.IndexOf("provide") >= 0 Then
                    fPositive = -1
                    fNegative = -1
                End If
            End If
        End If


        ' Only a side still at 0 reaches f_ChatGPTCheckScore, which is given the completion,
        ' default -1 and the prompt text. A side set to -1 or 1 to 5 above is kept as it is.
        If fPositive = 0 Then fPositive = f_ChatGPTCheckScore(sCompletion, -1, _
             "Enter POSITIVE score or -1 if not present (1=none,2=weak,3=medium,4=strong,5=v.strong)", 1, 10, 0)
        If fNegative = 0 Then fNegative = f_ChatGPTCheckScore(sCompletion, -1, _
            "Enter NEGATIVE score or -1 if not present (1=none,2=weak,3=medium,4=strong,5=v.strong)", 1, 10, 0)

    End Sub

    ''' <summary>
    ''' Fills four scores by searching for each dimension label followed by one separator at a time,
    ''' in the listed order. Because each pass only fills values that are still 0, the first
    ''' separator that yields a score wins for that dimension.
    ''' </summary>
    Private Sub ChatGPTExtractSciPostScoresFromReport(ByRef sCompletion As String, _
                                  ByRef fValidity As Double, ByRef fOriginality As Double, _
                                  ByRef fSignificance As Double, ByRef fClarity As Double)
        fValidity = 0 : fOriginality = 0 : fSignificance = 0 : fClarity = 0

        ' Separator order matters: a score found after ": " is kept even if a later separator such
        ' as " (Score: " would also match the same label.
        ChatGPTExtractSciPostScoresFromReportAfterText(sCompletion, ": ", fValidity, _
                        fOriginality, fSignificance, fClarity)
        ChatGPTExtractSciPostScoresFromReportAfterText(sCompletion, ":** ", fValidity, _
                        fOriginality, fSignificance, fClarity)
        ChatGPTExtractSciPostScoresFromReportAfterText(sCompletion, "**: ", fValidity, _
                        fOriginality, fSignificance, fClarity)
        ChatGPTExtractSciPostScoresFromReportAfterText(sCompletion, " (", fValidity, _
        fOriginality, fSignificance, fClarity)
        ChatGPTExtractSciPostScoresFromReportAfterText(sCompletion, " (Score: ", fValidity, _
                        fOriginality, fSignificance, fClarity)
        ChatGPTExtractSciPostScoresFromReportAfterText(sCompletion, ": **", fValidity, _
                        fOriginality, fSignificance, fClarity)
        ChatGPTExtractSciPostScoresFromReportAfterText(sCompletion, "**: **", fValidity, _
                        fOriginality, fSignificance, fClarity)
        ChatGPTExtractSciPostScoresFromReportAfterText(sCompletion, " Score: ", fValidity, _
                        fOriginality, fSignificance, fClarity)
        ChatGPTExtractSciPostScoresFromReportAfterText(sCompletion, "\n**Score: ", fValidity, _
                        fOriginality, fSignificance, fClarity)
        ChatGPTExtractSciPostScoresFromReportAfterText(sCompletion, ":\n**Score: ", fValidity, _
                        fOriginality, fSignificance, fClarity)

        ChatGPTExtractSciPostScoresFromReportAfterText(sCompletion, " - ", fValidity, _
                        fOriginality, fSignificance, fClarity)
        ChatGPTExtractSciPostScoresFromReportAfterText(sCompletion, ":** **", fValidity, _
                        fOriginality, fSignificance, fClarity)
        ChatGPTExtractSciPostScoresFromReportAfterText(sCompletion, " (Rating: ", fValidity, _
                        fOriginality, fSignificance, fClarity)
        ChatGPTExtractSciPostScoresFromReportAfterText(sCompletion, ": Score ", fValidity, _
                        fOriginality, fSignificance, fClarity)
        ChatGPTExtractSciPostScoresFromReportAfterText(sCompletion, " Assessment: ", fValidity, _
                        fOriginality, fSignificance, fClarity)
        ChatGPTExtractSciPostScoresFromReportAfterText(sCompletion, " | ", fValidity, _
                        fOriginality, fSignificance, fClarity)
        ChatGPTExtractSciPostScoresFromReportAfterText(sCompletion, "  | ", fValidity, _
        fOriginality, fSignificance, fClarity)
        ChatGPTExtractSciPostScoresFromReportAfterText(sCompletion, "     | ", fValidity, _
                        fOriginality, fSignificance, fClarity)
        ChatGPTExtractSciPostScoresFromReportAfterText(sCompletion, "      | ", fValidity, _
                        fOriginality, fSignificance, fClarity)
        ChatGPTExtractSciPostScoresFromReportAfterText(sCompletion, " - Score: ", fValidity, _
        fOriginality, fSignificance, fClarity)
        ChatGPTExtractSciPostScoresFromReportAfterText(sCompletion, ": Score: ", fValidity, _
                        fOriginality, fSignificance, fClarity)
        ' A negative value from the separator passes is turned positive, so -3 becomes 3. A zero
        ' stays zero and remains open to the later steps.
        If fValidity < 1 Then fValidity = -fValidity
        If fOriginality < 1 Then fOriginality = -fOriginality
        If fSignificance < 1 Then fSignificance = -fSignificance
        If fClarity < 1 Then fClarity = -fClarity
        ChatGPTExtractSciPostScoresFromReportAfterText(sCompletion, ": ", fValidity, _
                        fOriginality, fSignificance, fClarity)
        ' When validity, originality and significance are all still 0 and the completion mentions
        ' LaTeX with "unable" or "cannot", all four scores, including clarity, are set to -1. This
        ' keeps them out of the prompts below.
        If fValidity = 0 And fOriginality = 0 And fSignificance = 0 Then
            If sCompletion.IndexOf("LaTeX") >= 0 Then
                If sCompletion.IndexOf("unable") >= 0 Or sCompletion.IndexOf("cannot") >= 0 Then
                    fValidity = -1 : fOriginality = -1 : fSignificance = -1 : fClarity = -1
                End If
            End If
        End If
        ' Each score still at 0 is resolved separately through f_ChatGPTCheckScore with default 7
        ' and its own prompt text.
        If fValidity = 0 Then fValidity = f_ChatGPTCheckScore(sCompletion, 7, _
            "Enter VALIDITY score or -1 if not present.", 1, 10, 0)
        If fOriginality = 0 Then fOriginality = f_ChatGPTCheckScore(sCompletion, 7, _
            "Enter ORIGINALITY score or -1 if not present.", 1, 10, 0)
        If fSignificance = 0 Then fSignificance = f_ChatGPTCheckScore(sCompletion, 7, _
            "Enter SIGNIFICANCE score or -1 if not present.", 1, 10, 0)
        If fClarity = 0 Then fClarity = f_ChatGPTCheckScore(sCompletion, 7, _
            "Enter CLARITY score or -1 if not present.", 1, 10, 0)

    End Sub


    ''' <summary>
    ''' One separator pass over the four dimensions. A dimension that is already non-zero is left
    ''' untouched, so calling this repeatedly with different separators only ever fills gaps.
    ''' </summary>
    Private Sub ChatGPTExtractSciPostScoresFromReportAfterText(ByRef sCompletion As String, _
                    ByRef sBeforeText As String, ByRef fValidity As Double, _
                    ByRef fOriginality As Double, ByRef fSignificance As Double, ByRef fClarity As Double)

        ' Validity is tried under four spellings in turn. The first spelling that returns a
        ' non-zero value stops the others, because each later line checks that fValidity is still
        ' 0.
        If fValidity = 0 Then fValidity = f_GetSciPostScoreFromText(sCompletion, "Validity" & sBeforeText)
        If fValidity = 0 Then fValidity = f_GetSciPostScoreFromText(sCompletion, "Valdity" & sBeforeText)
        If fValidity = 0 Then fValidity = f_GetSciPostScoreFromText(sCompletion, "Validation" & sBeforeText)
        If fValidity = 0 Then fValidity = f_GetSciPostScoreFromText(sCompletion, "Validility" & sBeforeText)
        If fOriginality = 0 Then fOriginality = f_GetSciPostScoreFromText(sCompletion, "Originality" & sBeforeText)
        If fSignificance = 0 Then fSignificance = f_GetSciPostScoreFromText(sCompletion, "Significance" & sBeforeText)
        If fClarity = 0 Then fClarity = f_GetSciPostScoreFromText(sCompletion, "Clarity" & sBeforeText)
    End Sub

    ''' <summary>
    ''' Returns the first positive score found after any of the listed markers. Specific markers
    ''' come before general ones, so "Score: **" is tried before its substring "Score: ". A zero or
    ''' negative result moves on to the next marker.
    ''' </summary>
    Private Function f_ChatGPTExtractICLRScoresFromReport(ByRef sCompletion As String) As Double
        Dim fScore As Double

        Dim i As Integer = 0

        fScore = f_GetIclrScoreFromTextAfterPos(sCompletion, "Score: **", 0)
        If fScore > 0 Then Return fScore
        fScore = f_GetIclrScoreFromTextAfterPos(sCompletion, "Score:** ", 0)
        If fScore > 0 Then Return fScore
        fScore = f_GetIclrScoreFromTextAfterPos(sCompletion, "this submission a **", 0)
        If fScore > 0 Then Return fScore
        fScore = f_GetIclrScoreFromTextAfterPos(sCompletion, "Score**: ", 0)
        If fScore > 0 Then Return fScore
        fScore = f_GetIclrScoreFromTextAfterPos(sCompletion, "## Score: ", 0)
        If fScore > 0 Then Return fScore
        fScore = f_GetIclrScoreFromTextAfterPos(sCompletion, "**Score: ", 0)
        If fScore > 0 Then Return fScore
        fScore = f_GetIclrScoreFromTextAfterPos(sCompletion, "**Score: ", 0)
        If fScore > 0 Then Return fScore
        fScore = f_GetIclrScoreFromTextAfterPos(sCompletion, "**Score:**  \n**", 0)
        If fScore > 0 Then Return fScore
        ' This generic "Score: " marker is placed after every bolded variant. Text such as "Score:
        ' **8**" has therefore already been handled by the more specific markers above.
        fScore = f_GetIclrScoreFromTextAfterPos(sCompletion, "Score: ", 0)
        If fScore > 0 Then Return fScore
        fScore = f_GetIclrScoreFromTextAfterPos(sCompletion, "score of **", 0)
        If fScore > 0 Then Return fScore

        fScore = f_GetIclrScoreFromTextAfterPos(sCompletion, "a score of ", 0)
        If fScore > 0 Then Return fScore
        fScore = f_GetIclrScoreFromTextAfterPos(sCompletion, "**score of ", 0)
        If fScore > 0 Then Return fScore


        fScore = f_GetIclrScoreFromTextAfterPos(sCompletion, "Overall Score:\n", 0)
        If fScore > 0 Then Return fScore


        ' The loose markers " a **" and " an **" are tried late because they can appear near any
        ' bolded phrase. Earlier, score-specific markers get the first chance.
        fScore = f_GetIclrScoreFromTextAfterPos(sCompletion, " a **", 0)
        If fScore > 0 Then Return fScore
        fScore = f_GetIclrScoreFromTextAfterPos(sCompletion, " an **", 0)
        If fScore > 0 Then Return fScore

        fScore = f_GetIclrScoreFromTextAfterPos(sCompletion, "score this submission a ", 0)
        If fScore > 0 Then Return fScore

        fScore = f_GetIclrScoreFromTextAfterPos(sCompletion, "score the submission **", 0)
        If fScore > 0 Then Return fScore
        fScore = f_GetIclrScoreFromTextAfterPos(sCompletion, "score this paper an ", 0)
        If fScore > 0 Then Return fScore

        ' No marker produced a positive score, so the result comes from f_ChatGPTCheckScore with
        ' default 7.
        Return f_ChatGPTCheckScore(sCompletion, 7, "Confirm/enter score, or -1 if no score", 1, 10, 0)


    End Function

    ''' <summary>
    ''' Returns 1 for approved, 0.5 for approved with reservations and 0 for not approved. It tries
    ''' exact phrases first, then start/end marker pairs, then bare bolded keywords, then loose
    ''' whole-text rules, and finally the prompt. Within the exact phrases, every reservations
    ''' pattern is tested before any approved pattern. Otherwise "Recommendation: Approved" would
    ''' match "Recommendation: Approved with Reservations" and return 1 instead of 0.5.
    ''' </summary>
    Private Function f_ChatGPTExtractF1000RecommendationFromReport(ByRef sCompletion As String) As Double
        If sCompletion.IndexOf("Recommendation: **Approved with Reservations") >= 0 Then
            Return 0.5
        ElseIf sCompletion.IndexOf("**Recommendation**: Approved with Reservations") >= 0 Then
            Return 0.5
        ElseIf sCompletion.IndexOf("**Recommendation**: Approved with reservations") >= 0 Then
            Return 0.5
        ElseIf sCompletion.IndexOf("**Recommendation:** Approved with Reservations") >= 0 Then
            Return 0.5
        ElseIf sCompletion.IndexOf("Recommendation: Approved with Reservations") >= 0 Then
            Return 0.5
        ElseIf sCompletion.IndexOf("Recommendation: Approved with reservations") >= 0 Then
            Return 0.5
        ElseIf sCompletion.IndexOf("Recommended Action: Approved with Reservations") >= 0 Then
            Return 0.5
        ElseIf sCompletion.IndexOf("Recommendation\n**Approved with Reservations**") >= 0 Then
            Return 0.5
        ElseIf sCompletion.IndexOf("**Recommendation**: **Approved with Reservations**") >= 0 Then
            Return 0.5
        ElseIf sCompletion.IndexOf("**Overall Recommendation:**\nApproved with Reservations:") >= 0 Then
            Return 0.5
        ElseIf sCompletion.IndexOf("**Recommendation:**\n**Approved with Reservations.**") >= 0 Then
            Return 0.5
        ElseIf sCompletion.IndexOf("**Overall Recommendation:**\n**Approved with Reservations.**") >= 0 Then
            Return 0.5
        ElseIf sCompletion.IndexOf("**Recommendation:**\n**Approved with Reservations:") >= 0 Then
            Return 0.5
        ElseIf sCompletion.IndexOf("### Recommendation:\n**Approved with Reservations:**") >= 0 Then
            Return 0.5
        ElseIf sCompletion.IndexOf("### Recommendation:\n**Approved with Reservations.**") >= 0 Then
            Return 0.5
        ElseIf sCompletion.IndexOf("**Final Recommendation**: Approved with Reservations.") >= 0 Then
            Return 0.5
        ElseIf sCompletion.IndexOf("### Recommendation:\n**Approved with Reservations.**") >= 0 Then
            Return 0.5
        ElseIf sCompletion.IndexOf("### Recommendation\n**Approved with Reservations.**") >= 0 Then
            Return 0.5
        ElseIf sCompletion.IndexOf("**Recommendation:**\n*Approved with Reservations*") >= 0 Then
            Return 0.5

        ElseIf sCompletion.IndexOf("Recommendation: Not Approved") >= 0 Then
            Return 0
        ElseIf sCompletion.IndexOf("Recommended Action: Not Approved") >= 0 Then
            Return 0
        ElseIf sCompletion.IndexOf("Recommendation: **Not Approved**") >= 0 Then
            Return 0
        ElseIf sCompletion.IndexOf("**Recommendation**: Not Approved") >= 0 Then
            Return 0
        ElseIf sCompletion.IndexOf("Recommendation\n**Not Approved**") >= 0 Then
            Return 0
        ElseIf sCompletion.IndexOf("**Recommendation**: **Not Approved**") >= 0 Then
            Return 0
        ElseIf sCompletion.IndexOf("**Overall Recommendation:**\nNot Approved:") >= 0 Then
            Return 0
        ElseIf sCompletion.IndexOf("**Recommendation:**\n**Not Approved.**") >= 0 Then
            Return 0
        ElseIf sCompletion.IndexOf("**Overall Recommendation:**\n**Not Approved.**") >= 0 Then
            Return 0
        ElseIf sCompletion.IndexOf("**Recommendation:**\n**Not Approved:") >= 0 Then
            Return 0
        ElseIf sCompletion.IndexOf("### Recommendation:\n**Not Approved:**") >= 0 Then
            Return 0

        ElseIf sCompletion.IndexOf("Recommended Action: Approved") >= 0 Then
            Return 1
        ElseIf sCompletion.IndexOf("Recommendation: Approved") >= 0 Then
            Return 1
        ElseIf sCompletion.IndexOf("Recommendation: **Approved**") >= 0 Then
            Return 1
        ElseIf sCompletion.IndexOf("**Recommendation**: Approved") >= 0 Then
            Return 1
        ElseIf sCompletion.IndexOf("Recommendation\n**Approved**") >= 0 Then
            Return 1
        ElseIf sCompletion.IndexOf("**Recommendation**: **Approved**") >= 0 Then
            Return 1
        ElseIf sCompletion.IndexOf("**Overall Recommendation:**\nApproved:") >= 0 Then
            Return 1
        ElseIf sCompletion.IndexOf("**Recommendation:**\n**Approved.**") >= 0 Then
            Return 1
        ElseIf sCompletion.IndexOf("**Overall Recommendation:**\n**Approved.**") >= 0 Then
            Return 1
        ElseIf sCompletion.IndexOf("**Recommendation:**\n**Approved:") >= 0 Then
            Return 1
        ElseIf sCompletion.IndexOf("### Recommendation:\n**Approved:**") >= 0 Then
            Return 1
        Else
            Dim fScore As Double
            ' f_F1000ResearchRecommendation is given a start marker and an end marker. Any result
            ' of 0 or more is accepted, including 0 for not approved, while a negative result
            ' falls through to the next marker pair.
            fScore = f_F1000ResearchRecommendation(sCompletion, "**Recommendation:**  \n**", ".")
            If fScore >= 0 Then Return fScore
            fScore = f_F1000ResearchRecommendation(sCompletion, "**Recommendation**: **", ".")
            If fScore >= 0 Then Return fScore
            fScore = f_F1000ResearchRecommendation(sCompletion, "**Recommendation:**" & ControlChars.NewLine & "**", ".")
            If fScore >= 0 Then Return fScore
            fScore = f_F1000ResearchRecommendation(sCompletion, "my recommendation for this article is **", "**")
            If fScore >= 0 Then Return fScore
            fScore = f_F1000ResearchRecommendation(sCompletion, "Status:** ", "")
            If fScore >= 0 Then Return fScore
            fScore = f_F1000ResearchRecommendation(sCompletion, "Recommendation: ", "**")
            If fScore >= 0 Then Return fScore
            fScore = f_F1000ResearchRecommendation(sCompletion, "Publishing Recommendation:** ", "")
            If fScore >= 0 Then Return fScore
            fScore = f_F1000ResearchRecommendation(sCompletion, "Recommendation:**\n", ":")
            If fScore >= 0 Then Return fScore
            fScore = f_F1000ResearchRecommendation(sCompletion, "Recommendation: ", "**")
            If fScore >= 0 Then Return fScore


            fScore = f_F1000ResearchRecommendation(sCompletion, "Recommendation:** \n**", ".")
            If fScore >= 0 Then Return fScore
            fScore = f_F1000ResearchRecommendation(sCompletion, "Recommendation: \""", "\""")
            If fScore >= 0 Then Return fScore
            fScore = f_F1000ResearchRecommendation(sCompletion, "Recommendation:**\n", "")
            If fScore >= 0 Then Return fScore
            fScore = f_F1000ResearchRecommendation(sCompletion, "Recommendation for Publication: ", "*")
            If fScore >= 0 Then Return fScore

            fScore = f_F1000ResearchRecommendation(sCompletion, "Recommendation:** **", ".")
            If fScore >= 0 Then Return fScore
            fScore = f_F1000ResearchRecommendation(sCompletion, "Recommendation:** **", ".")
            If fScore >= 0 Then Return fScore
            fScore = f_F1000ResearchRecommendation(sCompletion, "Overall Recommendation**: ", ControlChars.NewLine)
            If fScore >= 0 Then Return fScore
            fScore = f_F1000ResearchRecommendation(sCompletion, "Overall Recommendation:\n**", ".")
            If fScore >= 0 Then Return fScore
            fScore = f_F1000ResearchRecommendation(sCompletion, "Overall Recommendation**: ", ControlChars.NewLine)
            If fScore >= 0 Then Return fScore

            ' Bare bolded keywords are checked only after every labelled form has failed.
            ' "**Approved**" does not occur inside "**Approved with Reservations**", so these
            ' tests cannot be confused with each other.
            If sCompletion.IndexOf("**Approved with Reservations**") >= 0 Then
                Return 0.5
            ElseIf sCompletion.IndexOf("**Not Approved**") >= 0 Then
                Return 0
            ElseIf sCompletion.IndexOf("**Approved**") >= 0 Then
                Return 1
            ElseIf sCompletion.IndexOf("**Approved with Reservations:**") >= 0 Then
                Return 0.5
            ElseIf sCompletion.IndexOf("**Not Approved:**") >= 0 Then
                Return 0
            ElseIf sCompletion.IndexOf("**Approved:**") >= 0 Then
                Return 1
            ElseIf sCompletion.IndexOf("**Approved with Reservations.**") >= 0 Then
                Return 0.5
            ElseIf sCompletion.IndexOf("**Not Approved.**") >= 0 Then
                Return 0
            ElseIf sCompletion.IndexOf("**Approved.**") >= 0 Then
                Return 1
            Else
                ' Two more labelled forms with an empty end marker are tried before the looser
                ' whole-text rules below.
                fScore = f_F1000ResearchRecommendation(sCompletion, "**Recommendation:** ", "")
                If fScore >= 0 Then Return fScore
                fScore = f_F1000ResearchRecommendation(sCompletion, "**Recommendation**:\n", "")
                If fScore >= 0 Then Return fScore
                ' These rules use > 0, so a phrase at the very start of the completion is not
                ' counted. A completion that mentions both "Not Approved" and a reservations
                ' phrase matches neither of the first three branches, and so reaches the
                ' "**Reservations**" check or the prompt.
                If sCompletion.IndexOf("Approved with Reservations") > 0 And sCompletion.IndexOf("Not Approved") < 0 Then
                    Return 0.5
                ElseIf sCompletion.IndexOf("Approval with Reservations") > 0 And sCompletion.IndexOf("Not Approved") < 0 Then
                    Return 0.5
                ElseIf sCompletion.IndexOf("Not Approved") > 0 And sCompletion.IndexOf("Approved with Reservations") < 0 And _
                    sCompletion.IndexOf("Approval with Reservations") < 0 Then
                    Return 0
                ElseIf sCompletion.IndexOf("**Reservations**") >= 0 Then
                    Return 0.5
                Else
                    ' Last resort: f_ChatGPTCheckScore with default 0.5. The prompt text lists the
                    ' accepted values as 1, 0.5 and 0, with -1 for a missing recommendation.
                    Return f_ChatGPTCheckScore(sCompletion, 0.5, "1 for approved, 0.5 reservations, 0 not approved, -1 missing", 0, 1, 0)

                End If
            End If
        End If
    End Function

End Module
