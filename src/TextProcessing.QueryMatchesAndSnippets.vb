' Finds query terms in a tab-separated data file and writes per-query-line match counts, matching
' line numbers and snippets next to the query file's own lines. The reader splits one query column
' on a separator into 1-based parallel arrays of term, source row and boundary type. The counter
' then tests every data line against every term with i_TextMatchWithQueryBoundaries. Two private
' helpers turn its per-term tallies into per-row tallies and save them. The remaining routines
' stand alone: they annotate a column with snippets around words, reverse a string, replace a cell
' value across a folder tree, add a quantile column and increment a year; the rewriting ones go
' through a temporary file.
Option Strict Off
Option Explicit On

Imports System.IO

Partial Module TextProcessing

    ''' <summary>
    ''' Reads the query file twice: once to size the arrays and once to fill them. Entries are
    ''' 1-based and element 0 stays unused. The first line is a header and is never read as a query.
    ''' </summary>
    Public Sub ReadTextFromFileColSeparatingMultiple_WithSpecialChars(ByRef sQueryFile As String, ByRef sSeparator As String, ByVal iQueryCol As Integer, ByRef sQuery() As String, ByRef iQueryRow() As Integer, ByRef iQueryType() As Integer, ByRef iQueryCount As Integer)
        ' iQueryType(n) = 0: normal; = 1: query starts with $; = 2: query ends with $; = 3: query both starts and ends with $

        Dim sr As StreamReader

        Dim sLineIn As String
        Dim sLineSplit() As String
        Dim sSubSplit() As String
        Dim i As Integer
        Dim j As Integer
        Dim iCurrentRow As Integer

        iQueryCount = 0
        sr = New StreamReader(sQueryFile)
        sLineIn = sr.ReadLine  ' Skip first line
        ' The second read happens only if a header line existed, so an empty file leaves the loop
        ' with nothing to do.
        If Not sLineIn Is Nothing Then sLineIn = sr.ReadLine
        Do While Not sLineIn Is Nothing
            sLineSplit = sLineIn.Split(Chr(9))
            If UBound(sLineSplit) >= iQueryCol Then
                ' This gives separators plus one per row, which is an upper bound, because the
                ' second pass drops empty pieces. For example, "cat|dog|" reserves 3 slots but
                ' stores 2 terms.
                iQueryCount = iQueryCount + (1 + i_CountMatchingCharsInString(sLineSplit(iQueryCol), sSeparator))
            End If
            sLineIn = sr.ReadLine
        Loop
        sr.Close()
        Application.DoEvents()


        ' With no terms the output arrays are not resized and iQueryCount stays 0, so callers'
        ' loops from 1 To iQueryCount do nothing.
        If iQueryCount = 0 Then Exit Sub

        ReDim sQuery(iQueryCount)
        ReDim iQueryRow(iQueryCount)
        ReDim iQueryType(iQueryCount)

        iQueryCount = 0
        sr = New StreamReader(sQueryFile)
        sLineIn = sr.ReadLine  ' skip first line
        If Not sLineIn Is Nothing Then sLineIn = sr.ReadLine
        Do While Not sLineIn Is Nothing
            sLineSplit = sLineIn.Split(Chr(9))
            ' The row number rises for every data line, including lines too short to hold the
            ' query column, so it matches the line numbering that
            ' SaveResultsFromCountQueryMatchesInFile2 uses when writing back.
            iCurrentRow = iCurrentRow + 1
            If UBound(sLineSplit) >= iQueryCol Then
                If sLineSplit(iQueryCol) <> "" Then
                    ' Converting the separator string to Char keeps only its first character.
                    sSubSplit = sLineSplit(iQueryCol).Split(CType(sSeparator, Char))
                    For j = 0 To UBound(sSubSplit)
                        If sSubSplit(j) <> "" Then
                            iQueryCount = iQueryCount + 1
                            sQuery(iQueryCount) = sSubSplit(j)
                            ' Example: "$cat$" loses the leading $ and is marked start-bounded,
                            ' then loses the trailing $ and becomes start-and-end-bounded. "ca$t"
                            ' keeps its $ and keeps the type it got from ReDim.
                            i = sQuery(iQueryCount).IndexOf("$")
                            If i >= 0 Then
                                If i = 0 Then
                                    sQuery(iQueryCount) = sQuery(iQueryCount).Substring(1)
                                    iQueryType(iQueryCount) = igQueryTypeNonAlphabeticBeforeStart
                                End If
                                If sQuery(iQueryCount).LastIndexOf("$") = sQuery(iQueryCount).Length - 1 Then
                                    sQuery(iQueryCount) = sQuery(iQueryCount).Substring(0, sQuery(iQueryCount).Length - 1)
                                    If iQueryType(iQueryCount) = igQueryTypeNonAlphabeticBeforeStart Then
                                        iQueryType(iQueryCount) = igQueryTypeNonAlphabeticBeforeStartAndAfterEnd
                                    Else
                                        iQueryType(iQueryCount) = igQueryTypeNonAlphabeticAfterEnd
                                    End If
                                End If
                            End If
                            iQueryRow(iQueryCount) = iCurrentRow
                        End If

                    Next
                End If
            End If
            sLineIn = sr.ReadLine
        Loop
        sr.Close()
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Returns the number of distinct (data line, query row) matches. A query row counts once per
    ''' data line even when several of its terms match. When iFirstAnalysisCol is above 0, the range
    ''' iFirstAnalysisCol..iLastAnalysisCol of each data line is also searched column by column.
    ''' </summary>
    Public Function i_CountQueryMatchesInFile2(ByRef sQueryFile As String, ByVal iQueryCol As Integer, ByVal iFirstAnalysisCol As Integer, ByVal iLastAnalysisCol As Integer, ByRef sFileToSearch As String, ByRef sSaveFile As String, ByRef frmSearch As Search) As Integer

        ' Reads a list of queries from sQueryFile and reports the matches in sFileToSearch, saving them to sSaveFile.

        Dim sQuery() As String
        Dim iQueryRow() As Integer
        Dim iQueryType() As Integer
        Dim iQueryCount As Integer

        Dim iQueryMatches() As Integer
        Dim iQueryMatchesKeyCols() As Integer
        Dim iMatchesPerQueryLine() As Integer
        Dim iMatchesPerQueryLineKeyCols() As Integer
        Dim iQueryMatchesByCol(,) As Integer
        Dim iMatchesPerQueryLineByCol(,) As Integer
        Dim sLineMatches() As String
        Dim sSnippetMatches() As String
        Dim sCaseStudiesPerQueryLine() As String
        Dim sSnippetsPerQueryLine() As String

        Dim sr As StreamReader

        Dim sFileToSearchLine As String
        Dim i As Integer
        Dim iSnippetStart As Integer
        Dim iMatches As Integer
        Dim iLastLineMatched As Integer
        Dim iLastLineKeyColMatched As Integer
        Dim sSnippet As String
        Dim iLineCounter As Integer
        Dim iSecondMatch As Integer
        Dim iColCounter As Integer
        Dim iLastLineColMatched() As Integer
        Dim iSnippetEnd As Integer
        Dim sFileToSearchLineBits() As String
        Dim sFileToSearchLineSegments() As String
        Dim iQueryLineCount As Integer

        ReadTextFromFileColSeparatingMultiple_WithSpecialChars(sQueryFile, "|", iQueryCol, sQuery, iQueryRow, iQueryType, iQueryCount)
        ReDim iQueryMatches(iQueryCount)
        ReDim iQueryMatchesKeyCols(iQueryCount)
        ' Columns are indexed from 0 as offsets from iFirstAnalysisCol, and terms from 1, so
        ' iQueryMatchesByCol(c, i) counts term i in column iFirstAnalysisCol + c.
        ReDim iQueryMatchesByCol(iLastAnalysisCol - iFirstAnalysisCol, iQueryCount)
        ReDim sLineMatches(iQueryCount)
        ReDim sSnippetMatches(iQueryCount)
        ReDim iLastLineColMatched(iLastAnalysisCol - iFirstAnalysisCol)


        sr = New StreamReader(sFileToSearch)

        ' The searched file's header is kept so that the saved output can name each analysis
        ' column.
        sFileToSearchLine = sr.ReadLine
        If Not sFileToSearchLine Is Nothing Then
            sFileToSearchLineBits = sFileToSearchLine.Split(Chr(9))
            sFileToSearchLine = sr.ReadLine
        End If
        Do While Not sFileToSearchLine Is Nothing
            iLineCounter = iLineCounter + 1
            ' These trackers hold the query row last credited on this data line, so they are
            ' cleared for each new line.
            iLastLineMatched = 0
            iLastLineKeyColMatched = 0
            For iColCounter = 0 To iLastAnalysisCol - iFirstAnalysisCol
                iLastLineColMatched(iColCounter) = 0
            Next
            For i = 1 To iQueryCount
                ' Terms of one query row are stored next to each other, so comparing with the last
                ' matched row is enough. Once one term of a row matches, its later terms skip the
                ' whole-line test, and only that first term's iQueryMatches rises.
                If iLastLineMatched <> iQueryRow(i) Then ' don't need to track more than one match
                    iSnippetStart = i_TextMatchWithQueryBoundaries(sFileToSearchLine, sQuery(i), iQueryType(i))
                    If iSnippetStart >= 0 Then
                        iQueryMatches(i) += 1
                        iSnippetEnd = iSnippetStart + sQuery(i).Length + 40
                        If iSnippetEnd > sFileToSearchLine.Length Then iSnippetEnd = sFileToSearchLine.Length
                        iSecondMatch = sFileToSearchLine.IndexOf(vbTab, iSnippetStart)  ' End snippet before a tab
                        If iSecondMatch > 0 AndAlso iSecondMatch <= iSnippetEnd Then
                            iSnippetEnd = iSecondMatch - 1
                        End If
                        iSnippetStart = iSnippetStart - 40
                        If iSnippetStart < 0 Then iSnippetStart = 0
                        iSecondMatch = sFileToSearchLine.IndexOf(vbTab, iSnippetStart)
                        Do While iSecondMatch > 0 AndAlso iSecondMatch <= iSnippetEnd
                            iSnippetStart = iSecondMatch + 1
                            iSecondMatch = sFileToSearchLine.IndexOf(vbTab, iSnippetStart)
                        Loop
                        ' For example, with query row 3 = "cat|dog" and data line "a dog and cat",
                        ' "cat" matches first and iMatches rises once. "dog" is not tested against
                        ' the whole line.
                        iMatches = iMatches + 1
                        iLastLineMatched = iQueryRow(i)
                        LookBusyAgain(iMatches & " matches in " & sQueryFile & ": " & sQuery(i) & ", line " & iLineCounter & ": " & sSnippet, frmSearch, 0, 0)
                    End If
                End If
                ' This holds for the term that just matched and for every later term of the same
                ' row. Those later terms (like "dog" above) still take part in the per-column
                ' search.
                If iLastLineMatched = iQueryRow(i) Then
                    ' Record matching case studies
                    If iFirstAnalysisCol > 0 Then
                        sFileToSearchLineSegments = sFileToSearchLine.Split(Chr(9))
                        For iColCounter = 0 To iLastAnalysisCol - iFirstAnalysisCol
                            ' Each analysis column counts at most once per query line per data
                            ' line. The key-column count and the case-study list take only the
                            ' first column that matches.
                            ' Columns missing from a short data line are skipped.
                            If iLastLineColMatched(iColCounter) <> iQueryRow(i) AndAlso iFirstAnalysisCol + iColCounter <= UBound(sFileToSearchLineSegments) Then ' don't need to track more than one match in each case study 
                                ' Example: with first column 3 and last column 5, counters 0..2
                                ' test cells 3, 4 and 5.
                                iSnippetStart = i_TextMatchWithQueryBoundaries(sFileToSearchLineSegments(iFirstAnalysisCol + iColCounter), sQuery(i), iQueryType(i))
                                If iSnippetStart >= 0 Then
                                    iQueryMatchesByCol(iColCounter, i) += 1
                                    iLastLineColMatched(iColCounter) = iQueryRow(i)
                                    If iLastLineKeyColMatched <> iQueryRow(i) Then
                                        iLastLineKeyColMatched = iQueryRow(i)
                                        iQueryMatchesKeyCols(i) += 1
                                        ' Record matching case study numbers and snippets
                                        sLineMatches(i) &= "|" & iLineCounter
                                        sSnippet = s_GetSnippet(sFileToSearchLineSegments(iFirstAnalysisCol + iColCounter), iSnippetStart, 40, sQuery(i).Length + 40)
                                        ' Pipes are stripped from the snippet because "|"
                                        ' separates the entries in these accumulated strings.
                                        sSnippetMatches(i) &= "|" & sSnippet.Replace("|", "")
                                    End If
                                End If
                            End If
                        Next
                    End If
                End If
            Next
            sFileToSearchLine = sr.ReadLine
        Loop
        sr.Close()

        ' The per-line arrays are indexed by query file line, so they are sized by its line count,
        ' which can differ from the term count either way.
        iQueryLineCount = i_CountLinesInFile(sQueryFile)
        ReDim iMatchesPerQueryLine(iQueryLineCount)
        ReDim iMatchesPerQueryLineKeyCols(iQueryLineCount)
        ReDim iMatchesPerQueryLineByCol(iLastAnalysisCol - iFirstAnalysisCol, iQueryLineCount)
        ReDim sCaseStudiesPerQueryLine(iQueryLineCount)
        ReDim sSnippetsPerQueryLine(iQueryLineCount)

        ' Folds per-term tallies into per-row tallies through iQueryRow, then writes one output
        ' line per query-file line.
        ConvertResultsFromPerQueryToPerLineFromCountQueryMatchesInFile2(sCaseStudiesPerQueryLine, sSnippetsPerQueryLine, iQueryMatches, iMatchesPerQueryLine, iQueryMatchesKeyCols, iMatchesPerQueryLineKeyCols, iQueryRow, sLineMatches, sSnippetMatches, iLastAnalysisCol, iFirstAnalysisCol, iQueryMatchesByCol, iMatchesPerQueryLineByCol, iQueryCount)
        SaveResultsFromCountQueryMatchesInFile2(sQueryFile, iFirstAnalysisCol, iLastAnalysisCol, sFileToSearchLineBits, iMatchesPerQueryLine, iMatchesPerQueryLineKeyCols, iMatchesPerQueryLineByCol, sCaseStudiesPerQueryLine, sSnippetsPerQueryLine, sSaveFile)

        Return iMatches
    End Function

    ''' <summary>
    ''' Returns the start index of the first occurrence that meets the boundary rule for iQueryType,
    ''' or -1. Boundaries are judged by b_CharAlphabetic on the character just before and just after
    ''' the match, and a text edge always counts as a boundary.
    ''' </summary>
    Public Function i_TextMatchWithQueryBoundaries(ByRef sText As String, ByRef sQuery As String, ByVal iQueryType As Integer) As Integer
        ' If iQueryType > 0, match only if the term is at the start/end of the word in the relevant direction
        Dim iMatchStart As Integer
        Dim sChar As String
        Dim bBoundaryBefore As Boolean
        Dim bBoundaryAfter As Boolean

        ' A normal query is a plain first-occurrence search with no boundary checks.
        If iQueryType = igQueryTypeNormal Then Return sText.IndexOf(sQuery)

        iMatchStart = -1
        Do
            ' Starting at one past the previous start lets overlapping occurrences be tried after
            ' a rejection.
            iMatchStart = sText.IndexOf(sQuery, iMatchStart + 1)
            If iMatchStart < 0 Then Return -1

            ' Check before
            If iQueryType = igQueryTypeNonAlphabeticAfterEnd OrElse iMatchStart = 0 Then
                bBoundaryBefore = True
            Else
                sChar = sText.Substring(iMatchStart - 1, 1)
                bBoundaryBefore = Not b_CharAlphabetic(sChar)
            End If
            If bBoundaryBefore Then
                ' Check after
                If iQueryType = igQueryTypeNonAlphabeticBeforeStart OrElse iMatchStart + sQuery.Length = sText.Length Then
                    bBoundaryAfter = True
                Else
                    sChar = sText.Substring(iMatchStart + sQuery.Length, 1)
                    bBoundaryAfter = Not b_CharAlphabetic(sChar)
                End If
                If bBoundaryAfter Then Return iMatchStart
            End If
            ' continue search if we're not at the end
        Loop While iMatchStart >= 0 AndAlso iMatchStart < sText.Length - sQuery.Length
        Return -1
    End Function

    Public Function s_GetSnippet(ByRef sText As String, ByVal iMatchStart As Integer, ByVal iCharsBefore As Integer, ByVal iCharsAfter As Integer) As String
        Dim iMatchEnd As Integer

        ' The end is measured from the shifted start, not from the match. With a match at 100, 40
        ' before and 45 after, the snippet is characters 60 to 104. The end is capped at Length,
        ' so a term ending the text is kept whole.
        iMatchStart = iMatchStart - iCharsBefore
        If iMatchStart < 0 Then iMatchStart = 0
        iMatchEnd = iMatchStart + iCharsAfter
        If iMatchEnd > sText.Length Then iMatchEnd = sText.Length

        Return sText.Substring(iMatchStart, iMatchEnd - iMatchStart)
    End Function

    ''' <summary>
    ''' Several terms can come from one query-file line, so their counts are summed into that line's
    ''' slot, and their "|"-joined lists are appended.
    ''' </summary>
    Private Sub ConvertResultsFromPerQueryToPerLineFromCountQueryMatchesInFile2(ByRef sCaseStudyNumbersPerQueryLine() As String, ByRef sCaseStudySnippetsPerQueryLine() As String, ByRef iQueryMatches() As Integer, ByRef iMatchesPerQueryLine() As Integer, ByRef iQueryMatchesKeyCols() As Integer, ByRef iMatchesPerQueryLineKeyCols() As Integer, ByRef iQueryLine() As Integer, ByRef sCaseStudyNumbers() As String, ByRef sCaseStudySnippets() As String, ByVal iLastAnalysisCol As Integer, ByVal iFirstAnalysisCol As Integer, ByRef iQueryMatchesByCol(,) As Integer, ByRef iMatchesPerQueryLineByCol(,) As Integer, ByVal iQueryCount As Integer)

        Dim i As Integer
        Dim iCaseStudy As Integer

        For i = 1 To UBound(sCaseStudyNumbersPerQueryLine)
            ' Entries start as empty strings so that the appends below and the Replace/Trim calls
            ' at save time work on every line.
            If sCaseStudyNumbersPerQueryLine(i) Is Nothing Then sCaseStudyNumbersPerQueryLine(i) = ""
            If sCaseStudySnippetsPerQueryLine(i) Is Nothing Then sCaseStudySnippetsPerQueryLine(i) = ""
        Next
        For i = 1 To iQueryCount
            If iQueryMatches(i) > 0 Then
                iMatchesPerQueryLine(iQueryLine(i)) += iQueryMatches(i)
                iMatchesPerQueryLineKeyCols(iQueryLine(i)) += iQueryMatchesKeyCols(i)
                ' Appending "|" to a list that already begins with "|" gives "||4|9". The save
                ' step collapses this.
                sCaseStudyNumbersPerQueryLine(iQueryLine(i)) &= "|" & sCaseStudyNumbers(i)
                sCaseStudySnippetsPerQueryLine(iQueryLine(i)) &= "|" & sCaseStudySnippets(i)
            End If

            If iFirstAnalysisCol > 0 Then
                For iCaseStudy = 0 To iLastAnalysisCol - iFirstAnalysisCol
                    If iQueryMatchesByCol(iCaseStudy, i) > 0 Then
                        iMatchesPerQueryLineByCol(iCaseStudy, iQueryLine(i)) += iQueryMatchesByCol(iCaseStudy, i)
                    End If
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' Copies the query file line by line, adding the count, key-column count, line list, snippet
    ''' list and one count per analysis column. The per-line arrays must reach the query file's last
    ''' data line.
    ''' </summary>
    Private Sub SaveResultsFromCountQueryMatchesInFile2(ByRef sQueryFile As String, ByVal iFirstAnalysisCol As Integer, ByVal iLastAnalysisCol As Integer, ByRef sHeaderCol() As String, ByRef iMatchesPerQueryLine() As Integer, ByRef iMatchesPerQueryLineKeyCols() As Integer, ByRef iMatchesPerQueryLineByCol(,) As Integer, ByRef sCaseStudyNumbersPerQueryLine() As String, ByRef sCaseStudySnippetsPerQueryLine() As String, ByRef sSaveFile As String)
        Dim sr As StreamReader
        Dim sw As StreamWriter
        Dim iLineCounter As Integer

        Dim sLineIn As String
        Dim iCaseStudy As Integer

        sr = New StreamReader(sQueryFile)
        sw = New StreamWriter(sSaveFile)
        sLineIn = sr.ReadLine
        If Not sLineIn Is Nothing Then
            ' The query file's own header is kept, and the new column titles follow it.
            sw.Write(sLineIn & vbTab & "Matching lines" & vbTab & "Matching 5 cols" & vbTab & "Matching case studies" & vbTab & "Matching snippets")
            If iFirstAnalysisCol > 0 Then
                For iCaseStudy = 0 To iLastAnalysisCol - iFirstAnalysisCol
                    ' Titles for the analysis columns come from the searched file's header at the
                    ' same column indexes.
                    sw.Write(vbTab & sHeaderCol(iFirstAnalysisCol + iCaseStudy) & " matches")
                Next
            End If
            sw.WriteLine()
            sLineIn = sr.ReadLine
        End If

        Do While Not sLineIn Is Nothing
            ' The counter starts at 1 on the first data line, which is the same numbering the
            ' reader gave iQueryRow.
            iLineCounter = iLineCounter + 1
            ' Example: "||4|9" becomes "|4|9" after Replace and "4|9" after Trim. Snippet lists
            ' are handled the same way, then shown with "  |  " between entries.
            sw.Write(sLineIn & vbTab & iMatchesPerQueryLine(iLineCounter) & vbTab & iMatchesPerQueryLineKeyCols(iLineCounter) & vbTab & sCaseStudyNumbersPerQueryLine(iLineCounter).Replace("||", "|").Trim("|"c) & vbTab & sCaseStudySnippetsPerQueryLine(iLineCounter).Replace("||", "|").Trim("|"c).Replace("|", "  |  "))
            If iFirstAnalysisCol > 0 Then
                For iCaseStudy = 0 To iLastAnalysisCol - iFirstAnalysisCol
                    sw.Write(vbTab & iMatchesPerQueryLineByCol(iCaseStudy, iLineCounter))
                Next
            End If
            sw.WriteLine()
            sLineIn = sr.ReadLine
        Loop
        sr.Close()
        sw.Close()
    End Sub

    ''' <summary>
    ''' Writes every input line with an added annotation column to sSaveFile, and the annotations
    ''' alone to a second file whose name is built from sSaveFile. Returns how many lines received
    ''' at least one snippet.
    ''' </summary>
    Public Function i_AnnotateColumnWithExtractsMatchingTerms(ByRef sInputFile As String, ByRef sWordList As String, ByRef iColToAnnotate As Integer, ByRef sSaveFile As String, ByRef frmSearch As Search) As Integer

        Dim sWords() As String
        Dim i As Integer
        Dim iSnippets As Integer
        Dim sSnippets As String

        Dim sr As StreamReader
        Dim sw As StreamWriter
        Dim sw2 As StreamWriter
        Dim sLineIn As String
        Dim sLineSplit() As String


        sWords = sWordList.Split("|"c)
        For i = 0 To UBound(sWords)
            ' Words are lowercased here because s_ExtractSnippetsAroundMatchingTerms compares them
            ' with a lowercased copy of the text.
            sWords(i) = sWords(i).Trim.ToLower
        Next

        sr = New StreamReader(sInputFile)
        sw = New StreamWriter(sSaveFile)
        sw2 = New StreamWriter(s_ChopFileNameExtension(sSaveFile) & "Only.txt")
        sLineIn = sr.ReadLine
        If Not sLineIn Is Nothing Then
            sw.WriteLine(sLineIn & vbTab & "Annotation")
            sw2.WriteLine("Annotation")
            sLineIn = sr.ReadLine
        End If
        Do While Not sLineIn Is Nothing
            sLineSplit = sLineIn.Split(vbTab)
            Application.DoEvents()
            ' Lines too short to hold the column are left out of both outputs, so the outputs can
            ' have fewer rows than the input.
            If iColToAnnotate <= UBound(sLineSplit) Then
                sSnippets = s_ExtractSnippetsAroundMatchingTerms(sLineSplit(iColToAnnotate), sWords)
                sw.WriteLine(sLineIn & vbTab & sSnippets)
                sw2.WriteLine(sSnippets)
                If sSnippets.Length > 0 Then iSnippets += 1
            End If

            sLineIn = sr.ReadLine
        Loop
        sr.Close()
        sw.Close()
        sw2.Close()

        Return iSnippets
    End Function

    ''' <summary>
    ''' Each word adds at most one snippet, from its first occurrence that starts a word and ends
    ''' one, with an optional plural "s". Snippets are joined with "|" in word-list order, and "" is
    ''' returned when nothing matches.
    ''' </summary>
    Public Function s_ExtractSnippetsAroundMatchingTerms(ByRef sText As String, ByRef sWords() As String) As String
        ' Returns snippets around the words found within the given text
        Dim sTextLower As String

        Dim sSnippets As String = ""
        Dim sSnippet As String
        Dim iTermCount As Integer
        Dim i As Integer
        Dim iPreSnippetStart As Integer
        Dim iPostSnippetEnd As Integer
        Dim bWordStartBefore As Boolean
        Dim sCharBefore As String
        Dim sCharAfter As String
        Dim bWordEndAfter As Boolean


        sTextLower = sText.ToLower

        For iTermCount = 0 To UBound(sWords)
            ' The search runs on the lowercased copy, while the boundary characters are read from
            ' the original text at the same index.
            i = sTextLower.IndexOf(sWords(iTermCount))
            If i >= 0 Then
                Do
                    ' Check that match is at the start of a word
                    bWordStartBefore = False
                    If i = 0 Then
                        bWordStartBefore = True
                    Else
                        sCharBefore = sText.Substring(i - 1, 1)
                        If sCharBefore = Chr(32) OrElse sCharBefore = Chr(39) OrElse sCharBefore = Chr(34) OrElse sCharBefore = Chr(40) OrElse sCharBefore = Chr(91) OrElse sCharBefore = Chr(47) Then bWordStartBefore = True
                    End If
                    If bWordStartBefore Then
                        ' Check that match is at the end of a word
                        If i + sWords(iTermCount).Length = sText.Length Then Exit Do
                        sCharAfter = sText.Substring(i + sWords(iTermCount).Length, 1)
                        bWordEndAfter = False
                        Select Case sCharAfter
                            Case Chr(32), Chr(44), Chr(46), Chr(47), Chr(58), Chr(59), Chr(39), Chr(34), Chr(93), Chr(41)
                                bWordEndAfter = True
                            Case "s"
                                ' Also allow a plural s after the word
                                If i + sWords(iTermCount).Length + 1 = sText.Length Then Exit Do
                                sCharAfter = sText.Substring(i + sWords(iTermCount).Length + 1, 1)
                                Select Case sCharAfter
                                    Case Chr(32), Chr(44), Chr(46), Chr(47), Chr(58), Chr(59), Chr(39), Chr(34), Chr(93), Chr(41)
                                        bWordEndAfter = True
                                End Select
                        End Select

                        If bWordEndAfter Then Exit Do
                    End If
                    ' After a rejected occurrence the search resumes one character later. When no
                    ' occurrences remain, i becomes -1 and the word adds nothing.
                    i = sTextLower.IndexOf(sWords(iTermCount), i + 1)
                Loop While i >= 0

                If i >= 0 Then
                    ' Example: for "cat" in "The cat sat", i = 4, the start clamps to 0 and the
                    ' end 32 caps at 11, giving "The *cat sat".
                    iPreSnippetStart = i - 25
                    If iPreSnippetStart < 0 Then iPreSnippetStart = 0
                    iPostSnippetEnd = i + sWords(iTermCount).Length + 25
                    If iPostSnippetEnd >= sTextLower.Length Then iPostSnippetEnd = sTextLower.Length
                    If i = 0 Then
                        ' When the match is at 0, the start is also 0, so the end serves as the
                        ' length.
                        sSnippet = "*" & sText.Substring(iPreSnippetStart, iPostSnippetEnd)
                    Else
                        sSnippet = sText.Substring(iPreSnippetStart, i - iPreSnippetStart) & "*" & sText.Substring(i, iPostSnippetEnd - i)
                    End If

                    If sSnippets = "" Then
                        sSnippets = sSnippet
                    Else
                        sSnippets = sSnippets & "|" & sSnippet
                    End If
                End If
            End If
        Next
        Return sSnippets
    End Function

    Public Function s_ReverseStringUseStrReverse(ByRef sText As String) As String
        ' Can also use StrReverse for most things
        ' From https://stackoverflow.com/questions/41038411/vb-net-string-reversal-function-yields-wrong-results-when-string-contains-surrog
        Dim sb As System.Text.StringBuilder

        ' Nothing gives "" instead of an exception. Longer strings are rebuilt one UTF-16 unit at
        ' a time from the end.
        If sText Is Nothing Then Return ""

        Select Case sText.Length
            Case 0, 1 : Return sText
            Case 2 : Return sText.Substring(1, 1) & sText.Substring(0, 1)

            Case Else
                sb = New System.Text.StringBuilder(sText.Length)
                For n As Integer = sText.Length - 1 To 0 Step -1
                    sb.Append(sText.Substring(n, 1))
                Next
                Return sb.ToString()
        End Select
    End Function

    ''' <summary>
    ''' Walks the folder tree depth first: matching files in this folder, then each subfolder
    ''' recursively. Returns the number of files rewritten. The form caption shows each file as it
    ''' is processed.
    ''' </summary>
    Public Function i_ReplaceValueAWithValueBFolder(ByRef sFolder As String, ByRef sFilenamePattern As String, ByVal iColumnToCheck As Integer, ByRef sValueA As String, ByRef sValueB As String, ByRef frmSearch As Search) As Integer
        Dim sFiles() As String
        Dim sSubFolders() As String
        Dim i As Integer
        Dim iFileReplacements As Integer

        sFiles = System.IO.Directory.GetFiles(sFolder, sFilenamePattern)
        For i = 0 To UBound(sFiles)
            frmSearch.Text = sFiles(i)
            Application.DoEvents()
            iFileReplacements += i_ReplaceValueAWithValueBFile(sFiles(i), iColumnToCheck, sValueA, sValueB)
        Next

        sSubFolders = System.IO.Directory.GetDirectories(sFolder)
        For i = 0 To UBound(sSubFolders)
            iFileReplacements += i_ReplaceValueAWithValueBFolder(sSubFolders(i), sFilenamePattern, iColumnToCheck, sValueA, sValueB, frmSearch)
        Next

        Return iFileReplacements
    End Function

    ''' <summary>
    ''' Returns 1 if any line in the file had its cell equal to sValueA, and 0 otherwise. The first
    ''' line is checked like any other.
    ''' </summary>
    Public Function i_ReplaceValueAWithValueBFile(ByRef sFile As String, ByVal iColumnToCheck As Integer, ByRef sValueA As String, ByRef sValueB As String) As Integer
        Dim sr As StreamReader
        Dim sw As StreamWriter
        Dim sTempFile As String
        Dim sLineIn As String
        Dim sLineSplit() As String
        ' Being Static, the flag lasts for the whole process, so answering No stops the prompts
        ' for every later file and call.
        Static bCarryOnNotifying As Boolean = True
        Dim bChanged As Boolean

        bChanged = False
        sTempFile = sFile & "temps"
        sr = New StreamReader(sFile)
        sw = New StreamWriter(sTempFile)
        sLineIn = sr.ReadLine
        Do While Not sLineIn Is Nothing
            sLineSplit = sLineIn.Split(vbTab)
            ' The test needs exact, case-sensitive equality of the whole cell.
            If UBound(sLineSplit) >= iColumnToCheck AndAlso sLineSplit(iColumnToCheck) = sValueA Then
                If bCarryOnNotifying Then
                    If MsgBox("Changing " & sValueA & " to " & sValueB & " in " & sFile & vbCrLf & "Show this message again?", MsgBoxStyle.YesNo) = MsgBoxResult.No Then
                        bCarryOnNotifying = False
                    End If
                End If
                sLineSplit(iColumnToCheck) = sValueB
                WriteArrayToTabSeparatedFile(sLineSplit, sw)
                bChanged = True
            Else
                sw.WriteLine(sLineIn)
            End If
            sLineIn = sr.ReadLine
        Loop
        sr.Close()
        sw.Close()

        ' The original file is replaced only when something changed. Otherwise the temporary copy
        ' is deleted and the original keeps its contents.
        If bChanged Then
            File.Delete(sFile)
            Application.DoEvents()
            File.Move(sTempFile, sFile)
            Return 1
        Else
            File.Delete(sTempFile)
            Return 0
        End If
    End Function

    Public Sub AddQuantileColumn(ByRef sFilename As String, iDataCol As Integer, iQuantiles As Integer, iQuantileCol As Integer, sQuantileColName As String, Optional bReverseQuantile As Boolean = False)
        Dim [iN] As Integer
        Dim x() As Double
        Dim iXLength As Integer
        Dim i As Integer
        Dim iQuantile As Integer
        Dim xThresholds() As Double
        Dim sFileTemp As String
        Dim r As StreamReader
        Dim w As StreamWriter
        Dim sLineIn As String
        Dim sLineSplit() As String
        Dim dValue As Double

        ' At least two quantiles and two lines are needed, and the file is left untouched
        ' otherwise.
        If iQuantiles < 2 Then Exit Sub
        [iN] = i_CountLinesInFile(sFilename, False)
        If [iN] < 2 Then Exit Sub
        ReDim x([iN])

        ReadColumnDoubleOfFile(sFilename, iDataCol, x, iXLength, [iN])
        ReDim xThresholds(iQuantiles)
        ' QuantileThresholdsAndSortData fills xThresholds, and the loop below reads entries 1 to
        ' iQuantiles - 1 as ascending cut points.
        QuantileThresholdsAndSortData(x, iXLength, xThresholds, iQuantiles)

        ' Now just read in the file again and add the last column
        sFileTemp = sFilename & "temp"
        ' The original is renamed first and the new content is written under the original name.
        ' The renamed copy is deleted at the end only if the new file exists.
        System.IO.File.Move(sFilename, sFileTemp)
        r = New StreamReader(sFileTemp)
        w = New StreamWriter(sFilename)
        sLineIn = r.ReadLine
        If Not sLineIn Is Nothing Then
            sLineSplit = sLineIn.Split(vbTab)
            ' The header cell gets the new column name, either appended or overwriting an existing
            ' cell at iQuantileCol.
            If iQuantileCol > UBound(sLineSplit) Then
                w.WriteLine(sLineIn & vbTab & sQuantileColName)
            Else
                sLineSplit(iQuantileCol) = sQuantileColName
                WriteArrayToTabSeparatedFile(sLineSplit, w)
            End If
            sLineIn = r.ReadLine
        End If
        Do While Not sLineIn Is Nothing
            sLineSplit = sLineIn.Split(vbTab)
            iQuantile = iQuantiles
            ' Rows lacking the data column are copied unchanged, without a quantile.
            If iDataCol <= UBound(sLineSplit) Then
                ' Val turns non-numeric text into 0, so such cells fall into the lowest quantile
                ' that 0 fits.
                dValue = Val(sLineSplit(iDataCol))
                ' The first cut point above the value picks the quantile, and values at or above
                ' every cut point keep the top one. Example: with 4 quantiles and cut points 10,
                ' 20, 30, the value 25 gets 3.
                For i = 1 To iQuantiles - 1
                    If dValue < xThresholds(i) Then
                        iQuantile = i
                        Exit For
                    End If
                Next
                ' Reversing maps 1..q onto q..1, so the value 25 above gets 4 - 3 + 1 = 2.
                If bReverseQuantile Then iQuantile = iQuantiles - iQuantile + 1
                If iQuantileCol > UBound(sLineSplit) Then
                    w.WriteLine(sLineIn & vbTab & iQuantile)
                Else
                    sLineSplit(iQuantileCol) = iQuantile
                    WriteArrayToTabSeparatedFile(sLineSplit, w)
                End If
            Else
                w.WriteLine(sLineIn)
            End If
            sLineIn = r.ReadLine
        Loop
        r.Close()
        w.Close()
        System.Windows.Forms.Application.DoEvents()

        If System.IO.File.Exists(sFilename) Then
            System.IO.File.Delete(sFileTemp)
        End If
    End Sub

    Public Function s_IncrementFirstYearInString(ByRef sText As String, ByRef sTextBeforeYear As String, ByRef sTextAfterYear As String) As String
        ' Looks for a year between sTextBeforeYear and sTextAfterYear in the text and 
        ' returns the text with the year incremented, or "" if none is found.
        ' Uses the highest start that fits the modern non-ambiguous 3-year pattern
        ' Doesn't work with dates in range 1000-1999 or 2100-2999
        Dim iMatch As Integer
        Dim sYearStart As String
        Dim i As Integer
        ' The prefixes are tried in this order and the first that fits is used. A 202x year is
        ' therefore preferred over a 201x year wherever both appear.
        Dim sStartsToTry() As String = {"202", "201", "200", "199", "198"}

        For i = 0 To UBound(sStartsToTry)
            iMatch = sText.LastIndexOf(sTextBeforeYear & sStartsToTry(i))
            ' The year is read as the four characters after the match position, and the character
            ' after them must equal sTextAfterYear.
            If iMatch < sText.Length - 6 AndAlso sText.Substring(iMatch + 5, 1) = sTextAfterYear Then
                sYearStart = sText.Substring(iMatch + 1, 4)
                ' Test if within year range - e.g., don't pick up 2017 in 2016-2017
                If Val(sYearStart) >= Val(sStartsToTry(i) & "0") Then
                    ' Every occurrence of the delimited year is replaced. Example: "Report (2019)
                    ' v1" with "(" and ")" becomes "Report (2020) v1".
                    Return sText.Replace(sTextBeforeYear & sYearStart & sTextAfterYear, sTextBeforeYear & Val(sYearStart + 1) & sTextAfterYear)
                End If
            End If
        Next

        Return ""
    End Function

End Module
