' Cleans text mined from articles and web pages, and provides a few line-oriented file utilities.
' The longest routine turns a sentence fragment into a bare journal title: it blanks lowercase
' words at both ends, rejoins the rest through s_MakePhraseFromTerms, and then applies ordered
' cuts at marker phrases. Other functions return the capitalised phrase at the start or end of a
' word array, or the line, HTML paragraph or URL around a character position; the position-based
' ones also give back, through a ByRef argument, the offset of that position inside the returned
' line or paragraph. The file routines use VB file numbers from FreeFile, and each one closes its
' own handles before it returns.
Partial Module modBasicFileOperations

    ''' <summary>
    ''' Works on sJournalName in place through a fixed series of stages, and later stages see the
    ''' output of earlier ones. First it blanks lowercase words at the two ends. Then it cuts away
    ''' text before start markers and after author-title markers, trims punctuation, removes leading
    ''' filler, dates and possessives, and finally normalises ampersands and unbalanced brackets.
    ''' For example, "reported today in Soil Review by" keeps "Soil Review", because "reported",
    ''' "today", "in" and "by" all start lowercase.
    ''' </summary>
    Public Sub RationaliseJournalNameExtractedFromSentence(ByRef sJournalName As String, Optional ByVal bTruncateAtInitialInThe As Boolean = True)
        'NOTES: This process will work best for the first publication title provided. It relies on journal title being spaced using (American) camel case, so does not work well
        'for PLOS One, or articles imprinted with a formatting that produced a publication title displayed as all uppercase or all lowercase

        Dim i_Day As Integer
        ' English, case-sensitive day and month names, used only by the date and possessive
        ' stripping near the end.
        Dim sDays() As String = {"Monday", "Tuesday", "Wednesday", "Thursday", "Friday", "Saturday", "Sunday"}

        Dim i_Month As Integer
        Dim sMonths() As String = {"January", "February", "March", "April", "May", "June", "July", "August", "September", "October", "November", "December"}

        ' An empty name is left as it is; there is nothing to clean.
        If sJournalName = "" Then Exit Sub

        'Update 202011 accidentally there is an & amp in the string which we need to remove
        sJournalName = sJournalName.Replace("&amp;", "&")

        'Break down the names at spaces into a primitive data type for quick operations
        Dim sWords As String() = sJournalName.Split(" "c)
        Dim n_Word As Integer
        ' Set only when some word gets blanked, so the array is rejoined and respaced only if it
        ' actually changed; otherwise the original spacing is kept.
        Dim bHasJournalName As Boolean = False
        '----------------Strip the leading lowercase words-------------------------------------------------------

        For n_Word = 0 To UBound(sWords)
            ' Empty entries come from runs of spaces; skipping them also avoids Substring(0, 1)
            ' throwing on a zero-length word.
            If sWords(n_Word) = "" Then Continue For
            ' A word counts as capitalised when its first character equals its own uppercase form,
            ' so words starting with digits or punctuation also stop the scan.
            If sWords(n_Word).Substring(0, 1) = sWords(n_Word).Substring(0, 1).ToUpper() Then
                ' The pronoun "I" is capitalised but is not part of a title, so it is blanked and
                ' the scan goes on.
                If sWords(n_Word) = "I" Then
                    sWords(n_Word) = ""
                    bHasJournalName = True
                Else
                    Exit For
                End If

            Else
                sWords(n_Word) = ""
                bHasJournalName = True
            End If
        Next n_Word

        'Strip the ending lowercase
        For n_Word = UBound(sWords) To 0 Step -1
            ' Mirrors the leading scan from the last word backwards, stopping at the first
            ' capitalised word other than "I".
            If sWords(n_Word) = "" Then Continue For
            If sWords(n_Word).Substring(0, 1) = sWords(n_Word).Substring(0, 1).ToUpper() Then
                If sWords(n_Word) = "I" Then
                    sWords(n_Word) = ""
                    bHasJournalName = True
                Else
                    Exit For
                End If
            Else
                sWords(n_Word) = ""
                bHasJournalName = True
            End If
        Next n_Word

        'Strip a lone A at the beginning
        If sWords(0) = "A" Then sWords(0) = "" : bHasJournalName = True

        'restore the sentence
        If bHasJournalName Then sJournalName = TextProcessing.s_StripMultipleSpaces(s_MakePhraseFromTerms(sWords))

        ' The earlier stages may have reduced the text to nothing, and the marker stages below
        ' need text to work on.
        If sJournalName = "" Then Exit Sub
        Dim n_Marker As Integer, sMarker As String

        '----------------Remove all text before any marker signifying the start of the journal title-------------------------------------------------

        'Remove all text up to and including the marker. This can appear at the start

        sMarker = "Abstract: "
        ' Each start marker is searched anywhere in the text, and everything up to and including
        ' its first occurrence is dropped, e.g. "Abstract: Soil Review" becomes "Soil Review". The
        ' markers are applied one after another to the already shortened text.
        n_Marker = sJournalName.IndexOf(sMarker)
        If Not n_Marker < 0 Then sJournalName = sJournalName.Substring(n_Marker + sMarker.Length)

        sMarker = "Source: "
        n_Marker = sJournalName.IndexOf(sMarker)
        If Not n_Marker < 0 Then sJournalName = sJournalName.Substring(n_Marker + sMarker.Length)

        sMarker = "Sources: "
        n_Marker = sJournalName.IndexOf(sMarker)
        If Not n_Marker < 0 Then sJournalName = sJournalName.Substring(n_Marker + sMarker.Length)

        sMarker = "Sources- "
        n_Marker = sJournalName.IndexOf(sMarker)
        If Not n_Marker < 0 Then sJournalName = sJournalName.Substring(n_Marker + sMarker.Length)

        '----------------Remove all text after markers-------------------------------------------------------
        'Truncate journals containing author names

        sMarker = " Dr "
        ' Author titles cut the text from the marker onwards, e.g. "Soil Review Dr Smith" becomes
        ' "Soil Review". The test is > 0, so a marker at index 0 is left alone rather than
        ' emptying the name.
        n_Marker = sJournalName.IndexOf(sMarker)
        If n_Marker > 0 Then sJournalName = sJournalName.Substring(0, n_Marker)

        sMarker = " Doctor "
        n_Marker = sJournalName.IndexOf(sMarker)
        If n_Marker > 0 Then sJournalName = sJournalName.Substring(0, n_Marker)

        sMarker = " Prof "
        n_Marker = sJournalName.IndexOf(sMarker)
        If n_Marker > 0 Then sJournalName = sJournalName.Substring(0, n_Marker)

        sMarker = " Sir "
        n_Marker = sJournalName.IndexOf(sMarker)
        If n_Marker > 0 Then sJournalName = sJournalName.Substring(0, n_Marker)

        sMarker = " Professor "
        n_Marker = sJournalName.IndexOf(sMarker)
        If n_Marker > 0 Then sJournalName = sJournalName.Substring(0, n_Marker)

        'Strip stops, commas, semicolons and colons at the ends 
        sJournalName = sJournalName.Trim
        ' Trim with a character removes every repeat of that character at both ends, but each
        ' character is trimmed in its own pass, so "Soil Review.," ends as "Soil Review." because
        ' the stop is inside the comma when its pass runs.
        If sJournalName.IndexOf(".") >= 0 Then sJournalName = sJournalName.Trim(".")
        If sJournalName.IndexOf(",") >= 0 Then sJournalName = sJournalName.Trim(",")
        If sJournalName.IndexOf(":") >= 0 Then sJournalName = sJournalName.Trim(":")
        If sJournalName.IndexOf(";") >= 0 Then sJournalName = sJournalName.Trim(";")

        'Empty any abject rejects that are obviously not journal titles
        If sJournalName.IndexOf("RELATED INTERNET") >= 0 Then sJournalName = ""
        ' Case-sensitive and matched anywhere; a hit empties the whole name, and the later stages
        ' then find nothing to match.
        If sJournalName.IndexOf("RELATED BBC") >= 0 Then sJournalName = ""
        If sJournalName.IndexOf("RELATED LINKS") >= 0 Then sJournalName = ""

        'Remove introductory UK English phrases terminated by The
        If sJournalName.IndexOf(" the ") >= 0 Then
            ' Runs only when a lowercase " the " appears. "And the " is removed only at the very
            ' start, while the other phrases cut the text wherever they occur.
            sMarker = "Although the "
            n_Marker = sJournalName.IndexOf(sMarker)
            If Not n_Marker < 0 Then sJournalName = sJournalName.Substring(n_Marker + sMarker.Length)

            sMarker = "And the "
            n_Marker = sJournalName.IndexOf(sMarker)
            If n_Marker = 0 Then sJournalName = sJournalName.Remove(0, sMarker.Length)

            sMarker = "Editor of the "
            n_Marker = sJournalName.IndexOf(sMarker)
            If Not n_Marker < 0 Then sJournalName = sJournalName.Substring(n_Marker + sMarker.Length)

            sMarker = "However the "
            n_Marker = sJournalName.IndexOf(sMarker)
            If Not n_Marker < 0 Then sJournalName = sJournalName.Substring(n_Marker + sMarker.Length)

        End If

        'Remove introductory phrases ending with in the
        If bTruncateAtInitialInThe Then
            'Keep only the text after the first in the
            n_Marker = sJournalName.IndexOf(" in the ")
            ' Cuts after the first " in the " only when it is not at index 0 and at least two
            ' characters follow it. For "Writing in the BMJ" the marker is at 7, and 7 < 18 - 8 -
            ' 1 gives "BMJ"; "Writing in the X" stays whole, because 7 < 7 is false.
            If n_Marker > 0 Then
                If n_Marker < sJournalName.Length - Len(" in the ") - 1 Then sJournalName = sJournalName.Substring(n_Marker + Len(" in the "))
            End If
        Else
            ' Without the general truncation, only these listed introductory phrases are cut, and
            ' "Research in the " only at the start.
            sMarker = "But in the "
            n_Marker = sJournalName.IndexOf(sMarker)
            If Not n_Marker < 0 Then sJournalName = sJournalName.Substring(n_Marker + sMarker.Length)

            sMarker = "Identified in the "
            n_Marker = sJournalName.IndexOf(sMarker)
            If Not n_Marker < 0 Then sJournalName = sJournalName.Substring(n_Marker + sMarker.Length)

            sMarker = "Published in the "
            n_Marker = sJournalName.IndexOf(sMarker)
            If Not n_Marker < 0 Then sJournalName = sJournalName.Substring(n_Marker + sMarker.Length)

            sMarker = "Research in the "
            n_Marker = sJournalName.IndexOf(sMarker)
            If n_Marker = 0 Then sJournalName = sJournalName.Remove(0, sMarker.Length)

            sMarker = "Reporting in the "
            n_Marker = sJournalName.IndexOf(sMarker)
            If Not n_Marker < 0 Then sJournalName = sJournalName.Substring(n_Marker + sMarker.Length)

            sMarker = "Writing in the "
            n_Marker = sJournalName.IndexOf(sMarker)
            If Not n_Marker < 0 Then sJournalName = sJournalName.Substring(n_Marker + sMarker.Length)
        End If

        ' Runs whatever the truncation flag is, so "Published in Soil Review" becomes "Soil
        ' Review" in both modes.
        If sJournalName.IndexOf(" in ") >= 0 Then
            sMarker = "But in "
            n_Marker = sJournalName.IndexOf(sMarker)
            If Not n_Marker < 0 Then sJournalName = sJournalName.Substring(n_Marker + sMarker.Length)

            sMarker = "Identified in "
            n_Marker = sJournalName.IndexOf(sMarker)
            If Not n_Marker < 0 Then sJournalName = sJournalName.Substring(n_Marker + sMarker.Length)

            sMarker = "Published in "
            n_Marker = sJournalName.IndexOf(sMarker)
            If Not n_Marker < 0 Then sJournalName = sJournalName.Substring(n_Marker + sMarker.Length)

            sMarker = "Reporting in "
            n_Marker = sJournalName.IndexOf(sMarker)
            If Not n_Marker < 0 Then sJournalName = sJournalName.Substring(n_Marker + sMarker.Length)

            sMarker = "Writing in "
            n_Marker = sJournalName.IndexOf(sMarker)
            If Not n_Marker < 0 Then sJournalName = sJournalName.Substring(n_Marker + sMarker.Length)

        End If
        ' Applied to every name and matched anywhere, so any text up to "When the " is dropped.
        sMarker = "When the "
        n_Marker = sJournalName.IndexOf(sMarker)
        If Not n_Marker < 0 Then sJournalName = sJournalName.Substring(n_Marker + sMarker.Length)

        'strip quantifiers at the start

        sMarker = "In the "
        ' Each filler word is removed only at index 0 and checked in turn, so they chain: "In The
        ' Soil Review" has no "In the " (case differs), loses "In " and then "The ", and ends as
        ' "Soil Review".
        n_Marker = sJournalName.IndexOf(sMarker)
        If n_Marker = 0 Then sJournalName = sJournalName.Remove(0, sMarker.Length)

        sMarker = "In "
        n_Marker = sJournalName.IndexOf(sMarker)
        If n_Marker = 0 Then sJournalName = sJournalName.Remove(0, sMarker.Length)

        sMarker = "The "
        n_Marker = sJournalName.IndexOf(sMarker)
        If n_Marker = 0 Then sJournalName = sJournalName.Remove(0, sMarker.Length)

        sMarker = "THE "
        n_Marker = sJournalName.IndexOf(sMarker)
        If n_Marker = 0 Then sJournalName = sJournalName.Remove(0, sMarker.Length)

        sMarker = "the "
        n_Marker = sJournalName.IndexOf(sMarker)
        If n_Marker = 0 Then sJournalName = sJournalName.Remove(0, sMarker.Length)

        sMarker = "Both the "
        n_Marker = sJournalName.IndexOf(sMarker)
        If n_Marker = 0 Then sJournalName = sJournalName.Remove(0, sMarker.Length)

        'Empty objectionable
        If sJournalName = "Writing" Then sJournalName = ""
        ' Exact, case-sensitive whole-string matches; the same words inside a longer name are
        ' kept.
        If sJournalName = "In" Then sJournalName = ""
        If sJournalName = "The" Then sJournalName = ""

        If sJournalName = "UK" Then sJournalName = ""
        If sJournalName = "USA" Then sJournalName = ""
        If sJournalName = "Journal" Then sJournalName = ""

        'Strip dates that are present such as 'in September'
        If sJournalName.IndexOf(" in ") >= 0 Then
            ' Month phrases are replaced by a single space wherever they occur, in this order: "
            ' in Month", "Month in the ", "Month in ". So "September in the Soil Review" becomes "
            ' Soil Review".
            For i_Month = 0 To 11
                sMarker = " in " & sMonths(i_Month)
                If Not sJournalName.IndexOf(sMarker) < 0 Then
                    sJournalName = sJournalName.Replace(sMarker, " ")
                End If

                sMarker = sMonths(i_Month) & " in the "
                If Not sJournalName.IndexOf(sMarker) < 0 Then
                    sJournalName = sJournalName.Replace(sMarker, " ")
                End If

                sMarker = sMonths(i_Month) & " in "
                If Not sJournalName.IndexOf(sMarker) < 0 Then
                    sJournalName = sJournalName.Replace(sMarker, " ")
                End If
            Next
            ' Same removal for day names, followed by " in the " or " in ".
            For i_Day = 0 To 6
                sMarker = sDays(i_Day) & " in the "
                If Not sJournalName.IndexOf(sMarker) < 0 Then
                    sJournalName = sJournalName.Replace(sMarker, " ")
                End If
                sMarker = sDays(i_Day) & " in "
                If Not sJournalName.IndexOf(sMarker) < 0 Then
                    sJournalName = sJournalName.Replace(sMarker, " ")
                End If
            Next
        End If

        ' Runs only when the text starts with "In "; Replace then removes every "In Month" in the
        ' text, e.g. "In March Soil Review" becomes " Soil Review".
        If sJournalName.IndexOf("In ") = 0 Then
            For i_Month = 0 To 11
                sMarker = "In " & sMonths(i_Month)
                If Not sJournalName.IndexOf(sMarker) < 0 Then
                    sJournalName = sJournalName.Replace(sMarker, "")
                End If
            Next
        End If

        '----------------Strip possessive prefixes-------------------------------------------------------

        sMarker = "BMJ's "
        ' Possessive prefixes are stripped only when the name begins with them.
        n_Marker = sJournalName.IndexOf(sMarker)
        If n_Marker = 0 Then sJournalName = sJournalName.Remove(0, sMarker.Length)

        sMarker = "BMC's "
        n_Marker = sJournalName.IndexOf(sMarker)
        If n_Marker = 0 Then sJournalName = sJournalName.Remove(0, sMarker.Length)

        sMarker = "UK's "
        n_Marker = sJournalName.IndexOf(sMarker)
        If n_Marker = 0 Then sJournalName = sJournalName.Remove(0, sMarker.Length)

        sMarker = "Britain's "
        n_Marker = sJournalName.IndexOf(sMarker)
        If n_Marker = 0 Then sJournalName = sJournalName.Remove(0, sMarker.Length)

        sMarker = "USA's "
        n_Marker = sJournalName.IndexOf(sMarker)
        If n_Marker = 0 Then sJournalName = sJournalName.Remove(0, sMarker.Length)

        ' Gated on an apostrophe. A leading month or day possessive is removed, e.g. "Monday's
        ' Soil Review" becomes "Soil Review".
        If sJournalName.IndexOf("'") >= 0 Then
            For i_Month = 0 To 11
                sMarker = sMonths(i_Month) & "'s "
                n_Marker = sJournalName.IndexOf(sMarker)
                If n_Marker = 0 Then sJournalName = sJournalName.Remove(0, sMarker.Length)

            Next i_Month
            For i_Day = 0 To 6
                sMarker = sDays(i_Day) & "'s "
                n_Marker = sJournalName.IndexOf(sMarker)
                If n_Marker = 0 Then sJournalName = sJournalName.Remove(0, sMarker.Length)

            Next i_Day
        End If

        '----------------Uniformise delimeters-------------------------------------------------------

        If sJournalName.IndexOf(" & ") >= 0 Then
            ' A name that equals its own uppercase form gets " AND " so its case stays uniform
            ' ("SOIL & ROCK" becomes "SOIL AND ROCK"); any other name gets " and ".
            If sJournalName.ToUpper = sJournalName Then sJournalName = sJournalName.Replace(" & ", " AND ") Else sJournalName = sJournalName.Replace(" & ", " and ")
        End If

        ' Capitalised "And" between words is lowered so that title variants compare alike.
        If sJournalName.IndexOf(" And ") >= 0 Then sJournalName = sJournalName.Replace(" And ", " and ")

        ' A lone ")" or "(" is trimmed only from the ends; a lone bracket inside the text stays.
        If sJournalName.IndexOf(")") >= 0 And sJournalName.IndexOf("(") < 0 Then sJournalName = sJournalName.Trim(")")
        If sJournalName.IndexOf("(") >= 0 And sJournalName.IndexOf(")") < 0 Then sJournalName = sJournalName.Trim("(")

    End Sub

    ''' <summary>
    ''' Joins the elements with the spacer. Blank elements still get a spacer, so blanked words
    ''' leave runs of spaces, which is why the caller strips multiple spaces afterwards. A Nothing
    ''' array gives "".
    ''' </summary>
    Public Function s_MakePhraseFromTerms(ByRef sData() As String, Optional ByRef sSpacer As String = " ") As String
        Dim i_Word As Integer
        If sData Is Nothing Then Return ""
        ' Starting from the first element means no spacer comes before it.
        Dim sData2 As String = sData(0)
        For i_Word = 1 To UBound(sData)
            sData2 = sData2 & sSpacer & sData(i_Word)
        Next

        Return sData2
    End Function

    ''' <summary>
    ''' Reads from the start and collects words that begin with a cased uppercase letter, plus the
    ''' connectors in the list, stopping at the first other word. {"Journal","of","Soil","reports"}
    ''' gives "Journal of Soil". A leading word like "reported" returns "" at once, and a trailing
    ''' connector is kept: {"Soil","and","said"} gives "Soil and".
    ''' </summary>
    Public Function s_ExtractNounPhrase(ByRef sWords As String()) As String
        If sWords Is Nothing Then Return ""

        Dim n_Word As Integer
        ' Starts as Nothing. The & operator treats Nothing as empty, so the first word gets a
        ' leading space that Trim removes; the Nothing test tells that no word was taken.
        Dim sNounPhrase As String
        For n_Word = 0 To UBound(sWords)
            If sWords(n_Word) = "" Then
                Continue For
            ElseIf sWords(n_Word).Substring(0, 1).ToLower <> sWords(n_Word).Substring(0, 1) Then
                sNounPhrase = sNounPhrase & " " & sWords(n_Word)
            Else
                Select Case sWords(n_Word)

                    Case "of", "and", "in", "the", "for", "&amp;", "&"
                        sNounPhrase = sNounPhrase & " " & sWords(n_Word)
                    Case Else
                        ' The first word that is neither capitalised nor a listed connector ends
                        ' the phrase.
                        If sNounPhrase Is Nothing Then Return ""
                        Return sNounPhrase.Trim
                End Select
            End If
        Next
        If sNounPhrase Is Nothing Then Return ""
        Return sNounPhrase.Trim
    End Function

    ''' <summary>
    ''' Mirror of s_ExtractNounPhrase that scans backwards and prepends, so it finds the phrase at
    ''' the end. {"published","in","Soil","Review"} gives "in Soil Review", because "in" is a
    ''' connector and "published" stops the scan.
    ''' </summary>
    Public Function s_ExtractNounPhraseFromEnd(ByRef sWords As String()) As String
        If sWords Is Nothing Then Return ""

        Dim n_Word As Integer
        Dim sNounPhrase As String
        For n_Word = UBound(sWords) To 0 Step -1
            If sWords(n_Word) = "" Then
                Continue For
            ElseIf sWords(n_Word).Substring(0, 1).ToLower <> sWords(n_Word).Substring(0, 1) Then
                sNounPhrase = sWords(n_Word) & " " & sNounPhrase
            Else
                Select Case sWords(n_Word)
                    Case "of", "and", "in", "the", "for", "&amp;", "&"
                        sNounPhrase = sWords(n_Word) & " " & sNounPhrase
                    Case Else
                        If sNounPhrase Is Nothing Then Return ""
                        Return sNounPhrase.Trim
                End Select
            End If
        Next
        If sNounPhrase Is Nothing Then Return ""
        Return sNounPhrase.Trim
    End Function

    ''' <summary>
    ''' Returns the line around iPos and sets iStartPosInLine to iPos's offset in that line. It
    ''' tries CRLF, then lone CR, then lone LF, and the first break style found on either side
    ''' decides. For "ab" CRLF "cd" CRLF "ef" with iPos 5, the breaks are at 2 and 6, the result is
    ''' "cd" and the offset is 5 - 2 - 2 = 1.
    ''' </summary>
    Public Function s_LineContainingPos(ByRef sText As String, iPos As Integer, ByRef iStartPosInLine As Integer) As String
        If iPos < 0 Then Return ""
        If iPos > sText.Length Then Return ""
        Dim iStartPos As Integer = sText.LastIndexOf(vbCrLf, iPos)
        Dim iEndPos As Integer = sText.IndexOf(vbCrLf, iPos)

        If iStartPos >= 0 And iEndPos > 0 Then
            ' Both the offset and the start of the line subtract the two characters of the CRLF.
            iStartPosInLine = iPos - iStartPos - 2
            Return sText.Substring(iStartPos + 2, iEndPos - iStartPos - 2)
        ElseIf iStartPos >= 0 Then
            iStartPosInLine = iPos - iStartPos - 2
            Return sText.Substring(iStartPos + 2)
        ElseIf iEndPos > 0 Then
            ' No break before iPos, so the line starts at index 0 and the offset is iPos itself.
            iStartPosInLine = iPos
            Return sText.Substring(0, iEndPos)
        End If
        ' Reached only when no CRLF lies on either side; the text is then tried with lone CR as
        ' the break.
        iStartPos = sText.LastIndexOf(vbCr, iPos)
        iEndPos = sText.IndexOf(vbCr, iPos)

        If iStartPos >= 0 And iEndPos > 0 Then
            iStartPosInLine = iPos - iStartPos - 1
            Return sText.Substring(iStartPos + 1, iEndPos - iStartPos - 1)
        ElseIf iStartPos >= 0 Then
            iStartPosInLine = iPos - iStartPos - 1
            Return sText.Substring(iStartPos + 1)
        ElseIf iEndPos > 0 Then
            iStartPosInLine = iPos
            Return sText.Substring(0, iEndPos)
        End If
        ' Last break style to try; when there is no break at all, the whole text is the line.
        iStartPos = sText.LastIndexOf(vbLf, iPos)
        iEndPos = sText.IndexOf(vbLf, iPos)

        If iStartPos >= 0 And iEndPos > 0 Then
            iStartPosInLine = iPos - iStartPos - 1
            Return sText.Substring(iStartPos + 1, iEndPos - iStartPos - 1)
        ElseIf iStartPos >= 0 Then
            iStartPosInLine = iPos - iStartPos - 1
            Return sText.Substring(iStartPos + 1)
        ElseIf iEndPos > 0 Then
            iStartPosInLine = iPos
            Return sText.Substring(0, iEndPos)
        Else
            iStartPosInLine = iPos
            Return sText
        End If
    End Function

    ''' <summary>
    ''' Returns the HTML paragraph around iPos. Its end is the nearest following "&lt;/p&gt;",
    ''' "&lt;/P&gt;", "&lt;p&gt;" or "&lt;P&gt;", and its start is the later of a bare
    ''' "&lt;p&gt;"/"&lt;P&gt;" or an attributed "&lt;p "/"&lt;P ". For "&lt;p&gt;Hi&lt;/p&gt;" with
    ''' iPos 4, the end is 5 and the start is 0, giving "Hi" at offset 4 - 0 - 3 = 1.
    ''' </summary>
    Public Function s_ParagraphContainingPos(ByRef sText As String, iPos As Integer, ByRef iStartPosInPara As Integer) As String
        If iPos < 0 Then Return ""
        If iPos > sText.Length Then Return ""

        Dim iEndPos As Integer = sText.IndexOf("</p>", iPos)
        Dim iEndPosCapitals As Integer = sText.IndexOf("</P>", iPos)
        ' And binds tighter than Or: the uppercase hit replaces the current end when no lowercase
        ' end was found, or when it is found and earlier.
        If iEndPos < 0 Or iEndPosCapitals > 0 And iEndPosCapitals < iEndPos Then iEndPos = iEndPosCapitals
        Dim iEndPosFlat As Integer = sText.IndexOf("<p>", iPos)
        If iEndPos < 0 Or iEndPosFlat > 0 And iEndPosFlat < iEndPos Then iEndPos = iEndPosFlat
        Dim iEndPosFlatCapitals As Integer = sText.IndexOf("<P>", iPos)
        If iEndPos < 0 Or iEndPosFlatCapitals > 0 And iEndPosFlatCapitals < iEndPos Then iEndPos = iEndPosFlatCapitals
        Dim iStartPos As Integer = sText.LastIndexOf("<p>", iPos) '<p tends to be at the beginning of a paragraph, not the end of it, so is used preferentially
        Dim iStartPosCapitals As Integer = sText.LastIndexOf("<P>", iPos)
        ' Same rule for opening tags, except that the later of the two cases wins because it is
        ' nearer to iPos.
        If iStartPos < 0 Or iStartPosCapitals > 0 And iStartPosCapitals > iStartPos Then iStartPos = iStartPosCapitals
        Dim iStartPosClassified As Integer = sText.LastIndexOf("<p ", iPos) '<p tends to be at the beginning of a paragraph, not the end of it, so is used preferentially
        Dim iStartPosClassifiedCapitals As Integer = sText.LastIndexOf("<P ", iPos)
        If iStartPosClassified < 0 Or iStartPosClassifiedCapitals > 0 And iStartPosClassifiedCapitals > iStartPosClassified Then iStartPosClassified = iStartPosClassifiedCapitals

        ' Without any opening tag before iPos there is no paragraph to return.
        If iStartPos < 0 And iStartPosClassified < 0 Then Return ""

        ' A bare tag that is nearer than an attributed one means the content starts three
        ' characters after it.
        If iStartPos > iStartPosClassified Then
            iStartPosInPara = iPos - iStartPos - 3
            ' When no end tag follows, iEndPos is -1 and the paragraph runs to the end of the
            ' text.
            If iEndPos > iStartPos Then
                Return sText.Substring(iStartPos + 3, iEndPos - iStartPos - 3)
            Else
                Return sText.Substring(iStartPos + 3)
            End If
        Else
            ' The content of an attributed tag begins after its first ">". If that ">" is past the
            ' end tag, or no end tag exists (iEndPos -1), the result is empty.
            iStartPos = sText.IndexOf(">", iStartPosClassified)
            If iStartPos < 0 Or iStartPos > iEndPos Then Return ""
            iStartPosInPara = iPos - iStartPos - 1
            If iEndPos > iStartPos Then
                Return sText.Substring(iStartPos + 1, iEndPos - iStartPos - 1)
            Else
                Return sText.Substring(iStartPos + 1)
            End If
        End If
    End Function

    Public Function s_URLNearestPos(ByRef sText As String, iPos As Integer) As String
        If sText = "" Then Return ""
        ' Quick exit when the text holds no scheme separator at all.
        If sText.IndexOf("://") < 0 Then Return ""
        If iPos < 0 Then Return ""
        If iPos > sText.Length Then Return ""

        Dim iLastHttpsPos As Integer = sText.LastIndexOf("https://", iPos)
        Dim iLastHttpPos As Integer = sText.LastIndexOf("http://", iPos)
        Dim iNextHttpsPos As Integer = sText.IndexOf("https://", iPos)
        Dim iNextHttpPos As Integer = sText.IndexOf("http://", iPos)
        Dim iLastHttpPos2 As Integer
        ' -1 means not found, so Max of the two backward hits picks whichever scheme was found and
        ' is later.
        If iLastHttpsPos < 0 Then
            iLastHttpPos2 = iLastHttpPos
        Else
            iLastHttpPos2 = Math.Max(iLastHttpsPos, iLastHttpPos)
        End If
        Dim iNextHttpPos2 As Integer
        ' Min would wrongly choose a -1, so each missing case is handled before the nearer forward
        ' hit is taken.
        If iNextHttpsPos < 0 Then
            iNextHttpPos2 = iNextHttpPos
        Else
            If iNextHttpPos < 0 Then
                iNextHttpPos2 = iNextHttpsPos
            Else
                iNextHttpPos2 = Math.Min(iNextHttpsPos, iNextHttpPos)
            End If
        End If

        If iLastHttpPos2 < 0 And iNextHttpPos2 < 0 Then Return ""
        Dim iHttpPos As Integer
        If iLastHttpPos2 < 0 Then
            iHttpPos = iNextHttpPos2
        ElseIf iNextHttpPos2 < 0 Then
            iHttpPos = iLastHttpPos2
        Else
            Dim iEndSpacePos As Integer = sText.IndexOf(" ", iLastHttpPos2)
            Dim iEndQuotePos As Integer = sText.IndexOf("""", iLastHttpPos2)
            If iEndQuotePos > 0 AndAlso (iEndQuotePos < iEndSpacePos Or iEndSpacePos < 0) Then iEndSpacePos = iEndQuotePos
            ' Ties go to the preceding URL.
            If iNextHttpPos2 - iPos < iPos - iEndSpacePos Then
                iHttpPos = iNextHttpPos2
            Else
                iHttpPos = iLastHttpPos2
            End If
        End If
        If iHttpPos < 0 Then 'redundant, but done for clarity
            Return ""
        Else
            Dim iEndSpacePos As Integer = sText.IndexOf(" ", iHttpPos)
            Dim iEndQuotePos As Integer = sText.IndexOf("""", iHttpPos)
            If iEndQuotePos > 0 AndAlso (iEndQuotePos < iEndSpacePos Or iEndSpacePos < 0) Then iEndSpacePos = iEndQuotePos
            ' The variable is reused for each line-break, tab and closing-tag terminator, and the
            ' earliest one after the URL start is kept.
            iEndQuotePos = sText.IndexOf(vbCrLf, iHttpPos)
            If iEndQuotePos > 0 AndAlso (iEndQuotePos < iEndSpacePos Or iEndSpacePos < 0) Then iEndSpacePos = iEndQuotePos
            iEndQuotePos = sText.IndexOf(vbLf, iHttpPos)
            If iEndQuotePos > 0 AndAlso (iEndQuotePos < iEndSpacePos Or iEndSpacePos < 0) Then iEndSpacePos = iEndQuotePos
            iEndQuotePos = sText.IndexOf(vbCr, iHttpPos)
            If iEndQuotePos > 0 AndAlso (iEndQuotePos < iEndSpacePos Or iEndSpacePos < 0) Then iEndSpacePos = iEndQuotePos
            iEndQuotePos = sText.IndexOf(vbTab, iHttpPos)
            If iEndQuotePos > 0 AndAlso (iEndQuotePos < iEndSpacePos Or iEndSpacePos < 0) Then iEndSpacePos = iEndQuotePos
            iEndQuotePos = sText.IndexOf("</", iHttpPos)
            If iEndQuotePos > 0 AndAlso (iEndQuotePos < iEndSpacePos Or iEndSpacePos < 0) Then iEndSpacePos = iEndQuotePos
            ' No terminator was found, so iEndSpacePos is still -1 and the URL runs to the end of
            ' the text.
            If iEndSpacePos < iHttpPos Then
                Return sText.Substring(iHttpPos)
            Else
                Return sText.Substring(iHttpPos, iEndSpacePos - iHttpPos)
            End If
        End If
    End Function

    ''' <summary>
    ''' Counts lines with the VB file functions and returns 0 for a missing file; an empty file also
    ''' gives 0.
    ''' </summary>
    Public Function i_CountLinesInFile_ASCII(ByRef sFileName As String) As Integer
        If Not IO.File.Exists(sFileName) Then Return 0
        Dim n_InputFileID As Integer
        Dim n_Line As Integer

        n_InputFileID = FreeFile()
        FileOpen(n_InputFileID, sFileName, OpenMode.Input)

        Dim sInputString As String

        Do While Not EOF(n_InputFileID)
            ' Read only to move past the line; its text is discarded.
            sInputString = LineInput(n_InputFileID)
            n_Line = n_Line + 1
        Loop

        FileClose(n_InputFileID)
        Return n_Line
    End Function

    ''' <summary>
    ''' Writes a Pos/Len table with one row per CR character and returns how many CRs were found.
    ''' Pos is the 1-based count of characters read up to the CR, and Len is the count since the
    ''' previous CR. For "ab" CRLF "cd" CRLF the rows are 3/3 and 7/4, because the LF, c, d and CR
    ''' belong to the second row.
    ''' </summary>
    Public Function i_ListCRInFile(ByRef sSourceFile As String, ByRef sTargetFile As String, ByRef frmForm As Form) As Integer
        Dim objStreamWriter As New IO.StreamWriter(sTargetFile)
        objStreamWriter.WriteLine("Pos" & vbTab & "Len")

        Dim iPos As Integer
        Dim iCurrentLineBeginsAt As Integer
        Dim iLine As Integer

        Try
        Using reader As System.IO.StreamReader = New System.IO.StreamReader(sSourceFile)
            Do While Not reader.EndOfStream
                Dim buffer(1) As Char
                ' Reads a single character per pass, so EndOfStream is tested after every
                ' character.
                reader.Read(buffer, 0, 1)
                iPos += 1
                If buffer(0) = vbCr Then
                    objStreamWriter.WriteLine(iPos & vbTab & iPos - iCurrentLineBeginsAt)
                    iCurrentLineBeginsAt = iPos
                    iLine += 1
                    If iLine Mod 1000 = 0 Then
                        ' Every 1000 lines the form caption shows progress; / gives a fractional
                        ' average, and DoEvents lets the window repaint during the long loop.
                        frmForm.Text = iLine & " lines, av chars per line: " & iPos / iLine
                        Application.DoEvents()
                    End If
                End If
            Loop
        End Using

        Finally
        ' The writer is closed even when reading fails; the reader is disposed by its Using block.
        objStreamWriter.Close()
        End Try
        Return iLine
    End Function

    ''' <summary>
    ''' Columns are 1-based and tab-delimited. Line n of the output file gets its iOutputFileColumn
    ''' replaced by column iInputFileColumn of line n of the input file, with the old output kept as
    ''' .bak. Example: input "x" Tab "y" with column 2 and output "a" Tab "b" Tab "c" with column 1
    ''' give "y" Tab "b" Tab "c".
    ''' </summary>
    Public Sub CopyFile1ColumnToFile2(ByRef sInputFile As String, ByVal iInputFileColumn As Integer, ByVal bIgnoreInputFileFirstLine As Boolean, ByRef sOutputFile As String, ByVal iOutputFileColumn As Integer, ByVal bIgnoreOutputFileFirstLine As Boolean) 'lets us copy say col L to col A of a file
        Dim sInputFileLine, sLineData() As String
        Dim sItemToCopyFromInputFile As String

        'rename the output file so we don't overwrite it if it exists, but making sure it exists
        Dim iFileNumber As Integer = FreeFile()
        ' The input is opened before the rename, so each failure path below closes it before it
        ' rethrows or ends.
        FileOpen(iFileNumber, sInputFile, OpenMode.Input, OpenAccess.Read)
        ' The skipped input header is discarded; the output header is copied across separately
        ' from the .bak.
        If bIgnoreInputFileFirstLine And Not EOF(iFileNumber) Then sInputFileLine = LineInput(iFileNumber)
        Try
            ' If the rename fails while the output file exists, for example because the .bak
            ' already exists, the user must agree to overwrite the .bak. Any other answer ends
            ' the whole application through End.
            Rename(sOutputFile, sOutputFile & ".bak")
        Catch pException As Exception
            ' A failed rename with no output file present is rethrown, so the output file has to
            ' exist already.
            If Not IO.File.Exists(sOutputFile) Then FileClose(iFileNumber) : Throw
            If MsgBox("Overwrite file " & sOutputFile & ".bak? Unless you say yes, this program will terminate!", MsgBoxStyle.YesNoCancel) <> MsgBoxResult.Yes Then FileClose(iFileNumber) : End
            Try
                IO.File.Delete(sOutputFile & ".bak")
                IO.File.Move(sOutputFile, sOutputFile & ".bak")
            Catch
                FileClose(iFileNumber)
                Throw
            End Try
        End Try

        Dim iOutputFileBakFileNumber As Integer = FreeFile()
        FileOpen(iOutputFileBakFileNumber, sOutputFile & ".bak", OpenMode.Input, OpenAccess.Read)

        Dim iOutputFileNumber As Integer = FreeFile()
        ' Opening for Output creates sOutputFile again as an empty file, to be refilled from the
        ' .bak.
        FileOpen(iOutputFileNumber, sOutputFile, OpenMode.Output, OpenAccess.Write)
        If bIgnoreOutputFileFirstLine And Not EOF(iOutputFileBakFileNumber) Then
            sInputFileLine = LineInput(iOutputFileBakFileNumber)
            PrintLine(iOutputFileNumber, sInputFileLine)
        End If
        ' Every branch reads exactly one line from each file, which keeps line n of the input
        ' paired with line n of the .bak. The loop stops at the end of the shorter file.
        Do While Not EOF(iOutputFileBakFileNumber) And Not EOF(iFileNumber)
            sInputFileLine = LineInput(iFileNumber)
            If sInputFileLine <> "" Then
                sLineData = Split(sInputFileLine, vbTab)
                ' UBound + 1 is the column count: "a" Tab "b" Tab "c" has UBound 2, so column 3
                ' ("c") is allowed.
                If UBound(sLineData) + 1 >= iInputFileColumn Then
                    sItemToCopyFromInputFile = sLineData(iInputFileColumn - 1)
                    sInputFileLine = LineInput(iOutputFileBakFileNumber)
                    If sInputFileLine <> "" Then
                        sLineData = Split(sInputFileLine, vbTab)
                        If UBound(sLineData) + 1 >= iOutputFileColumn Then
                            sLineData(iOutputFileColumn - 1) = sItemToCopyFromInputFile
                            PrintLine(iOutputFileNumber, Join(sLineData, vbTab))
                        Else
                            ' An output line too short for the target column is copied unchanged.
                            PrintLine(iOutputFileNumber, sInputFileLine)
                        End If
                    Else
                        ' sLineData still holds the input fields here, so the message shows the
                        ' input line.
                        MsgBox("Warning! Only the input file had a non-zero line! " & Join(sLineData, vbTab))
                        PrintLine(iOutputFileNumber, sInputFileLine)
                    End If
                Else
                    ' An input line too short for the source column leaves the paired output line
                    ' unchanged.
                    sInputFileLine = LineInput(iOutputFileBakFileNumber)
                    PrintLine(iOutputFileNumber, sInputFileLine)
                End If
            Else
                sInputFileLine = LineInput(iOutputFileBakFileNumber)
                If sInputFileLine <> "" Then MsgBox("Warning! Only the output file had a non-zero line!" & sInputFileLine)
                PrintLine(iOutputFileNumber, sInputFileLine)
            End If
        Loop
        ' All three handles are closed together; the .bak file stays on disk.
        FileClose(iFileNumber, iOutputFileBakFileNumber, iOutputFileNumber)
    End Sub

End Module
