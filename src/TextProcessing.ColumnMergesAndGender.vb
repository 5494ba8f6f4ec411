' Merges and reshapes tab-separated text files: it lines up one column from several files into a
' single table keyed by another column, fills gaps in integer series, sums chosen columns, merges
' frequency tables, sorts rows and tags rows with a gender letter from first-name lists.
' MergeTextFileColumns reads files in the order SortFilenamesByCreationDate gives and maps each
' key to a row slot with i_GetTriePositionForString. It can pass the grid to
' SmoothStringIntegerDataColumns, which turns text into integers for SmoothIntegerDataColumns and
' back. InferGenderFromNames loads sorted lower-case name lists through ReadAndSortTextFileLcTrim,
' takes a first name from each row with s_ExtractFirstnameFromText and searches both lists. Most
' arrays here are filled from index 1, leaving index 0 unused or, in the frequency merge, holding
' each file's maximum.
Partial Module TextProcessing
    ''' <summary>
    ''' Builds one output table with a row per distinct match-column text, in the order keys are
    ''' first met, and a column per file in date order holding that file's save-column text. Column
    ''' numbers arrive base 1. Within one file a repeated key overwrites, so the last such line
    ''' wins.
    ''' </summary>
    Public Sub MergeTextFileColumns(ByRef sFiles() As String, ByVal iMatchCol As Integer, ByVal iSaveCol As Integer, ByVal bSaveFullLine As Boolean, ByVal bUseSmoothing As Boolean, ByRef sSaveFile As String)
        Dim iFile As Integer

        ' With fewer than two files (UBound below 1, including an empty array) nothing is written
        ' and sSaveFile is left untouched.
        If UBound(sFiles) < 1 Then Exit Sub
        ' iDateOrder(k) is the index into sFiles of the file shown in output column k, filled by
        ' SortFilenamesByCreationDate.
        Dim iDateOrder(UBound(sFiles)) As Integer
        ' Used only in the full-line replacement test below: a file whose
        ' f_DateHashOfQueryDimFilename value exceeds it replaces the stored full line even when
        ' that line is shorter.
        Dim dDateBreak As Double = 2020.040125 'Date to break files into separate columns
        'Form column if edited after date break, otherwise merge edits into same column as files are sorted by date.

        SortFilenamesByCreationDate(sFiles, iDateOrder)
        ' Split results are base 0, so a match column of 1 becomes index 0.
        iMatchCol -= 1
        iSaveCol -= 1

        Dim iLines As Integer = i_CountLinesInLongestFile(sFiles)
        ' Room for every line of every file being a distinct key, sized from the longest file.
        ' Example: 3 files of at most 100 lines gives 101 * 3 = 303 slots.
        Dim iMaxPossUniqueStrings As Integer = (iLines + 1) * (UBound(sFiles) + 1)
        Dim iOutputData(,) As String

        Try 'Size check: use a smaller array if the full one cannot be allocated
            ' The grid is files by key slots; the output loop reads slots 1 to iElementsUsed only.
            ReDim iOutputData(UBound(sFiles), iMaxPossUniqueStrings)
        Catch ex As Exception
            ' The fallback uses the square root of the file count: 100 lines and 9 files give 101
            ' * 3 = 303 slots instead of 909, and the arrays below take this smaller size.
            iMaxPossUniqueStrings = CInt((iLines + 1) * Math.Sqrt(UBound(sFiles) + 1))
            ReDim iOutputData(UBound(sFiles), iMaxPossUniqueStrings)
        End Try

        ' These parallel arrays are handed together with iElementsUsed to
        ' i_GetTriePositionForString, and iElementsUsed afterwards bounds the output rows.
        Dim sStringCodes(iMaxPossUniqueStrings) As String 'Codes associated with each trie cell
        Dim sFullFileLine(iMaxPossUniqueStrings) As String 'Full lines of last file merged
        Dim iTrieSubscripts(iMaxPossUniqueStrings) As Integer 'Trie subscript of each trie cell
        Dim iPositions(iMaxPossUniqueStrings) As Integer 'Code positions associated with each trie cell
        Dim iTriePosition As Integer 'Position in trie of latest result
        Dim iElementsUsed As Integer
        Dim sHeaderLine As String
        ' A row is used only if it has a field at the larger of the two indexes; shorter rows are
        ' skipped without notice.
        Dim iMaxSaveColMatchCol As Integer = iSaveCol
        If iMatchCol > iSaveCol Then iMaxSaveColMatchCol = iMatchCol
        'Read in each file into an array of trie codes and frequencies
        'This then ensures that the same trie codes are used
        For iFile = 0 To UBound(sFiles)
            ' Files are opened in date order so that loop index iFile matches output column iFile.
            Dim sr As New IO.StreamReader(sFiles(iDateOrder(iFile)))
            Dim sLine As String = sr.ReadLine
            If sLine IsNot Nothing Then
                ' Each file's first line is taken as its header and not as data; sHeaderLine ends
                ' up holding the header of the last file read, which is what the output uses.
                sHeaderLine = sLine
                sLine = sr.ReadLine
            End If
            Do Until sLine Is Nothing
                Dim sColumns() As String = sLine.Split(ControlChars.Tab)
                If UBound(sColumns) >= iMaxSaveColMatchCol Then
                    Dim FinalColumn As Boolean = False
                    ' The same match text from any file gets the same slot, which is what lines
                    ' values from different files up on one output row.
                    iTriePosition = i_GetTriePositionForString(sColumns(iMatchCol), sStringCodes, iTrieSubscripts, iPositions, iElementsUsed, FinalColumn)
                    iOutputData(iFile, iTriePosition) = sColumns(iSaveCol) 'Store value
                    If bSaveFullLine Then
                        ' Keeps the longest full line seen for a key across all files, e.g. 40
                        ' characters then 30 keeps the 40. OrElse short-circuits, so the Nothing
                        ' test guards the Length read.
                        If sFullFileLine(iTriePosition) Is Nothing OrElse sLine.Length > sFullFileLine(iTriePosition).Length OrElse f_DateHashOfQueryDimFilename(sFiles(iDateOrder(iFile))) > dDateBreak Then
                            'Replace line if the new one is longer (need to avoid when dimension filename in path)
                            sFullFileLine(iTriePosition) = sLine
                        End If
                    End If
                End If
                sLine = sr.ReadLine
            Loop
            sr.Close()
        Next
        If bUseSmoothing Then
            ' Files are the rows and key slots the columns here, so gaps are filled along the file
            ' sequence for each key, with -1 standing for a blank cell. Every cell in range is
            ' rewritten as integer text.
            SmoothStringIntegerDataColumns(iOutputData, 0, UBound(sFiles), 1, iElementsUsed, -1, True)
        End If

        ' The header cell is field iSaveCol of the first line of sFiles(0), or "" when that field
        ' is absent.
        Dim sHeader As String = s_FileHeader(sFiles(0), iSaveCol)
        Dim sw As New IO.StreamWriter(sSaveFile)
        sw.Write(sHeader)
        For iFile = 0 To UBound(sFiles)
            ' Column headings come from s_StripQueryDimFilenames in the same date order as the
            ' data columns.
            sw.Write(ControlChars.Tab & s_StripQueryDimFilenames(sFiles(iDateOrder(iFile))))
        Next
        If bSaveFullLine Then
            ' The stored header line is appended so its fields head the full-line columns written
            ' for each row.
            sw.WriteLine(ControlChars.Tab & sHeaderLine)
        Else
            sw.WriteLine()
        End If
        Dim iPos As Integer
        For iPos = 1 To iElementsUsed
            sw.Write(sStringCodes(iPos))
            For iFile = 0 To UBound(sFiles)
                ' A key absent from a file leaves Nothing in its cell, which concatenates as an
                ' empty field.
                sw.Write(ControlChars.Tab & iOutputData(iFile, iPos))
            Next
            If bSaveFullLine Then
                sw.WriteLine(ControlChars.Tab & sFullFileLine(iPos))
            Else
                sw.WriteLine()
            End If
        Next

        sw.WriteLine()
        sw.Close()
    End Sub

    ''' <summary>
    ''' Converts the text grid to integers with Val, with blank cells becoming iMissingValue,
    ''' smooths it and writes every cell in range back as decimal text. Cells still missing after
    ''' smoothing come back as that value's text, e.g. "-1".
    ''' </summary>
    Public Sub SmoothStringIntegerDataColumns(ByRef sValue(,) As String, ByVal iRowLower As Integer, ByVal iRowUpper As Integer, ByVal iColLower As Integer, ByVal iColUpper As Integer, ByVal iMissingValue As Integer, ByVal bChangeSmoothedNegativeToZero As Boolean)
        Dim iR, iC As Integer
        Dim iValue(iRowUpper, iColUpper) As Integer

        For iR = iRowLower To iRowUpper
            For iC = iColLower To iColUpper
                If sValue(iR, iC) = "" Then
                    iValue(iR, iC) = iMissingValue 'If blank assume that no results found
                Else
                    ' Val reads leading numeric text, so "12abc" gives 12, and CInt rounds to even
                    ' at halves, so "2.5" gives 2.
                    iValue(iR, iC) = CInt(Val(sValue(iR, iC)))
                End If
            Next
        Next
        SmoothIntegerDataColumns(iValue, iRowLower, iRowUpper, iColLower, iColUpper, iMissingValue, bChangeSmoothedNegativeToZero)

        'Return values to strings after data manipulation
        For iR = iRowLower To iRowUpper
            For iC = iColLower To iColUpper
                sValue(iR, iC) = CStr(iValue(iR, iC))
            Next
        Next
    End Sub

    ''' <summary>
    ''' Walks each column top to bottom and fills a missing cell when the cell above is set. With a
    ''' later good value it steps linearly towards it; otherwise it extrapolates from the two cells
    ''' above or copies the one above. Filled cells count as good for the next row, so a whole run
    ''' is filled: 10, -1, -1, 40 becomes 10, 20, 30, 40.
    ''' </summary>
    Public Sub SmoothIntegerDataColumns(ByRef iValue(,) As Integer, ByVal iRowLower As Integer, ByVal iRowUpper As Integer, ByVal iColLower As Integer, ByVal iColUpper As Integer, ByVal iMissingValue As Integer, ByVal bChangeSmoothedNegativeToZero As Boolean)
        'Assumes columns are in date order
        Dim iC, iR, iR2, iNextGoodColBefore, iNextGoodColAfter As Integer
        Dim iValueBefore, iValueAfter As Integer

        'Smooth missing values in between successful web queries over each date
        iNextGoodColBefore = iRowLower - 1

        For iC = iColLower To iColUpper
            For iR = iRowLower To iRowUpper
                ' The first row is never filled because nothing lies above it, so a missing value
                ' there stays missing.
                If iValue(iR, iC) = iMissingValue AndAlso iR <> iRowLower Then
                    If iValue(iR - 1, iC) <> iMissingValue Then
                        iValueBefore = iValue(iR - 1, iC)
                        iNextGoodColAfter = iNextGoodColBefore
                        For iR2 = iR + 1 To iRowUpper
                            If iValue(iR2, iC) <> iMissingValue Then
                                iNextGoodColAfter = iR2
                                iValueAfter = iValue(iR2, iC)
                                Exit For
                            End If
                        Next
                        If iNextGoodColAfter = iNextGoodColBefore Then
                            If iR - 1 > iRowLower AndAlso iValue(iR - 2, iC) <> iMissingValue Then
                                ' Trailing gaps continue the last slope: 10, 14, -1, -1 becomes
                                ' 10, 14, 18, 22.
                                iValue(iR, iC) = 2 * iValueBefore - iValue(iR - 2, iC) 'Smooth with gradient
                            Else
                                iValue(iR, iC) = iValueBefore 'First value equals value before
                            End If
                        Else
                            ' The divisor is the number of steps to the next good row: for 10, -1,
                            ' -1, 40 at the first gap it is 3, giving 10 + 30 / 3 = 20.
                            iValue(iR, iC) = CInt(iValueBefore + ((iValueAfter - iValueBefore) / (iNextGoodColAfter - iR + 1)))
                        End If
                        ' Extrapolation can go negative, e.g. 5, 2 then a gap gives -1. Unclamped,
                        ' a result equal to iMissingValue would be read as missing by the next
                        ' row's test.
                        If bChangeSmoothedNegativeToZero And iValue(iR, iC) < 0 Then iValue(iR, iC) = 0 'Avoid negative values due to zero smoothing
                    End If
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Sets bOneColNonEmptyInRow(r) True when physical line r, counted from 0 and including header
    ''' and blank lines, has text in any column other than the base-0 iSkipCol. With iSkipCol 0,
    ''' "a", "", "b" gives True, while "a", "" gives False.
    ''' </summary>
    Public Sub RecordIfOneColNonEmpty(ByRef sTabSepFilename As String, ByVal iSkipCol As Integer, ByRef bOneColNonEmptyInRow() As Boolean)
        'Set the number of lines as an integer variable
        Dim iLines As Integer = i_CountLinesInFile(sTabSepFilename, False)
        ' ReDim discards earlier contents and leaves iLines + 1 False entries, indexes 0 to
        ' iLines.
        ReDim bOneColNonEmptyInRow(iLines)
        Dim iRow As Integer
        Dim iColAdd As Integer
        Dim sr As New IO.StreamReader(sTabSepFilename)
        Dim line As String = sr.ReadLine
        Do Until line Is Nothing
            ' Blank lines stay False but still advance iRow, so indexes keep matching line
            ' positions.
            If line <> "" Then
                Dim cols() As String = line.Split(ControlChars.Tab)
                For iColAdd = 0 To UBound(cols)
                    If iColAdd <> iSkipCol Then
                        If cols(iColAdd) <> "" Then
                            bOneColNonEmptyInRow(iRow) = True
                            Exit For
                        End If
                    End If
                Next
            End If
            line = sr.ReadLine
            iRow += 1
        Loop
        sr.Close()
    End Sub

    ''' <summary>
    ''' Returns base-0 field iCol of the first line, e.g. "name" for header "id", "name" with iCol
    ''' 1. It gives "" for a negative column, an empty filename, an empty first line or too few
    ''' fields.
    ''' </summary>
    Public Function s_FileHeader(ByRef sFile As String, ByVal iCol As Integer) As String
        If iCol < 0 OrElse sFile = "" Then Return ""
        Dim sHeader As String = s_FirstLineOfFile(sFile)
        If sHeader Is Nothing OrElse sHeader = "" Then Return ""
        Dim sFields() As String = sHeader.Split(ControlChars.Tab)
        If UBound(sFields) >= iCol Then Return sFields(iCol)
        Return ""
    End Function

    Public Sub MergeTextFileColumns(ByRef sFolder As String, ByRef sFileNameEndingPattern As String, ByVal iMatchCol As Integer, ByVal iSaveCol As Integer, ByVal bSaveFullLine As Boolean, ByVal bUseSmoothing As Boolean, ByRef sSaveFile As String)
        ' Files come in the order Directory.GetFiles lists them; date ordering is done by the
        ' array overload.
        MergeTextFileColumns(IO.Directory.GetFiles(sFolder, sFileNameEndingPattern), iMatchCol, iSaveCol, bSaveFullLine, bUseSmoothing, sSaveFile)
    End Sub

    ''' <summary>
    ''' Scores two sentences from 0 to 1 after stripping accents, dropping commas, semicolons and
    ''' full stops, turning hyphens into spaces, lower-casing and splitting on spaces. Each word of
    ''' either sentence that occurs anywhere in the other counts once, over the total word count:
    ''' "red car" against "red bus" gives (1 + 1) / 4 = 0.5.
    ''' </summary>
    Public Function f_TwoSentencesSimilarity(ByRef sSentence1 As String, ByRef sSentence2 As String) As Double
        If sSentence1 = "" OrElse sSentence2 = "" Then Return 0
        Dim words1() As String = s_StripAccentMarks(sSentence1).Replace(",", "").Replace(";", "").Replace(".", "").Replace("-", " ").ToLower.Split(" ")
        Dim words2() As String = s_StripAccentMarks(sSentence2).Replace(",", "").Replace(";", "").Replace(".", "").Replace("-", " ").ToLower.Split(" ")
        If UBound(words1) < 0 OrElse UBound(words2) < 0 Then Return 0
        Dim i, j, iMatches As Integer
        ' A positional exact match returns early; reordered words such as "a b" against "b a" also
        ' reach 1 through the general count, as (2 + 2) / 4.
        If UBound(words1) = UBound(words2) Then 'Quicker to check when sentences are identical
            For i = 0 To UBound(words1)
                If words1(i) = words2(i) Then iMatches += 1
            Next
            If iMatches = UBound(words1) + 1 Then Return 1 'Sentences identical
        End If

        'Check all words of each sentence occur in the other
        iMatches = 0
        For i = 0 To UBound(words1)
            For j = 0 To UBound(words2)
                If words1(i) = words2(j) Then
                    iMatches += 1
                    Exit For
                End If
            Next
        Next
        For j = 0 To UBound(words2)
            For i = 0 To UBound(words1)
                If words2(j) = words1(i) Then
                    iMatches += 1
                    Exit For
                End If
            Next
        Next
        ' The divisor equals the combined word count; with Integer operands "/" still gives a
        ' Double.
        Return iMatches / (UBound(words1) + UBound(words2) + 2)
    End Function

    Public Function s_StringAfterFirstMatch(ByRef sText As String, ByRef sMatchString As String) As String
        Dim iIndex As Integer = sText.IndexOf(sMatchString)
        ' A missing match also yields "", the same as a match at the very end.
        If iIndex < 0 Then Return ""
        ' Returns text after the end of the match, so "a=b" with "=" gives "b", and
        ' a separator at the end gives "".
        If iIndex = sText.Length Then Return "" Else Return sText.Substring(iIndex + sMatchString.Length)
    End Function

    ''' <summary>
    ''' Keeps only the field count: "a", "b", "c" on one tab-separated line with replacement "0"
    ''' gives "0", "0", "0" joined by tabs. A line without tabs gives the replacement alone.
    ''' </summary>
    Public Function s_ReplaceTabSeparatedTextsWithValues(ByRef sLine As String, ByRef sReplacementText As String) As String

        Dim sReplacedLine() As String = sLine.Split(ControlChars.Tab)
        Dim sOut As String = sReplacementText

        Dim i As Integer
        For i = 1 To UBound(sReplacedLine)
            sOut &= ControlChars.Tab & sReplacementText
        Next
        Return sOut
    End Function

    ''' <summary>
    ''' sSourceCols lists base-1 column numbers separated by tabs, with blank entries skipped. It
    ''' writes one line: the filename, each column's sum, then counts of good rows, bad rows and all
    ''' non-blank data rows. A row is bad when a listed column lies past its last field or adding
    ''' its value throws.
    ''' </summary>
    Public Sub WriteSumColumnsOfFile(ByRef sFilename As String, ByRef sSourceCols As String, ByVal bSkipHeaderLine As Boolean, ByRef swOut As IO.StreamWriter)
        Dim sLine As String
        Dim iSourceCol As Integer
        Dim iCountGoodRows As Integer
        Dim iCountBadRows As Integer
        Dim iRows As Integer
        Dim iSources As Integer
        Dim i As Integer
        Dim bGood As Boolean
        Dim sSourceCol() As String = sSourceCols.Split(ControlChars.Tab)
        'Convert base 1 columns to base 0
        Dim iSumCols(UBound(sSourceCol) + 1) As Integer
        Dim iValidCols(UBound(sSourceCol) + 1) As Integer
        For iSourceCol = 0 To UBound(sSourceCol)
            If sSourceCol(iSourceCol) <> "" Then
                iSources += 1
                iSumCols(iSources) = CInt(Val(sSourceCol(iSourceCol)) - 1)
            End If
        Next
        Dim iColSums(iSources) As Integer

        Dim sr As New IO.StreamReader(sFilename)
        Dim sFields() As String
        sLine = sr.ReadLine
        ' The header is skipped only when requested and the file is not empty.
        If bSkipHeaderLine AndAlso sLine IsNot Nothing Then sLine = sr.ReadLine
        While sLine IsNot Nothing
            If sLine <> "" Then
                iRows += 1
                bGood = True
                sFields = sLine.Split(ControlChars.Tab)
                For i = 1 To iSources
                    If UBound(sFields) >= iSumCols(i) Then
                        If sFields(iSumCols(i)) <> "" Then
                            Try
                                ' Val gives a Double and the total is stored back as Integer after
                                ' each addition, so a field of 2.4 adds 2. A blank field adds
                                ' nothing and leaves the row good.
                                iColSums(i) += Val(sFields(iSumCols(i)))
                            Catch ex As Exception
                                bGood = False
                            End Try
                        End If
                    Else
                        bGood = False
                    End If
                Next
                If bGood Then
                    iCountGoodRows += 1
                Else
                    iCountBadRows += 1
                End If
            End If
            sLine = sr.ReadLine
        End While
        sr.Close()
        swOut.Write(sFilename)
        For i = 1 To iSources
            swOut.Write(ControlChars.Tab & iColSums(i))
        Next
        swOut.WriteLine(ControlChars.Tab & iCountGoodRows & ControlChars.Tab & iCountBadRows & ControlChars.Tab & iRows)
    End Sub

    ''' <summary>
    ''' Runs two passes over the files: the first collects keys from column 0 of every file into the
    ''' shared arrays, and the second fills iOutputData(file, slot) with each file's values for
    ''' those keys. It then writes raw values and values divided by each file's maximum. Progress
    ''' shows in frmSearch's title, and DoEvents keeps the window responsive.
    ''' </summary>
    Public Sub MergeTextTabFreqsFile(ByRef sFiles() As String, ByVal iMinTextValToRecord As Integer, ByRef sSaveFile As String, ByRef sSaveFilePercentOfMax As String, ByRef sMsg As String, ByRef frmSearch As Search)
        ' The key capacity is fixed at 100000, whatever the file sizes.
        Dim iMaxPossUniqueStrings As Integer = 100000
        Dim sStrings(iMaxPossUniqueStrings) As String 'Codes associated with each trie cell
        Dim iTrieCounter(iMaxPossUniqueStrings) As Integer 'Frequency associated with each trie cell
        Dim iTrieSubscripts(iMaxPossUniqueStrings) As Integer 'Trie subscript of each trie cell
        Dim iElementsUsed As Integer
        Dim iTriePosition As Integer
        'Read in each file into an array of trie codes and frequencies
        'This then ensures that the same trie codes are used
        For iTriePosition = 0 To UBound(sFiles)
            ReadTrieOfColumnValues(sFiles(iTriePosition), 0, sStrings, iTrieCounter, iTrieSubscripts, iElementsUsed, iMaxPossUniqueStrings)
            frmSearch.Text = iTriePosition & "a " & sFiles(iTriePosition)
            Application.DoEvents()
        Next
        ' Sized only after the first pass, when iElementsUsed holds the final key count.
        Dim iOutputData(UBound(sFiles), iElementsUsed) As Integer 'Holds output data
        Dim bAboveMinValue(iElementsUsed) As Boolean 'Indicates if an output column has a value above the minimum in the required column 
        For iTriePosition = 0 To UBound(sFiles)
            ReadTrieOfColumnValueFrequenciesMultipleValues(sFiles(iTriePosition), True, True, 0, 1, sStrings, iTrieCounter, iTrieSubscripts, iElementsUsed, iOutputData, iTriePosition)
            frmSearch.Text = iTriePosition & "b " & sFiles(iTriePosition)
            Application.DoEvents()
        Next

        Dim sw As New IO.StreamWriter(sSaveFile)
        Dim sw2 As New IO.StreamWriter(sSaveFilePercentOfMax)
        frmSearch.Text = "Calculating...."
        Application.DoEvents()
        sw.Write("Frequency")
        sw2.Write("Proportion of maximum value in file")
        For iTriePosition = 0 To UBound(sFiles)
            sw.Write(ControlChars.Tab & sFiles(iTriePosition))
            sw2.Write(ControlChars.Tab & sFiles(iTriePosition))
            ' Column 0 is reused for each file's maximum, starting at 1, so the later division
            ' never divides by zero.
            iOutputData(iTriePosition, 0) = 1
        Next
        sw.WriteLine()
        sw2.WriteLine()

        'Find max input value ordered in column 0
        Dim iRow As Integer
        For iRow = 1 To iElementsUsed
            For iTriePosition = 0 To UBound(sFiles)
                If iOutputData(iTriePosition, 0) < iOutputData(iTriePosition, iRow) Then iOutputData(iTriePosition, 0) = iOutputData(iTriePosition, iRow)
                ' A key is written when any one file reaches the threshold: with a minimum of 5,
                ' values 3 and 6 keep the row, and both values appear.
                If iOutputData(iTriePosition, iRow) >= iMinTextValToRecord Then bAboveMinValue(iRow) = True
            Next
        Next

        'Save values
        frmSearch.Text = "Saving...."
        Application.DoEvents()
        Dim iSaved As Integer
        For iRow = 1 To iElementsUsed
            If bAboveMinValue(iRow) Then
                sw.Write(sStrings(iRow))
                sw2.Write(sStrings(iRow))
                iSaved += 1
                For iTriePosition = 0 To UBound(sFiles)
                    sw.Write(ControlChars.Tab & iOutputData(iTriePosition, iRow))
                    ' Each value over its file's maximum, e.g. 10 with a maximum of 40 gives
                    ' 0.250000.
                    sw2.Write(ControlChars.Tab & Format(iOutputData(iTriePosition, iRow) / iOutputData(iTriePosition, 0), "0.000000"))
                Next
                sw.WriteLine()
                sw2.WriteLine()
            End If
        Next
        sw.Close()
        sw2.Close()
        Try
            ' Gives, e.g., "30 out of 120 texts saved: 25.00%".
            sMsg = iSaved & " out of " & iElementsUsed & " texts saved: " & Format(iSaved / iElementsUsed, "0.00%")

        Catch ex As Exception

        End Try
    End Sub

    Public Sub InferGenderFromNamesAllFiles(ByRef sSourceFolder As String, ByRef sFilenamePattern As String, ByVal iNameCol As Integer, ByVal bNameBackwards As Boolean, ByRef sMaleFile As String, ByRef sFemaleFile As String, Optional ByVal bHeaderLine As Boolean = False)
        Dim i As Integer
        Dim sFiles() As String = IO.Directory.GetFiles(sSourceFolder, sFilenamePattern)
        For i = 0 To UBound(sFiles)
            ' Each output is named from the source path minus its extension plus "_genders.txt",
            ' so it lands beside the source file.
            InferGenderFromNames(sFiles(i), iNameCol, bNameBackwards, sMaleFile, sFemaleFile, s_ChopFileNameExtension(sFiles(i)) & "_genders.txt", bHeaderLine)
        Next
    End Sub

    ''' <summary>
    ''' Fills sArray(1..iArrayCount) with the non-blank lines lower-cased and trimmed, then sorts
    ''' that range; index 0 stays unused. Lower case matches s_ExtractFirstnameFromText, which
    ''' returns lower-case names. A line of spaces passes the blank test and is stored as "".
    ''' </summary>
    Public Sub ReadAndSortTextFileLcTrim(ByRef sTextFile As String, ByRef sArray() As String, ByRef iArrayCount As Integer)
        'Trimmed and lower case version. This is used for gender to avoid trailing spaces in comparison
        Dim line As String
        iArrayCount = i_CountLinesInFile(sTextFile, False)
        ' The line count only sizes the array; iArrayCount is reset below to the number of
        ' non-blank lines.
        ReDim sArray(iArrayCount + 1)
        Dim sr As New IO.StreamReader(sTextFile)
        line = sr.ReadLine
        iArrayCount = 0
        While line IsNot Nothing
            If line <> "" Then
                iArrayCount += 1
                sArray(iArrayCount) = line.ToLower.Trim
            End If
            line = sr.ReadLine
        End While
        sr.Close()
        Application.DoEvents()
        ' Sorting enables the binary-style lookup by i_FindStringPositionInSortedArray in
        ' InferGenderFromNames.
        QuickSortStrings(sArray, 1, iArrayCount, 0)
    End Sub

    ''' <summary>
    ''' Same as ReadAndSortTextFileLcTrim but keeps each line's case and spacing as read.
    ''' </summary>
    Public Sub ReadAndSortTextFile(ByRef sTextFile As String, ByRef sArray() As String, ByRef iArrayCount As Integer)
        Dim line As String
        iArrayCount = i_CountLinesInFile(sTextFile, False)
        ReDim sArray(iArrayCount + 1)
        Dim sr As New IO.StreamReader(sTextFile)
        line = sr.ReadLine
        iArrayCount = 0
        While line IsNot Nothing
            If line <> "" Then
                iArrayCount += 1
                sArray(iArrayCount) = line
            End If
            line = sr.ReadLine
        End While
        sr.Close()
        Application.DoEvents()
        QuickSortStrings(sArray, 1, iArrayCount, 0)
    End Sub

    ''' <summary>
    ''' Copies the header line, then writes the data rows that have both columns, reordered by
    ''' QuickSort2StringsViaIndex on the string-column and date-column texts. Rows with too few
    ''' fields are dropped. Files under three lines are copied unchanged.
    ''' </summary>
    Public Sub ReadFileSortSaveFileStringDate(ByRef sUnsortedFile As String, ByVal iStringCol As Integer, ByVal iDateCol As Integer, ByRef sSortedFile As String)
        'First line is a header line
        Dim iLines As Integer = i_CountLinesInFile(sUnsortedFile, False)
        If iLines < 3 Then
            IO.File.Copy(sUnsortedFile, sSortedFile)
            Exit Sub
        End If
        Dim iMaxCol As Integer = Math.Max(iStringCol, iDateCol)
        Dim sLines(iLines) As String
        Dim sStrings(iLines) As String
        Dim sDates(iLines) As String
        Dim line As String
        Dim cols() As String
        iLines = 0
        Dim sr As New IO.StreamReader(sUnsortedFile)
        Dim sw As New IO.StreamWriter(sSortedFile)
        'Read header line
        line = sr.ReadLine
        sw.WriteLine(line)
        line = sr.ReadLine
        While line IsNot Nothing
            cols = line.Split(ControlChars.Tab)
            If UBound(cols) >= iMaxCol Then
                iLines += 1
                sLines(iLines) = line
                sStrings(iLines) = cols(iStringCol)
                sDates(iLines) = cols(iDateCol)
            End If
            line = sr.ReadLine
        End While
        sr.Close()
        ' The sort moves only indexes: iIndexes(i) starts as i, and afterwards iIndexes(1) names
        ' the line to write first.
        Dim iIndexes(iLines) As Integer
        Dim i As Integer
        For i = 1 To iLines
            iIndexes(i) = i
        Next
        QuickSort2StringsViaIndex(sStrings, sDates, iIndexes, 1, iLines)
        For i = 1 To iLines
            sw.WriteLine(sLines(iIndexes(i)))
        Next
        sw.Close()
    End Sub

    ''' <summary>
    ''' Writes each source line prefixed by "M", "F" or "U" and a tab. The male list is searched
    ''' first, so a name in both lists becomes "M". Lines with too few columns are dropped, and a
    ''' header line gains a "Gender" column.
    ''' </summary>
    Public Sub InferGenderFromNames(ByRef sSourceFile As String, ByVal iNameCol As Integer, ByVal bNameBackwards As Boolean, ByRef sMaleFile As String, ByRef sFemaleFile As String, ByRef sTargetFile As String, Optional ByVal bHeaderLine As Boolean = False)
        If sMaleFile = "" OrElse sFemaleFile = "" Then Exit Sub
        Dim page As String
        ' Repeats until both name files exist: the user can download them or create them by hand,
        ' and Cancel leaves without writing sTargetFile.
        While Not IO.File.Exists(sMaleFile) OrElse Not IO.File.Exists(sFemaleFile)
            If MsgBox("No gender information found! Download files of gender information for common USA male and female first names to help?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                page = JSON.s_GetPageWaitAndTryAgainIfCantGetSimple("http://firstnames.example/MaleNames.txt", Nothing)
                ' The fetched text is saved unchanged to the configured path, and the loop then
                ' checks again that both files exist.
                SaveTextToFile(page, sMaleFile, False)
                page = JSON.s_GetPageWaitAndTryAgainIfCantGetSimple("http://firstnames.example/FemaleNames.txt", Nothing)
                SaveTextToFile(page, sFemaleFile, False)
            Else
                If MsgBox("Please create a plain text file of male firstnames, one per line, no spaces, and save it at" & ControlChars.CrLf & sMaleFile & ControlChars.CrLf & " and a similar file for female names at" & ControlChars.CrLf & sFemaleFile & ControlChars.CrLf & ControlChars.CrLf & "Then click OK, or cancel to avoid all gender calculations.", MsgBoxStyle.OkCancel) = MsgBoxResult.Cancel Then Exit Sub
            End If
        End While
        Dim iArrayCount, iFirstArrayCount As Integer
        Dim sFirstNames(), sFirstNames1() As String
        ReadAndSortTextFileLcTrim(sFemaleFile, sFirstNames1, iFirstArrayCount)
        ReadAndSortTextFileLcTrim(sMaleFile, sFirstNames, iArrayCount)
        Dim sr As New IO.StreamReader(sSourceFile)
        Dim sw As New IO.StreamWriter(sTargetFile)

        Dim line As String = sr.ReadLine
        If bHeaderLine AndAlso line IsNot Nothing Then
            sw.WriteLine("Gender" & ControlChars.Tab & line)
            line = sr.ReadLine
        End If
        While line IsNot Nothing
            Dim sCols() As String = line.Split(ControlChars.Tab)
            If UBound(sCols) >= iNameCol Then
                Dim sfirstname As String = s_ExtractFirstnameFromText(sCols(iNameCol), bNameBackwards)
                ' One-letter results such as initials, and empty results, are marked "U".
                If sfirstname.Length > 1 Then
                    ' Lists are filled from index 1, so a position above 0 means found.
                    If i_FindStringPositionInSortedArray(sfirstname, sFirstNames, 1, iArrayCount) > 0 Then
                        sw.WriteLine("M" & ControlChars.Tab & line)
                    ElseIf i_FindStringPositionInSortedArray(sfirstname, sFirstNames1, 1, iFirstArrayCount) > 0 Then
                        sw.WriteLine("F" & ControlChars.Tab & line)
                    Else
                        sw.WriteLine("U" & ControlChars.Tab & line) 'Unknown or ambiguous
                    End If
                Else
                    sw.WriteLine("U" & ControlChars.Tab & line) 'Unknown or ambiguous
                End If
            End If
            line = sr.ReadLine
        End While
        sr.Close()
        sw.Close()
    End Sub

    ''' <summary>
    ''' Returns the first name in lower case, e.g. "john" from "John Smith", from "Smith, John Paul"
    ''' when bNameBackwards is set, and from "JohnSmith". Text after a "|" is dropped first, and
    ''' surrounding semicolons and quotes are removed at the end.
    ''' </summary>
    Public Function s_ExtractFirstnameFromText(ByVal sFullName As String, ByVal bNameBackwards As Boolean) As String
        'Returned lower case
        Dim i, j As Integer
        Dim sFirstname As String = ""
        ' The space is located before the "|" cut, so its position refers to the uncut text.
        i = sFullName.IndexOf(" ")
        If sFullName.IndexOf("|") > 0 Then
            sFullName = sFullName.Substring(0, sFullName.IndexOf("|"))
        End If
        ' A leading space makes i 0; trimming and searching again finds the real gap, so "  John
        ' Smith" gives "john".
        If i = 0 Then
            sFullName = sFullName.Trim
            i = sFullName.IndexOf(" ")
        End If
        If bNameBackwards Then
            j = sFullName.IndexOf(",")
            ' Backwards names without a comma after position 0 give "", which the caller marks
            ' "U".
            If j > 0 Then
                sFirstname = sFullName.Substring(j + 1).ToLower.Trim
                i = sFirstname.IndexOf(" ")
                If i > 0 Then sFirstname = sFirstname.Substring(0, i).Trim
            End If
        Else
            If i < 0 Then
                sFirstname = s_ExtractFirstPartOfCamelCaseOrUnderscoreOrDigit(sFullName).ToLower
            End If
            ' A space found only after the "|" lies past the cut text: "Ann|Lee Smith" gives i 7
            ' on "Ann", Substring throws and the whole "ann" is used.
            Try
                If i > 0 Then sFirstname = sFullName.Substring(0, i).ToLower
            Catch ex As Exception
                sFirstname = sFullName.ToLower
            End Try
        End If
        Return sFirstname.Trim(";").Trim(ControlChars.Quote)
    End Function

    ''' <summary>
    ''' Returns text before the first underscore not at position 0, then cuts before the first
    ''' capital letter or digit after the first character: "john_smith" gives "john", "AnnaLee"
    ''' gives "Anna", "bob99" gives "bob". Text under two characters, or Nothing, comes back
    ''' unchanged.
    ''' </summary>
    Public Function s_ExtractFirstPartOfCamelCaseOrUnderscoreOrDigit(ByVal sText As String) As String
        If sText Is Nothing OrElse sText.Length < 2 Then Return sText
        Dim i As Integer = sText.IndexOf("_") 'Assumes underscore the first char to be tested
        If i > 0 Then sText = sText.Substring(0, i)
        For i = 1 To sText.Length - 1 'Assume not nec first letter to be tested
            If Char.IsUpper(sText.Substring(i, 1)) Then
                Return sText.Substring(0, i)
            ElseIf Char.IsDigit(sText.Substring(i, 1)) Then
                Return sText.Substring(0, i)
            End If
        Next
        Return sText 'no truncation needed
    End Function

    ''' <summary>
    ''' When the character at iStartPos is not upper case, returns everything from position 0 up to
    ''' the next capital after it: ("fooBar", 0) gives "foo", ("xxfooBar", 2) gives "xxfoo". An
    ''' upper-case start, or no later capital, returns the whole text.
    ''' </summary>
    Public Function s_ExtractBeforeCamelCase(ByVal sText As String, ByVal iStartPos As Integer) As String
        If sText Is Nothing OrElse sText.Length <= iStartPos Then Return sText
        Dim i As Integer
        Dim bFirstCharIsLower As Boolean
        bFirstCharIsLower = Not Char.IsUpper(sText.Substring(iStartPos, 1))
        For i = iStartPos + 1 To sText.Length - 1
            If Char.IsUpper(sText.Substring(i, 1)) Then
                If bFirstCharIsLower Then
                    Return sText.Substring(0, i)
                End If
            End If
        Next
        Return sText 'no truncation needed
    End Function

    ''' <summary>
    ''' Returns the part from iStartPos up to the first digit after it, e.g. ("ab cd12", 3) gives
    ''' "cd". A digit at iStartPos itself is not tested, so ("a1b2", 1) gives "1b". With no such
    ''' digit the whole text, including any part before iStartPos, comes back.
    ''' </summary>
    Public Function s_ExtractMiddleBeforeDigit(ByVal sText As String, ByVal iStartPos As Integer) As String
        If sText Is Nothing OrElse sText.Length <= iStartPos Then Return sText
        Dim i As Integer
        For i = iStartPos + 1 To sText.Length - 1
            If Char.IsDigit(sText.Substring(i, 1)) Then
                Return sText.Substring(iStartPos, i - iStartPos)
            End If
        Next
        Return sText 'no truncation needed
    End Function
End Module
