' Statistics helpers for tab-separated text files whose first line holds column headings. The
' cross-tabulation and journal-average routines first collect the distinct values of a column
' through the Trie routines, which give each value a position in a set of parallel arrays. They
' then read the file again and use those positions to fill a grid or to look up per-journal
' totals. The correlation routines read the chosen numeric columns into a 2D array, keeping only
' rows that pass year and abstract-length filters, and write one line per file: Spearman results
' for every column pair, then Pearson results. The remaining routines compute means, ranges,
' quantile thresholds, random or middle integers and binomial coefficients over index ranges the
' caller supplies.
Imports VB = Microsoft.VisualBasic

Partial Module Stats

    ''' <summary>
    ''' Builds a grid of raw strings. Two Trie reads collect the distinct row values and column
    ''' values. One pass over the data lines then stores iDataCol at the grid cell for each line's
    ''' row and column value. The grid is written with the column values as a heading line and each
    ''' row value as the first field of its line. If several lines share the same row and column
    ''' values, the cell keeps the value from the last of them, because each assignment overwrites
    ''' the one before.
    ''' </summary>
    Public Sub CrossTabulateThreeCols(ByRef sInputFile As String, ByVal iRowCol As Integer, ByVal iColCol As Integer, ByVal iDataCol As Integer, ByRef sSaveFile As String)

        'Crosstabulates column iDatatCol from the input file in iRowCol by iColCol.

        Dim iArrayColsMax As Integer = 100
        Dim sData(iArrayColsMax) As String
        Dim iLessPtr(iArrayColsMax), iMorePtr(iArrayColsMax) As Integer
        Dim iColCount As Integer
        ' Fills sData with the distinct values of iColCol and sets iColCount. Positions 1 to
        ' iColCount become the output headings written further down.
        Call Trie.ReadTrieOfColumnValues(sInputFile, iColCol, sData, iLessPtr, iMorePtr, iColCount, iArrayColsMax)
        Dim iArrayRowsMax As Integer = 100
        Dim sDataRows(iArrayColsMax) As String
        Dim iLessPtrRow(iArrayRowsMax), iMorePtrRow(iArrayRowsMax) As Integer
        Dim iRowCount As Integer
        Call Trie.ReadTrieOfColumnValues(sInputFile, iRowCol, sDataRows, iLessPtrRow, iMorePtrRow, iRowCount, iArrayRowsMax)
        ' The grid is sized from the two counts. Row 0 and column 0 are never written out, because
        ' both output loops start at 1.
        Dim sCrossTab(iRowCount, iColCount) As String
        Dim iRow, iCol As Integer

        Dim srInput As New IO.StreamReader(sInputFile)
        Dim sLine As String = srInput.ReadLine
        ' Skips the heading line. The second read happens only when the file is not empty.
        If Not sLine Is Nothing Then sLine = srInput.ReadLine
        Dim sColHeader(), fields() As String
        While Not sLine Is Nothing

            fields = sLine.Split(CChar(vbTab))
            ' Lines that are too short to reach all three columns are skipped. For example, a line
            ' with 3 fields has UBound 2, so it is ignored when iDataCol is 4.
            If UBound(fields) >= Math.Max(iDataCol, Math.Max(iRowCol, iColCol)) Then

                ' Finds the position this value was given by the Trie read above, so the cell
                ' matches the row label written at that position.
                iRow = Trie.i_GetTriePositionForString(fields(iRowCol), sDataRows, iLessPtrRow, iMorePtrRow, iRowCount, False)
                iCol = Trie.i_GetTriePositionForString(fields(iColCol), sData, iLessPtr, iMorePtr, iColCount, False)
                sCrossTab(iRow, iCol) = fields(iDataCol)

            End If

            sLine = srInput.ReadLine
        End While
        srInput.Close()

        Dim swOutput As New IO.StreamWriter(sSaveFile)

        ' Each heading is preceded by a tab, which leaves the first cell empty so the headings sit
        ' above the grid columns rather than above the row labels.
        For iCol = 1 To iColCount
            swOutput.Write(vbTab & sData(iCol))
        Next iCol
        swOutput.WriteLine()

        For iRow = 1 To iRowCount
            swOutput.Write(sDataRows(iRow))
            For iCol = 1 To iColCount
                swOutput.Write(vbTab & sCrossTab(iRow, iCol))
            Next iCol
            swOutput.WriteLine()
        Next iRow

        swOutput.Close()

    End Sub

    ''' <summary>
    ''' Renames the input file to a ".temp" copy and reads that copy twice. The first pass totals
    ''' articles and citations per journal. The second writes the original file name again, with
    ''' each row's journal average (citations per article) in iJifCol. Both passes share the same
    ''' arrays and count, so each journal keeps one position throughout.
    ''' </summary>
    Public Sub AddJifColumn(ByRef sFileTabSep As String, ByVal iJournalNameCol As Integer, ByVal iCitedByCol As Integer, _
                            ByVal iJifCol As Integer, ByRef frmSearch As Search)

        Dim sCopySourceFile As String = sFileTabSep & ".temp"
        System.IO.File.Move(sFileTabSep, sCopySourceFile)
        ' Starting capacity only. TallyColumnMByColumnN receives the limit ByRef and doubles it
        ' whenever the count reaches it.
        Dim iArrayMax As Integer = 1000
        Dim sJournalLc(iArrayMax) As String
        Dim iJournalLcLessPtr(iArrayMax), iJournalLcMorePtr(iArrayMax), iJournalLcFreq(iArrayMax), iJournalLcCount As Integer
        Dim fJournalLcTotalCitations(iArrayMax) As Double

        Call Stats.TallyColumnMByColumnN(sCopySourceFile, iJournalNameCol, iCitedByCol, sJournalLc, iJournalLcLessPtr, iJournalLcMorePtr, _
                                         iJournalLcFreq, iJournalLcCount, iArrayMax, fJournalLcTotalCitations)
        Call Stats.SaveJifToColumnN(sCopySourceFile, iJournalNameCol, iCitedByCol, iJifCol, sJournalLc, _
                                    iJournalLcLessPtr, iJournalLcMorePtr, iJournalLcFreq, iJournalLcCount, iArrayMax, _
                                    fJournalLcTotalCitations, sFileTabSep)
        ' The temporary copy is deleted only when the rewritten file exists, so the data stays on
        ' disk if writing did not produce output.
        If System.IO.File.Exists(sFileTabSep) Then System.IO.File.Delete(sCopySourceFile)

    End Sub

    ''' <summary>
    ''' Journal names are trimmed and lower-cased before lookup, so "Nature " and "nature" share one
    ''' entry. Each counted row adds 1 to the journal's frequency and adds Val of the cited-by field
    ''' to its citation total. Val reads only a leading number: "12 cites" gives 12 and text with no
    ''' leading number gives 0. The heading line is skipped, and so is any row too short to reach
    ''' both columns.
    ''' </summary>
    Public Sub TallyColumnMByColumnN(ByRef sFileTabSep As String, ByVal iJournalNameCol As Integer, ByVal iCitedByCol As Integer, _
                                     ByRef sJournalLc() As String, ByRef iJournalLcLessPtr() As Integer, _
                                     ByRef iJournalLcMorePtr() As Integer, ByRef iJournalLcFreq() As Integer, _
                                     ByRef iJournalLcCount As Integer, ByRef iJournalLcMax As Integer, _
                                     ByRef fJournalLcTotalCitations() As Double)

        'Reads file of articles and adds 1 to a running total of articles
        'for each journal. Also adds articles' citations to a total by journal.

        Dim srInput As New IO.StreamReader(sFileTabSep)
        Dim fields() As String
        Dim iJournal, iMaxCol As Integer
        iMaxCol = Math.Max(iJournalNameCol, iCitedByCol)
        Dim sLine As String = srInput.ReadLine
        If Not sLine Is Nothing Then sLine = srInput.ReadLine
        While Not sLine Is Nothing

            fields = sLine.Split(CChar(vbTab))
            If UBound(fields) >= iMaxCol Then

                ' Grows all five parallel arrays before the lookup, so a new journal always has
                ' room. For example, at 1000 entries the limit becomes 2000, and ReDim Preserve
                ' keeps the existing entries and links.
                If iJournalLcCount = iJournalLcMax Then
                    iJournalLcMax = iJournalLcMax * 2
                    ReDim Preserve sJournalLc(iJournalLcMax), iJournalLcLessPtr(iJournalLcMax), _
                                   iJournalLcMorePtr(iJournalLcMax), iJournalLcFreq(iJournalLcMax), _
                                   fJournalLcTotalCitations(iJournalLcMax)
                End If
                iJournal = Trie.i_GetTriePositionForString(fields(iJournalNameCol).Trim.ToLower, sJournalLc, iJournalLcLessPtr, _
                                                           iJournalLcMorePtr, iJournalLcCount, False)
                iJournalLcFreq(iJournal) += 1
                fJournalLcTotalCitations(iJournal) += Val(fields(iCitedByCol))
            End If

            sLine = srInput.ReadLine
        End While
        srInput.Close()

    End Sub

    ''' <summary>
    ''' Copies the table to sSaveFile and adds each row's journal average citations. The heading
    ''' line is labelled "Jif" when iJifCol is past its last field; otherwise the field at iJifCol
    ''' is replaced by "JIF". Data rows get the average written with six decimals: a journal with 4
    ''' articles and 10 citations gives 2.500000. When a row has no field at iJifCol, the value is
    ''' appended at the end of the line instead. Rows too short for the name or cited-by columns are
    ''' left out of the output.
    ''' </summary>
    Public Sub SaveJifToColumnN(ByRef sFileTabSep As String, ByVal iJournalNameCol As Integer, ByVal iCitedByCol As Integer, _
                                ByVal iJifCol As Integer, ByRef sJournalLc() As String, ByRef iJournalLcLessPtr() As Integer, _
                                ByRef iJournalLcMorePtr() As Integer, ByRef iJournalLcFreq() As Integer, _
                                ByRef iJournalLcCount As Integer, ByRef iJournalLcMax As Integer, ByRef fJournalLcTotalCitations() As Double, _
                                ByRef sSaveFile As String)

        'Reads in table of articles and saves it to file with JIF added in column iJifCol.

        Dim srInput As New IO.StreamReader(sFileTabSep)
        Dim swOutput As New IO.StreamWriter(sSaveFile)
        Dim iJournal, iMaxCol As Integer
        Dim fJif As Double
        iMaxCol = Math.Max(iJournalNameCol, iCitedByCol)
        Dim sLine As String = srInput.ReadLine
        Dim fields() As String
        If Not sLine Is Nothing Then

            fields = sLine.Split(CChar(vbTab))
            If UBound(fields) < iJifCol Then
                swOutput.WriteLine(sLine & vbTab & "Jif")
            Else
                fields(iJifCol) = "JIF"
                Call TextProcessing.WriteArrayToTabSeparatedFile(fields, swOutput)
            End If
            sLine = srInput.ReadLine
        End If

        While Not sLine Is Nothing

            fields = sLine.Split(CChar(vbTab))
            If UBound(fields) >= iMaxCol Then

                ' Same growth rule as the tally pass, so the arrays can hold any entry the lookup
                ' adds.
                If iJournalLcCount = iJournalLcMax Then
                    iJournalLcMax = iJournalLcMax * 2
                    ReDim Preserve sJournalLc(iJournalLcMax), iJournalLcLessPtr(iJournalLcMax), _
                                   iJournalLcMorePtr(iJournalLcMax), iJournalLcFreq(iJournalLcMax), _
                                   fJournalLcTotalCitations(iJournalLcMax)
                End If
                iJournal = Trie.i_GetTriePositionForString(fields(iJournalNameCol).Trim.ToLower, sJournalLc, iJournalLcLessPtr, _
                                                           iJournalLcMorePtr, iJournalLcCount, False)
                ' Journals found by the tally pass have a frequency of at least 1, because every
                ' row the tally counted added 1 to its journal.
                fJif = fJournalLcTotalCitations(iJournal) / iJournalLcFreq(iJournal)
                If UBound(fields) < iJifCol Then
                    swOutput.WriteLine(sLine & vbTab & Format(fJif, "0.000000"))
                Else
                    fields(iJifCol) = Format(fJif, "0.000000")
                    Call TextProcessing.WriteArrayToTabSeparatedFile(fields, swOutput)
                End If

            End If

            sLine = srInput.ReadLine
        End While
        srInput.Close()
        swOutput.Close()

    End Sub

    ''' <summary>
    ''' Sorts fData in place over positions 1 to iDataCount, and the caller keeps the sorted array.
    ''' fQuantile needs positions 0 to iQuantiles: position 0 gets the minimum, the last position
    ''' gets the maximum, and threshold i is the value at rank CInt(n/q*i + 0.5). With n = 10 and q
    ''' = 4, the ranks are CInt(3.0) = 3, CInt(5.5) = 6 (CInt rounds halves to the even number) and
    ''' CInt(8.0) = 8.
    ''' </summary>
    Public Sub QuantileThresholdsAndSortData(ByRef fData() As Double, ByVal iDataCount As Integer, ByRef fQuantile() As Double, ByVal iQuantiles As Integer)

        'Sorts a 1D array of data and works out threshold values for quantiles.

        Call Sort.QuickSortDouble(fData, 1, iDataCount)
        Dim iPercentRank As Integer
        For i As Integer = 1 To iQuantiles - 1
            iPercentRank = CInt((iDataCount / iQuantiles) * i + 0.5)
            fQuantile(i) = fData(iPercentRank)
        Next i
        fQuantile(0) = fData(1)
        fQuantile(iQuantiles) = fData(iDataCount)

    End Sub

    ''' <summary>
    ''' Writes fMissingValue into every cell of the inclusive index box. If any range has First
    ''' greater than Last, no cell is written.
    ''' </summary>
    Public Sub SetMissingValuesInTripleArray(ByRef fArray(,,) As Double, ByVal iCol1First As Integer, ByVal iCol1Last As Integer, _
                                             ByVal iCol2First As Integer, ByVal iCol2Last As Integer, ByVal iCol3First As Integer, _
                                             ByVal iCol3Last As Integer, ByVal fMissingValue As Double)

        'Sets missing value for a triple array going from iCol#FirstToLast.

        For i As Integer = iCol1First To iCol1Last
            For j As Integer = iCol2First To iCol2Last
                For k As Integer = iCol3First To iCol3Last
                    fArray(i, j, k) = fMissingValue
                Next k
            Next j
        Next i

    End Sub

    ''' <summary>
    ''' Five-dimensional version of the same fill. Cells outside the five inclusive ranges keep
    ''' their values.
    ''' </summary>
    Public Sub SetMissingValuesInQuintupleArray(ByRef fArray(,,,,) As Double, ByVal iCol1First As Integer, ByVal iCol1Last As Integer, _
                                                ByVal iCol2First As Integer, ByVal iCol2Last As Integer, ByVal iCol3First As Integer, _
                                                ByVal iCol3Last As Integer, ByVal iCol4First As Integer, _
                                                ByVal iCol4Last As Integer, _
                                                ByVal iCol5First As Integer, ByVal iCol5Last As Integer, ByVal fMissingValue As Double)

        'Sets missing value for a quintuple array going from iCol#FirstToLast.

        For i As Integer = iCol1First To iCol1Last
            For j As Integer = iCol2First To iCol2Last
                For k As Integer = iCol3First To iCol3Last
                    For l As Integer = iCol4First To iCol4Last
                        For m As Integer = iCol5First To iCol5Last
                            fArray(i, j, k, l, m) = fMissingValue
                        Next m
                    Next l
                Next k
            Next j
        Next i

    End Sub

    ''' <summary>
    ''' Parses sColList into column indices and sends one shared writer to each folder pass.
    ''' bWriteHeadings is passed ByRef, so the heading line is written once, taken from the first
    ''' matching file found, whether that is in the top folder or in a later subfolder.
    ''' GetDirectories lists only the immediate subfolders, so deeper levels are not searched.
    ''' Returns the total number of matching files across all folders processed.
    ''' </summary>
    Public Function i_CorrelateFileColumnsAllFiles(ByRef sFolder As String, ByRef sFilenamePattern As String, _
                                                   ByVal iScopusDateCol As Integer, _
                                              ByVal iFirstYear As Integer, ByVal iLastYear As Integer, ByRef sColList As String, _
                                              ByVal iAbstractCol As Integer, ByVal iAbstractCharsMin As Integer, _
                                              ByVal bAlsoProcessSubfolders As Boolean, ByRef sSaveFile As String, _
                                              ByRef frmSearch As Search) As Integer

        'Works out Pearson's and Spearman correlations between columns iColFirst and iColLast.
        'Might have lots of missing values, so file really needs to be smaller than your PC's
        'working memory.

        Dim iColIds() As Integer = TextProcessing.i_ArrayOfIntegerFromListOfInteger(sColList, ",", -1)
        Dim swOutput As New IO.StreamWriter(sSaveFile)
        Dim bWriteHeadings As Boolean = True
        Dim iFilesProcessed As Integer
        iFilesProcessed = i_CorrelateFileColumnsAllFilesInFolder(sFolder, sFilenamePattern, iScopusDateCol, _
                                                                 iFirstYear, iLastYear, iColIds, iAbstractCol, _
                                                                 iAbstractCharsMin, bWriteHeadings, swOutput, frmSearch)
        If bAlsoProcessSubfolders Then
            Dim sFolders() As String = IO.Directory.GetDirectories(sFolder)
            For i As Integer = 0 To UBound(sFolders)
                iFilesProcessed += i_CorrelateFileColumnsAllFilesInFolder(sFolders(i), sFilenamePattern, _
                                                                          iScopusDateCol, iFirstYear, iLastYear, iColIds, iAbstractCol, _
                                                                          iAbstractCharsMin, bWriteHeadings, swOutput, frmSearch)
            Next i
        End If
        swOutput.Close()
        i_CorrelateFileColumnsAllFiles = iFilesProcessed

    End Function

    ''' <summary>
    ''' Returns the number of files in this folder that match the pattern. When headings are still
    ''' needed, they come from the first file in the list, and the flag is cleared so later folders
    ''' skip that step.
    ''' </summary>
    Private Function i_CorrelateFileColumnsAllFilesInFolder(ByRef sFolder As String, ByRef sFilenamePattern As String, _
                                                            ByVal iScopusDateCol As Integer, _
                                              ByVal iFirstYear As Integer, ByVal iLastYear As Integer, ByRef iColIds() As Integer, _
                                              ByVal iAbstractCol As Integer, ByVal iAbstractCharsMin As Integer, _
                                              ByRef bWriteHeadings As Boolean, ByRef swOutput As IO.StreamWriter, _
                                                            ByRef frmSearch As Search) As Integer

        Dim sFiles() As String
        sFiles = IO.Directory.GetFiles(sFolder, sFilenamePattern)
        If bWriteHeadings Then
            If UBound(sFiles) >= 0 Then
                Call Stats.CorrelateFileColumnsAllFiles_headings(sFiles(0), iColIds, swOutput)
                bWriteHeadings = False
            End If
        End If

        For i As Integer = 0 To UBound(sFiles)
            Call Stats.CorrelateFileColumns(sFiles(i), iScopusDateCol, iFirstYear, iLastYear, iColIds, iAbstractCol, iAbstractCharsMin, swOutput)
            Call LookBusyDoingArray(i, sFiles, frmSearch)
        Next i

        Return UBound(sFiles) + 1

    End Function

    ''' <summary>
    ''' Writes one output line per file: the path, the number of rows kept, every pair (i, j) with i
    ''' &lt; j as a Spearman coefficient, then the same pairs as Pearson coefficients. With 3
    ''' columns the pairs are (0,1), (0,2) and (1,2), which gives 6 coefficient cells. The loop
    ''' order must match the heading routine so that values line up under their labels.
    ''' </summary>
    Private Sub CorrelateFileColumns(ByRef sFile As String, ByVal iScopusDateCol As Integer, _
                                              ByVal iFirstYear As Integer, ByVal iLastYear As Integer, ByRef iColIds() As Integer, _
                                              ByVal iAbstractCol As Integer, ByVal iAbstractCharsMin As Integer, _
                                              ByRef swOutput As IO.StreamWriter)

        Dim iLines As Integer
        iLines = i_CountLinesInFile(sFile, False)
        System.Windows.Forms.Application.DoEvents()
        ' Sized from the file's line count so every kept row fits. Rows are filled from 1 to
        ' iRowCount, which is the range the correlations then use.
        Dim fData(iLines, UBound(iColIds)) As Double, iRowCount As Integer
        Call Stats.ReadColumnsOfData(sFile, iScopusDateCol, iFirstYear, iLastYear, iColIds, iAbstractCol, iAbstractCharsMin, fData, iRowCount)
        swOutput.Write(sFile & vbTab & iRowCount)

        'Spearman:
        For i As Integer = 0 To UBound(iColIds) - 1
            For j As Integer = i + 1 To UBound(iColIds)
                swOutput.Write(vbTab & Format(Stats.f_Correlation(fData, i, j, 1, iRowCount, -999999, True), "0.000000"))
            Next j
        Next i

        'Pearson:
        For i As Integer = 0 To UBound(iColIds) - 1
            For j As Integer = i + 1 To UBound(iColIds)
                swOutput.Write(vbTab & Format(Stats.f_Correlation(fData, i, j, 1, iRowCount, -999999, False), "0.000000"))
            Next j
        Next i
        swOutput.WriteLine()

    End Sub

    ''' <summary>
    ''' Labels each pair as "headingA headingB Spearman" or "... Pearson". The pair order is the
    ''' same as in CorrelateFileColumns, so any change to one must be made to the other.
    ''' </summary>
    Private Sub CorrelateFileColumnsAllFiles_headings(ByRef sFile As String, ByRef iColIds() As Integer, _
                                                      ByRef swOutput As IO.StreamWriter)

        Dim sHeadings() As String = s_FirstLineOfFileAsArray(sFile, vbTab)
        swOutput.Write("File" & vbTab & "Rows")

        'Spearman:
        For i As Integer = 0 To UBound(iColIds) - 1
            For j As Integer = i + 1 To UBound(iColIds)
                swOutput.Write(vbTab & sHeadings(iColIds(i)) & " " & sHeadings(iColIds(j)) & " Spearman")
            Next j
        Next i

        'Pearson:
        For i As Integer = 0 To UBound(iColIds) - 1
            For j As Integer = i + 1 To UBound(iColIds)
                swOutput.Write(vbTab & sHeadings(iColIds(i)) & " " & sHeadings(iColIds(j)) & " Pearson")
            Next j
        Next i

        swOutput.WriteLine()

    End Sub

    ''' <summary>
    ''' Row 0 of fData is unused; kept rows go into rows 1 to iRowCount, and column i holds file
    ''' column iColIds(i). A row is kept when its year is at least iFirstYear and at most iLastYear,
    ''' where iLastYear = 0 means there is no upper limit. When iAbstractCharsMin is above 0, the
    ''' abstract must also be at least that many characters long.
    ''' </summary>
    Public Sub ReadColumnsOfData(ByRef sFile As String, ByVal iScopusDateOrYearCol As Integer, _
                                              ByVal iFirstYear As Integer, ByVal iLastYear As Integer, ByRef iColIds() As Integer, _
                                              ByVal iAbstractCol As Integer, ByVal iAbstractCharsMin As Integer, _
                                              ByRef fData(,) As Double, ByRef iRowCount As Integer)

        'Outputs 2D array of data from selected columns for use in correlation or PCA analysis. 
        'But can also filter by year and by abstract length.

        iRowCount = 0
        Dim iLines As Integer
        iLines = i_CountLinesInFile(sFile, False)
        System.Windows.Forms.Application.DoEvents()
        ' Resizes the array on every call, so whatever the caller passed in is replaced.
        ReDim fData(iLines, UBound(iColIds))
        Dim fields() As String, iMaxCol As Integer
        iMaxCol = Math.Max(i_MaxIntegers(iColIds, 0, UBound(iColIds)), iScopusDateOrYearCol)
        ' The abstract column counts toward the required line length only when the length filter
        ' is on.
        If iAbstractCharsMin > 0 Then iMaxCol = Math.Max(iMaxCol, iAbstractCol)

        Dim iYear As Integer, iRow As Integer
        Dim srInput As New IO.StreamReader(sFile)
        Dim sLine As String = srInput.ReadLine
        If Not sLine Is Nothing Then sLine = srInput.ReadLine
        While Not sLine Is Nothing

            fields = sLine.Split(CChar(vbTab))
            If UBound(fields) >= iMaxCol Then
                ' OrElse stops here when the filter is off, so fields(iAbstractCol) is read only
                ' when iMaxCol already covers it.
                If iAbstractCharsMin = 0 _
                        OrElse fields(iAbstractCol).Length >= iAbstractCharsMin Then
                    iYear = WoSandScopus.i_GetYearOrScopusYear(fields(iScopusDateOrYearCol))
                    If iYear >= iFirstYear AndAlso (iYear <= iLastYear OrElse iLastYear = 0) Then
                        iRowCount += 1 'OK, include this record.
                        For i As Integer = 0 To UBound(iColIds)
                            ' Val turns non-numeric text into 0, so such a field becomes the
                            ' number 0 rather than being skipped.
                            fData(iRowCount, i) = Val(fields(iColIds(i)))
                        Next i
                    End If

                End If

            End If

            sLine = srInput.ReadLine
        End While
        srInput.Close()

    End Sub


    ''' <summary>
    ''' Returns 0 for an empty range. For example, the values 4, 9, 2 give 9.
    ''' </summary>
    Public Function i_MaxIntegers(ByRef iInt() As Integer, ByVal iFirst As Integer, ByVal iLast As Integer) As Integer

        'Returns biggest of the integers in the array iInt() between iFirst and iLast.

        If iFirst > iLast Then Return 0
        i_MaxIntegers = iInt(iFirst)
        For i As Integer = iFirst + 1 To iLast
            i_MaxIntegers = Math.Max(i_MaxIntegers, iInt(i))
        Next i

    End Function

    ''' <summary>
    ''' Rnd returns a value from 0 up to but not including 1, so Int(width * Rnd) is between 0 and
    ''' width - 1. For 3 to 5 the width is 3, and 3, 4 and 5 are equally likely. Rnd is not seeded
    ''' here.
    ''' </summary>
    Public Function i_RandomIntegerInRange(ByVal iFirst As Integer, ByVal iLast As Integer) As Integer

        If iFirst = iLast Then Return iFirst
        Return CInt(Int((iLast - iFirst + 1) * Rnd()) + iFirst)

    End Function

    ''' <summary>
    ''' An even sum gives the exact midpoint. An odd sum splits the tie at random: for 2 to 5, 3.5
    ''' plus Rnd falls from 3.5 up to 4.5, so Int gives 3 or 4, each about half the time.
    ''' </summary>
    Public Function i_MiddleIntegerInRange(ByVal iFirst As Integer, ByVal iLast As Integer) As Integer

        If iFirst = iLast Then
            Return iFirst
        ElseIf (iFirst + iLast) Mod 2 = 0 Then
            Return CInt((iFirst + iLast) / 2)
        Else
            Return CInt(Int((iFirst + iLast) / 2 + Rnd()))
        End If

    End Function

    ''' <summary>
    ''' The first indexed value seeds the mean, minimum and maximum, so a one-element range returns
    ''' that value for all three. The caller must supply iFirst &lt;= iLast. ElseIf works here
    ''' because a value already below the minimum cannot also be above the maximum.
    ''' </summary>
    Public Sub MeanMinMax(ByRef fValue() As Double, ByRef iIndex() As Integer, ByVal iFirst As Integer, _
                          ByVal iLast As Integer, ByRef fMean As Double, ByRef fMin As Double, _
                          ByRef fMax As Double)

        'Works out mean, minimum and maximum of sorted data fValue, indexed between indices iFirst 
        'and iLast in iIndex().

        fMean = fValue(iIndex(iFirst))
        fMin = fMean
        fMax = fMean

        If iFirst <> iLast Then
            For i As Integer = iFirst + 1 To iLast
                fMean = fMean + fValue(iIndex(i))
                If fValue(iIndex(i)) < fMin Then
                    fMin = fValue(iIndex(i))
                ElseIf fValue(iIndex(i)) > fMax Then
                    fMax = fValue(iIndex(i))
                End If
            Next i
            fMean = fMean / (iLast - iFirst + 1)
        End If

    End Sub

    ''' <summary>
    ''' Same as the indexed version, but reads fValue directly from iFirst to iLast.
    ''' </summary>
    Public Sub MeanMinMax(ByRef fValue() As Double, ByVal iFirst As Integer, _
                          ByVal iLast As Integer, ByRef fMean As Double, ByRef fMin As Double, _
                          ByRef fMax As Double)

        'Works out mean, minimum and maximum of data fValue between indices iFirst 
        'and iLast.

        fMean = fValue(iFirst)
        fMin = fMean
        fMax = fMean

        If iFirst <> iLast Then
            For i As Integer = iFirst + 1 To iLast
                fMean = fMean + fValue(i)
                If fValue(i) < fMin Then
                    fMin = fValue(i)
                ElseIf fValue(i) > fMax Then
                    fMax = fValue(i)
                End If
            Next i
            fMean = fMean / (iLast - iFirst + 1)
        End If

    End Sub

    ''' <summary>
    ''' Works on the difference fAddValue(i) - fSubtractValue(i). For example, differences of 1, 5
    ''' and 3 give a mean of 3, a minimum of 1 and a maximum of 5.
    ''' </summary>
    Public Sub MeanDifferenceMinMax(ByRef fAddValue() As Double, ByRef fSubtractValue() As Double, ByVal iFirst As Integer, _
                          ByVal iLast As Integer, ByRef fMean As Double, ByRef fMin As Double, _
                          ByRef fMax As Double)

        'Works out mean, minimum and maximum of combined data fAddValue+(-fSubtractValue), 
        'between indices iFirst 
        'and iLast.

        fMean = fAddValue(iFirst) - fSubtractValue(iFirst)
        fMin = fMean
        fMax = fMean

        If iFirst <> iLast Then
            For i As Integer = iFirst + 1 To iLast
                fMean = fMean + (fAddValue(i) - fSubtractValue(i))
                If fAddValue(i) - fSubtractValue(i) < fMin Then
                    fMin = fAddValue(i) - fSubtractValue(i)
                ElseIf fAddValue(i) - fSubtractValue(i) > fMax Then
                    fMax = fAddValue(i) - fSubtractValue(i)
                End If
            Next i
            fMean = fMean / (iLast - iFirst + 1)
        End If

    End Sub

    ''' <summary>
    ''' Calls MeanDifferenceMinMaxDoubleArray once for each first index i and stores the results at
    ''' position i of fMean, fMin and fMax. Those arrays must cover iCol1First to iCol1Last.
    ''' </summary>
    Public Sub MeanDifferenceMinMaxDoubleArraySetByCol1(ByRef fAddValue(,) As Double, ByRef fSubtractValue(,) As Double, _
                                                        ByVal iCol1First As Integer, ByVal iCol1Last As Integer, _
                                                        ByVal iCol2First As Integer, ByVal iCol2Last As Integer, _
                                                        ByVal iMissing As Integer, ByRef fMean() As Double, _
                                                        ByRef fMin() As Double, ByRef fMax() As Double)

        'Works out mean, minimum and maximum of combined data fAddValue(,1)+fAddValue(,2)+...+(-fSubtractValue(,1))+(-fSubtractValue(,2))+...
        'indexed between indices iCol1First and iCol1Last, then in iCol2First to iCol2Last
        'ignoring rows with all missing values.

        For i As Integer = iCol1First To iCol1Last
            MeanDifferenceMinMaxDoubleArray(fAddValue, fSubtractValue, i, iCol2First, iCol2Last, iMissing, fMean(i), fMin(i), fMax(i))
        Next i

    End Sub


    ''' <summary>
    ''' Skips any pair where either side equals iMissing and averages only the valid differences.
    ''' For example, differences of 2, a missing pair and 4 give a mean of 3, a minimum of 2 and a
    ''' maximum of 4. If every pair is missing, all three results are iMissing.
    ''' </summary>
    Public Sub MeanDifferenceMinMaxDoubleArray(ByRef fAddValue(,) As Double, ByRef fSubtractValue(,) As Double, _
                                                        ByVal iCol1 As Integer, ByVal iCol2First As Integer, ByVal iCol2Last As Integer, _
                                                        ByVal iMissing As Integer, ByRef fMean As Double, _
                                                        ByRef fMin As Double, ByRef fMax As Double)

        'Works out mean, minimum and maximum of combined data fAddValue(iCol1,iCol2First)+fAddValue(iCol1,iCol2Last)+...+(-fSubtractValue(iCol1,iCol2First))+(-fSubtractValue(iCol1,iCol2Last))+...
        'ignoring rows with all missing values.

        Dim iMissingPairs As Integer

        'Fill in missing values.
        fMean = iMissing
        ' iMissing marks "no value yet", so the first valid difference always replaces the minimum
        ' and maximum.
        fMin = iMissing
        fMax = iMissing

        'Work it out.
        fMean = 0
        For i As Integer = iCol2First To iCol2Last
            If fAddValue(iCol1, i) = iMissing OrElse fSubtractValue(iCol1, i) = iMissing Then
                iMissingPairs += 1
            Else
                fMean = fMean + (fAddValue(iCol1, i) - fSubtractValue(iCol1, i))
                If fAddValue(iCol1, i) - fSubtractValue(iCol1, i) < fMin OrElse fMin = iMissing Then
                    fMin = fAddValue(iCol1, i) - fSubtractValue(iCol1, i)
                End If
                If fAddValue(iCol1, i) - fSubtractValue(iCol1, i) > fMax OrElse fMax = iMissing Then
                    fMax = fAddValue(iCol1, i) - fSubtractValue(iCol1, i)
                End If

            End If
        Next i
        ' When every pair is missing, this avoids dividing by zero.
        If iCol2Last - iCol2First + 1 = iMissingPairs Then
            fMean = iMissing
        Else
            fMean = fMean / (iCol2Last - iCol2First + 1 - iMissingPairs)
        End If

    End Sub

    ''' <summary>
    ''' Returns -1 when no value in the range is at least iMin.
    ''' </summary>
    Public Function i_MinNumberInSet(ByRef iNums() As Integer, ByVal iFirst As Integer, _
                                     ByVal iLast As Integer, ByVal iMin As Integer) As Integer

        'Returns the smallest number in the array iNums from iFirst to iLast which is >= iMin.

        Dim iMinNumberInSet As Integer = -1
        For i As Integer = iFirst To iLast
            If iNums(i) >= iMin Then
                If iMinNumberInSet = -1 OrElse iNums(i) < iMinNumberInSet Then
                    iMinNumberInSet = iNums(i)
                End If
            End If
        Next i
        Return iMinNumberInSet

    End Function

    ''' <summary>
    ''' Multiplies by (N - K + i) and divides by i at each step, so each intermediate result stays a
    ''' smaller binomial coefficient. For N = 5 and K = 2: step 1 gives 4, and step 2 gives 4 × 5 /
    ''' 2 = 10. When K is 0 the loop does not run and the result is 1.
    ''' </summary>
    Public Function f_NChooseK(ByVal N As Integer, ByVal K As Integer) As Double

        'Stolen from Mathworld.

        Dim fProduct As Double = 1
        For i As Integer = 1 To K
            fProduct = fProduct * (N - (K - i))
            fProduct = fProduct / i
        Next i
        Return fProduct

    End Function

    ''' <summary>
    ''' Treats the headings from iFirstCol onward as groups repeating every iColSep columns. For
    ''' each position in the first group, it extracts column 0 plus every matching column into a
    ''' file named after that heading, then averages and correlates that file and summarises the
    ''' correlations. For example, with iFirstCol 1 and headings A B A B A B in columns 1 to 6,
    ''' iColSep is 2, giving column lists "0,1,3,5" and "0,2,4,6".
    ''' </summary>
    Public Sub RandomlyAverageColumnsAndCorrelateInGroups(ByRef sInFile As String, ByVal iFirstCol As Integer, _
                                                          ByVal fMissingValue As Double, ByRef frmSearch As Search)

        'Selects columns from sInFile with the same heading and randomly averages them,
        'then calculates correlations between columns.


        Dim sHeadings() As String
        Dim iFirstGroupEnd As Integer, iFinalGroupStart As Integer
        Call FindRepeatedHeadingsInFile(sInFile, iFirstCol, sHeadings, iFirstGroupEnd, iFinalGroupStart)
        Dim j As Integer
        Dim iColSep As Integer = iFirstGroupEnd - iFirstCol + 1
        Dim sInFileSplitAndColGroups(iFirstGroupEnd) As String
        Dim sCorrsFileInGroups(iFirstGroupEnd) As String
        Dim sCorrsStatsFileInGroups(iFirstGroupEnd) As String
        Dim sColList As String
        For i As Integer = iFirstCol To iFirstGroupEnd

            sInFileSplitAndColGroups(i) = s_FilenameNewEnding(sInFile, "_" & sHeadings(i) & ".txt")
            sColList = "0"
            ' The start value works out to i. The step then picks the same position in each later
            ' group.
            For j = iFirstCol + i - iFirstCol To UBound(sHeadings) Step iColSep
                sColList = sColList & "," & j
            Next j
            Call TextProcessing.i_ExtractColsFomFile(sInFile, sColList, sInFileSplitAndColGroups(i), False)
            sCorrsFileInGroups(i) = s_FilenameNewEnding(sInFileSplitAndColGroups(i), "_corrs.txt")
            Call Stats.RandomlyAverageColumnsAndCorrelate(sInFileSplitAndColGroups(i), iFirstCol, _
                                                          fMissingValue, sCorrsFileInGroups(i), frmSearch)
            sCorrsStatsFileInGroups(i) = s_FilenameNewEnding(sInFileSplitAndColGroups(i), "_corrs_stats.txt")
            Call Stats.SummariseByColsAB(sCorrsFileInGroups(i), 2, 0, -1, -1, sCorrsStatsFileInGroups(i))
        Next i

    End Sub

    ''' <summary>
    ''' iFirstGroupEnd is set to the column just before the first repeat of the heading at
    ''' iFirstCol. If that heading never repeats, it is left unchanged. iFinalGroupStart is the last
    ''' heading index minus iFirstGroupEnd plus 1: with headings in 0 to 6 and a group end of 2, it
    ''' is 5.
    ''' </summary>
    Private Sub FindRepeatedHeadingsInFile(ByRef sInFile As String, ByVal iFirstCol As Integer, ByRef sHeadings() As String, _
                                           ByRef iFirstGroupEnd As Integer, ByRef iFinalGroupStart As Integer)

        'Finds where the heading of column iFirstCol is first repeated in the file's headings.

        sHeadings = s_FirstLineOfFileAsArray(sInFile, vbTab)
        For i As Integer = iFirstCol + 1 To UBound(sHeadings)
            If sHeadings(i) = sHeadings(iFirstCol) Then
                iFirstGroupEnd = i - 1
                Exit For
            End If
        Next i
        iFinalGroupStart = UBound(sHeadings) - iFirstGroupEnd + 1

    End Sub

End Module
