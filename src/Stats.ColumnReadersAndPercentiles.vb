' Reads tab-delimited text files whose first line holds column titles and turns chosen columns
' into arrays, summary tables and combined statistics. The reading routines fill caller-supplied
' arrays from index 1 and report how many rows they kept, and GeometricMeanAllFiles chains
' ReadColumnsOfFileIntegers, SetNegativeValuesToZero and a per-column mean for each file.
' ProportionNonzeroColsNMbyA and CountWeightedEntriesByCol both treat consecutive lines with the
' same key as one group, writing it out when the key changes and once more after the last line.
' The ranking routines pool one column from several files and report cumulative counts down the
' sorted values, while the sample routines merge means, SDs and sizes pairwise. These routines
' pass their state through parameters and files rather than shared fields.
Imports System.IO

Partial Module Stats

    '##################################################################################################
    'Time series analysis and other functions using dates
    '##################################################################################################

    Public Sub ReadDataAndDate(ByRef sSourceFile As String, ByVal iData1Col As Integer, ByVal iData2Col As Integer, ByVal iDatesCol As Integer, ByVal iDateType As Integer, ByVal bTreatMinus1AsZero As Boolean, _
     ByRef dDate() As Date, ByRef iDateLessPtr() As Integer, ByRef iDateMorePtr() As Integer, ByRef iDatesCount As Integer, ByRef fData1() As Double, ByRef fData2() As Double, ByRef iDataDate() As Integer, ByRef iDataCount As Integer)
        'minimal version of ReadIntoArray that doesn't sort the dates, unless we want to sort them all anyway, when we won't need the index
        'iDateType = 0 for the actual dates with no modification; 1 to change these dates to the first day of the year in which they were published; 2 to change them to the first day of the month

        Dim iMaxColNeeded As Integer = Math.Max(iData1Col, Math.Max(iData2Col, iDatesCol))
        ' Turns each data row into two numbers and a date slot. fData1, fData2 and iDataDate must
        ' already be sized by the caller, rows are stored from index 1, and both counts restart at
        ' zero on every call.
        iDataCount = 0
        iDatesCount = 0

        ' The first line is read and discarded as a header before the loop, so an empty or
        ' header-only file leaves both counts at zero.
        Dim sr As New StreamReader(sSourceFile)
        Try
        Dim sLine As String = sr.ReadLine
        If Not sLine Is Nothing Then
            sLine = sr.ReadLine
        End If
        Dim words() As String
        Dim dateValue As DateTime

        Do While Not sLine Is Nothing
            words = sLine.Split(CChar(vbTab))
            ' Rows with fewer fields than the highest column index asked for are skipped, so the
            ' date and both data columns can be indexed without a bounds error.
            If UBound(words) >= iMaxColNeeded Then

                'convert date to datetime
                If words(iDatesCol).Length = 4 Then
                    Try
                        dateValue = New Date(CInt(Val(words(iDatesCol))), 1, 1)
                    Catch ex As Exception
                        dateValue = New Date(1900, 1, 1)
                    End Try
                Else
                    Try
                        ' Any other text goes through DateTime.Parse with the current culture, and
                        ' .Date drops the time part so entries from the same day compare equal.
                        dateValue = DateTime.Parse(words(iDatesCol))
                        dateValue = dateValue.Date
                    Catch ex As Exception
                        dateValue = New Date(1900, 1, 1)
                    End Try
                End If

                ' Mode 1 snaps to the first day of the year: a date on day 74 gets AddDays(1 -
                ' 74), moving 73 days back to day 1, while a date already on day 1 is left alone.
                If iDateType = 1 Then
                    If dateValue.DayOfYear > 1 Then
                        dateValue = dateValue.AddDays(1 - dateValue.DayOfYear)
                    End If
                End If

                ' Mode 2 snaps to the first of the month; any other iDateType value keeps the
                ' parsed date as it is.
                If iDateType = 2 Then
                    dateValue = New DateTime(dateValue.Year, dateValue.Month, 1)
                End If

                ' The count is raised before storing, so index 0 of the output arrays is never
                ' written.
                iDataCount += 1
                Try

                    fData1(iDataCount) = Val(words(iData1Col))
                    fData2(iDataCount) = Val(words(iData2Col))

                    ' The position returned by i_GetTriePositionForDate for this date, looked up
                    ' through dDate and its less/more pointer arrays, is recorded for this row.
                    iDataDate(iDataCount) = i_GetTriePositionForDate(dateValue, dDate, iDateLessPtr, iDateMorePtr, iDatesCount, False)
                Catch ex As Exception
                    ' If any store throws, for instance because a pre-sized array has no room, the
                    ' count is taken back and the next accepted row overwrites this row's partial
                    ' values.
                    iDataCount -= 1
                End Try
            End If
            sLine = sr.ReadLine
        Loop
        Finally
            ' Closing in Finally releases the file even when reading stops partway.
            sr.Close()
        End Try

        ' Only values exactly equal to -1 become 0, and only after all rows are read; other
        ' negative values pass through.
        If bTreatMinus1AsZero Then
            Dim i As Integer
            For i = 1 To iDataCount
                If fData1(i) = -1 Then fData1(i) = 0
                If fData2(i) = -1 Then fData2(i) = 0
            Next i
        End If

    End Sub

    '##################################################################################################
    'Geometric means
    '##################################################################################################

    'the geometric mean allows us to have "n" in the denominator to deal with 0 values,
    'rather than having to use n-1 in the denominator if we wanted to use the arithmetic mean
    'this is based on logs; see p322 of Narin's User's Guide to the SCI
    'geometric mean = exp(mean(log(x+q) - q))


    Public Sub GeometricMeanAllFiles(ByRef sFileList() As String, ByRef sSourceCols As String, ByRef sSaveFile As String)
        ' Writes one table row per input file with the geometric mean of each chosen column.
        ' sSourceCols is a comma-separated list of 1-based column numbers; each file goes through
        ' ReadColumnsOfFileIntegers and SetNegativeValuesToZero before f_GeometricMean1 is called
        ' on rows 1 to iRowCount of each column.
        Const sINPUT_DELIMITER As String = ","
        Dim iMAXROWS As Integer = 10000
        Dim iFile As Integer
        Dim iCountOfFiles As Integer = UBound(sFileList)
        Dim iRowCount As Integer
        ' Trimming commas first means a list such as ",3,5," yields just the entries 3 and 5
        ' rather than empty ones.
        Dim sColNames() As String = sSourceCols.Trim(CChar(sINPUT_DELIMITER)).Split(CChar(sINPUT_DELIMITER))

        Dim iCols(UBound(sColNames)) As Integer
        Dim c, r As Integer

        For c = 0 To UBound(sColNames)
            ' Column numbers typed by the user are 1-based while split fields are 0-based, so "3"
            ' becomes field index 2.
            iCols(c) = CInt(Val(sColNames(c)) - 1)
        Next c

        ' Starts with room for 10000 rows; because data and iMAXROWS are both passed by reference,
        ' the reader can swap in a larger array and the enlarged size carries over to later files.
        Dim data(iMAXROWS, UBound(sColNames)) As Integer

        ' Titles come from the first file only, so all files are expected to share its column
        ' layout.
        Dim sLine As String = s_FirstLineOfFile(sFileList(0))
        Application.DoEvents()

        Dim words() As String = sLine.Split(CChar(vbTab))

        ' The True argument opens sSaveFile for appending, so repeated runs add a fresh header and
        ' rows after any existing contents.
        Dim sw As New StreamWriter(sSaveFile, True)
        Try
        sw.Write("File" & vbTab & "Records")
        For c = 0 To UBound(sColNames)
            sw.Write(vbTab & words(iCols(c)))
        Next c
        sw.WriteLine()

        For r = 0 To iCountOfFiles
            ReadColumnsOfFileIntegers(sFileList(r), iCols, iMAXROWS, data, iRowCount)
            ' Negative cells become 0 across rows 0 to iRowCount before the means are taken.
            SetNegativeValuesToZero(data, iRowCount, UBound(iCols))
            sw.Write(sFileList(r) & vbTab & iRowCount)
            For c = 0 To UBound(sColNames)
                sw.Write(vbTab & Format(f_GeometricMean1(data, c, 1, iRowCount), "0.000"))
            Next c
            sw.WriteLine()
        Next r

        Finally
            sw.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Fills iData from row 1 with integer values of the columns listed in iCols, one output column
    ''' per iCols entry, skipping the header and blank lines. Only the last entry of iCols is
    ''' compared with the field count, so the columns are expected in ascending order. Val then CInt
    ''' turns "12.6" into 13 and text without a leading number into 0.
    ''' </summary>
    Public Sub ReadColumnsOfFileIntegers(ByRef sFilename As String, ByRef iCols() As Integer, ByRef iMaxRows As Integer, ByRef iData(,) As Integer, ByRef iLastRow As Integer)
        Const sFILE_DELIMITER As String = vbTab
        Dim iCol As Integer
        Dim sLine As String
        Dim words() As String
        iLastRow = 0
        Dim sr As New StreamReader(sFilename)
        sLine = sr.ReadLine()
        If sLine IsNot Nothing Then sLine = sr.ReadLine()
        Do While sLine IsNot Nothing
            If sLine <> "" Then
                words = sLine.Split(CChar(sFILE_DELIMITER))
                If UBound(words) >= iCols(UBound(iCols)) Then
                    iLastRow += 1
                    ' When a row reaches the last allocated index the first dimension is doubled.
                    ' Array.Copy copies the flattened row-major contents, and since the column
                    ' count is unchanged each cell keeps its row and column in the larger array.
                    ' This relies on iMaxRows matching the array's first upper bound, and being
                    ' ByRef lets the caller see the new size.
                    If iLastRow = iMaxRows Then
                        iMaxRows *= 2
                        Dim iNewData(iMaxRows, UBound(iData, 2)) As Integer
                        Array.Copy(iData, iNewData, iData.Length)
                        iData = iNewData
                    End If
                    For iCol = 0 To UBound(iCols)
                        iData(iLastRow, iCol) = CInt(Val(words(iCols(iCol))))
                    Next iCol
                End If
            End If
            sLine = sr.ReadLine()
        Loop
        sr.Close()
    End Sub

    ''' <summary>
    ''' Reads the listed columns as Doubles from row 1 onward, growing the array the same way as
    ''' ReadColumnsOfFileIntegers. With bCompleteRowsOnly, rows whose field count differs from the
    ''' header's are skipped; empty cells become 0 or fMissing depending on bBlanksAreZero.
    ''' </summary>
    Public Sub ReadColumnsOfFileDouble(ByRef sFilename As String, ByRef iCols() As Integer, ByRef iMaxRows As Integer, ByRef fData(,) As Double, ByRef iLastRow As Integer, ByVal bCompleteRowsOnly As Boolean, ByVal bBlanksAreZero As Boolean, ByVal fMissing As Double)
        Const sFILE_DELIMITER As String = vbTab
        Dim iCol As Integer
        Dim sLine As String
        Dim words() As String
        iLastRow = 0
        Dim sr As New StreamReader(sFilename)
        sLine = sr.ReadLine()
        Dim iNumCols As Integer
        If sLine IsNot Nothing Then
            ' iNumCols holds the header's highest field index, e.g. 9 for ten tab-separated
            ' titles, and is compared with each row's UBound.
            iNumCols = UBound(sLine.Split(CChar(sFILE_DELIMITER)))
            sLine = sr.ReadLine()
        End If
        Do While sLine IsNot Nothing
            If sLine <> "" Then
                words = sLine.Split(CChar(sFILE_DELIMITER))
                If Not bCompleteRowsOnly OrElse UBound(words) = iNumCols Then
                    If UBound(words) >= iCols(UBound(iCols)) Then
                        iLastRow += 1
                        If iLastRow = iMaxRows Then
                            iMaxRows *= 2
                            Dim fNewData(iMaxRows, UBound(fData, 2)) As Double
                            Array.Copy(fData, fNewData, fData.Length)
                            fData = fNewData
                        End If
                        For iCol = 0 To UBound(iCols)
                            ' Non-empty text passes through Val, which reads a leading number and
                            ' gives 0 for text without one, so "abc" is stored as 0 rather than
                            ' fMissing.
                            If words(iCols(iCol)) <> "" Then
                                Try
                                    fData(iLastRow, iCol) = Val(words(iCols(iCol)))
                                Catch ex As Exception
                                    fData(iLastRow, iCol) = fMissing
                                End Try
                            Else
                                If bBlanksAreZero Then
                                    fData(iLastRow, iCol) = 0
                                Else
                                    fData(iLastRow, iCol) = fMissing
                                End If
                            End If
                        Next iCol
                    End If
                End If
            End If
            sLine = sr.ReadLine()
        Loop
        sr.Close()

    End Sub

    ''' <summary>
    ''' Reads two text columns and builds an index over column 1. iCol1Index is filled with
    ''' 1..iRowCount and passed to QuickSortStringsViaIndex over positions 1 to iRowCount; element 0
    ''' is unused.
    ''' </summary>
    Public Sub ReadTwoStringColumnsIndexedSortFirst(ByRef sFilename As String, ByVal bSkipFirstLine As Boolean, ByRef iCol1 As Integer, ByRef iCol2 As Integer, ByRef sCol1() As String, ByRef iCol1Index() As Integer, ByRef sCol2() As String, ByVal bCol1ToLowerCase As Boolean, ByRef iRowCount As Integer)

        ReadTwoStringColumns(sFilename, bSkipFirstLine, bCol1ToLowerCase, iCol1, iCol2, sCol1, sCol2, iRowCount)
        ' ReDim discards any index the caller passed in.
        ReDim iCol1Index(iRowCount)
        Dim i As Integer
        For i = 1 To iRowCount
            iCol1Index(i) = i
        Next i

        QuickSortStringsViaIndex(sCol1, iCol1Index, 1, iRowCount)

    End Sub

    ''' <summary>
    ''' Sizes both arrays from a line count of the file plus one, then resets the count and refills
    ''' it with only the rows kept. Rows are stored from index 1; blank lines and lines lacking the
    ''' higher of the two columns are skipped, and bSkipFirstLine decides whether the first line is
    ''' a header.
    ''' </summary>
    Public Sub ReadTwoStringColumns(ByRef sFilename As String, ByVal bSkipFirstLine As Boolean, ByVal bCol1ToLowerCase As Boolean, ByRef iCol1 As Integer, ByRef iCol2 As Integer, ByRef sCol1() As String, ByRef sCol2() As String, ByRef iRowCount As Integer)

        iRowCount = i_CountLinesInFile(sFilename, False) + 1
        ' DoEvents lets the window handle pending messages between the counting pass and the
        ' reading pass.
        Application.DoEvents()
        ReDim sCol1(iRowCount)
        ReDim sCol2(iRowCount)
        Dim sLine As String
        Dim words() As String
        Dim iMaxColNeeded As Integer = Math.Max(iCol1, iCol2)

        iRowCount = 0

        Dim sr As New StreamReader(sFilename)
        sLine = sr.ReadLine
        If bSkipFirstLine AndAlso Not sLine Is Nothing Then
            sLine = sr.ReadLine
        End If

        Do While Not sLine Is Nothing
            If sLine <> "" Then
                words = sLine.Split(CChar(vbTab))
                If UBound(words) >= iMaxColNeeded Then
                    iRowCount += 1
                    If bCol1ToLowerCase Then
                        ' Only column 1 is lower-cased and trimmed, so sorting and matching on it
                        ' ignore case and surrounding spaces; column 2 is stored exactly as read.
                        sCol1(iRowCount) = words(iCol1).ToLower.Trim
                    Else
                        sCol1(iRowCount) = words(iCol1)
                    End If
                    sCol2(iRowCount) = words(iCol2)
                End If
            End If
            sLine = sr.ReadLine
        Loop
        sr.Close()


    End Sub

    ''' <summary>
    ''' Both bounds are inclusive and row 0 is included, so callers pass the last used row and last
    ''' column index, not counts.
    ''' </summary>
    Public Sub SetNegativeValuesToZero(ByRef iData(,) As Integer, ByVal iLastRow As Integer, ByVal iLastCol As Integer)
        'set map negative values to zero (some negative values e.g. -1 are used to denote missing data)
        Dim r, c As Integer
        For r = 0 To iLastRow
            For c = 0 To iLastCol
                If iData(r, c) < 0 Then iData(r, c) = 0
            Next c
        Next r
    End Sub

    '##################################################################################################
    'Generate statistics on the proportions of pairs of cols in a file which are nonzero
    '##################################################################################################

    Public Sub ProportionNonzeroColsNMbyA(ByRef sInfile As String, ByVal iTextCol As Integer, ByVal iFirstNumbersCol As Integer, ByVal iLastNumbersCol As Integer, ByRef sSaveFile As String)
        'for a given text (e.g. set of Ps), and a group of cols of N (e.g. number of documents by unit) and B (e.g. number of ref links to countries that document makes),
        'work out the propn of lines of the file for which each B is nonzero

        Dim sr As New StreamReader(sInfile)
        ' Groups consecutive lines sharing the text column value and writes one row per group: its
        ' size, how many lines have a nonzero value in each numeric column, those counts over the
        ' size, and how many lines have any nonzero numeric column. Input is expected sorted by
        ' the text column, since a value that reappears after another starts a new group.
        Dim sLine As String = sr.ReadLine
        ' Comparing a String with Nothing by = is also true for an empty string, so a missing or
        ' blank first line ends the routine before the output file is created.
        If sLine = Nothing Then
            sr.Close()
            Exit Sub
        End If

        Dim words() As String = sLine.Split(CChar(vbTab))
        sLine = sr.ReadLine

        Dim sFirstTextCol As String = ""
        ' One counter per numeric column, indexed from 0 by offset from iFirstNumbersCol.
        Dim iNumberNonZero(iLastNumbersCol - iFirstNumbersCol) As Integer
        Dim bAnyNonZero As Boolean = False
        Dim c As Integer

        Dim iSeriesSizeN As Integer
        Dim iSeriesSizeNonZeroB As Integer

        Dim sw As New StreamWriter(sSaveFile)

        'print col headers
        sw.Write(words(iTextCol) & vbTab & "TextCount")
        For c = 0 To iLastNumbersCol - iFirstNumbersCol
            sw.Write(vbTab & words(iFirstNumbersCol + c))
        Next c
        For c = 0 To iLastNumbersCol - iFirstNumbersCol
            sw.Write(vbTab & words(iFirstNumbersCol + c) & "_p")
        Next c
        sw.WriteLine(vbTab & "AnyNonZero" & vbTab & "AnyNonZero_p")

        Do While sLine IsNot Nothing

            'split line
            words = sLine.Split(CChar(vbTab))

            ' Lines too short to hold the last numeric column are ignored and do not affect
            ' grouping.
            If UBound(words) >= iLastNumbersCol Then

                If words(iTextCol) <> sFirstTextCol Then
                    ' The size check stops an empty group being written when the first line's key
                    ' differs from the initial group key.
                    If iSeriesSizeN > 0 Then
                        'save properties of group
                        sw.Write(sFirstTextCol & vbTab & iSeriesSizeN)
                        For c = 0 To iLastNumbersCol - iFirstNumbersCol
                            sw.Write(vbTab & iNumberNonZero(c))
                        Next c
                        For c = 0 To iLastNumbersCol - iFirstNumbersCol
                            ' Worked example: a group of 4 lines where this column is nonzero on 3
                            ' of them writes 3 and then 0.7500.
                            sw.Write(vbTab & Format(iNumberNonZero(c) / iSeriesSizeN, "0.0000"))
                        Next c
                        sw.WriteLine(vbTab & iSeriesSizeNonZeroB & vbTab & Format(iSeriesSizeNonZeroB / iSeriesSizeN, "0.0000"))
                        'now re-initialise
                        For c = 0 To iLastNumbersCol - iFirstNumbersCol
                            iNumberNonZero(c) = 0
                        Next c
                        iSeriesSizeN = 0
                        iSeriesSizeNonZeroB = 0
                    End If
                    sFirstTextCol = words(iTextCol)
                End If

                'increment size of group
                iSeriesSizeN += 1

                bAnyNonZero = False
                ' c runs over actual field indexes, so the counter index is shifted back by
                ' iFirstNumbersCol.
                For c = iFirstNumbersCol To iLastNumbersCol
                    Try
                        ' Val gives 0 for blank or non-numeric fields, so those count as zero.
                        If Val(words(c)) <> 0 Then
                            iNumberNonZero(c - iFirstNumbersCol) += 1
                            bAnyNonZero = True

                        End If
                    Catch ex As Exception

                    End Try
                Next c
                ' A line counts once toward the any-nonzero total however many of its columns are
                ' nonzero.
                If bAnyNonZero Then
                    iSeriesSizeNonZeroB += 1
                End If

            End If

            sLine = sr.ReadLine
        Loop
        ' The last group has no following key change, so it is written here after the loop.
        If iSeriesSizeN > 0 Then
            'save properties of group
            sw.Write(sFirstTextCol & vbTab & iSeriesSizeN)
            For c = 0 To iLastNumbersCol - iFirstNumbersCol
                sw.Write(vbTab & iNumberNonZero(c))
            Next c
            For c = 0 To iLastNumbersCol - iFirstNumbersCol
                sw.Write(vbTab & Format(iNumberNonZero(c) / iSeriesSizeN, "0.0000"))
            Next c
            sw.WriteLine(vbTab & iSeriesSizeNonZeroB & vbTab & Format(iSeriesSizeNonZeroB / iSeriesSizeN, "0.0000"))
        End If

        sr.Close()
        sw.Close()

    End Sub

    '##################################################################################################
    'rank indicators and measures of administrative similarity
    '##################################################################################################

    Public Sub RankIndicatorInMultipleFilesAndReportPercentilesByYear(ByRef sFiles() As String, ByVal iIndicatorColumn As Integer, ByVal iYearColumn As Integer, ByRef sSaveFile As String, ByRef frmSearch As Search)

        'first split each of the files into years (using the routine to select files based on the text in one column)
        Dim c As Integer
        ' Splits each input file by the year column through SplitFileBasedOnCol into pieces named
        ' from the input's base name plus "Yr", then finds the first file's year pieces in its
        ' folder and ranks each year across all files with
        ' RankIndicatorInMultipleFilesAndReportPercentiles. Each year's file list reuses the first
        ' file's suffix for every input, so the pieces must be named alike across files.
        Dim sSelectText As String
        Const sYear As String = ""
        Const sNotText As String = ""
        Dim bCaseSensitive As Boolean = False
        Dim bExcludeTextNot As Boolean = False
        Dim iExcludeTextNotCol As Integer = -1
        Dim bAddNumbersToFilenames As Boolean = True
        Const sExtension As String = ""
        For c = 0 To UBound(sFiles)
            'SplitFileBasedOnCol(ref sInFile as String, iSelectTextCol as integer, ref sSelectText as String, _
            '                    ref sNotText as String, bExcludeTextNot as Boolean, bCaseSensitive as Boolean, _
            '                    iExcludeTextNotCol as Integer, bAddNumbersToFilenames as Boolean, ref sExtension as String, _
            '                    ref sSaveToBeginningOfFilename as String, ref sOutputFile1 as String, ref frmSearch as Search)
            SplitFileBasedOnCol(sFiles(c), iYearColumn, sYear, sNotText, bExcludeTextNot, bCaseSensitive, iExcludeTextNotCol, bAddNumbersToFilenames, sExtension, s_ChopFileNameExtension(sFiles(c)) & "Yr.txt", sSelectText, frmSearch)
        Next c

        'get list of files
        Dim sFolder As String = s_FolderOfFile(sFiles(0))
        Dim sYearFile As String = s_ChopFileNameExtension(s_FileNameOfFile(sFiles(0))) & "Yr*.txt"
        Dim sDirectoryList() As String = Directory.GetFiles(sFolder, sYearFile)
        Dim sYrText As String
        Dim y As Integer
        Dim f As Integer
        Dim sFilesWithinYear(UBound(sFiles)) As String

        'calculate rankings and percentiles for each year in turn
        For y = 0 To UBound(sDirectoryList)
            ' The last 11 characters of each found path are taken as the year suffix, so the split
            ' must produce suffixes of exactly that length.
            sYrText = sDirectoryList(y).Substring(sDirectoryList(y).Length - 11)
            For f = 0 To UBound(sFiles)
                ' The same suffix is appended to every input's base name, so that year's piece
                ' must exist for each input file.
                sFilesWithinYear(f) = s_ChopFileNameExtension(sFiles(f)) & sYrText
            Next f
            ' Each year's results go to a file named from sSaveFile's base plus the same suffix.
            RankIndicatorInMultipleFilesAndReportPercentiles(sFilesWithinYear, iIndicatorColumn, s_ChopFileNameExtension(sSaveFile) & sYrText)
        Next y

    End Sub

    ''' <summary>
    ''' Pools the indicator column from every file, orders the values from highest to lowest and
    ''' walks down them keeping a running count per file. At each change of value it writes those
    ''' counts, their total, the total as a share of all values, each file's share of the total and
    ''' the value, so a row describes everything at or above that value.
    ''' </summary>
    Public Sub RankIndicatorInMultipleFilesAndReportPercentiles(ByRef sFiles() As String, ByVal iIndicatorColumn As Integer, ByRef sSaveFile As String)

        'works on the assumption that whole of each of the *country specific documents* can be loaded into data arrays

        Dim i, f, n As Integer
        Dim iRankTotalCount(UBound(sFiles)) As Integer
        Dim sLine, sIndicatorName As String

        Dim words() As String
        Dim sr As StreamReader
        Dim iLinesInFile As Integer
        Dim dLinesInFiles As Integer
        Dim fAllData() As Double
        Dim iAllDataFile() As Integer
        Dim iAllDataPt() As Integer


        'count total number of records on all pno files
        For f = 0 To UBound(sFiles)
            ' Line counts, headers included, size the pooled arrays, giving room for every data
            ' row.
            iLinesInFile = i_CountLinesInFile(sFiles(f), False)
            dLinesInFiles += iLinesInFile
        Next f

        'set up matrices
        ReDim fAllData(dLinesInFiles)
        ReDim iAllDataFile(dLinesInFiles)
        ReDim iAllDataPt(dLinesInFiles)

        'read in the required data
        For f = 0 To UBound(sFiles)
            sr = New StreamReader(sFiles(f))

            sLine = sr.ReadLine
            ' Each header is split, but only the first file's title for the indicator column is
            ' kept.
            words = sLine.Split(CChar(vbTab))

            sLine = sr.ReadLine
            If f = 0 Then
                sIndicatorName = words(iIndicatorColumn)
            End If
            Do While Not sLine Is Nothing
                words = sLine.Split(CChar(vbTab))
                If UBound(words) >= iIndicatorColumn Then
                    ' n runs across all files, so slots 1 to n hold every usable value and
                    ' iAllDataFile records which file each came from.
                    n += 1
                    fAllData(n) = Val(words(iIndicatorColumn))
                    iAllDataFile(n) = f
                End If
                sLine = sr.ReadLine
            Loop
            sr.Close()
            Application.DoEvents()
        Next f

        'list pno in sorted order
        For i = 1 To n
            ' The index starts as 1..n and is passed with fAllData to
            ' QuickSortNumbersDescendingViaIndex; the loop below then reads each value as
            ' fAllData(iAllDataPt(i)).
            iAllDataPt(i) = i
        Next i
        QuickSortNumbersDescendingViaIndex(fAllData, iAllDataPt, 1, n)

        Dim sw As New StreamWriter(sSaveFile)

        'print everything out
        For f = 0 To UBound(sFiles)
            ' File names appear twice in the header: once above the running counts and once above
            ' the per-file shares.
            sw.Write(sFiles(f) & vbTab)
        Next f
        sw.Write("Total" & vbTab)
        sw.Write("Proportion" & vbTab)
        For f = 0 To UBound(sFiles)
            sw.Write(sFiles(f) & vbTab)
        Next f
        sw.WriteLine(sIndicatorName)

        Dim iTotal As Integer
        For i = 1 To n
            iRankTotalCount(iAllDataFile(iAllDataPt(i))) += 1
            ' Tied values give one row, written at the last of the tie. Example: file A holds 5
            ' and 3, file B holds 5 and 1, so n = 4; after both 5s the row is 1, 1, 2, 0.500000,
            ' 0.500000, 0.500000, 5.000000; after 3 it is 2, 1, 3, 0.750000, 0.666667, 0.333333,
            ' 3.000000; at the end 2, 2, 4, 1.000000, 0.500000, 0.500000, 1.000000.
            If fAllData(iAllDataPt(i)) <> fAllData(iAllDataPt(i + 1)) OrElse i = n Then
                iTotal = 0
                'set up the line of results
                For f = 0 To UBound(sFiles)
                    sw.Write(iRankTotalCount(f) & vbTab)
                    iTotal += iRankTotalCount(f)
                Next f
                sw.Write(iTotal & vbTab & Format(iTotal / n, "0.000000") & vbTab)
                For f = 0 To UBound(sFiles)
                    sw.Write(Format(iRankTotalCount(f) / iTotal, "0.000000") & vbTab)
                Next f
                sw.WriteLine(Format(fAllData(iAllDataPt(i)), "0.000000"))
            End If
        Next i
        sw.Close()

    End Sub

    '##################################################################################################
    'Generic routines for combining sample means, SDs, and Ns; added to give overall SD for BEI calculations by Journal & Subject
    '##################################################################################################

    Public Function f_CombinedSampleDeviation(ByVal fMean1 As Double, ByVal fMean2 As Double, ByVal fSD1 As Double, ByVal fsd2 As Double, ByVal iN1 As Integer, ByVal iN2 As Integer) As Double

        ' Gives the sample SD of two merged samples from only their means, SDs and sizes. Each
        ' sample's sum of squares is rebuilt as (n-1)·SD² + n·mean², the two are added, and N·M²
        ' for the merged mean M is subtracted before dividing by N-1. Example: {1,3} and {5,7}
        ' have means 2 and 6, SD √2 and n 2; the sums total 84, M = 4, giving √((84 - 64) / 3) ≈
        ' 2.582.
        Dim fCombinedSamplesSEmb4 As Double
        Dim fCombinedSamplesMean As Double

        'if one of the sample sizes is < 2, then the SD won't be defined
        If iN2 < 2 Then
            Return fSD1
        ElseIf iN1 < 2 Then
            Return fsd2
        End If

        fCombinedSamplesSEmb4 = (iN1 - 1) * fSD1 * fSD1 + iN1 * fMean1 * fMean1
        fCombinedSamplesSEmb4 = fCombinedSamplesSEmb4 + (iN2 - 1) * fsd2 * fsd2 + iN2 * fMean2 * fMean2

        fCombinedSamplesMean = (fMean1 * iN1 + fMean2 * iN2) / (iN1 + iN2)

        Return Math.Sqrt((fCombinedSamplesSEmb4 - (iN1 + iN2) * fCombinedSamplesMean * fCombinedSamplesMean) / (iN1 + iN2 - 1))

    End Function

    ''' <summary>
    ''' Merges two samples' mean, SD and size with the same sum-of-squares identity as
    ''' f_CombinedSampleDeviation, returning all three through ByRef outputs. The inputs are ByVal
    ''' copies, so a caller may pass the same variables as inputs and outputs.
    ''' </summary>
    Public Sub CombineTwoSamples(ByVal fMean1 As Double, ByVal fMean2 As Double, ByVal fSD1 As Double, ByVal fSD2 As Double, ByVal iN1 As Integer, ByVal iN2 As Integer, _
                                 ByRef fMeanCombined As Double, ByRef fSDCombined As Double, ByRef iNCombined As Integer)

        Dim fCombinedSamplesSEmb4 As Double

        iNCombined = iN1 + iN2

        'if one of the samples sizes is < 2, then the SD won't be defined
        If iN1 < 2 Then
            fMeanCombined = fMean2
            fSDCombined = fSD2
        ElseIf iN2 < 2 Then
            fMeanCombined = fMean1
            fSDCombined = fSD1
        Else
            ' Weighted by size: means 2 and 6 with sizes 3 and 1 give (6 + 6) / 4 = 3.
            fMeanCombined = (fMean1 * iN1 + fMean2 * iN2) / iNCombined    'fMeanCombined now contains the mean of the combined samples
            'add for bootstrapping for significance tests
            fCombinedSamplesSEmb4 = (iN1 - 1) * fSD1 * fSD1 + iN1 * fMean1 * fMean1
            fCombinedSamplesSEmb4 = fCombinedSamplesSEmb4 + (iN2 - 1) * fSD2 * fSD2 + iN2 * fMean2 * fMean2
            fSDCombined = Math.Sqrt((fCombinedSamplesSEmb4 - iNCombined * fMeanCombined * fMeanCombined) / (iNCombined - 1))
        End If

    End Sub

    ''' <summary>
    ''' Folds samples iFirstSample to iLastSample into one, left to right, feeding the running mean,
    ''' SD and size back into CombineTwoSamples each time. Because its inputs are ByVal, reusing the
    ''' output variables as inputs works; with iLastSample equal to iFirstSample the first sample
    ''' comes back unchanged.
    ''' </summary>
    Public Sub CombineMutipleSamples(ByVal fMean() As Double, ByVal fSD() As Double, ByRef iSampleSize() As Integer, ByVal iFirstSample As Integer, ByVal iLastSample As Integer, _
                                     ByRef fMeanCombined As Double, ByRef fSDCombined As Double, ByRef iNCombined As Integer)

        Dim a As Integer

        fMeanCombined = fMean(iFirstSample)
        fSDCombined = fSD(iFirstSample)
        iNCombined = iSampleSize(iFirstSample)

        For a = iFirstSample + 1 To iLastSample
            CombineTwoSamples(fMeanCombined, fMean(a), fSDCombined, fSD(a), iNCombined, iSampleSize(a), fMeanCombined, fSDCombined, iNCombined)
        Next a

    End Sub

    '##################################################################################################
    'Set up Spearman correlation calculations
    '##################################################################################################

    Public Sub ChooseCalculateSpearmanColumns(ByRef sInputFile As String, ByRef iCitationCol As Integer, ByRef iAltmetricCol As Integer, ByRef iYearCol As Integer, ByRef iJournalCol As Integer, ByRef iSubTypeCol As Integer, ByRef sDocumentType As String)
        'allow user select of which cols in files to use, and if more than 1 then allow successive loops

        Dim sHeaders As String
        ' Sets the column numbers and document type either from a preset picked by number or by
        ' asking for each column, showing the header text in each prompt so columns can be picked
        ' by position.
        Dim bDoneFromScopus As Boolean

        'set columns to take for referencing years; depends on data source
        sHeaders = s_ColumnHeaders(sInputFile, 0, 13, 150)
        bDoneFromScopus = False
        ' Val turns the reply into a number; cancelling or typing text gives 0, which falls to
        ' Case Else and keeps the passed-in values.
        Select Case Val(InputBox("Is your file saved from (1) Web of Science, (2) Scopus Api, (3) Mendeley with Scopus Api - and accept defaults, (4) Scopus with Microsoft Academic, or (5) other?", , "3"))
            ' Choice 1 has no preset but still leads to the column prompts below, with the
            ' passed-in values as defaults.
            Case 1
            Case 2
                iCitationCol = 14
                iAltmetricCol = 40
                iYearCol = 11
                iJournalCol = 3
                iSubTypeCol = 9
                sDocumentType = "Article"
            ' Only choice 3 skips the prompts; choice 2 loads the same preset and then lets each
            ' value be changed.
            Case 3
                iCitationCol = 14
                iAltmetricCol = 40
                iYearCol = 11
                iJournalCol = 3
                iSubTypeCol = 9
                sDocumentType = "Article"
                bDoneFromScopus = True
            Case 4
                iCitationCol = 15
                iAltmetricCol = 39
                iYearCol = 11
                iJournalCol = 4
                iSubTypeCol = 10
                sDocumentType = "Article"
            Case Else
                'leave the column specifications as they are for any other source
        End Select
        If bDoneFromScopus = False Then
            ' Each prompt shows the current value as its default, so accepting keeps a preset;
            ' non-numeric replies become 0.
            iCitationCol = CInt(Val(InputBox("Which column contains the citation counts?" & vbNewLine & sHeaders, , iCitationCol)))
            iAltmetricCol = CInt(Val(InputBox("Which column contains the altmetric/other counts?" & vbNewLine & sHeaders, , iAltmetricCol)))
            iJournalCol = CInt(Val(InputBox("Which column contains the journal names? (enter 0 to ignore)" & vbNewLine & sHeaders, , iJournalCol)))
            iYearCol = CInt(Val(InputBox("Which column contains the publication year or date?  (enter 0 to ignore)" & vbNewLine & sHeaders, , iYearCol)))
            iSubTypeCol = CInt(Val(InputBox("Which column contains the publication subtype (e.g., Article, editorial etc.) if used? (enter 0 to ignore)" & vbNewLine & sHeaders, , iSubTypeCol)))
            ' The subtype prompt appears only when a subtype column was chosen; several subtypes
            ' may be given separated by |.
            If iSubTypeCol > 0 Then
                sDocumentType = InputBox("Which document subtypes should be included? (enter nothing to ignore; if more than one, separate them by | characters)", , sDocumentType)
            End If
        End If


    End Sub

    '##################################################################################################
    'Count weighted entries by col
    '##################################################################################################


    Public Sub CountWeightedEntriesByCol(ByRef sInputFile As String, ByVal iMainCol As Integer, ByVal iSecondaryCol As Integer, ByVal iWeightsCol As Integer, ByRef sSaveFile As String)

        'for each main col, work out how many times each entry in the secondary files appears, and report the weighted count in the weights file
        Const iMAXUNIQUEENTRIES As Integer = 1000
        ' For each run of consecutive lines sharing the main column value, sums the weights column
        ' per distinct secondary value and writes one line per run through
        ' PrintWeightedEntriesInLine. Input is expected sorted by the main column; a value that
        ' comes back later starts a separate run.
        Dim iSecondaryItemNames(iMAXUNIQUEENTRIES) As String
        Dim dSecondaryItemWeightedSum(iMAXUNIQUEENTRIES) As Double
        Dim iSecondaryItemCount As Integer
        Dim i As Integer
        Dim sr As New StreamReader(sInputFile)
        Dim sw As New StreamWriter(sSaveFile)
        Dim sLine As String
        Dim words() As String
        Dim sCurrentMain As String
        Dim bNameAlreadyFound As Boolean

        sw.WriteLine("Item" & vbTab & "Fields" & vbTab & "Weighted sum" & vbTab & "Field|Sum")

        sLine = sr.ReadLine
        If Not sLine Is Nothing Then
            sLine = sr.ReadLine
        End If
        sCurrentMain = ""
        Do While sLine IsNot Nothing
            words = sLine.Split(CChar(vbTab))
            ' Only the weights column is checked against the field count, so iMainCol and
            ' iSecondaryCol are expected not to exceed iWeightsCol.
            If UBound(words) >= iWeightsCol Then
                If sCurrentMain <> words(iMainCol) Then
                    'change of group
                    If iSecondaryItemCount > 0 Then PrintWeightedEntriesInLine(sCurrentMain, iSecondaryItemNames, dSecondaryItemWeightedSum, iSecondaryItemCount, sw)
                    sCurrentMain = words(iMainCol)
                    ' Resetting just the count is enough, since slots are overwritten as new names
                    ' are added.
                    iSecondaryItemCount = 0
                End If
                bNameAlreadyFound = False
                ' Linear search over names already seen in this run; matching is exact and
                ' case-sensitive, and slots run from 1 with room for 1000 distinct names per run.
                For i = 1 To iSecondaryItemCount
                    If words(iSecondaryCol) = iSecondaryItemNames(i) Then
                        dSecondaryItemWeightedSum(i) += Val(words(iWeightsCol))
                        bNameAlreadyFound = True
                        Exit For
                    End If
                Next i
                ' Example: lines (X, a, 2), (X, b, 5), (X, a, 1) leave a with 3 and b with 5 for
                ' main value X.
                If Not bNameAlreadyFound Then
                    'a new name of a secondary item
                    iSecondaryItemCount += 1
                    iSecondaryItemNames(iSecondaryItemCount) = words(iSecondaryCol)
                    dSecondaryItemWeightedSum(iSecondaryItemCount) = Val(words(iWeightsCol))
                End If
            End If
            sLine = sr.ReadLine
        Loop

        'final line in file
        If iSecondaryItemCount > 0 Then PrintWeightedEntriesInLine(sCurrentMain, iSecondaryItemNames, dSecondaryItemWeightedSum, iSecondaryItemCount, sw)

        sr.Close()
        sw.Close()

    End Sub

    ''' <summary>
    ''' Writes the main value, the number of distinct secondary items and their total weight, then
    ''' name and weight pairs. With more than one item, an index over slots 1..n is passed to
    ''' QuickSortDoubleViaIndex and read from its last position down to its first. Continuing the
    ''' example, X gives X, 2, 8.000 followed by the pairs for a and b.
    ''' </summary>
    Private Sub PrintWeightedEntriesInLine(ByRef sCurrentMain As String, ByRef sSecondary() As String, ByRef fSecondaryWeightSum() As Double, _
                                           ByVal iSecondaryCount As Integer, ByRef swOut As StreamWriter)

        Dim iSort() As Integer
        Dim i As Integer
        Dim fTotalSum As Double

        ' A single item is written directly without sorting, its weight serving as the total.
        If iSecondaryCount = 1 Then
            swOut.WriteLine(sCurrentMain & vbTab & 1 & vbTab & Format(fSecondaryWeightSum(1), "0.000") & vbTab & sSecondary(1) & vbTab & Format(fSecondaryWeightSum(1), "0.000"))
        Else
            'we need to sort the secondary items
            ReDim iSort(iSecondaryCount)
            For i = 1 To iSecondaryCount
                iSort(i) = i
                fTotalSum += fSecondaryWeightSum(i)
            Next i
            QuickSortDoubleViaIndex(fSecondaryWeightSum, iSort, 1, iSecondaryCount)
            swOut.Write(sCurrentMain & vbTab & iSecondaryCount & vbTab & Format(fTotalSum, "0.000"))
            For i = iSecondaryCount To 1 Step -1
                swOut.Write(vbTab & sSecondary(iSort(i)) & vbTab & Format(fSecondaryWeightSum(iSort(i)), "0.000"))
            Next i
            swOut.WriteLine()
        End If
    End Sub

End Module
