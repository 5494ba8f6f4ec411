' Pulls a numeric score, mostly a 1 to 4 star rating, out of free-text model completions by trying
' fixed phrases in a set priority order. Most paths follow the same route: a phrase is located,
' s_TextInMiddle cuts out the text between it and an end marker such as "*", and an extractor
' turns that snippet into a number. Every function uses 0 to mean "not found", so callers chain
' attempts and stop at the first positive value. Other functions decide whether a completion might
' hold a score at all, fall back to counting star markers, or let a user confirm the value in a
' dialog. Visual Basic strings have no escape sequences, so patterns written with \n, \\ or \"
' match those backslash characters literally, as they appear in still-escaped text.
Imports System.Text.RegularExpressions
Imports System.Security.Cryptography

Partial Module TextProcessing

    ''' <summary>
    ''' Each attempt returns as soon as it finds a positive score, so earlier patterns take priority
    ''' over later ones. Every search begins at iScorePos, so text before that point is ignored.
    ''' </summary>
    Private Function f_FindIcsRefScore(ByRef sCompletion As String, iScorePos As Integer) As Double
        'Find explicitly stated REF star rating or number
        Dim sBio As String
        Dim fScore As Double

        fScore = i_Only1of4(sCompletion, iScorePos, "1*", "2*", "3*", "4*")
        If fScore > 0 Then Return fScore


        fScore = i_Only1of4(sCompletion, iScorePos, "Score: 1*", "Score: 2*", "Score: 3*", "Score: 4*")
        If fScore > 0 Then Return fScore

        ' The doubled backslash is literal here, so this matches text such as "Rating: 3\\*" where
        ' the star was escaped.
        fScore = i_Only1of4(sCompletion, iScorePos, "Rating: 1\\*", "Rating: 2\\*", "Rating: 3\\*", "Rating: 4\\*")
        If fScore > 0 Then Return fScore

        sBio = s_TextInMiddle(sCompletion, "Impact Case Study Assessment Score: ", "*", iScorePos)
        fScore = f_ExtractRefScoreFromSection(sBio)
        If fScore > 0 Then Return fScore


        sBio = s_TextInMiddle(sCompletion, "I would rate this impact case study as ", "*", iScorePos)
        fScore = f_ExtractRefScoreFromSection(sBio)
        If fScore > 0 Then Return fScore

        ' The \n is a literal backslash followed by n, not a line break.
        sBio = s_TextInMiddle(sCompletion, "### Score: \n**", "*", iScorePos)
        fScore = f_ExtractRefScoreFromSection(sBio)
        If fScore > 0 Then Return fScore


        sBio = s_TextInMiddle(sCompletion, "### Final Score:\n**", "*", iScorePos)
        fScore = f_ExtractRefScoreFromSection(sBio)
        If fScore > 0 Then Return fScore

        sBio = s_TextInMiddle(sCompletion, "### Overall Rating: **", "*", iScorePos)
        fScore = f_ExtractRefScoreFromSection(sBio)
        If fScore > 0 Then Return fScore


        sBio = s_TextInMiddle(sCompletion, "I would tentatively assign this case study a score of **", "*", iScorePos)
        fScore = f_ExtractRefScoreFromSection(sBio)
        If fScore > 0 Then Return fScore


        sBio = s_TextInMiddle(sCompletion, "I would score this impact case study as ", "*", iScorePos)
        fScore = f_ExtractRefScoreFromSection(sBio)
        If fScore > 0 Then Return fScore

        sBio = s_TextInMiddle(sCompletion, "I would score this case study as ", "*", iScorePos)
        fScore = f_ExtractRefScoreFromSection(sBio)
        If fScore > 0 Then Return fScore

        sBio = s_TextInMiddle(sCompletion, "I would assign this impact case study a score of ", "*", iScorePos)
        fScore = f_ExtractRefScoreFromSection(sBio)
        If fScore > 0 Then Return fScore

        sBio = s_TextInMiddle(sCompletion, "Impact Score: ", "*", iScorePos)
        fScore = f_ExtractRefScoreFromSection(sBio)
        If fScore > 0 Then Return fScore

        sBio = s_TextInMiddle(sCompletion, "Impact Score:** ", "*", iScorePos)
        fScore = f_ExtractRefScoreFromSection(sBio)
        If fScore > 0 Then Return fScore


        sBio = s_TextInMiddle(sCompletion, "Impact Case Study Score: ", "*", iScorePos)
        fScore = f_ExtractRefScoreFromSection(sBio)
        If fScore > 0 Then Return fScore


        sBio = s_TextInMiddle(sCompletion, "**Score**: ", "*", iScorePos)
        fScore = f_ExtractRefScoreFromSection(sBio)
        If fScore > 0 Then Return fScore


        ' This covers the bold form "**Score**: **3**", where the shorter prefix at 76 is directly
        ' followed by "*".
        sBio = s_TextInMiddle(sCompletion, "**Score**: **", "*", iScorePos)
        fScore = f_ExtractRefScoreFromSection(sBio)
        If fScore > 0 Then Return fScore


        sBio = s_TextInMiddle(sCompletion, "**Proposed Score: ", "*", iScorePos)
        fScore = f_ExtractRefScoreFromSection(sBio)
        If fScore > 0 Then Return fScore


        sBio = s_TextInMiddle(sCompletion, "**Tentative Score**: ", "*", iScorePos)
        fScore = f_ExtractRefScoreFromSection(sBio)
        If fScore > 0 Then Return fScore


        sBio = s_TextInMiddle(sCompletion, "provisionally score this case study a **", "*", iScorePos)
        fScore = f_ExtractRefScoreFromSection(sBio)
        If fScore > 0 Then Return fScore


        sBio = s_TextInMiddle(sCompletion, "provisionally assign a score of **", "*", iScorePos)
        fScore = f_ExtractRefScoreFromSection(sBio)
        If fScore > 0 Then Return fScore

        sBio = s_TextInMiddle(sCompletion, "I would tentatively assign it a **", "*", iScorePos)
        fScore = f_ExtractRefScoreFromSection(sBio)
        If fScore > 0 Then Return fScore

        sBio = s_TextInMiddle(sCompletion, "I would award this case study a score of **", "*", iScorePos)
        fScore = f_ExtractRefScoreFromSection(sBio)
        If fScore > 0 Then Return fScore


        sBio = s_TextInMiddle(sCompletion, "case study would be rated as **", "*", iScorePos)
        fScore = f_ExtractRefScoreFromSection(sBio)
        If fScore > 0 Then Return fScore

        sBio = s_TextInMiddle(sCompletion, "propose a score of **", "*", iScorePos)
        fScore = f_ExtractRefScoreFromSection(sBio)
        If fScore > 0 Then Return fScore

        sBio = s_TextInMiddle(sCompletion, "### Assessment Score: ", "*", iScorePos)
        fScore = f_ExtractRefScoreFromSection(sBio)
        If fScore > 0 Then Return fScore

        sBio = s_TextInMiddle(sCompletion, "would score this impact case study as **", "*", iScorePos)
        fScore = f_ExtractRefScoreFromSection(sBio)
        If fScore > 0 Then Return fScore

        sBio = s_TextInMiddle(sCompletion, "I would award this impact case study a score of ", "*", iScorePos)
        fScore = f_ExtractRefScoreFromSection(sBio)
        If fScore > 0 Then Return fScore

        sBio = s_TextInMiddle(sCompletion, "I would score the case study as ", "*", iScorePos)
        fScore = f_ExtractRefScoreFromSection(sBio)
        If fScore > 0 Then Return fScore

        'Try next method
        Return 0
    End Function

    ''' <summary>
    ''' Each marker counts once, however often it occurs. "2* ... 2*" returns 2, while "2* ... 3*"
    ''' returns 0 because two different markers are present. iStartPos must lie between 0 and
    ''' sText.Length, or IndexOf throws. The searches are case-sensitive substring checks.
    ''' </summary>
    Public Function i_Only1of4(ByRef sText As String, iStartPos As Integer, ByRef sFirst As String, ByRef sSecond As String, ByRef sThird As String, ByRef sFourth As String) As Integer
        'Return number if text only contains one of 1-4 score otherwise return 0
        Dim iScore As Integer
        Dim iFlags As Integer = 0
        If sText.IndexOf(sFirst, iStartPos) >= 0 Then
            iScore = 1
            iFlags += 1
        End If
        If sText.IndexOf(sSecond, iStartPos) >= 0 Then
            iScore = 2
            iFlags += 1
        End If
        If sText.IndexOf(sThird, iStartPos) >= 0 Then
            iScore = 3
            iFlags += 1
        End If
        If sText.IndexOf(sFourth, iStartPos) >= 0 Then
            iScore = 4
            iFlags += 1
        End If
        If iFlags = 1 Then Return iScore Else Return 0 'only one found
    End Function

    ''' <summary>
    ''' Scale descriptions are removed first so that the stars and digits in them do not count as a
    ''' stated score. All later tests are plain substring checks, so "one" also matches inside
    ''' longer words.
    ''' </summary>
    Private Function b_ChatGptReportMightContainAScore(ByRef sCompletion As String) As Boolean
        Dim i1 As Integer

        'Determine whether report flags a possible completion, and avoid score text from description etc

        Dim sCompletionShorter As String
        ' The test uses > 0, so a phrase at the very start of the text is left in place.
        If sCompletion.IndexOf("1* to 4*") > 0 Then
            sCompletionShorter = sCompletion.Replace("1* to 4*", "")
        Else
            sCompletionShorter = sCompletion
        End If

        If sCompletionShorter.IndexOf("1* and 4*") > 0 Then
            sCompletionShorter = sCompletionShorter.Replace("1* and 4*", "")
        End If

        If sCompletionShorter.IndexOf("1*, 2*, 3*, or 4*") > 0 Then
            sCompletionShorter = sCompletionShorter.Replace("1*, 2*, 3*, or 4*", "")
        End If

        ' The pattern is the text ", "refusal": with the quotes doubled for Visual Basic.
        ' Everything from that point on is dropped, so only the text before it is examined.
        i1 = sCompletionShorter.IndexOf(""", ""refusal"":")
        If i1 > 0 Then
            sCompletionShorter = sCompletionShorter.Substring(0, i1)
        End If

        ' A single "*" anywhere in the remaining text is enough to return True.
        If sCompletionShorter.IndexOf("*") >= 0 Then
            Return True
        End If

        If sCompletionShorter.IndexOf("star") >= 0 Then
            Return True
        End If
        If sCompletionShorter.IndexOf("Star") >= 0 Then
            Return True
        End If

        ' Only the digits 1 to 4 are checked, so text whose only digits are 5 to 9 and 0 reaches
        ' the word checks below.
        If sCompletionShorter.IndexOf("1") >= 0 Then
            Return True
        End If
        If sCompletionShorter.IndexOf("2") >= 0 Then
            Return True
        End If
        If sCompletionShorter.IndexOf("3") >= 0 Then
            Return True
        End If
        If sCompletionShorter.IndexOf("4") >= 0 Then
            Return True
        End If
        If sCompletionShorter.IndexOf("one") >= 0 Then
            Return True
        End If
        If sCompletionShorter.IndexOf("two") >= 0 Then
            Return True
        End If
        If sCompletionShorter.IndexOf("three") >= 0 Then
            Return True
        End If
        If sCompletionShorter.IndexOf("four") >= 0 Then
            Return True
        End If

        ' False means no star, no "star" or "Star", none of the digits 1 to 4 and none of the
        ' words one to four remain.
        Return False

    End Function

    ''' <summary>
    ''' The result depends only on how many "1*" to "4*" occurrences there are in total. Totals of
    ''' 0, 2 or 5 and more give 0.
    ''' </summary>
    Private Function f_FindRefScoreByCounting(ByRef sCompletion As String) As Double
        'All four scores present, assume highest occurrence is the actual win
        Dim i1, i2, i3, i4 As Integer

        i1 = i_CountMatchingStringsInString(sCompletion, "1*")
        i2 = i_CountMatchingStringsInString(sCompletion, "2*")
        i3 = i_CountMatchingStringsInString(sCompletion, "3*")
        i4 = i_CountMatchingStringsInString(sCompletion, "4*")

        Select Case i1 + i2 + i3 + i4
            Case 1 'easy one
                ' With exactly one occurrence, only one count is 1, so the weighted sum is that
                ' score.
                Return i1 * 1 + i2 * 2 + i3 * 3 + i4 * 4
            Case 3 'average of the three scores found
                ' The sum is divided by three with real division. Occurrences "2*, 3*, 3*" give (2
                ' + 6) / 3 = 2.667.
                Return (i1 * 1 + i2 * 2 + i3 * 3 + i4 * 4) / 3
            Case 4 'now have something to work with
                ' With four occurrences, a score is returned only when all four are the same
                ' value. A mix such as three "3*" and one "1*" falls through to return 0.
                If i1 = 4 Then Return 1
                If i2 = 4 Then Return 2
                If i3 = 4 Then Return 3
                If i4 = 4 Then Return 4
        End Select


        Return 0
    End Function


    Public Function f_ChatGPTExtractRefScoresFromReport4o(ByRef sCompletion As String, iScoreMinPos As Integer) As Double
        Dim fRefScore As Double = 0
        Dim sBio As String
        Dim iPosGreaterThan, iEndPos As Integer

        ' "**Score: " contains "Score: " at offset 2. A completion starting "**Score: 3*"
        ' therefore passes this first check, because 2 is within the limit of 3.
        fRefScore = f_GetRefScoreFromTextStart(sCompletion, "Score: ", 3) : If fRefScore > 0 Then Return fRefScore
        fRefScore = f_GetRefScoreFromTextStart(sCompletion, "**Score: ", 10) : If fRefScore > 0 Then Return fRefScore

        'Section 'headings' where the score often appears at the end of the section
        fRefScore = f_GetRefScoreFromTextStart(sCompletion, "### Assessment Score: **", 10) : If fRefScore > 0 Then Return fRefScore
        fRefScore = f_GetRefScoreFromTextStart(sCompletion, "### Scoring: ", 10) : If fRefScore > 0 Then Return fRefScore
        fRefScore = f_GetRefScoreFromTextStart(sCompletion, "### Evaluation Score: ", 10) : If fRefScore > 0 Then Return fRefScore
        fRefScore = f_GetRefScoreFromTextStart(sCompletion, "### Evaluative Score: ", 10) : If fRefScore > 0 Then Return fRefScore

        fRefScore = f_GetRefScoreFromTextStart(sCompletion, "**Score**: ", 10) : If fRefScore > 0 Then Return fRefScore
        fRefScore = f_GetRefScoreFromTextStart(sCompletion, "### Score: ", 10) : If fRefScore > 0 Then Return fRefScore
        fRefScore = f_GetRefScoreFromTextStart(sCompletion, "**Scoring: ", 10) : If fRefScore > 0 Then Return fRefScore
        fRefScore = f_GetRefScoreFromTextStart(sCompletion, "**Scoring Evaluation: ", 10) : If fRefScore > 0 Then Return fRefScore

        'Catch:Overall Score: ** [star rating]
        iPosGreaterThan = sCompletion.IndexOf("Overall Score: ")
        ' The bold form is tried first. For "Overall Score: **3*", the plain prefix would be
        ' immediately followed by "*".
        If iPosGreaterThan >= 0 Then
            sBio = s_TextInMiddle(sCompletion, "Overall Score: **", "*")
            fRefScore = f_ExtractRefScoreFromSection(sBio)
            If fRefScore > 0 Then Return fRefScore
            sBio = s_TextInMiddle(sCompletion, "Overall Score: ", "*")
            fRefScore = f_ExtractRefScoreFromSection(sBio)
            If fRefScore > 0 Then Return fRefScore
        End If

        fRefScore = f_GetRefScoreFromText(sCompletion, "Overall Evaluation: Score ") : If fRefScore > 0 Then Return fRefScore
        fRefScore = f_GetRefScoreFromText(sCompletion, "Final Article Rating: ") : If fRefScore > 0 Then Return fRefScore
        fRefScore = f_GetRefScoreFromText(sCompletion, "Overall Assessment: **") : If fRefScore > 0 Then Return fRefScore
        fRefScore = f_GetRefScoreFromText(sCompletion, "Final Score: ") : If fRefScore > 0 Then Return fRefScore
        fRefScore = f_GetRefScoreFromText(sCompletion, "an overall score of ") : If fRefScore > 0 Then Return fRefScore

        'Erroneous get From previous sentence. keep looking for a rating in the text after I would assign title 
        iPosGreaterThan = sCompletion.IndexOf("I would assign") : If iPosGreaterThan < 0 Then iPosGreaterThan = sCompletion.IndexOf("I would score")
        If iPosGreaterThan < 0 Then iPosGreaterThan = sCompletion.IndexOf("I would assess") : If iPosGreaterThan < 0 Then iPosGreaterThan = sCompletion.IndexOf("best scored as")
        Dim iMaxScoreLength As Integer = 100
        If iPosGreaterThan >= 0 Then
            ' The end marker prefers the first "***", then "**", then "*", each searched from the
            ' opener. Only a missing marker, not a closer one, moves the search on to the next
            ' form.
            iEndPos = sCompletion.IndexOf("***", iPosGreaterThan) : If iEndPos < 0 Then iEndPos = sCompletion.IndexOf("**", iPosGreaterThan) : If iEndPos < 0 Then iEndPos = sCompletion.IndexOf("*", iPosGreaterThan)
            If iEndPos > 0 Then
                'allow for a very descriptive adjective
                Dim iQuotePos As Integer = sCompletion.IndexOf("\""", iPosGreaterThan)
                If iQuotePos > 0 AndAlso iQuotePos < iEndPos Then
                    iQuotePos = sCompletion.IndexOf("\""", iQuotePos + 1)
                    If iQuotePos > 0 AndAlso iQuotePos < iEndPos Then
                        iMaxScoreLength = iQuotePos - iPosGreaterThan + 50
                    End If
                End If

                If iEndPos - iPosGreaterThan < iMaxScoreLength Then
                    sBio = sCompletion.Substring(iPosGreaterThan + 5, iEndPos - iPosGreaterThan - 3).Replace("\u2019", "'")
                    'ignore statements about originality, significance or rigour scores
                    If sBio.IndexOf("riginality") < 0 AndAlso sBio.IndexOf("ignificance") < 0 AndAlso sBio.IndexOf("igour") < 0 AndAlso sBio.IndexOf("igor") < 0 Then
                        ' Only the first number in the snippet is used. It is kept only when it
                        ' lies between 1 and 4, and otherwise it is reset so that an out-of-range
                        ' value is never returned.
                        fRefScore = f_FindNumberInText(sBio)
                        If fRefScore >= 1 And fRefScore <= 4 Then Return fRefScore
                        fRefScore = 0
                    End If
                End If
            End If
        End If

        ' Reaching here means no stage produced an accepted positive score.
        Return fRefScore

    End Function

    ''' <summary>
    ''' The IndexOf test only gates the call. The snippet runs from the phrase to the next "*", and
    ''' how it is read is left entirely to f_ExtractRefScoreFromSection.
    ''' </summary>
    Public Function f_GetRefScoreFromText(ByRef sCompletion As String, ByRef sBeforeText As String) As Double
        'Used to find original assessment score, allowing for stated rejection of original score
        Dim sBio As String
        Dim iPosGreaterThan As Integer = sCompletion.IndexOf(sBeforeText)
        If iPosGreaterThan >= 0 Then
            sBio = s_TextInMiddle(sCompletion, sBeforeText, "*")
            Return f_ExtractRefScoreFromSection(sBio)

        End If
        Return 0
    End Function

    ''' <summary>
    ''' IndexOf finds only the first occurrence. If that first occurrence starts after iMinPos, the
    ''' function returns 0 even when a later copy sits near the start.
    ''' </summary>
    Public Function f_GetRefScoreFromTextStart(ByRef sCompletion As String, ByRef sBeforeText As String, iMinPos As Integer) As Double
        'Used to find original assessment score, allowing for stated rejection of original score
        Dim sBio As String
        Dim iPosGreaterThan As Integer = sCompletion.IndexOf(sBeforeText)
        If iPosGreaterThan >= 0 AndAlso iPosGreaterThan <= iMinPos Then
            sBio = s_TextInMiddle(sCompletion, sBeforeText, "*")
            Return f_ExtractRefScoreFromSection(sBio)
        End If
        Return 0
    End Function

    ''' <summary>
    ''' If the snippet up to "*" yields 0, the same phrase is retried with a single literal
    ''' backslash as the end marker.
    ''' </summary>
    Public Function f_GetSciPostScoreFromText(ByRef sCompletion As String, ByRef sBeforeText As String) As Double
        'Used to find original assessment score, allowing for stated rejection of original score
        Dim sBio As String
        Dim iPosGreaterThan As Integer = sCompletion.IndexOf(sBeforeText)
        If iPosGreaterThan >= 0 Then
            sBio = s_TextInMiddle(sCompletion, sBeforeText, "*")
            Dim fScore As Double = f_ExtractNumberFromSection(sBio)
            If fScore = 0 Then
                sBio = s_TextInMiddle(sCompletion, sBeforeText, "\")
                fScore = f_ExtractNumberFromSection(sBio)
            End If
            Return fScore
        End If
        Return 0
    End Function

    ''' <summary>
    ''' This uses the same position rule as f_GetRefScoreFromTextStart, but reads a general number
    ''' rather than a star rating, and has no fallback marker.
    ''' </summary>
    Public Function f_GetSciPostScoreFromTextBeforePos(ByRef sCompletion As String, ByRef sBeforeText As String, iLastStartPos As Integer) As Double
        'Used to find original assessment score, allowing for stated rejection of original score
        Dim sBio As String
        Dim iPosGreaterThan As Integer = sCompletion.IndexOf(sBeforeText)
        If iPosGreaterThan >= 0 AndAlso iPosGreaterThan <= iLastStartPos Then
            sBio = s_TextInMiddle(sCompletion, sBeforeText, "*")
            Dim fScore As Double = f_ExtractNumberFromSection(sBio)
            Return fScore

        End If
        Return 0
    End Function

    ''' <summary>
    ''' If the snippet up to "*" yields 0, the text up to "/10" is tried instead, so "6/10" style
    ''' ratings can still be read.
    ''' </summary>
    Public Function f_GetIclrScoreFromTextBeforePos(ByRef sCompletion As String, ByRef sBeforeText As String, iLastStartPos As Integer) As Double
        'Used to find original assessment score, allowing for stated rejection of original score
        Dim sBio As String
        Dim iPosGreaterThan As Integer = sCompletion.IndexOf(sBeforeText)
        If iPosGreaterThan >= 0 AndAlso iPosGreaterThan <= iLastStartPos Then
            sBio = s_TextInMiddle(sCompletion, sBeforeText, "*")
            Dim fScore As Double = f_ExtractNumberFromSection(sBio)
            If fScore = 0 Then
                sBio = s_TextInMiddle(sCompletion, sBeforeText, "/10")
                fScore = f_ExtractNumberFromSection(sBio)
            End If
            Return fScore

        End If
        Return 0
    End Function

    ''' <summary>
    ''' iStartPos limits both the presence check and the extraction calls. The
    ''' end markers are tried in order, and the first nonzero number wins.
    ''' </summary>
    Public Function f_GetIclrScoreFromTextAfterPos(ByRef sCompletion As String, ByRef sBeforeText As String, iStartPos As Integer) As Double
        'Used to find original assessment score, allowing for stated rejection of original score
        Dim sBio As String
        Dim iPosGreaterThan As Integer = sCompletion.IndexOf(sBeforeText, iStartPos)
        If iPosGreaterThan >= 0 Then
            sBio = s_TextInMiddle(sCompletion, sBeforeText, "*", iStartPos)
            Dim fScore As Double = f_ExtractNumberFromSection(sBio)
            If fScore = 0 Then
                sBio = s_TextInMiddle(sCompletion, sBeforeText, "/10", iStartPos)
                fScore = f_ExtractNumberFromSection(sBio)
            End If
            If fScore = 0 Then
                ' "\n" here is a literal backslash and n, matching an escaped line break.
                sBio = s_TextInMiddle(sCompletion, sBeforeText, "\n", iStartPos)
                fScore = f_ExtractNumberFromSection(sBio)
            End If
            If fScore = 0 Then
                sBio = s_TextInMiddle(sCompletion, sBeforeText, " out of 10", iStartPos)
                fScore = f_ExtractNumberFromSection(sBio)
            End If
            Return fScore

        End If
        Return 0
    End Function

    ''' <summary>
    ''' This is the star-rating counterpart of f_GetRefScoreFromText. The phrase check and the
    ''' extraction both begin at iStartPos, which must not exceed the text length.
    ''' </summary>
    Public Function f_GetRefScoreFromTextAfterPos(ByRef sCompletion As String, ByRef sBeforeText As String, iStartPos As Integer) As Double
        'Used to find original assessment score, allowing for stated rejection of original score
        Dim sBio As String
        Dim iPosGreaterThan As Integer = sCompletion.IndexOf(sBeforeText, iStartPos)
        If iPosGreaterThan >= 0 Then
            sBio = s_TextInMiddle(sCompletion, sBeforeText, "*", iStartPos)
            Return f_ExtractRefScoreFromSection(sBio)

        End If
        Return 0
    End Function


    ''' <summary>
    ''' Only the first run of digits is read, with an optional fraction. "rated 3.5 stars" gives
    ''' 3.5, and "3." gives 3 because the fraction needs a digit after the point. A minus sign is
    ''' not part of the pattern, so "-1" gives 1.
    ''' </summary>
    Public Function f_FindNumberInText(input As String) As Double
        ' Define the regex pattern to match a number
        Dim pattern As String = "\d+(\.\d+)?"

        ' Search for a match
        Dim oMatch As Match = Regex.Match(input, pattern)

        ' If a match is found, return the number
        If oMatch.Success Then
            Dim result As Double
            ' The parse uses the invariant culture, so "." is always read as a decimal point.
            If Double.TryParse(oMatch.Value, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, result) Then
                Return result
            End If
        End If

        ' If no number is found, return 0
        Return 0
    End Function

    ''' <summary>
    ''' The dialog has no exit other than valid input: the user must enter a value from iMinScore to
    ''' iMaxScore, or -1. Closing the form simply shows it again. Leaving the Using block through
    ''' Return disposes the form.
    ''' </summary>
    Private Function f_ChatGPTCheckScore(ByRef sCompletion As String, fPossibleScore As Double, Optional ByRef sTitle As String = "Confirm/enter score, or -1 if no score", Optional iMinScore As Integer = 1, Optional iMaxScore As Integer = 10, Optional iReportFormat As Integer = 0) As Double
        'allow completion edit before score check
        Using frmInput As New frmWideInputBox
        frmInput.Text = sTitle
        frmInput.LoadTextWithBoldTerms(sCompletion, sgRefRatings)
        Do
            ' This runs on each pass, so after invalid input the box shows the parsed value.
            ' Entering "abc" makes Val return 0, and the box then shows "0.000".
            frmInput.txtInput.Text = Format(fPossibleScore, "0.000") 'allow in-range numbers to show to 3 dp
            frmInput.ShowDialog()
            Try
                ' Val reads only the leading number and always uses "." as the decimal point. "3.5
                ' stars" gives 3.5, and text with no leading number gives 0, which falls below the
                ' default minimum of 1 and so re-prompts.
                fPossibleScore = Val(frmInput.txtInput.Text)
                ' Any exception raised while reading the entry is swallowed, and the dialog is
                ' shown again.
                If (fPossibleScore >= iMinScore AndAlso fPossibleScore <= iMaxScore) OrElse (fPossibleScore = -1) Then Return fPossibleScore
            Catch ex As Exception
            End Try
        Loop
        End Using

    End Function

End Module
