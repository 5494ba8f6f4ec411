Imports System.IO


Partial Module modBasicFileOperations

    ''' <summary>
    ''' For each data line of File2, counts the File1 values that contain that line's File2 column
    ''' values. The results file gets the File2 header with a "Matches" column added, then each
    ''' File2 line with its count. The log file gets one line for each match found.
    ''' </summary>
    Public Sub CountContentOfColInFile1With2ColsInFile2(ByRef sSourceFile1 As String, ByVal iFile1Col As Integer, ByVal sSourceFile2 As String,
   ByVal iFile2Col1 As Integer, ByRef sCol1MatchCharsToRemove As String,
   ByVal iFile2Col2 As Integer, ByRef sCol2MatchCharsToRemove As String,
    ByVal iFile2Col3 As Integer, ByRef sCol3MatchCharsToRemove As String,
    ByVal bIgnoreCase As Boolean, ByVal bMatchAnyColumn As Boolean, ByRef sSaveFile As String)
        '
        '  v4.0.949 This code is based on the code in i_MatchTwoFilesByCols
        '
        Dim bGoodForUse As Boolean = True
        Dim PatternFile As StreamReader
        Dim MatchFile As StreamReader
        Dim sPatternFileLine As String
        Dim iLines, jLines As Integer
        '
        iLines = i_CountLinesInFile(sSourceFile1, False) + 1                    'Count the number of lines in the File1
        ' Lets the form repaint between the long read passes.
        System.Windows.Forms.Application.DoEvents()
        ' iFile1Col, iFile2Col1 and iFile2Col2 arrive 1-based and are made 0-based here. A 0 for
        ' iFile2Col2 becomes -1, which switches that column off below.
        iFile1Col = iFile1Col - 1
        iFile2Col1 = iFile2Col1 - 1
        iFile2Col2 = iFile2Col2 - 1
        Dim sColValueFromFile1(iLines) As String                     'Values of the Column from File1 to be counted
        Dim sCol2ValueFromFile1(iLines) As String                   'Values of the optional second column from File1 to be used to match
        Dim sCol3ValueFromFile1(iLines) As String                   'Values of the optional third column from File1 for matching
        Dim sPatternFileLineCol As String()
        ' Each character of the removal string is removed on its own, not as a sequence. For
        ' example, "-." removes every "-" and every ".".
        Dim sCol1TermsToDelete(sCol1MatchCharsToRemove.Length + 1) As String     'Char array of terms to delete from column 1
        Dim sCol2TermsToDelete(sCol2MatchCharsToRemove.Length + 1) As String    'Char array of terms to delete from column 2
        Dim sCol3TermsToDelete(sCol3MatchCharsToRemove.Length + 1) As String    'Char array of terms to delete from column 3
        Dim iTerm, iRec As Integer
        If Not sCol1MatchCharsToRemove = "" Then
            For iTerm = 0 To sCol1MatchCharsToRemove.Length - 1
                sCol1TermsToDelete(iTerm) = sCol1MatchCharsToRemove.Substring(iTerm, 1)
            Next
        End If
        If Not sCol2MatchCharsToRemove = "" Then
            For iTerm = 0 To sCol2MatchCharsToRemove.Length - 1
                sCol2TermsToDelete(iTerm) = sCol2MatchCharsToRemove.Substring(iTerm, 1)
            Next
        End If
        If Not sCol3MatchCharsToRemove = "" Then
            For iTerm = 0 To sCol3MatchCharsToRemove.Length - 1
                sCol3TermsToDelete(iTerm) = sCol3MatchCharsToRemove.Substring(iTerm, 1)
            Next
        End If
        '
        Dim sMatchFileLine As String  'These will be used to read in lines from File2
        Dim sMatchFileLineCol As String()
        If bGoodForUse Then
            PatternFile = New StreamReader(sSourceFile1, System.Text.Encoding.UTF8)        'Open File1 for reading
        Else
            PatternFile = New StreamReader(sSourceFile1)
        End If
        sPatternFileLine = PatternFile.ReadLine                                 'Read the first line of File1
        Do Until sPatternFileLine Is Nothing                                    'Loop until reach end of the input file
            sPatternFileLineCol = sPatternFileLine.Split(Chr(9))                    'Split the file1 lines into components
            ' File1 lines without the column are skipped and take no slot, so jLines counts only
            ' usable values.
            If Not UBound(sPatternFileLineCol) < iFile1Col Then
                jLines = jLines + 1
                sColValueFromFile1(jLines) = sPatternFileLineCol(iFile1Col)     'Get the value field from input line
                If bIgnoreCase Then
                    sColValueFromFile1(jLines) = sColValueFromFile1(jLines).ToLower
                End If
                ' Curly apostrophes become straight ones, so either form of apostrophe in File1
                ' compares the same.
                If Not sColValueFromFile1(jLines).IndexOf("’") < 0 Then
                    sColValueFromFile1(jLines) = sColValueFromFile1(jLines).Replace("’", "'")
                End If
                If Not sCol1MatchCharsToRemove = "" Then
                    For iTerm = 0 To sCol1MatchCharsToRemove.Length - 1
                        If Not sColValueFromFile1(jLines).IndexOf(sCol1TermsToDelete(iTerm)) < 0 Then
                            sColValueFromFile1(jLines) = sColValueFromFile1(jLines).Replace(sCol1TermsToDelete(iTerm), "")
                        End If
                    Next
                End If
                If iFile2Col2 >= 0 Then
                    sCol2ValueFromFile1(jLines) = sPatternFileLineCol(iFile1Col)       'Get the value of the optional second field from the input line
                    If bIgnoreCase Then
                        sCol2ValueFromFile1(jLines) = sCol2ValueFromFile1(jLines).ToLower
                    End If
                    If Not sCol2ValueFromFile1(jLines).IndexOf("’") < 0 Then
                        sCol2ValueFromFile1(jLines) = sCol2ValueFromFile1(jLines).Replace("’", "'")
                    End If
                    If Not sCol2MatchCharsToRemove = "" Then
                        For iTerm = 0 To sCol2MatchCharsToRemove.Length - 1
                            If Not sCol2ValueFromFile1(jLines).IndexOf(sCol2TermsToDelete(iTerm)) < 0 Then
                                sCol2ValueFromFile1(jLines) = sCol2ValueFromFile1(jLines).Replace(sCol2TermsToDelete(iTerm), "")
                            End If
                        Next
                    End If
                End If
                If iFile2Col3 >= 0 Then
                    sCol3ValueFromFile1(jLines) = sPatternFileLineCol(iFile1Col)       'Get the value of the optional 3rd field from the input line
                    If bIgnoreCase Then
                        sCol3ValueFromFile1(jLines) = sCol3ValueFromFile1(jLines).ToLower
                    End If
                    If Not sCol3ValueFromFile1(jLines).IndexOf("’") < 0 Then
                        sCol3ValueFromFile1(jLines) = sCol3ValueFromFile1(jLines).Replace("’", "'")
                    End If
                    If Not sCol3MatchCharsToRemove = "" Then
                        For iTerm = 0 To sCol3MatchCharsToRemove.Length - 1
                            If Not sCol3ValueFromFile1(jLines).IndexOf(sCol3TermsToDelete(iTerm)) < 0 Then
                                sCol3ValueFromFile1(jLines) = sCol3ValueFromFile1(jLines).Replace(sCol3TermsToDelete(iTerm), "")
                            End If
                        Next
                    End If
                End If
            End If
            sPatternFileLine = PatternFile.ReadLine                             'Read the next line in the source file
        Loop
        '
        PatternFile.Close()                                                 'Close the PatternFile1
        System.Windows.Forms.Application.DoEvents()
        ' Both files are overwritten. The results file is written as UTF-8 with a byte order mark,
        ' while the log file uses the StreamWriter default encoding.
        Dim ResultsFile As StreamWriter = New StreamWriter(sSaveFile, False, System.Text.Encoding.UTF8)    'Make the results file
        Dim ResultsFileLog As StreamWriter = New StreamWriter(sSaveFile & ".log")    'Make the log file
        Try
        '
        'Now compare the lines in the Compare File with the Pattern File
        If bGoodForUse Then
            MatchFile = New StreamReader(sSourceFile2, System.Text.Encoding.UTF8)
        Else
            MatchFile = New StreamReader(sSourceFile2)                               'Open the MatchFile
        End If

        Dim sMatchFileColOriginal As String()
        Dim iCount As Integer
        sMatchFileLine = MatchFile.ReadLine                             'Read the first line of the match file
        ' The first File2 line is taken as the header. Its column names are kept in
        ' sMatchFileColOriginal for the log lines. If File2 is empty, only an empty results file
        ' is produced.
        If Not sMatchFileLine Is Nothing Then                           'Check it's not empty
            ResultsFile.WriteLine(sMatchFileLine & Chr(9) & "Matches")      'Copy the headings to the output file
            sMatchFileColOriginal = sMatchFileLine.Split(Chr(9))
            sMatchFileLine = MatchFile.ReadLine                             'Read the second line
        End If
        Do Until sMatchFileLine Is Nothing                              'Loop through the rest of the input file
            sMatchFileLineCol = sMatchFileLine.Split(Chr(9))            'Split each input file line into dimensioned array sLine()
            ' File2 lines without every column in use are left out of the results file entirely;
            ' they are not written with a count of 0.
            If Not UBound(sMatchFileLineCol) < Math.Max(iFile2Col1, Math.Max(iFile2Col2, iFile2Col3)) Then          'Check the MatchFile has the column required
                'File2 has the relevant column so do the string matching
                sMatchFileLineCol(iFile2Col1) = sMatchFileLineCol(iFile2Col1).Replace("’", "'")
                If iFile2Col2 >= 0 Then sMatchFileLineCol(iFile2Col2) = sMatchFileLineCol(iFile2Col2).Replace("’", "'")
                If iFile2Col3 >= 0 Then sMatchFileLineCol(iFile2Col3) = sMatchFileLineCol(iFile2Col3).Replace("’", "'")
                If Not sCol1MatchCharsToRemove = "" Then                                'Remove the selected characters if any selected
                    For iTerm = 0 To sCol1MatchCharsToRemove.Length - 1
                        If Not sMatchFileLineCol(iFile2Col1).IndexOf(sCol1TermsToDelete(iTerm)) < 0 Then    'See if the current term appears in the match line
                            sMatchFileLineCol(iFile2Col1) = sMatchFileLineCol(iFile2Col1).Replace(sCol1TermsToDelete(iTerm), "")  'Remove the term if it exists
                        End If
                    Next
                End If
                If iFile2Col2 >= 0 Then
                    If Not sCol2MatchCharsToRemove = "" Then
                        For iTerm = 0 To sCol2MatchCharsToRemove.Length - 1
                            If Not sMatchFileLineCol(iFile2Col2).IndexOf(sCol2TermsToDelete(iTerm)) < 0 Then
                                sMatchFileLineCol(iFile2Col2) = sMatchFileLineCol(iFile2Col2).Replace(sCol2TermsToDelete(iTerm), "")
                            End If
                        Next
                    End If
                End If
                If iFile2Col3 >= 0 Then
                    If Not sCol3MatchCharsToRemove = "" Then
                        For iTerm = 0 To sCol3MatchCharsToRemove.Length - 1
                            If Not sMatchFileLineCol(iFile2Col3).IndexOf(sCol3TermsToDelete(iTerm)) < 0 Then
                                sMatchFileLineCol(iFile2Col3) = sMatchFileLineCol(iFile2Col3).Replace(sCol3TermsToDelete(iTerm), "")
                            End If
                        Next
                    End If
                End If
                iRec = 0                                                        'Initialize the count of possible matches between line Col value and values from Compare file
                If bIgnoreCase Then
                    sMatchFileLineCol(iFile2Col1) = sMatchFileLineCol(iFile2Col1).ToLower
                    If iFile2Col2 >= 0 Then sMatchFileLineCol(iFile2Col2) = sMatchFileLineCol(iFile2Col2).ToLower
                    If iFile2Col3 >= 0 Then sMatchFileLineCol(iFile2Col3) = sMatchFileLineCol(iFile2Col3).ToLower
                End If
                ' Matching is by containment: a File1 value matches when the File2 value occurs
                ' anywhere inside it. An empty File2 value is contained in every string, so it
                ' counts every stored File1 value.
                For iCount = 1 To jLines                                      'Go through all values from the Compare file
                    If iFile2Col3 >= 0 Then
                        ' ElseIf means each File1 value is counted at most once per File2 line,
                        ' and the log names only the first column that matched.
                        If bMatchAnyColumn Then
                            If Not sColValueFromFile1(iCount).IndexOf(sMatchFileLineCol(iFile2Col1)) < 0 Then
                                iRec = iRec + 1
                                ResultsFileLog.WriteLine(sMatchFileLine & Chr(9) & "matches " & sMatchFileColOriginal(iFile2Col1) & Chr(9) & sColValueFromFile1(iCount))
                            ElseIf Not sCol2ValueFromFile1(iCount).IndexOf(sMatchFileLineCol(iFile2Col2)) < 0 Then
                                iRec = iRec + 1
                                ResultsFileLog.WriteLine(sMatchFileLine & Chr(9) & "matches " & sMatchFileColOriginal(iFile2Col2) & Chr(9) & sCol2ValueFromFile1(iCount))
                            ElseIf Not sCol3ValueFromFile1(iCount).IndexOf(sMatchFileLineCol(iFile2Col3)) < 0 Then
                                iRec = iRec + 1
                                ResultsFileLog.WriteLine(sMatchFileLine & Chr(9) & "matches " & sMatchFileColOriginal(iFile2Col3) & Chr(9) & sCol3ValueFromFile1(iCount))
                            End If
                        Else 'must match all columns
                            If sColValueFromFile1(iCount).IndexOf(sMatchFileLineCol(iFile2Col1)) >= 0 Then
                                If Not sCol2ValueFromFile1(iCount).IndexOf(sMatchFileLineCol(iFile2Col2)) < 0 Then
                                    If Not sCol3ValueFromFile1(iCount).IndexOf(sMatchFileLineCol(iFile2Col3)) < 0 Then
                                        iRec = iRec + 1
                                        ResultsFileLog.WriteLine(sMatchFileLine & Chr(9) & "matches " & sMatchFileColOriginal(iFile2Col3) & Chr(9) & sCol3ValueFromFile1(iCount) & Chr(9) & "and " & sMatchFileColOriginal(iFile2Col2) & Chr(9) & sCol2ValueFromFile1(iCount) & Chr(9) & "and " & sMatchFileColOriginal(iFile2Col1) & Chr(9) & sColValueFromFile1(iCount))
                                    End If
                                End If
                            End If
                        End If
                    ElseIf Not iFile2Col2 < 0 Then
                        If bMatchAnyColumn Then
                            If Not sColValueFromFile1(iCount).IndexOf(sMatchFileLineCol(iFile2Col1)) < 0 Then
                                iRec = iRec + 1
                                ResultsFileLog.WriteLine(sMatchFileLine & Chr(9) & "matches " & sMatchFileColOriginal(iFile2Col1) & Chr(9) & sColValueFromFile1(iCount))
                            ElseIf Not sCol2ValueFromFile1(iCount).IndexOf(sMatchFileLineCol(iFile2Col2)) < 0 Then
                                iRec = iRec + 1
                                ResultsFileLog.WriteLine(sMatchFileLine & Chr(9) & "matches " & sMatchFileColOriginal(iFile2Col2) & Chr(9) & sCol2ValueFromFile1(iCount))
                            End If
                        Else 'must match all columns
                            If sColValueFromFile1(iCount).IndexOf(sMatchFileLineCol(iFile2Col1)) >= 0 Then
                                If Not sCol2ValueFromFile1(iCount).IndexOf(sMatchFileLineCol(iFile2Col2)) < 0 Then
                                    'Both terms match
                                    iRec = iRec + 1
                                    ResultsFileLog.WriteLine(sMatchFileLine & Chr(9) & "matches " & sMatchFileColOriginal(iFile2Col2) & Chr(9) & sCol2ValueFromFile1(iCount) & Chr(9) & "and " & sMatchFileColOriginal(iFile2Col1) & Chr(9) & sColValueFromFile1(iCount))
                                End If
                            End If
                        End If
                    Else 'Only one column to match
                        If Not sColValueFromFile1(iCount).IndexOf(sMatchFileLineCol(iFile2Col1)) < 0 Then
                            iRec = iRec + 1
                            ResultsFileLog.WriteLine(sMatchFileLine & Chr(9) & "matches " & sMatchFileColOriginal(iFile2Col1) & Chr(9) & sColValueFromFile1(iCount))
                        End If
                    End If
                Next                                                          'To next value from compare file
                ' The count goes at the end of the original File2 line, so the output has exactly
                ' one more column than the input.
                ResultsFile.WriteLine(sMatchFileLine & Chr(9) & iRec)            'Write the line with its number of matches
            End If
            sMatchFileLine = MatchFile.ReadLine                             'Read the next line in the input file
        Loop
        '
        Finally
        If MatchFile IsNot Nothing Then MatchFile.Close()                                                'Close the compare input file
        ' Closing flushes the buffered writers; output written before this point may not be on
        ' disk yet.
        ResultsFile.Close()                                                'Close the compare output file
        ResultsFileLog.Close()                                                'Close the compare log
        End Try

    End Sub

    ''' <summary>
    ''' For each File2 line, finds one File1 row whose column value equals the File2 column value,
    ''' or, unless bWholeLine1MatchOnly is set, contains it. Writes the File1 original value, a tab
    ''' and the File2 line. Returns the number of lines written, not counting the header line.
    ''' </summary>
    Public Function i_Match2FilesByCols(ByRef sSourceFile1 As String, ByRef sSourceFile2 As String, ByVal iCol1 As Integer, ByVal iCol2 As Integer, ByVal bWholeLine1MatchOnly As Boolean, ByVal bCaseInsensitiveMatch As Boolean,
     ByVal bPrintLine2AndBlankIfNoMatchingLine1 As Boolean, ByVal bPrintLine1AndBlankIfNoMatchingLine2 As Boolean, ByRef sResultsFile As String, Optional ByVal bFilesContainHeaderLines As Boolean = False,
     Optional ByVal bAllowMultipleMatchesFromFile1NOTUSED As Boolean = False, Optional ByVal bStripPunctuationBeforeMatch As Boolean = False, Optional ByVal iMaxWordsToMatch As Integer = 0) As Integer
        'This function takes File1 and scans Col2 of File2
        '    If bWholeLine1MatchOnly, it checks for a match in a Col2 with values of File1 Col
        '    If Not bWholeLine1MatchOnly, it checks for any match if a Col2 contains a value from Col1 of File1
        '
        '
        'v5.2.0301 - Added bFilesContainHeaderLines as option
        'v5.1.2022   - Added bStripPunctuationBeforeMatch 
        'v3.9.1122

        Dim iMatchesIndexes() As Integer        'Used to store the sort order of the matches column in File1
        Dim sMatchFileColValue() As String      'Stores the values of the column to be matched
        Dim sMatchFileColOriginalValue() As String      'Stores the values of the column to be matched before lower casing
        Dim lpMatchFileTriePosition(), lpMatchFileIndexPosition() As Integer    'Stores the starting and ending positions in an index-sorted version of sMatchFileColValue()
        Dim bCaseSensitiveTrieLookUp As Boolean = True
        Dim lMatchFileValues As Integer     'Number of values to be matched
        ' The File1 values are used from index 1 to lMatchFileValues below. The same case,
        ' punctuation and word-limit settings are passed here as are applied to the File2 value in
        ' the loop.
        ReadFileAndIndexColumn(sSourceFile1, iCol1, sMatchFileColValue, sMatchFileColOriginalValue, lpMatchFileTriePosition, lpMatchFileIndexPosition, lMatchFileValues,
     bCaseInsensitiveMatch, True, bStripPunctuationBeforeMatch, iMaxWordsToMatch, False)

        'v4.0.1002 // v3.9.1122  // v3.8.1122  // v3.7.122
        Dim i, iCount As Integer           'Count of lines written and loop counter
        Dim bMatchedFile1Line() As Boolean
        ' One flag per File1 row, indexed from 1, with spare room above the last row.
        ReDim bMatchedFile1Line(lMatchFileValues + 2) 'Stores whether each line of file1 is matched by a record in file2
        'First we sort the column of values being matched
        Dim sMatchFileLine, sPrintBlankWhenNoMatch,
      sInputFileLine As String    'Will read in the next lines to be read in from the files
        Dim sInputFileColValue As String()         'Will store the Column infor for matching
        Dim iMatchingLine As Integer
        Dim lMatchLines As Integer

        If Not bWholeLine1MatchOnly Then
            ReDim iMatchesIndexes(lMatchFileValues)        'Used to store the sort order of the matches column in File1
            For iCount = 1 To lMatchFileValues
                iMatchesIndexes(iCount) = iCount
            Next
            Call QuickSortStringsViaIndex(sMatchFileColValue, iMatchesIndexes, 1, lMatchFileValues) '  Sort ascending
        End If

        For iCount = 1 To lMatchFileValues
            bMatchedFile1Line(iCount) = False
        Next

        If lMatchFileValues > 1 Then
            ' Row 2 is the template for the blank part in front of unmatched File2 lines. With one
            ' value or none the template stays Nothing, and those lines start with an empty first
            ' part.
            sPrintBlankWhenNoMatch = s_MakeTextWithSameNumberOfTabs(sMatchFileColOriginalValue(2))       'A blank line for unmatched file2 lines
        End If

        'Now we process the file2 lines and get a match from the sorted column if available
        Dim InputFile As StreamReader = New StreamReader(sSourceFile2)         'Open the input file
        ' The results file is opened for appending, so earlier content is kept. A caller that
        ' wants a fresh file must delete or empty it first.
        Dim ResultsFile As StreamWriter = New StreamWriter(sResultsFile, True, System.Text.Encoding.UTF8)          'Create the output file
        sInputFileLine = InputFile.ReadLine                                'Read in the first line of the input file
        ' Built from the first File2 line and written after unmatched File1 rows, so those rows
        ' line up with the File2 columns.
        sMatchFileLine = s_MakeTextWithSameNumberOfTabs(sInputFileLine)
        ' The File1 value in row 1 is written next to the File2 header and marked as matched, so
        ' it is not printed again among the unmatched File1 rows at the end.
        If bFilesContainHeaderLines Then
            ResultsFile.WriteLine(sMatchFileColOriginalValue(1) & Chr(9) & sInputFileLine)
            bMatchedFile1Line(1) = True
            sInputFileLine = InputFile.ReadLine
        End If
        Do Until sInputFileLine Is Nothing                                 'Loop until reach end of the input file
            sInputFileColValue = sInputFileLine.Split(Chr(9))               'Split each input file line into array sLine()
            ' iCol2 is used directly as an index here, so it is 0-based. File2 lines without that
            ' column write nothing, not even a blank-padded line.
            If Not UBound(sInputFileColValue) < iCol2 Then
                ' The File2 value is prepared in this order: lower case, punctuation removed,
                ' truncated to iMaxWordsToMatch words, then trimmed.
                If bCaseInsensitiveMatch Then
                    sInputFileColValue(iCol2) = sInputFileColValue(iCol2).ToLower
                End If
                If bStripPunctuationBeforeMatch Then PunctuationRemove(sInputFileColValue(iCol2))
                If iMaxWordsToMatch > 0 Then
                    Call TruncateToNWords(sInputFileColValue(iCol2), iMaxWordsToMatch)
                End If
                sInputFileColValue(iCol2) = sInputFileColValue(iCol2).Trim
                ' The lookup itself is case-sensitive; any case folding has already been done on
                ' the value.
                iMatchingLine = i_GetTriePositionForString(sInputFileColValue(iCol2), sMatchFileColValue, lpMatchFileTriePosition, lpMatchFileIndexPosition, lMatchFileValues, bCaseSensitiveTrieLookUp)
                ' When no equal value is found and containment is allowed, the nearest position in
                ' the sorted order is looked up, and only that entry and its two neighbours are
                ' tested for containing the File2 value. A containing value further away in sort
                ' order is not found.
                If (iMatchingLine <= 0) And Not bWholeLine1MatchOnly Then       'Not found so check for close matches in substring
                    lMatchLines = i_FastFindStringInIndexSortedListClosestMatch(sInputFileColValue(iCol2), sMatchFileColValue, iMatchesIndexes, 1, lMatchFileValues)     'See if that exact string appears earlier in the list
                    If lMatchLines >= 1 Then
                        ' Positions outside 1 to lMatchFileValues are treated as not found.
                        If lMatchLines <= lMatchFileValues Then                 'See if found that string
                            If Not sMatchFileColValue(iMatchesIndexes(lMatchLines)).IndexOf(sInputFileColValue(iCol2)) < 0 Then     'See if desired string is contained in the line with the next higher sort value
                                iMatchingLine = iMatchesIndexes(lMatchLines)
                            ElseIf lMatchLines > 1 AndAlso Not sMatchFileColValue(iMatchesIndexes(lMatchLines - 1)).IndexOf(sInputFileColValue(iCol2)) < 0 Then     'See if desired string is contained in the line with lower sort value
                                iMatchingLine = iMatchesIndexes(lMatchLines - 1)
                            ElseIf lMatchLines < lMatchFileValues AndAlso Not sMatchFileColValue(iMatchesIndexes(lMatchLines + 1)).IndexOf(sInputFileColValue(iCol2)) < 0 Then    'See if desired string is contained in the line with higher sort value
                                iMatchingLine = iMatchesIndexes(lMatchLines + 1)
                            End If
                        End If
                    End If
                End If
                'v4.0.1223 - changed handling to process matched line only if matching line found
                If iMatchingLine > 0 Then
                    ' Several File2 lines can match the same File1 row, and each one writes its
                    ' own output line. The flag only keeps that row out of the unmatched list
                    ' written after the loop.
                    bMatchedFile1Line(iMatchingLine) = True
                    ResultsFile.WriteLine(sMatchFileColOriginalValue(iMatchingLine) & Chr(9) & sInputFileLine)
                    ' Counts matched lines and blank-padded unmatched File2 lines alike.
                    i = i + 1
                Else
                    If bPrintLine2AndBlankIfNoMatchingLine1 Then
                        ResultsFile.WriteLine(sPrintBlankWhenNoMatch & Chr(9) & sInputFileLine)
                        i = i + 1
                    End If
                End If

            End If

            'v4.0.1223
            sInputFileLine = InputFile.ReadLine                                 'Read the next line in the input file
        Loop
        InputFile.Close()                                                   'Close the input file
        ' Unmatched File1 rows are written after all File2 lines, in File1 row order.
        If bPrintLine1AndBlankIfNoMatchingLine2 Then
            'Print the lines of file1 not printed so far that have no matching line in file2
            For iCount = 1 To lMatchFileValues
                If Not bMatchedFile1Line(iCount) Then
                    'Not matched so print and count
                    ResultsFile.WriteLine(sMatchFileColOriginalValue(iCount) & Chr(9) & sMatchFileLine)
                    i = i + 1
                End If
            Next
        End If


        ResultsFile.Close()                                                'Close the output file
        Return i                                                           'Return the number of lines written to the output file

    End Function

    ''' <summary>
    ''' For each File1 line, appends the heading of the first File2 value contained in column iCol1.
    ''' File1 lines with no match are copied unchanged, and File2 values never matched are listed at
    ''' the end. Returns the number of matched File1 lines only. The target file is overwritten.
    ''' </summary>
    Public Function i_MatchFile1WithFile2Col(ByRef sSourceFile1 As String, ByRef sSourceFile2 As String, ByVal iCol1 As Integer, ByVal iCol2 As Integer, ByVal bHeaderLine As Boolean, ByVal iMinTermsToMatch As Integer, ByRef sTargetFile As String) As Integer
        'This function takes File1 and scans every line a Col of File1 for every value of File2 of Col2
        '
        '
        '
        '
        '  Version 3.6.1019. Column names are transferred and line1 in File1 matched conditionally with header line
        Dim sMatchCriterionColValue() As String      'Stores the values of the column to be matched in the criterion file
        Dim sMatchCriterionColHeading() As String    'Stores the heding of the column for use in copying column headings
        Dim lpMatchCriterionTriePosition() As Integer    'Stores the start TriePosition field for sorted values of the column to be matched
        Dim lpMatchCriterionIndexPosition() As Integer   'Stores the end IndexPosition field for sorted values of the column to be matched
        Dim lMatchCriterionValues As Integer     'Number of values to be matched
        ' The File2 values are read without case folding, so matching is case-sensitive.
        ReadFileAndIndexColumn(sSourceFile2, iCol2, sMatchCriterionColValue, sMatchCriterionColHeading, lpMatchCriterionTriePosition, lpMatchCriterionIndexPosition, lMatchCriterionValues, False, False, False, 0, False)

        'v4.1041
        Dim iCount As Integer           'Counter
        Dim i_Match2FilesByCols As Integer      'Count the number of lines added to the output file
        Dim bMatchedCriterionRefLine() As Boolean
        ReDim bMatchedCriterionRefLine(lMatchCriterionValues + 2) 'Stores whether each line of file2 is matched by a record in file1
        Dim sMatchFileLine,
      sPrintBlankWhenNoMatch As String    'Will read in the next lines to be read in from the files
        Dim bMatchedReferenceLine As Boolean     'Flag to monitor if current SourceFile1 data line matched to SourceFile2 reference data
        Dim sMatchFileColValue As String()         'Will store the Column infor for matching

        Dim MatchFile2 As StreamReader = New StreamReader(sSourceFile1)         'Open the input file
        Dim ResultsFile2 As StreamWriter = New StreamWriter(sTargetFile)          'Create the output file
        sMatchFileLine = MatchFile2.ReadLine                                'Read in the first line of the input file
        ' Built from the first File1 line and used in front of unmatched File2 values, so their
        ' headings fall in the column after the File1 columns.
        sPrintBlankWhenNoMatch = s_MakeTextWithSameNumberOfTabs(sMatchFileLine)
        If bHeaderLine Then
            ' Row 1 of File2 is flagged here so its heading is not repeated among the unmatched
            ' values at the end.
            ResultsFile2.WriteLine(sMatchFileLine & Chr(9) & sMatchCriterionColHeading(1))
            sMatchFileLine = MatchFile2.ReadLine
            bMatchedCriterionRefLine(1) = True
        End If
        Do Until sMatchFileLine Is Nothing                                 'Loop until reach end of the input file
            sMatchFileColValue = sMatchFileLine.Split(Chr(9))               'Split each input file line into array sLine()
            bMatchedReferenceLine = False
            ' iCol1 is 0-based. File1 lines without that column are left out of the output
            ' entirely.
            If Not UBound(sMatchFileColValue) < iCol1 Then
                ' The length test counts characters. An iMinTermsToMatch of 0 or less lets every
                ' value through, and then an empty File2 value matches any line.
                If sMatchFileColValue(iCol1).Length >= iMinTermsToMatch Then
                    For iCount = 1 To lMatchCriterionValues                 'Go through all values from the criterion file
                        If sMatchCriterionColValue(iCount).Length >= iMinTermsToMatch Then
                            If Not sMatchFileColValue(iCol1).IndexOf(sMatchCriterionColValue(iCount)) < 0 Then
                                ResultsFile2.WriteLine(sMatchFileLine & Chr(9) & sMatchCriterionColHeading(iCount))
                                i_Match2FilesByCols = i_Match2FilesByCols + 1
                                bMatchedReferenceLine = True
                                bMatchedCriterionRefLine(iCount) = True
                                ' Only the first File2 value in file order that is contained in
                                ' the line is used. Later values that would also match are not
                                ' marked as matched by this line.
                                Exit For
                            End If
                        End If
                    Next
                End If
                If Not bMatchedReferenceLine Then
                    ResultsFile2.WriteLine(sMatchFileLine)
                End If
            End If
            sMatchFileLine = MatchFile2.ReadLine                             'Read the next line in the input file
        Loop
        ' One line for each File2 value that no File1 line matched, with the blank template in
        ' front.
        For iCount = 1 To lMatchCriterionValues
            If Not bMatchedCriterionRefLine(iCount) Then
                ResultsFile2.WriteLine(sPrintBlankWhenNoMatch & Chr(9) & sMatchCriterionColHeading(iCount))
            End If
        Next
        MatchFile2.Close()                                                   'Close the input file
        ResultsFile2.Close()                                                'Close the output file
        Return i_Match2FilesByCols
    End Function

    Public Function i_ListToIntegerArray(ByRef sColumnsToCorrelate As String, ByRef sSeparator As String) As Integer()
        '
        '   Input is a tab separated string of integers
        '   Output is an integer array in which each element has an integer
        '

        If sColumnsToCorrelate Is Nothing OrElse sColumnsToCorrelate = "" Then Return Nothing
        Dim sColArray() As String = sColumnsToCorrelate.Split(sSeparator)
        Dim iColArray(UBound(sColArray)) As Integer
        For iCount As Integer = 0 To UBound(sColArray)
            ' Val reads leading digits and gives 0 for text that is not numeric. For example, "3x"
            ' gives 3 and "abc" gives 0. Fractions are rounded to even on assignment, so "2.5"
            ' gives 2.
            iColArray(iCount) = Val(sColArray(iCount))
        Next
        Return iColArray
    End Function

    Public Sub AddIntegerToIntegerArray(ByRef iArray() As Integer, ByVal iAdd As Integer)
        ' A Nothing array is left as it is. A sum beyond the Integer range raises an overflow
        ' error partway through, leaving earlier elements already changed.
        If iArray Is Nothing Then Exit Sub
        For iCount As Integer = 0 To UBound(iArray)
            iArray(iCount) += iAdd
        Next
    End Sub

    Public Function s_ConvertArrayToList(ByRef sArray() As String, ByVal iFirstElement As Integer, ByVal iLastElement As Integer, ByRef sDivider As String) As String
        '
        'Converts an array to a tab-sepearted list of elements for the indicated
        '   range of array elements
        '
        If iLastElement < iFirstElement Then Return ""
        ' iFirstElement and iLastElement must lie within the array. For example, {"a","b","c"}
        ' from 0 to 2 with "," gives "a,b,c".
        Dim sList As String = sArray(iFirstElement)
        For iCount As Integer = iFirstElement + 1 To iLastElement
            sList = sList & sDivider & sArray(iCount)
        Next
        Return sList
    End Function

    Public Function s_ConvertArrayToList(ByRef iArray() As Integer, ByVal iFirstElement As Integer, ByVal iLastElement As Integer, ByRef sDivider As String) As String
        '
        'Converts an array to a tab-separated list of elements for the indicated
        '   range of array elements
        '
        If iLastElement < iFirstElement Then Return ""
        Dim sList As String = iArray(iFirstElement)
        For iCount As Integer = iFirstElement + 1 To iLastElement
            sList = sList & sDivider & iArray(iCount)
        Next
        Return sList
    End Function

    Public Function s_ContentsOfFile(ByRef sFilename As String) As String
        Dim FileToRead As StreamReader = New StreamReader(sFilename)        'Open the text file to read
        s_ContentsOfFile = FileToRead.ReadToEnd                         'Transfer the file contents to the string
        FileToRead.Close()                                      'Release the resources
    End Function

    Public Sub LogText(ByRef sText As String, ByRef sFilename As String)
        '
        'Logs text with a datestamp to a file
        '
        Dim swFile As StreamWriter = New StreamWriter(sFilename, True)
        ' Appends, creating the file if needed. The timestamp follows the current culture's date
        ' format.
        swFile.WriteLine(Format(Now(), "General Date") & Chr(9) & sText)
        swFile.Close()
    End Sub

    Public Sub SaveTextToFile(ByRef sText As String, ByRef sFilename As String, Optional ByVal bAppend As Boolean = False)
        '
        '  version 8.5.1
        Dim swOutput As StreamWriter = New StreamWriter(sFilename, bAppend)
        ' Overwrites the file unless bAppend is set. No line break is added after sText.
        swOutput.Write(sText)
        swOutput.Close()
    End Sub

    Public Sub SaveTextToFileIfPossible(ByRef sText As String, ByRef sFilename As String, Optional ByVal bAppend As Boolean = False)
        '
        '  version 8.5.1
        Try
            Dim swOutput As StreamWriter = New StreamWriter(sFilename, bAppend)
            swOutput.Write(sText)
            swOutput.Close()
        Catch ex As Exception
        End Try
    End Sub

    Public Sub Save2TextsToFile(ByRef sText1 As String, ByRef sText2 As String, ByRef sFilename As String)
        '
        '  v7.1.40612
        Dim swOutput As StreamWriter = New StreamWriter(sFilename)
        ' sText1 ends with a line break and sText2 does not. The file is overwritten.
        swOutput.WriteLine(sText1)
        swOutput.Write(sText2)
        swOutput.Close()
    End Sub

    ''' <summary>
    ''' Writes one tab-separated line and leaves swOut open; the caller owns and closes the writer.
    ''' An empty array writes an empty line.
    ''' </summary>
    Public Sub SaveArrayToFile(ByRef sArray() As String, ByRef swOut As StreamWriter)
        '
        '  version 7.4.40918
        Dim iCount As Integer
        Dim iCMax As Integer = UBound(sArray)
        If iCMax < 0 Then
            swOut.WriteLine()
        ElseIf iCMax = 0 Then
            swOut.WriteLine(sArray(0))
        Else
            swOut.Write(sArray(0))
            For iCount = 1 To UBound(sArray)
                swOut.Write(Chr(9) & sArray(iCount))
            Next
            swOut.WriteLine()
        End If
    End Sub

    Public Sub SaveArrayAsFile(ByRef sArray() As String, ByVal iStart As Integer, ByVal iEnd As Integer, ByVal bSkipBlank As Boolean, ByVal bJoinSplitParagraphs As Boolean, ByRef sFilename As String)
        '
        ' Saves a File to the filename
        ' Written to record a variable that needs a user-specified file.
        '
        ' bSkipBlank specifies whether skip any blank lines from the array
        ' bJoinSplitParagraphs specifies whether the paragraphs in the file should be logically joined (split ending with hyphen or space at line break)

        '
        'v2.9.7
        If bJoinSplitParagraphs Then SaveArrayAsFileJoinSplitParagraphs(sArray, iStart, iEnd, bSkipBlank)
        Dim iCount As Integer
        Dim ArrayFile As StreamWriter = New StreamWriter(sFilename)     'Make a file to store the variable
        For iCount = iStart To iEnd
            If Not bSkipBlank OrElse sArray(iCount) <> "" Then
                ArrayFile.WriteLine(sArray(iCount))
            End If
        Next
        ArrayFile.Close() 'Close the stored variable file
    End Sub

    ''' <summary>
    ''' Joins lines in place in sArray. When a line is joined onto the next one, it is set to "" and
    ''' the next entry holds the joined text. That joined entry is tested again on the following
    ''' pass, so a paragraph split over several lines joins into one. Example: "exam-" and "ple
    ''' text" give "" and "example text".
    ''' </summary>
    Private Sub SaveArrayAsFileJoinSplitParagraphs(ByRef sArray() As String, ByVal iStart As Integer, ByVal iEnd As Integer, ByVal bSkipBlank As Boolean)
        '
        '   Join paragraphs, removing the carriage returns and removing hyphens at end of lines if words obviously split over lines
        '

        Dim iCount, jCount As Integer
        Dim iRecords() As Integer
        ReDim iRecords(iEnd + 1)

        For iCount = iStart To iEnd
            If Not bSkipBlank OrElse sArray(iCount) <> "" Then
                jCount += 1
                iRecords(jCount) = iCount
            End If
        Next
        ' With fewer than two kept lines there is nothing to join.
        If jCount < 2 Then Exit Sub
        'Process break lines to remove hyphens and combine lines.
        For iCount = 1 To jCount - 1
            ' Lines of two characters or fewer, on either side of the break, are never joined.
            If sArray(iRecords(iCount)).Length > 2 AndAlso sArray(iRecords(iCount + 1)).Length > 2 Then
                Select Case sArray(iRecords(iCount)).Substring(sArray(iRecords(iCount)).Length - 1, 1)
                    Case "-"    'This case occurs if the last character is a hyphen
                        If sArray(iRecords(iCount)).Substring(sArray(iRecords(iCount)).Length - 2, 1) >= "a" AndAlso
                         sArray(iRecords(iCount)).Substring(sArray(iRecords(iCount)).Length - 2, 1) <= "z" Then
                            If sArray(iRecords(iCount + 1)).Substring(0, 1) >= "a" AndAlso sArray(iRecords(iCount + 1)).Substring(0, 1) <= "z" Then
                                sArray(iRecords(iCount + 1)) = sArray(iRecords(iCount)).Substring(0, sArray(iRecords(iCount)).Length - 1) & sArray(iRecords(iCount + 1))
                                sArray(iRecords(iCount)) = ""
                            End If
                        End If
                    Case ",", ":", ";"
                        If sArray(iRecords(iCount)).Substring(sArray(iRecords(iCount)).Length - 2, 1) >= "a" AndAlso
                      sArray(iRecords(iCount)).Substring(sArray(iRecords(iCount)).Length - 2, 1) <= "z" Then
                            If sArray(iRecords(iCount + 1)).Substring(0, 1) >= "a" AndAlso sArray(iRecords(iCount + 1)).Substring(0, 1) <= "z" Then
                                sArray(iRecords(iCount + 1)) = sArray(iRecords(iCount)) & " " & sArray(iRecords(iCount + 1))
                                sArray(iRecords(iCount)) = ""
                            End If
                        End If
                    Case "a" To "z"    'This case occurs if the last character is a lower case letter.
                        If sArray(iRecords(iCount + 1)).Substring(0, 1) >= "a" AndAlso sArray(iRecords(iCount + 1)).Substring(0, 1) <= "z" Then
                            sArray(iRecords(iCount + 1)) = sArray(iRecords(iCount)) & " " & sArray(iRecords(iCount + 1))
                            sArray(iRecords(iCount)) = ""
                        End If
                End Select
            End If
        Next iCount
    End Sub

    ''' <summary>
    ''' Writes a square table over the same index range on both axes. The heading row starts with a
    ''' tab so the names sit above their data columns.
    ''' </summary>
    Public Sub SaveArrayToFileWithHeadings(ByRef sNames() As String, ByRef fData(,) As Double, ByVal iFirst As Integer, ByVal iLast As Integer, ByVal iDecimalPlaces As Integer, ByRef sSaveFile As String)
        '
        '  Purpose:     Export a Laplacian Eigenvector Data Array to a text file
        '
        Dim swOut As StreamWriter                       'Filestream to write to OutputFile
        Dim iCount, iCount2 As Integer                          'Counts the number of files being analyzed and rows
        Dim sFormat As String

        swOut = New StreamWriter(sSaveFile)          'Create the file
        ' For example, iDecimalPlaces 3 gives "0.000", so 2.5 is written as "2.500". The decimal
        ' separator follows the current culture.
        sFormat = "0." & StrDup(iDecimalPlaces, "0")    'Create the decimal formatting
        For iCount2 = iFirst To iLast
            swOut.Write(Chr(9) & sNames(iCount2))
        Next
        swOut.WriteLine()                               'End the line
        For iCount = iFirst To iLast
            swOut.Write(sNames(iCount))
            For iCount2 = iFirst To iLast
                swOut.Write(Chr(9) & Format(fData(iCount, iCount2), sFormat))   'Save the data to the file
            Next
            swOut.WriteLine()                           'End the line
        Next
        swOut.Close()                                   'Release the resources
    End Sub

    Public Sub RemoveEscapedCharacters(ByRef sText As String)
        '
        '  Removes some of the common escaped text replacements retrieved via the web services
        '   v2.9.14
        '
        If Not sText.IndexOf("&amp;") < 0 Then
            ' "&amp;" is replaced first, so "&amp;quot;" ends up as "'". Moving this step later
            ' would leave "&quot;" in such text.
            sText = sText.Replace("&amp;", "&")
        End If
        If Not sText.IndexOf("&quot;") < 0 Then
            sText = sText.Replace("&quot;", "'")
        End If
        If Not sText.IndexOf("&#34;") < 0 Then
            sText = sText.Replace("&#34;", "'")
        End If
        If Not sText.IndexOf("&nbsp;") < 0 Then
            sText = sText.Replace("&nbsp;", " ")
        End If
    End Sub

    Public Sub RemoveStrangeCharacters(ByRef sText As String)
        '
        'Purpose:       Removes the ? : () [] " characters and replaces / \ with blanks in text before directory creation
        '
        If Not sText.IndexOf(Chr(34)) < 0 Then sText = sText.Replace(Chr(34), "")   'Remove quotes
        If Not sText.IndexOf("(") < 0 Then sText = sText.Replace("(", "")   'Remove (
        If Not sText.IndexOf(")") < 0 Then sText = sText.Replace(")", "")   'Remove )
        If Not sText.IndexOf("[") < 0 Then sText = sText.Replace("[", "")   'Remove [
        If Not sText.IndexOf("]") < 0 Then sText = sText.Replace("]", "")   'Remove ]
        If Not sText.IndexOf("/") < 0 Then sText = sText.Replace("/", " ")  'Replace / with a blank
        If Not sText.IndexOf("\") < 0 Then sText = sText.Replace("\", " ")  'Replace \ with a blank
        If Not sText.IndexOf("?") < 0 Then sText = sText.Replace("?", "")  'Remove ?
        If Not sText.IndexOf(":") < 0 Then sText = sText.Replace(":", "")  'Remove :
    End Sub

    Public Function s_RemoveStrangeCharacters(ByRef sText As String) As String
        '
        'Purpose:       Removes the ? : () [] " characters and replaces / \ with blanks in text before directory creation
        '
        s_RemoveStrangeCharacters = sText
        RemoveStrangeCharacters(s_RemoveStrangeCharacters)
    End Function

    Public Function b_SetFirstExistingDirectoryAsDefaultAndRequestConfirmation(ByRef sListOfDirectories As String, ByRef sFolderDialogMessage As String, ByRef fbdFolderBrowser As System.Windows.Forms.FolderBrowserDialog) As Boolean
        '
        ' Purpose:   Sets the first directory in the list that exists as the default and then shows the folderbrowserdialog.
        '
        ' v1.1
        ' v1.0 090304
        '
        Dim sListOfFolders() As String = sListOfDirectories.Split(Chr(124))
        Dim iCount As Integer
        For iCount = 0 To UBound(sListOfFolders)
            Try
                If System.IO.Directory.Exists(sListOfFolders(iCount)) Then
                    fbdFolderBrowser.SelectedPath = sListOfFolders(iCount)
                    Exit For
                End If
            Catch ex As Exception
            End Try
        Next
        fbdFolderBrowser.Description = sFolderDialogMessage
        ' Returns True only when the user confirms. The chosen folder is in
        ' fbdFolderBrowser.SelectedPath.
        If fbdFolderBrowser.ShowDialog() = Windows.Forms.DialogResult.OK Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Function b_SetFirstExistingFilenameAsDefaultAndRequestConfirmation(ByRef sFilenameList As String, ByRef sOpenFileDialogMessage As String, ByRef ofdOpenFile As System.Windows.Forms.OpenFileDialog) As Boolean
        '
        ' Purpose:   Sets the first filename in the list that exists as the default and then shows the dailogbox for specifying the file to open.
        '
        ' v1.1
        ' v1.0 090304
        '
        Dim sListOfFiles() As String = sFilenameList.Split(Chr(124))
        Dim iCount As Integer
        For iCount = 0 To UBound(sListOfFiles)
            Try
                If System.IO.File.Exists(sListOfFiles(iCount)) Then
                    ofdOpenFile.FileName = sListOfFiles(iCount)
                    Exit For
                End If
            Catch ex As Exception
            End Try
        Next
        ofdOpenFile.Title = sOpenFileDialogMessage
        If ofdOpenFile.ShowDialog() = Windows.Forms.DialogResult.OK Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Function b_SetFilenameAsDefaultAndRequestConfirmationIfExists(ByRef sFilename As String, ByRef sSaveFileDialogMessage As String, ByRef sfdSaveFile As System.Windows.Forms.SaveFileDialog) As Boolean
        '
        ' Purpose:   Sets the specified file as the default and then shows the dailogbox for specifying the file to save.
        '            Returns false if User selects not to overwrite
        ' v1.1
        ' v1.0 090929
        '
        sfdSaveFile.FileName = sFilename
        sfdSaveFile.Title = sSaveFileDialogMessage
        ' The dialog is shown only when the file already exists. Otherwise True is returned at
        ' once. The chosen name is in sfdSaveFile.FileName, and sFilename is not updated.
        If System.IO.File.Exists(sFilename) Then
            If Not sfdSaveFile.ShowDialog() = Windows.Forms.DialogResult.OK Then
                Return False
            End If  'User selects cancel, so go to cancel logic 
        End If
        Return True
    End Function

    Public Function b_SelectFilename(ByRef sFilenameList As String, ByRef sMessage As String, ByRef ofdOpenFile As System.Windows.Forms.OpenFileDialog) As Boolean
        '
        ' Purpose:   Runs the OpenFileDialog Dialog Box and returns a string of the pathway/filename
        ' v2.4.040722
        '
        If Not sFilenameList = "" Then
            b_SetFilenameIfExists(sFilenameList, ofdOpenFile, "")
        End If
        ofdOpenFile.Title = sMessage
        ' The chosen path is left in ofdOpenFile.FileName, and sFilenameList is not changed.
        If ofdOpenFile.ShowDialog() = Windows.Forms.DialogResult.OK Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Function b_SelectFilename(ByRef sFilename As String, ByRef sMessage As String, ByRef sdfSaveFile As System.Windows.Forms.SaveFileDialog) As Boolean
        '
        ' Purpose:   Runs the SaveFileDialog Dialog Box and returns a string of the pathway
        ' v2.4.040722
        '
        sdfSaveFile.FileName = sFilename
        sdfSaveFile.Title = sMessage
        ' The chosen path is left in sdfSaveFile.FileName, and sFilename is not changed.
        If sdfSaveFile.ShowDialog() = Windows.Forms.DialogResult.OK Then
            Return True
        Else
            Return False
        End If
    End Function

End Module
