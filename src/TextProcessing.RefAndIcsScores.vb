' Turns the text of a ChatGPT review completion into one numeric score. The single function first
' rewrites escaped dashes and quotes as plain ASCII. It then sets a start position just before the
' summary heading found furthest into the text. From there it works through a long, ordered list
' of start and end marker pairs using s_TextInMiddle and f_ExtractRefScoreFromSection, returning
' the first positive result. If no overall score matches, it averages Rigour, Originality and
' Significance sub-scores when all three are positive, and repeats the search from the start of
' the text. After that it tries further extraction helpers, bare Score labels, ICS handling and a
' final check, in a fixed order. Order is the governing rule throughout: the first positive value
' wins, so a pattern placed later never overrides an earlier match.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports System
Imports System.Drawing.Imaging
Imports System.Windows.Forms
Imports System.Drawing
Imports System.Drawing.Printing
Partial Module TextProcessing

#Region "From modAiPrompts"
    ''' <summary>
    ''' Takes the raw completion text and the report format code. The completion is read but never
    ''' reassigned, so the caller's string is unchanged even though it is passed ByRef. The result
    ''' is one of three things: a positive score from the first matching attempt, -1 for a bare -1
    ''' completion or for an ICS report with nothing score-like, or whatever f_ChatGPTCheckScore
    ''' returns at the end. The caller must pass a non-Nothing string, because the first step reads
    ''' its Length.
    ''' </summary>
    Function f_ChatGPTExtractRefOrIcsScoresFromReport(ByRef sCompletionFull As String,
                                                ByVal iReportFormat As Integer) As Double
        'Reads report from a ChatGPT completion and extracts sub-scores and overall score from a report

        Dim iPos35 As Integer
        ' iPos is scratch for each heading lookup. iPos35, declared above and starting at 0,
        ' becomes the character index from which most searches below begin. In the first pass,
        ' only labels at or after it can match.
        Dim iPos As Integer

        ' A completion shorter than three characters that contains -1, such as -1 or a space then
        ' -1, is treated as an explicit no-score reply and returns -1 at once. Any other short
        ' text, including an empty string, goes on through the full search.
        If sCompletionFull.Length < 3 Then
            If sCompletionFull.IndexOf("-1") >= 0 Then
                Return -1
            End If
        End If

        ' All later work uses this copy. VB strings are immutable and each Replace returns a new
        ' string, so the replacements below never reach sCompletionFull.
        Dim sEvaluation As String = sCompletionFull

        If sEvaluation.IndexOf("\u2013") >= 0 Then sEvaluation = sEvaluation.Replace("\u2013", "-")
        If sEvaluation.IndexOf("\u2014") >= 0 Then sEvaluation = sEvaluation.Replace("\u2014", "-")
        If sEvaluation.IndexOf("\u2019") >= 0 Then sEvaluation = sEvaluation.Replace("\u2019", "'")
        If sEvaluation.IndexOf("\u2018") >= 0 Then sEvaluation = sEvaluation.Replace("\u2018", "'")
        If sEvaluation.IndexOf("\u201c") >= 0 Then sEvaluation = sEvaluation.Replace("\u201c", """")
        If sEvaluation.IndexOf("\u201d") >= 0 Then sEvaluation = sEvaluation.Replace("\u201d", """")


        Dim sSection As String
        ' Starts at 0 and keeps the last value assigned to it. The two helper calls right after
        ' the loop only run while it is exactly 0.
        Dim f_SectionRefScore As Double

        ' Each summary heading found at an index above 0 can move the search start to three
        ' characters before it. IndexOf is case-sensitive, so a heading must match the exact
        ' capitalisation, and a heading at index 0 is ignored.
        iPos = sEvaluation.IndexOf("Final Scores:")
        If iPos > 0 Then
            ' The test compares against the current start, which is already three less than an
            ' earlier heading, so a later-checked heading moves the start whenever it lies beyond
            ' that point. Example: Final Scores: at 400 sets 397, Overall Rating at 900 then sets
            ' 897, and Overall Assessment at 120 leaves 897.
            If iPos > iPos35 Then
                iPos35 = iPos - 3
            End If
        End If
        iPos = sEvaluation.IndexOf("Final Score:")
        If iPos > 0 Then
            If iPos > iPos35 Then
                iPos35 = iPos - 3
            End If
        End If
        iPos = sEvaluation.IndexOf("Overall score")
        If iPos > 0 Then
            If iPos > iPos35 Then
                iPos35 = iPos - 3
            End If
        End If
        iPos = sEvaluation.IndexOf("Summary of Scores")
        If iPos > 0 Then
            If iPos > iPos35 Then
                iPos35 = iPos - 3
            End If
        End If
        iPos = sEvaluation.IndexOf("Overall Evaluation")
        If iPos > 0 Then
            If iPos > iPos35 Then
                iPos35 = iPos - 3
            End If
        End If
        iPos = sEvaluation.IndexOf("Overall Rating")
        If iPos > 0 Then
            If iPos > iPos35 Then
                iPos35 = iPos - 3
            End If
        End If
        iPos = sEvaluation.IndexOf("Overall Assessment")
        If iPos > 0 Then
            If iPos > iPos35 Then
                iPos35 = iPos - 3
            End If
        End If


        ' A heading at index 1 or 2 leaves the start negative, and no heading leaves it at 0.
        ' Math.Min(0, Length) is always 0 because a length is never negative, so this clamps the
        ' start to the beginning of the text and keeps IndexOf from receiving a negative start
        ' index.
        If iPos35 <= 0 Then iPos35 = Math.Min(0, sEvaluation.Length)
        ' Sub-scores for the three criteria. Each is filled from its own list of patterns and used
        ' only when all three come out positive.
        Dim fScoreRigour, fScoreOriginal, fScoreSignificance As Double
        Dim sTextToFind As String

        ' Runs at most twice. The first pass starts from the heading-based position; if that pass
        ' returns nothing and the start was above 0, one more pass runs from index 0 so that
        ' labels before the heading can match. With no heading found, only one pass is made.
        Do
            ' When the text * to appears at or after the start, this pass skips every overall and
            ' sub-score pattern and goes straight to the loop-exit test. The second pass searches
            ' from 0, so it finds the same text and is skipped too, leaving the report to the
            ' steps after the loop.
            If sEvaluation.IndexOf("* to ", iPos35) < 0 Then

                sTextToFind = "Overall Score**: "
                ' The first attempt uses f_GetRefScoreFromTextAfterPos rather than the section
                ' helpers. Like every attempt below, a positive result ends the function, while
                ' zero or a negative value lets the next pattern run.
                f_SectionRefScore = f_GetRefScoreFromTextAfterPos(sEvaluation, sTextToFind, iPos35)
                If f_SectionRefScore > 0 Then Return f_SectionRefScore


                '**Evaluation Score: *6 out of 10*
                sTextToFind = "**Evaluation Score: "
                ' Every attempt from here has the same shape. A start marker and an end marker,
                ' usually an asterisk, go to s_TextInMiddle with the search start, and the
                ' returned section is scored by f_ExtractRefScoreFromSection. The list is tried
                ' strictly in order, so when two markers could both match, the earlier one decides
                ' the score, and a new pattern must be placed with that in mind.
                sSection = s_TextInMiddle(sEvaluation, sTextToFind, "*", iPos35)
                f_SectionRefScore = f_ExtractRefScoreFromSection(sSection)
                If f_SectionRefScore > 0 Then Return f_SectionRefScore

                'Overall Score:** 1.4 (out of 10)
                sTextToFind = "Overall Score:** "
                ' The colon may sit inside or outside the bold asterisks, and the bold may open
                ' before the number. The same label therefore appears in several spellings here
                ' and below, each needing an exact match because no whitespace or asterisk
                ' normalisation is done.
                sSection = s_TextInMiddle(sEvaluation, sTextToFind, "*", iPos35)
                f_SectionRefScore = f_ExtractRefScoreFromSection(sSection)
                If f_SectionRefScore > 0 Then Return f_SectionRefScore

                'Overall Score: **2 out 10
                sTextToFind = "Overall Score: **"
                ' Differs from the attempt above only in the space before the bold, and the next
                ' attempt adds bold both before and after the colon.
                sSection = s_TextInMiddle(sEvaluation, sTextToFind, "*", iPos35)
                f_SectionRefScore = f_ExtractRefScoreFromSection(sSection)
                If f_SectionRefScore > 0 Then Return f_SectionRefScore

                'Overall Score**: **2 out 10
                sTextToFind = "Overall Score**: **"
                sSection = s_TextInMiddle(sEvaluation, sTextToFind, "*", iPos35)
                f_SectionRefScore = f_ExtractRefScoreFromSection(sSection)
                If f_SectionRefScore > 0 Then Return f_SectionRefScore

                'Overall Score: 2 out 10
                sTextToFind = "Overall Score: "
                ' Broad form with an asterisk end marker. It is tried before the star-rating forms
                ' further down, so text with star characters after Overall Score: is offered to
                ' this attempt first and only reaches those patterns if this one gives no positive
                ' score.
                sSection = s_TextInMiddle(sEvaluation, sTextToFind, "*", iPos35)
                f_SectionRefScore = f_ExtractRefScoreFromSection(sSection)
                If f_SectionRefScore > 0 Then Return f_SectionRefScore

                'Overall score: (5.5/10)
                sTextToFind = "Overall score: "
                ' Separate entry for the lowercase spelling, which the case-sensitive search would
                ' not match with the pattern above.
                sSection = s_TextInMiddle(sEvaluation, sTextToFind, "*", iPos35)
                f_SectionRefScore = f_ExtractRefScoreFromSection(sSection)
                If f_SectionRefScore > 0 Then Return f_SectionRefScore


                'Overall (1.7/5)*
                sTextToFind = "Overall ("
                ' The end marker is the two-character text *) rather than a single asterisk.
                sSection = s_TextInMiddle(sEvaluation, sTextToFind, "*)", iPos35)
                f_SectionRefScore = f_ExtractRefScoreFromSection(sSection)
                If f_SectionRefScore > 0 Then Return f_SectionRefScore


                '**Overall Score: 8.0/10**\n'
                sTextToFind = "*Overall Score: "
                ' A backslash end marker stops at an escaped sequence such as the \n after the
                ' score. The next attempt repeats the same start marker with an asterisk end
                ' marker, so the backslash form wins when both would give a positive value.
                sSection = s_TextInMiddle(sEvaluation, sTextToFind, "\", iPos35)
                f_SectionRefScore = f_ExtractRefScoreFromSection(sSection)
                If f_SectionRefScore > 0 Then Return f_SectionRefScore

                '*Overall Score: 8.0/10**\n'
                sTextToFind = "*Overall Score: "
                sSection = s_TextInMiddle(sEvaluation, sTextToFind, "*", iPos35)
                f_SectionRefScore = f_ExtractRefScoreFromSection(sSection)
                If f_SectionRefScore > 0 Then Return f_SectionRefScore


                '*Overall Rating: 18/60*\n\n' (6).
                sTextToFind = "*Overall Rating: "
                sSection = s_TextInMiddle(sEvaluation, sTextToFind, "*", iPos35)
                f_SectionRefScore = f_ExtractRefScoreFromSection(sSection)
                If f_SectionRefScore > 0 Then Return f_SectionRefScore


                '*Overall Rating: **5
                sTextToFind = "*Overall Rating: **"
                ' The longer start marker, with opening bold, is only reached when the shorter
                ' *Overall Rating: attempt gives no positive score.
                sSection = s_TextInMiddle(sEvaluation, sTextToFind, "*", iPos35)
                f_SectionRefScore = f_ExtractRefScoreFromSection(sSection)
                If f_SectionRefScore > 0 Then Return f_SectionRefScore

                '*Overall Assessment**\n**Score: *3 out of 10*
                sTextToFind = "*Overall Assessment**\n**Score: "
                ' This call passes only three arguments, leaving out the search start that the
                ' other attempts supply. Its start marker also contains literal backslash-n pairs,
                ' so it matches only escaped newlines.
                sSection = s_TextInMiddle(sEvaluation, sTextToFind, "*")
                f_SectionRefScore = f_ExtractRefScoreFromSection(sSection)
                If f_SectionRefScore > 0 Then Return f_SectionRefScore


                '*Overall Evaluation: 0.9/3*
                sTextToFind = "*Overall Evaluation: "
                ' Plain Overall Evaluation form first, then the form with opening bold before the
                ' number.
                sSection = s_TextInMiddle(sEvaluation, sTextToFind, "*", iPos35)
                f_SectionRefScore = f_ExtractRefScoreFromSection(sSection)
                If f_SectionRefScore > 0 Then Return f_SectionRefScore

                '*Overall Evaluation: **6 out of 10*
                sTextToFind = "*Overall Evaluation: **"
                sSection = s_TextInMiddle(sEvaluation, sTextToFind, "*", iPos35)
                f_SectionRefScore = f_ExtractRefScoreFromSection(sSection)
                If f_SectionRefScore > 0 Then Return f_SectionRefScore

                '*Final Score: 27/50*\n\n**Assessment:**',
                sTextToFind = "*Final Score: "
                sSection = s_TextInMiddle(sEvaluation, sTextToFind, "*", iPos35)
                f_SectionRefScore = f_ExtractRefScoreFromSection(sSection)
                If f_SectionRefScore > 0 Then Return f_SectionRefScore

                '*Overall Assessment: 9 out of 10*\n\nThis'
                sTextToFind = "Overall Assessment: "
                ' Tried before the *** and [ variants below. For those texts this broader marker
                ' is attempted first, and the variants are used only when it yields no positive
                ' score.
                sSection = s_TextInMiddle(sEvaluation, sTextToFind, "*", iPos35)
                f_SectionRefScore = f_ExtractRefScoreFromSection(sSection)
                If f_SectionRefScore > 0 Then Return f_SectionRefScore

                'Overall Assessment: ***
                sTextToFind = "Overall Assessment: ***"
                sSection = s_TextInMiddle(sEvaluation, sTextToFind, "*", iPos35)
                f_SectionRefScore = f_ExtractRefScoreFromSection(sSection)
                If f_SectionRefScore > 0 Then Return f_SectionRefScore

                'Overall Assessment: [5.5/10]
                sTextToFind = "Overall Assessment: ["
                sSection = s_TextInMiddle(sEvaluation, sTextToFind, "*", iPos35)
                f_SectionRefScore = f_ExtractRefScoreFromSection(sSection)
                If f_SectionRefScore > 0 Then Return f_SectionRefScore

                '# Overall Score: *9 out of 10*\n\n**Strengths:**
                'this was for an ICS review run that did not hype enough to enforce # and was too verbose
                sTextToFind = "# Overall Score: "
                ' The same start marker is tried twice, first ending at a backslash and then at an
                ' asterisk, in the same pairing used for *Overall Score: above.
                sSection = s_TextInMiddle(sEvaluation, sTextToFind, "\", iPos35)
                f_SectionRefScore = f_ExtractRefScoreFromSection(sSection)
                If f_SectionRefScore > 0 Then Return f_SectionRefScore


                '# Overall Score: *9 out of 10*
                'this was for an ICS review run that did not hype enough to enforce # and was too verbose
                sTextToFind = "# Overall Score: "
                sSection = s_TextInMiddle(sEvaluation, sTextToFind, "*", iPos35)
                f_SectionRefScore = f_ExtractRefScoreFromSection(sSection)
                If f_SectionRefScore > 0 Then Return f_SectionRefScore

                '# Overall Score and Justification: **1.9 out of 10**
                sTextToFind = "# Overall Score and Justification: **"
                sSection = s_TextInMiddle(sEvaluation, sTextToFind, "*", iPos35)
                f_SectionRefScore = f_ExtractRefScoreFromSection(sSection)
                If f_SectionRefScore > 0 Then Return f_SectionRefScore

                '# Overall Rating: *7 out of 10*
                sTextToFind = "# Overall Rating: "
                sSection = s_TextInMiddle(sEvaluation, sTextToFind, "*", iPos35)
                f_SectionRefScore = f_ExtractRefScoreFromSection(sSection)
                If f_SectionRefScore > 0 Then Return f_SectionRefScore

                '# Summary Score: 1.7/10
                sTextToFind = "# Summary Score: "
                sSection = s_TextInMiddle(sEvaluation, sTextToFind, "*", iPos35)
                f_SectionRefScore = f_ExtractRefScoreFromSection(sSection)
                If f_SectionRefScore > 0 Then Return f_SectionRefScore


                '# Overall Evaluation: 6 out of 10*
                sTextToFind = "# Overall Evaluation: "
                sSection = s_TextInMiddle(sEvaluation, sTextToFind, "*", iPos35)
                f_SectionRefScore = f_ExtractRefScoreFromSection(sSection)
                If f_SectionRefScore > 0 Then Return f_SectionRefScore


                '# Overall Evaluation: **Average Score: 1.42 / 5**
                sTextToFind = "# Overall Evaluation: **"
                ' Only reached when the shorter # Overall Evaluation: marker above gives no
                ' positive score.
                sSection = s_TextInMiddle(sEvaluation, sTextToFind, "*", iPos35)
                f_SectionRefScore = f_ExtractRefScoreFromSection(sSection)
                If f_SectionRefScore > 0 Then Return f_SectionRefScore


                '**Final Score: 4 out of 10**
                sTextToFind = "Final Score: **"
                ' These Final Score variants differ only in where the bold asterisks fall around
                ' the colon and the number, and each must match exactly.
                sSection = s_TextInMiddle(sEvaluation, sTextToFind, "*", iPos35)
                f_SectionRefScore = f_ExtractRefScoreFromSection(sSection)
                If f_SectionRefScore > 0 Then Return f_SectionRefScore


                '*Final Score: **2 out of 10*
                sTextToFind = "Final Score: ***"
                sSection = s_TextInMiddle(sEvaluation, sTextToFind, "*", iPos35)
                f_SectionRefScore = f_ExtractRefScoreFromSection(sSection)
                If f_SectionRefScore > 0 Then Return f_SectionRefScore


                '**Final Score**: **1.4* out of 10**
                sTextToFind = "Final Score**: **"
                sSection = s_TextInMiddle(sEvaluation, sTextToFind, "*", iPos35)
                f_SectionRefScore = f_ExtractRefScoreFromSection(sSection)
                If f_SectionRefScore > 0 Then Return f_SectionRefScore

                '**Final Score:** *out of 10*
                sTextToFind = "Final Score:** "
                sSection = s_TextInMiddle(sEvaluation, sTextToFind, "*", iPos35)
                f_SectionRefScore = f_ExtractRefScoreFromSection(sSection)
                If f_SectionRefScore > 0 Then Return f_SectionRefScore

                'Overall Score: ★★★★★ (05/05)
                sTextToFind = "Overall Score: ★★★★★ ("
                ' The star characters are part of each marker, together with the space before the
                ' bracket, so every star count needs its own entry.
                sSection = s_TextInMiddle(sEvaluation, sTextToFind, "*", iPos35)
                f_SectionRefScore = f_ExtractRefScoreFromSection(sSection)
                If f_SectionRefScore > 0 Then Return f_SectionRefScore

                'Overall Score: ★★★★ (4/5)
                sTextToFind = "Overall Score: ★★★★ ("
                sSection = s_TextInMiddle(sEvaluation, sTextToFind, "*", iPos35)
                f_SectionRefScore = f_ExtractRefScoreFromSection(sSection)
                If f_SectionRefScore > 0 Then Return f_SectionRefScore

                'Overall Score: ★★★ (3/5)\n\n
                sTextToFind = "Overall Score: ★★★ ("
                sSection = s_TextInMiddle(sEvaluation, sTextToFind, "*", iPos35)
                f_SectionRefScore = f_ExtractRefScoreFromSection(sSection)
                If f_SectionRefScore > 0 Then Return f_SectionRefScore

                'Overall Score: ★★ (2/5)
                sTextToFind = "Overall Score: ★★ ("
                sSection = s_TextInMiddle(sEvaluation, sTextToFind, "*", iPos35)
                f_SectionRefScore = f_ExtractRefScoreFromSection(sSection)
                If f_SectionRefScore > 0 Then Return f_SectionRefScore

                'Overall Score: ★ (1/5)
                sTextToFind = "Overall Score: ★ ("
                sSection = s_TextInMiddle(sEvaluation, sTextToFind, "*", iPos35)
                f_SectionRefScore = f_ExtractRefScoreFromSection(sSection)
                If f_SectionRefScore > 0 Then Return f_SectionRefScore

                '**Total Score: 17/24**
                sTextToFind = "Total Score: "
                ' The marker has no bold or heading marks, so it matches a Total Score label
                ' anywhere after the start.
                sSection = s_TextInMiddle(sEvaluation, sTextToFind, "*", iPos35)
                f_SectionRefScore = f_ExtractRefScoreFromSection(sSection)
                If f_SectionRefScore > 0 Then Return f_SectionRefScore

                '10. **The article earns a total score of **2.4 points**.
                sTextToFind = "earns a total score of **"
                ' From here the markers key on phrases inside prose rather than labels, mostly
                ' with an asterisk end marker.
                sSection = s_TextInMiddle(sEvaluation, sTextToFind, "*", iPos35)
                f_SectionRefScore = f_ExtractRefScoreFromSection(sSection)
                If f_SectionRefScore > 0 Then Return f_SectionRefScore

                '19. **The article has an overall score of **1.5 out of 10.**
                sTextToFind = "an overall score of **"
                sSection = s_TextInMiddle(sEvaluation, sTextToFind, "*", iPos35)
                f_SectionRefScore = f_ExtractRefScoreFromSection(sSection)
                If f_SectionRefScore > 0 Then Return f_SectionRefScore

                '9. The assessment concludes with an overall score of 2.10, justifying the award of a **2 * rating overall.**
                sTextToFind = "justifying the award of a "
                ' Uses the phrase * rating overall as the end marker instead of a bare asterisk,
                ' tying the match to the sentence form shown above.
                sSection = s_TextInMiddle(sEvaluation, sTextToFind, "* rating overall", iPos35)
                f_SectionRefScore = f_ExtractRefScoreFromSection(sSection)
                If f_SectionRefScore > 0 Then Return f_SectionRefScore

                'includes the following: **1.In conclusion, the final score for this article is **1.7 out of 5**.**
                sTextToFind = "final score for this article is **"
                sSection = s_TextInMiddle(sEvaluation, sTextToFind, "*", iPos35)
                f_SectionRefScore = f_ExtractRefScoreFromSection(sSection)
                If f_SectionRefScore > 0 Then Return f_SectionRefScore

                '**In conclusion, the final score is **1.2 out of 5.**
                sTextToFind = "final score is **"
                ' A shorter relative of the marker above, tried after it.
                sSection = s_TextInMiddle(sEvaluation, sTextToFind, "*", iPos35)
                f_SectionRefScore = f_ExtractRefScoreFromSection(sSection)
                If f_SectionRefScore > 0 Then Return f_SectionRefScore

                'Overall, the article receives a score of **2.37 out of 5** based on the evaluation criteria provided.,
                sTextToFind = "Overall, the article receives a score of **"
                sSection = s_TextInMiddle(sEvaluation, sTextToFind, "*", iPos35)
                f_SectionRefScore = f_ExtractRefScoreFromSection(sSection)
                If f_SectionRefScore > 0 Then Return f_SectionRefScore

                'overall score for the article is **2.85 out of 10**.
                sTextToFind = "overall score for the article is **"
                sSection = s_TextInMiddle(sEvaluation, sTextToFind, "*", iPos35)
                f_SectionRefScore = f_ExtractRefScoreFromSection(sSection)
                If f_SectionRefScore > 0 Then Return f_SectionRefScore

                'the cumulative score is **3.09 out of 5**.
                sTextToFind = "cumulative score is **"
                sSection = s_TextInMiddle(sEvaluation, sTextToFind, "*", iPos35)
                f_SectionRefScore = f_ExtractRefScoreFromSection(sSection)
                If f_SectionRefScore > 0 Then Return f_SectionRefScore

                'the overall score for this article is **3.0 out of 5**.
                sTextToFind = "the overall score for this article is **"
                sSection = s_TextInMiddle(sEvaluation, sTextToFind, "*", iPos35)
                f_SectionRefScore = f_ExtractRefScoreFromSection(sSection)
                If f_SectionRefScore > 0 Then Return f_SectionRefScore

                'can be rated **2.2 out of 5 overall**.
                sTextToFind = "can be rated **"
                sSection = s_TextInMiddle(sEvaluation, sTextToFind, "*** overall", iPos35)
                f_SectionRefScore = f_ExtractRefScoreFromSection(sSection)
                If f_SectionRefScore > 0 Then Return f_SectionRefScore

                ' The rating is the count of asterisks, so of ***, returns 3. These checks search
                ' the whole text rather than from the start position, and a match at index 0 is
                ' ignored because the test is > 0.
                If sEvaluation.IndexOf("article merits a rating of ****,") > 0 Then Return 4
                If sEvaluation.IndexOf("article merits a rating of ***,") > 0 Then Return 3
                If sEvaluation.IndexOf("article merits a rating of **,") > 0 Then Return 2
                If sEvaluation.IndexOf("article merits a rating of *,") > 0 Then Return 1

                'Rigour:\n\n**Score: 3 out of 5**
                sTextToFind = "Rigour:"
                ' Rigour block. The first try uses the end marker *\n\n**Score:. A positive result
                ' takes the empty Then branch and falls through to GotRigour; otherwise each
                ' alternative below runs until one is positive and jumps there with GoTo. If none
                ' succeeds, fScoreRigour keeps the last non-positive result, which blocks the
                ' average later.
                sSection = s_TextInMiddle(sEvaluation, sTextToFind, "*\n\n**Score:", iPos35)
                fScoreRigour = f_ExtractRefScoreFromSection(sSection)
                If fScoreRigour > 0 Then
                Else

                    'getting scores by section for Rigour, etc.
                    sTextToFind = "Rigour: Score "
                    ' The same start marker is tried with an asterisk and then with a backslash
                    ' end marker.
                    sSection = s_TextInMiddle(sEvaluation, sTextToFind, "*", iPos35)
                    fScoreRigour = f_ExtractRefScoreFromSection(sSection)
                    If fScoreRigour > 0 Then GoTo GotRigour

                    sTextToFind = "Rigour: Score "
                    sSection = s_TextInMiddle(sEvaluation, sTextToFind, "\", iPos35)
                    fScoreRigour = f_ExtractRefScoreFromSection(sSection)
                    If fScoreRigour > 0 Then GoTo GotRigour

                    ' Heading, italic and dash forms follow, each needing the exact punctuation in
                    ' its marker.
                    sTextToFind = "# Rigour: "
                    sSection = s_TextInMiddle(sEvaluation, sTextToFind, "*", iPos35)
                    fScoreRigour = f_ExtractRefScoreFromSection(sSection)
                    If fScoreRigour > 0 Then GoTo GotRigour

                    sTextToFind = "*Rigour: "
                    sSection = s_TextInMiddle(sEvaluation, sTextToFind, "*", iPos35)
                    fScoreRigour = f_ExtractRefScoreFromSection(sSection)
                    If fScoreRigour > 0 Then GoTo GotRigour

                    sTextToFind = "Rigour: - "
                    sSection = s_TextInMiddle(sEvaluation, sTextToFind, "\", iPos35)
                    fScoreRigour = f_ExtractRefScoreFromSection(sSection)
                    If fScoreRigour > 0 Then GoTo GotRigour

                    sTextToFind = "Rigour - "
                    sSection = s_TextInMiddle(sEvaluation, sTextToFind, "*", iPos35)
                    fScoreRigour = f_ExtractRefScoreFromSection(sSection)
                    If fScoreRigour > 0 Then GoTo GotRigour

                    'Rigour (Score: 0/5) - The article does not provide specific numerical data or empirical evidence to support its claims. 
                    sTextToFind = "*Rigour ("
                    ' *Rigour ( is tried before the plain Rigour ( form, and both end at *). The
                    ' Rigour (Score: form after them is only reached when neither gives a positive
                    ' score.
                    sSection = s_TextInMiddle(sEvaluation, sTextToFind, "*)", iPos35)
                    fScoreRigour = f_ExtractRefScoreFromSection(sSection)
                    If fScoreRigour > 0 Then GoTo GotRigour


                    'Rigour (Score: 0/5) - The article does not provide specific numerical data or empirical evidence to support its claims.
                    sTextToFind = "Rigour ("
                    sSection = s_TextInMiddle(sEvaluation, sTextToFind, "*)", iPos35)
                    fScoreRigour = f_ExtractRefScoreFromSection(sSection)
                    If fScoreRigour > 0 Then GoTo GotRigour

                    'Rigour (Score: 0/5) - The article does not provide specific numerical data or empirical evidence to support its claims.
                    sTextToFind = "Rigour (Score: "
                    sSection = s_TextInMiddle(sEvaluation, sTextToFind, "*)", iPos35)
                    fScoreRigour = f_ExtractRefScoreFromSection(sSection)
                    If fScoreRigour > 0 Then GoTo GotRigour


                    'Rigor (85/100): The article is well-informed,...
                    sTextToFind = "Rigor ("
                    ' The spelling Rigor is matched only here, with the end marker *):.
                    sSection = s_TextInMiddle(sEvaluation, sTextToFind, "*):", iPos35)
                    fScoreRigour = f_ExtractRefScoreFromSection(sSection)
                    If fScoreRigour > 0 Then GoTo GotRigour

                    '**Rigour**\n\n*Score: 1 out of 10*'
                    sTextToFind = "Rigour**\n\n*Score: "
                    ' The \n pairs are literal backslash-n text, and the next form also requires
                    ' exactly four spaces before **Score:.
                    sSection = s_TextInMiddle(sEvaluation, sTextToFind, "*", iPos35)
                    fScoreRigour = f_ExtractRefScoreFromSection(sSection)
                    If fScoreRigour > 0 Then GoTo GotRigour

                    '## Rigour\n\n    **Score: 4 out of 10**
                    sTextToFind = "Rigour**\n\n    **Score: "
                    sSection = s_TextInMiddle(sEvaluation, sTextToFind, "*", iPos35)
                    fScoreRigour = f_ExtractRefScoreFromSection(sSection)
                    If fScoreRigour > 0 Then GoTo GotRigour

                    '**Rigour**: **3 out of 5**
                    sTextToFind = "Rigour**: **"
                    sSection = s_TextInMiddle(sEvaluation, sTextToFind, "*", iPos35)
                    fScoreRigour = f_ExtractRefScoreFromSection(sSection)
                    If fScoreRigour > 0 Then GoTo GotRigour


                    '**Rigour**: 3 out of 5
                    sTextToFind = "Rigour**: "
                    sSection = s_TextInMiddle(sEvaluation, sTextToFind, "*", iPos35)
                    fScoreRigour = f_ExtractRefScoreFromSection(sSection)
                    If fScoreRigour > 0 Then GoTo GotRigour

                    'Rigour: 3 out of 5\n
                    sTextToFind = "Rigour: "
                    ' Shares its start text with the first Rigour attempt but ends at *\n, for a
                    ' score followed by an escaped newline.
                    sSection = s_TextInMiddle(sEvaluation, sTextToFind, "*\n", iPos35)
                    fScoreRigour = f_ExtractRefScoreFromSection(sSection)
                    If fScoreRigour > 0 Then GoTo GotRigour

                    '**Rigour:** 3 out of 5
                    sTextToFind = "Rigour:** "
                    sSection = s_TextInMiddle(sEvaluation, sTextToFind, "*", iPos35)
                    fScoreRigour = f_ExtractRefScoreFromSection(sSection)
                    If fScoreRigour > 0 Then GoTo GotRigour

                    '- **Rigour:** *3.5 out of 5*
                    sTextToFind = "- Rigour: "
                    sSection = s_TextInMiddle(sEvaluation, sTextToFind, "*", iPos35)
                    fScoreRigour = f_ExtractRefScoreFromSection(sSection)
                    If fScoreRigour > 0 Then GoTo GotRigour

                    '**Score for Rigour: 13.2/20**
                    sTextToFind = "Score for Rigour: "
                    ' The last Rigour alternative; reaching the label without a positive result
                    ' leaves Rigour unusable for the average.
                    sSection = s_TextInMiddle(sEvaluation, sTextToFind, "*", iPos35)
                    fScoreRigour = f_ExtractRefScoreFromSection(sSection)
                    If fScoreRigour > 0 Then GoTo GotRigour

                End If
' Reached either after a positive first try or by GoTo from an alternative.
GotRigour:
                sTextToFind = "Originality: "
                ' Same layout as the Rigour block: a first try ending at *\n\n**Score:, then
                ' alternatives that jump to GotOriginality on the first positive value.
                sSection = s_TextInMiddle(sEvaluation, sTextToFind, "*\n\n**Score:", iPos35)
                fScoreOriginal = f_ExtractRefScoreFromSection(sSection)
                If fScoreOriginal > 0 Then
                Else
                    'getting scores by section for Originality, etc.
                    sTextToFind = "Originality: Score "
                    sSection = s_TextInMiddle(sEvaluation, sTextToFind, "*", iPos35)
                    fScoreOriginal = f_ExtractRefScoreFromSection(sSection)
                    If fScoreOriginal > 0 Then GoTo GotOriginality

                    sTextToFind = "Originality: Score "
                    ' Repeats Originality: Score with a slash as the end marker, which is the only
                    ' change from the attempt above.
                    sSection = s_TextInMiddle(sEvaluation, sTextToFind, "/", iPos35)
                    fScoreOriginal = f_ExtractRefScoreFromSection(sSection)
                    If fScoreOriginal > 0 Then GoTo GotOriginality

                    sTextToFind = "# Originality: "
                    sSection = s_TextInMiddle(sEvaluation, sTextToFind, "*", iPos35)
                    fScoreOriginal = f_ExtractRefScoreFromSection(sSection)
                    If fScoreOriginal > 0 Then GoTo GotOriginality

                    sTextToFind = "*Originality: "
                    sSection = s_TextInMiddle(sEvaluation, sTextToFind, "*", iPos35)
                    fScoreOriginal = f_ExtractRefScoreFromSection(sSection)
                    If fScoreOriginal > 0 Then GoTo GotOriginality


                    '**Originality**\n\n*Score: 1 out of 10*'
                    sTextToFind = "Originality**\n\n*Score: "
                    sSection = s_TextInMiddle(sEvaluation, sTextToFind, "*", iPos35)
                    fScoreOriginal = f_ExtractRefScoreFromSection(sSection)
                    If fScoreOriginal > 0 Then GoTo GotOriginality

                    '**Originality:** 3 out of 5
                    sTextToFind = "Originality:** "
                    sSection = s_TextInMiddle(sEvaluation, sTextToFind, "*", iPos35)
                    fScoreOriginal = f_ExtractRefScoreFromSection(sSection)
                    If fScoreOriginal > 0 Then GoTo GotOriginality


                    '**Originality**: **12/20**
                    sTextToFind = "Originality**: **"
                    sSection = s_TextInMiddle(sEvaluation, sTextToFind, "*", iPos35)
                    fScoreOriginal = f_ExtractRefScoreFromSection(sSection)
                    If fScoreOriginal > 0 Then GoTo GotOriginality

                    '*Originality (80/100)*: The article presents original ideas and concepts related to Mobile QR codes
                    sTextToFind = "*Originality ("
                    ' *Originality ( ends at *), while the plain Originality ( form below ends at
                    ' *):.
                    sSection = s_TextInMiddle(sEvaluation, sTextToFind, "*)", iPos35)
                    fScoreOriginal = f_ExtractRefScoreFromSection(sSection)
                    If fScoreOriginal > 0 Then GoTo GotOriginality

                    '**Originality (80/100)**: "The article presents original research findings, innovative concepts...
                    sTextToFind = "Originality ("
                    sSection = s_TextInMiddle(sEvaluation, sTextToFind, "*):", iPos35)
                    fScoreOriginal = f_ExtractRefScoreFromSection(sSection)
                    If fScoreOriginal > 0 Then GoTo GotOriginality

                    '**Originality (Score: 8/10)**: The article makes significant contributions to the existing body of literature on Mobile..
                    '*Originality (Score:3.5/5)*: The article presents some original ideas and concepts,...
                    sTextToFind = "Originality (Score: "
                    sSection = s_TextInMiddle(sEvaluation, sTextToFind, "*)", iPos35)
                    fScoreOriginal = f_ExtractRefScoreFromSection(sSection)
                    If fScoreOriginal > 0 Then GoTo GotOriginality

                    '**Originality**: 4 out of 10
                    sTextToFind = "Originality**: "
                    sSection = s_TextInMiddle(sEvaluation, sTextToFind, "*", iPos35)
                    fScoreOriginal = f_ExtractRefScoreFromSection(sSection)
                    If fScoreOriginal > 0 Then GoTo GotOriginality


                    '## Originality\n\n    **Score: 4 out of 10**
                    sTextToFind = "Originality**\n\n    **Score: "
                    ' Literal \n text plus four spaces, as in the Rigour block.
                    sSection = s_TextInMiddle(sEvaluation, sTextToFind, "*", iPos35)
                    fScoreOriginal = f_ExtractRefScoreFromSection(sSection)
                    If fScoreOriginal > 0 Then GoTo GotOriginality

                    'Originality: - Score: 14/20\n'
                    sTextToFind = "Originality: - "
                    sSection = s_TextInMiddle(sEvaluation, sTextToFind, "\", iPos35)
                    fScoreOriginal = f_ExtractRefScoreFromSection(sSection)
                    If fScoreOriginal > 0 Then GoTo GotOriginality

                    'Originality score when given as a sub-score. Originality: 4 out of 5\n\n'
                    sTextToFind = "Originality: "
                    ' Broad Originality: with an *\n end marker, placed after the more specific
                    ' Originality forms.
                    sSection = s_TextInMiddle(sEvaluation, sTextToFind, "*\n", iPos35)
                    fScoreOriginal = f_ExtractRefScoreFromSection(sSection)
                    If fScoreOriginal > 0 Then GoTo GotOriginality

                    '*Originality - Score: 14/20\n'
                    sTextToFind = "Originality - "
                    sSection = s_TextInMiddle(sEvaluation, sTextToFind, "*", iPos35)
                    fScoreOriginal = f_ExtractRefScoreFromSection(sSection)
                    If fScoreOriginal > 0 Then GoTo GotOriginality

                    '- **Originality:** 3.5/5
                    sTextToFind = "- Originality: "
                    sSection = s_TextInMiddle(sEvaluation, sTextToFind, "*", iPos35)
                    fScoreOriginal = f_ExtractRefScoreFromSection(sSection)
                    If fScoreOriginal > 0 Then GoTo GotOriginality

                    'Originality score when given as a sub-score. - **Score for Originality: 16/20**
                    sTextToFind = "Score for Originality: "
                    sSection = s_TextInMiddle(sEvaluation, sTextToFind, "*", iPos35)
                    fScoreOriginal = f_ExtractRefScoreFromSection(sSection)
                    If fScoreOriginal > 0 Then GoTo GotOriginality

                End If
' If no alternative succeeded, fScoreOriginal holds the last non-positive result here.
GotOriginality:

                'Significance: 3 out of 5*\n\n**Score:
                sTextToFind = "Significance: "
                ' Significance block with the same layout; among its alternatives the heading form
                ' comes first.
                sSection = s_TextInMiddle(sEvaluation, sTextToFind, "*\n\n**Score:", iPos35)
                fScoreSignificance = f_ExtractRefScoreFromSection(sSection)
                If fScoreSignificance > 0 Then
                Else

                    '# Significance: ${* Rigour, Originality,}*
                    sTextToFind = "# Significance: "
                    sSection = s_TextInMiddle(sEvaluation, sTextToFind, "*", iPos35)
                    fScoreSignificance = f_ExtractRefScoreFromSection(sSection)
                    If fScoreSignificance > 0 Then GoTo GotSignificance

                    'getting scores by section for Significance, etc.
                    sTextToFind = "Significance: Score "
                    sSection = s_TextInMiddle(sEvaluation, sTextToFind, "*", iPos35)
                    fScoreSignificance = f_ExtractRefScoreFromSection(sSection)
                    If fScoreSignificance > 0 Then GoTo GotSignificance

                    sTextToFind = "Significance: Score "
                    ' Significance: Score repeated with a slash end marker.
                    sSection = s_TextInMiddle(sEvaluation, sTextToFind, "/", iPos35)
                    fScoreSignificance = f_ExtractRefScoreFromSection(sSection)
                    If fScoreSignificance > 0 Then GoTo GotSignificance

                    sTextToFind = "*Significance: "
                    sSection = s_TextInMiddle(sEvaluation, sTextToFind, "*", iPos35)
                    fScoreSignificance = f_ExtractRefScoreFromSection(sSection)
                    If fScoreSignificance > 0 Then GoTo GotSignificance

                    '**Significance**\n\n*Score: 1 out of 10*'
                    sTextToFind = "Significance**\n\n*Score: "
                    sSection = s_TextInMiddle(sEvaluation, sTextToFind, "*", iPos35)
                    fScoreSignificance = f_ExtractRefScoreFromSection(sSection)
                    If fScoreSignificance > 0 Then GoTo GotSignificance

                    '**Significance:** 4 out of 10
                    sTextToFind = "Significance:** "
                    sSection = s_TextInMiddle(sEvaluation, sTextToFind, "*", iPos35)
                    fScoreSignificance = f_ExtractRefScoreFromSection(sSection)
                    If fScoreSignificance > 0 Then GoTo GotSignificance

                    '**Significance**: *Score: 2/10*'
                    sTextToFind = "Significance**: "
                    sSection = s_TextInMiddle(sEvaluation, sTextToFind, "*", iPos35)
                    fScoreSignificance = f_ExtractRefScoreFromSection(sSection)
                    If fScoreSignificance > 0 Then GoTo GotSignificance

                    '*Significance (180/200)*: - The article provides a significant contribution to the field of Mobile QR codes by
                    '*Significance (8/10)*:,
                    sTextToFind = "*Significance ("
                    ' *Significance ( and Significance ( both end at *), and the (Score: form is
                    ' tried after them.
                    sSection = s_TextInMiddle(sEvaluation, sTextToFind, "*)", iPos35)
                    fScoreSignificance = f_ExtractRefScoreFromSection(sSection)
                    If fScoreSignificance > 0 Then GoTo GotSignificance

                    '**Significance (Score: 6/10):**'
                    sTextToFind = "Significance ("
                    sSection = s_TextInMiddle(sEvaluation, sTextToFind, "*)", iPos35)
                    fScoreSignificance = f_ExtractRefScoreFromSection(sSection)
                    If fScoreSignificance > 0 Then GoTo GotSignificance

                    '**Significance (Score: 3.5/5)**:
                    sTextToFind = "Significance (Score: "
                    sSection = s_TextInMiddle(sEvaluation, sTextToFind, "*)", iPos35)
                    fScoreSignificance = f_ExtractRefScoreFromSection(sSection)
                    If fScoreSignificance > 0 Then GoTo GotSignificance

                    '**Significance**: **Score: 3/10**'
                    sTextToFind = "Significance**: **"
                    sSection = s_TextInMiddle(sEvaluation, sTextToFind, "*", iPos35)
                    fScoreSignificance = f_ExtractRefScoreFromSection(sSection)
                    If fScoreSignificance > 0 Then GoTo GotSignificance


                    '## Significance\n\n    **Score: 2 out of 10**'
                    sTextToFind = "Significance**\n\n    **Score: "
                    sSection = s_TextInMiddle(sEvaluation, sTextToFind, "*", iPos35)
                    fScoreSignificance = f_ExtractRefScoreFromSection(sSection)
                    If fScoreSignificance > 0 Then GoTo GotSignificance

                    ' The start marker ends right at the hyphen, and the section ends at a
                    ' backslash.
                    sTextToFind = "Significance: -"
                    sSection = s_TextInMiddle(sEvaluation, sTextToFind, "\", iPos35)
                    fScoreSignificance = f_ExtractRefScoreFromSection(sSection)
                    If fScoreSignificance > 0 Then GoTo GotSignificance

                    'SIGNIFICANCE SCORE when given as a sub-score. Significance: 4 out of 5\n\n'
                    sTextToFind = "Significance: "
                    ' Broad Significance: with an *\n end marker, after the more specific forms.
                    sSection = s_TextInMiddle(sEvaluation, sTextToFind, "*\n", iPos35)
                    fScoreSignificance = f_ExtractRefScoreFromSection(sSection)
                    If fScoreSignificance > 0 Then GoTo GotSignificance

                    'Significance - Score: 3/5\n\n' removed a "*" after "-",
                    sTextToFind = "Significance -"
                    sSection = s_TextInMiddle(sEvaluation, sTextToFind, "*", iPos35)
                    fScoreSignificance = f_ExtractRefScoreFromSection(sSection)
                    If fScoreSignificance > 0 Then GoTo GotSignificance

                    '- **Significance:** 4/5"
                    sTextToFind = "- Significance: "
                    sSection = s_TextInMiddle(sEvaluation, sTextToFind, "*", iPos35)
                    fScoreSignificance = f_ExtractRefScoreFromSection(sSection)
                    If fScoreSignificance > 0 Then GoTo GotSignificance

                    '**Score for Significance: 17/20**
                    sTextToFind = "Score for Significance: "
                    ' The last Significance alternative; failure leaves fScoreSignificance
                    ' non-positive.
                    sSection = s_TextInMiddle(sEvaluation, sTextToFind, "*", iPos35)
                    fScoreSignificance = f_ExtractRefScoreFromSection(sSection)
                    If fScoreSignificance > 0 Then GoTo GotSignificance


                End If
GotSignificance:

                ' Averages only when all three sub-scores are positive, so one missing criterion
                ' means no average. Example: Rigour 3, Originality 4 and Significance 2 give (3 +
                ' 4 + 2) / 3 = 3. The values are averaged as returned, with no rescaling here.
                If fScoreRigour > 0 AndAlso fScoreOriginal > 0 AndAlso fScoreSignificance > 0 Then
                    Return (fScoreRigour + fScoreOriginal + fScoreSignificance) / 3
                End If

            End If
            ' After a failed pass from a start above 0, the start is reset to 0 and the loop
            ' repeats; a pass that already began at 0 exits. After the loop the start is therefore
            ' always 0, and every later search covers the whole text.
            If iPos35 = Math.Min(0, sEvaluation.Length) Then Exit Do
            iPos35 = Math.Min(0, sEvaluation.Length)
        Loop

        '#TEST CODE FOR ISSUE OF NOT FINDING AN EVALUATION SCORE FROM AN "OLD" (YEAR) COMPLETION
        If f_SectionRefScore = 0 Then
            f_SectionRefScore = f_ChatGPTExtractRefScoresFromReport35(sEvaluation, iPos35)
        End If
        If f_SectionRefScore > 0 Then Return f_SectionRefScore

        ' Runs only if the previous call also returned exactly 0.
        If f_SectionRefScore = 0 Then
            f_SectionRefScore = f_ChatGPTExtractRefScoresFromReport4o(sEvaluation, iPos35)
        End If
        If f_SectionRefScore > 0 Then Return f_SectionRefScore


        'if still did not find an f_SectionRefScore, look for ** reference score by counting
        f_SectionRefScore = f_FindRefScoreByCounting(sEvaluation)
        If f_SectionRefScore > 0 Then Return f_SectionRefScore

        '*Score: 4 out of 10*
        sTextToFind = "*Score: "
        sSection = s_TextInMiddle(sEvaluation, sTextToFind, "*", iPos35)
        f_SectionRefScore = f_ExtractRefScoreFromSection(sSection)
        If f_SectionRefScore > 0 Then Return f_SectionRefScore


        '# Score: **8/10**'
        sTextToFind = "# Score: **"
        sSection = s_TextInMiddle(sEvaluation, sTextToFind, "*", iPos35)
        f_SectionRefScore = f_ExtractRefScoreFromSection(sSection)
        If f_SectionRefScore > 0 Then Return f_SectionRefScore

        '**Score:** 7 out of 10
        sTextToFind = "**Score:** "
        sSection = s_TextInMiddle(sEvaluation, sTextToFind, "*", iPos35)
        f_SectionRefScore = f_ExtractRefScoreFromSection(sSection)
        If f_SectionRefScore > 0 Then Return f_SectionRefScore

        'Score: **7 out of 10**
        sTextToFind = "Score: **"
        ' This short marker also occurs inside longer labels such as Final Score: **, so at this
        ' point any label ending in Score: ** can supply the value.
        sSection = s_TextInMiddle(sEvaluation, sTextToFind, "*", iPos35)
        f_SectionRefScore = f_ExtractRefScoreFromSection(sSection)
        If f_SectionRefScore > 0 Then Return f_SectionRefScore

        '    **Scoring**: Score: 17/20
        sTextToFind = "Scoring**: "
        sSection = s_TextInMiddle(sEvaluation, sTextToFind, "*", iPos35)
        f_SectionRefScore = f_ExtractRefScoreFromSection(sSection)
        If f_SectionRefScore > 0 Then Return f_SectionRefScore

        'Summary Score: **78/100**
        sTextToFind = "Summary Score: **"
        sSection = s_TextInMiddle(sEvaluation, sTextToFind, "*", iPos35)
        f_SectionRefScore = f_ExtractRefScoreFromSection(sSection)
        If f_SectionRefScore > 0 Then Return f_SectionRefScore

        '**Score:** **'#'#'number* out of 10**'
        sTextToFind = "Score:** **"
        sSection = s_TextInMiddle(sEvaluation, sTextToFind, "*", iPos35)
        f_SectionRefScore = f_ExtractRefScoreFromSection(sSection)
        If f_SectionRefScore > 0 Then Return f_SectionRefScore

        '# Score: 3 out of 10
        sTextToFind = "# Score: "
        sSection = s_TextInMiddle(sEvaluation, sTextToFind, "*", iPos35)
        f_SectionRefScore = f_ExtractRefScoreFromSection(sSection)
        If f_SectionRefScore > 0 Then Return f_SectionRefScore


        '**Overall: Score: 18/20**
        sTextToFind = "**Overall: "
        ' Needs the colon directly after Overall, so it is distinct from the Overall Score labels.
        sSection = s_TextInMiddle(sEvaluation, sTextToFind, "*", iPos35)
        f_SectionRefScore = f_ExtractRefScoreFromSection(sSection)
        If f_SectionRefScore > 0 Then Return f_SectionRefScore

        '    # Final Assessment: *'#'#'number* out of 10**'
        sTextToFind = "# Final Assessment: "
        sSection = s_TextInMiddle(sEvaluation, sTextToFind, "*", iPos35)
        f_SectionRefScore = f_ExtractRefScoreFromSection(sSection)
        If f_SectionRefScore > 0 Then Return f_SectionRefScore


        '        overall score is concluded with the label 'Overall Assessment: Score = *5.5 out of 10*.'
        sTextToFind = "Overall Assessment: Score = "
        sSection = s_TextInMiddle(sEvaluation, sTextToFind, "*", iPos35)
        f_SectionRefScore = f_ExtractRefScoreFromSection(sSection)
        If f_SectionRefScore > 0 Then Return f_SectionRefScore

        'Overall score: **4.55 out of 10**. 
        sTextToFind = "Overall score: **"
        ' Lowercase label with bold, distinct from the earlier Overall score: attempt without the
        ' asterisks.
        sSection = s_TextInMiddle(sEvaluation, sTextToFind, "*", iPos35)
        f_SectionRefScore = f_ExtractRefScoreFromSection(sSection)
        If f_SectionRefScore > 0 Then Return f_SectionRefScore


        '# Score Assessment: *6.5 out of 10*
        '    Looks only for score and will accept if in bold (${* bolding}1}).
        'The Low Score and High Score tests will ensure that the detected score returns a score that make sense given sub-scores
        sTextToFind = "# Score Assessment: "
        ' The last labelled pattern; after it only ICS handling and the final check remain.
        sSection = s_TextInMiddle(sEvaluation, sTextToFind, "*", iPos35)
        f_SectionRefScore = f_ExtractRefScoreFromSection(sSection)
        If f_SectionRefScore > 0 Then Return f_SectionRefScore


        ' ICS reports get one more dedicated attempt through f_FindIcsRefScore, and other formats
        ' skip it.
        If iReportFormat = igGptReportIcs Then
            f_SectionRefScore = f_FindIcsRefScore(sEvaluation, iPos35)
            If f_SectionRefScore > 0 Then Return f_SectionRefScore
            'Else, not ICS Reference report, so look for loosely formatted summary score
        End If

        ' With no score found, the text is checked for anything score-like, and a provisional 3 or
        ' -1 is handed on below.
        If b_ChatGptReportMightContainAScore(sEvaluation) Then
            f_SectionRefScore = 3
        Else
            f_SectionRefScore = -1
        End If

        ' For ICS reports a -1 is returned directly. Every other case, including an ICS report
        ' holding a provisional 3, goes through f_ChatGPTCheckScore with the fixed arguments
        ' shown, and its result is the function's result.
        If iReportFormat = igGptReportIcs AndAlso f_SectionRefScore = -1 Then Return f_SectionRefScore
        Return f_ChatGPTCheckScore(sEvaluation, f_SectionRefScore, "", 1, 4, iReportFormat)

    End Function
#End Region

End Module
