Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports System.IO
Imports Microsoft.VisualBasic

Partial Module TextProcessing

#Region "Divide text"


    ''' <summary>
    ''' Writes about half of the non-empty data lines, chosen at random, to sFile1Out and the rest
    ''' to sFile2Out, and returns a two-line summary of how many lines went to each file. With
    ''' bIgnoreHeader the header is dropped from both outputs rather than copied.
    ''' </summary>
    Function s_SplitFileInTwoRandomly(ByRef sSourceFile As String, ByVal bIgnoreHeader As Boolean, ByRef sFile1Out As String, ByRef sFile2Out As String) As String
        Dim sLine As String
        Dim i As Integer, iLineCountFile1 As Integer, iLineCountFile2 As Integer
        Dim iLineCount As Integer = i_CountLinesInFile(sSourceFile, True)
        ' The count holds the first line, so an ignored header is taken off to leave one random
        ' rank per data line.
        If bIgnoreHeader = True Then iLineCount = iLineCount - 1
        ' fRND and iIndexOne are used from index 1, so element 0 is spare; fRND holds one random
        ' key per line, and iIndexOne starts as 1 to iLineCount so that sorting carries the ranks
        ' along with the keys.
        Dim fRND() As Single
        ReDim fRND(iLineCount)
        Dim iIndexOne() As Integer
        ReDim iIndexOne(iLineCount)
        ' Randomize seeds Rnd from the system timer, so each call gives a different split.
        Call Randomize()
        For i = 1 To iLineCount
            fRND(i) = VBMath.Rnd()
            iIndexOne(i) = i
        Next
        Call QuickSortSingleViaIndex(fRND, iIndexOne, 1, iLineCount)
        Dim srIn As New StreamReader(sSourceFile)
        Dim swFile1 As New StreamWriter(sFile1Out)
        Dim swFile2 As New StreamWriter(sFile2Out)
        ' i now counts the non-empty data lines read so far and picks each line's entry in
        ' iIndexOne.
        i = 0
        sLine = srIn.ReadLine
        If Not sLine Is Nothing Then
            If bIgnoreHeader = True Then sLine = srIn.ReadLine
        End If
        Do While Not sLine Is Nothing
            If sLine <> "" Then
                i = i + 1
                ' Division with / gives a Double, so an odd count splits unevenly: with iLineCount
                ' = 7 the limit is 3.5, ranks 1 to 3 go to file 1 and ranks 4 to 7 go to file 2.
                If iIndexOne(i) <= iLineCount / 2 Then
                    swFile1.WriteLine(sLine)
                    iLineCountFile1 = iLineCountFile1 + 1
                Else
                    swFile2.WriteLine(sLine)
                    iLineCountFile2 = iLineCountFile2 + 1
                End If
            End If
            sLine = srIn.ReadLine
        Loop
        srIn.Close()
        swFile1.Close()
        swFile2.Close()
        Return iLineCountFile1 & " lines saved to " & sFile1Out & vbCrLf & iLineCountFile2 & " lines saved to " & sFile2Out
    End Function


    ''' <summary>
    ''' Performs the same random split as s_SplitFileInTwoRandomly, but file 1 receives a set number
    ''' of lines: iLinesInFile1 when it is non-zero, otherwise fProportionInFile1 of the data line
    ''' count.
    ''' </summary>
    Function s_SplitFileInTwoRandomlyByProportionOfCount(ByRef sSourceFile As String, ByVal fProportionInFile1 As Double, ByVal iLinesInFile1 As Integer, ByVal bIgnoreHeader As Boolean, ByRef sFile1Out As String, ByRef sFile2Out As String) As String
        Dim sLine As String
        Dim i As Integer, iLineCountFile1 As Integer, iLineCountFile2 As Integer
        Dim iLineCount As Integer = i_CountLinesInFile(sSourceFile, True)
        If bIgnoreHeader Then iLineCount = iLineCount - 1
        ' The Double product is rounded to an Integer with banker's rounding under Option Strict
        ' Off: 0.3 of 10 lines gives 3, and 0.25 of 10 gives 2.5, which rounds to 2.
        If iLinesInFile1 = 0 Then iLinesInFile1 = fProportionInFile1 * iLineCount
        Dim fRND() As Single
        ReDim fRND(iLineCount)
        Dim iIndexOne() As Integer
        ReDim iIndexOne(iLineCount)
        Call Randomize()
        For i = 1 To iLineCount
            fRND(i) = VBMath.Rnd()
            iIndexOne(i) = i
        Next
        Call QuickSortSingleViaIndex(fRND, iIndexOne, 1, iLineCount)
        Dim srIn As New StreamReader(sSourceFile)
        Dim swFile1 As New StreamWriter(sFile1Out)
        Dim swFile2 As New StreamWriter(sFile2Out)
        i = 0
        sLine = srIn.ReadLine
        If Not sLine Is Nothing Then
            If bIgnoreHeader = True Then sLine = srIn.ReadLine
        End If
        Do While Not sLine Is Nothing
            If sLine <> "" Then
                i = i + 1
                ' Ranks up to iLinesInFile1 go to file 1, so a value at or above the line count
                ' sends every line there and a negative value sends none.
                If iIndexOne(i) <= iLinesInFile1 Then
                    swFile1.WriteLine(sLine)
                    iLineCountFile1 = iLineCountFile1 + 1
                Else
                    swFile2.WriteLine(sLine)
                    iLineCountFile2 = iLineCountFile2 + 1
                End If
            End If
            sLine = srIn.ReadLine
        Loop
        srIn.Close()
        swFile1.Close()
        swFile2.Close()
        Return iLineCountFile1 & " lines saved to " & sFile1Out & vbCrLf & iLineCountFile2 & " lines saved to " & sFile2Out
    End Function
#End Region

    ''' <summary>
    ''' Walks two tab-separated files in step and joins each pair of lines with a tab into sSaveFile
    ''' when column iCol1 of the first equals column iCol2 of the second; both column numbers are
    ''' 0-based. Mismatches and short lines are settled by asking the user through an InputBox.
    ''' Processing stops when either file runs out, so the remaining lines of the longer file are
    ''' not written.
    ''' </summary>
    Sub Match2FilesByColsWarn(ByRef sSourceFile1 As String, ByVal iCol1 As Integer, ByRef sSourceFile2 As String, ByVal iCol2 As Integer, ByRef sSaveFile As String, ByRef frmSearch As Search)
        Dim srFile1 As New StreamReader(sSourceFile1)
        Dim srFile2 As New StreamReader(sSourceFile2)
        Dim swResults As New StreamWriter(sSaveFile)
        ' iLineCount counts loop passes, not lines of either file; it is shown as the prompt title
        ' and drives the progress call every 1000 passes.
        Dim iLineCount As Integer = 1
        Dim sLine1 As String = srFile1.ReadLine
        Dim sLine2 As String = srFile2.ReadLine
        ' The first pair of lines is joined without comparing, as a header row.
        If sLine1 IsNot Nothing AndAlso sLine2 IsNot Nothing Then
            swResults.WriteLine(sLine1 & vbTab & sLine2)
            sLine1 = srFile1.ReadLine
            sLine2 = srFile2.ReadLine
        End If
        Dim sCol1Content As String, sCol2Content As String, sColContent() As String
        Do While sLine1 IsNot Nothing AndAlso sLine2 IsNot Nothing
            sColContent = sLine1.Split(vbTab)
            Dim sColContent2() As String = sLine2.Split(vbTab)
            If UBound(sColContent) >= iCol1 AndAlso UBound(sColContent2) >= iCol2 Then
                sCol1Content = sColContent(iCol1)
                sCol2Content = sColContent2(iCol2)
                If sCol1Content = sCol2Content Then
                    swResults.WriteLine(sLine1 & vbTab & sLine2)
                    sLine1 = srFile1.ReadLine
                    sLine2 = srFile2.ReadLine
                Else
                    ' Val reads the typed answer as a number; an empty answer or Cancel gives 0,
                    ' which matches no case, so neither file advances and the same pair is asked
                    ' about again.
                    Select Case Val(InputBox(sCol1Content & " <>  " & sCol2Content & vbCrLf & sLine1 & vbCrLf & sLine2 & vbCrLf & "1: skip line 1" & vbCrLf & "2: skip line 2" & vbCrLf & "3: keep both" & vbCrLf & "4: give up", iLineCount, "1"))
                        Case 1
                            sLine1 = srFile1.ReadLine
                        Case 2
                            sLine2 = srFile2.ReadLine
                        Case 3
                            swResults.WriteLine(sLine1 & vbTab & sLine2)
                            sLine1 = srFile1.ReadLine
                            sLine2 = srFile2.ReadLine
                        ' Giving up closes all three streams before leaving, so the lines written
                        ' so far are kept in sSaveFile.
                        Case 4
                            srFile1.Close()
                            srFile2.Close()
                            swResults.Close()
                            Exit Sub
                    End Select
                End If
            Else
                Select Case Val(InputBox("Too few entries in a line!" & vbCrLf & sLine1 & vbCrLf & sLine2 & vbCrLf & "1: skip line 1" & vbCrLf & "2: skip line 2" & vbCrLf & "3: keep both" & vbCrLf & "4: give up", iLineCount, "1"))
                    Case 1
                        sLine1 = srFile1.ReadLine
                    Case 2
                        sLine2 = srFile2.ReadLine
                    Case 3
                        swResults.WriteLine(sLine1 & vbTab & sLine2)
                        sLine1 = srFile1.ReadLine
                        sLine2 = srFile2.ReadLine
                    Case 4
                        srFile1.Close()
                        srFile2.Close()
                        swResults.Close()
                        Exit Sub
                End Select
            End If
            iLineCount = iLineCount + 1
            If iLineCount Mod 1000 = 0 Then LookBusyAgain(iLineCount, frmSearch, 0, 0)
        Loop
        srFile1.Close()
        srFile2.Close()
        swResults.Close()
    End Sub


    ''' <summary>
    ''' Output file k is named by appending a space, k and .txt to
    ''' s_ChopFileNameExtension(sSaveFile), and every source file contributes one line to each
    ''' output, prefixed with its path and a tab; the lines one source file gives are all different.
    ''' </summary>
    Sub RandomSelectLinesFromFilesInFolder(ByRef sSourceFolder As String, ByRef sFilePattern As String, ByVal iLinesToSelect As Integer, ByVal bUseHeader As Boolean, ByRef sSaveFile As String, ByRef frmSearch As Search)
        ''this function will take each file in a folder
        ''select the specified number of random lines and 
        ''save them into a text file named as per the output file
        ''selected. If less lines than the specified number
        ''are in the file then null line entries will be added
        ''to the text file.
        Dim i As Integer, iLineCount As Integer
        Dim sLine As String
        ' swFiles, like every loop over it, is used from index 1 to iLinesToSelect.
        Dim swFiles(iLinesToSelect) As StreamWriter
        Dim srIn As StreamReader
        ' sLines starts with room for 2000 lines; ReadLinesInFile enlarges it through the ByRef
        ' iMaxLines and sLines, and the larger size carries over to later files.
        Dim iMaxLines As Integer = 2000
        Dim sLines(iMaxLines) As String
        Dim iLineIndex As Integer
        Dim iFiles As Integer = 0
        Dim bHeaderWritten As Boolean = False
        Call Randomize()
        For iFiles = 1 To iLinesToSelect
            swFiles(iFiles) = New StreamWriter(s_ChopFileNameExtension(sSaveFile) & " " & iFiles & ".txt")
        Next
        Dim sFiles() As String
        sFiles = Directory.GetFiles(sSourceFolder, sFilePattern)
        For Each sFile As String In sFiles
            ' The form caption shows the current file, and DoEvents keeps the window responsive
            ' during the loop.
            frmSearch.Text = sFile
            System.Windows.Forms.Application.DoEvents()
            srIn = New StreamReader(sFile)
            ' With headers, the first line of every file is consumed here, so it is never sampled.
            If bUseHeader = True Then sLine = srIn.ReadLine Else sLine = Nothing
            If Not sLine Is Nothing Then
                If bHeaderWritten = False Then
                    For iFiles = 1 To iLinesToSelect
                        swFiles(iFiles).WriteLine("Filename" & vbTab & sLine)
                    Next
                    ' Only the first header read is written, so later files do not add it again.
                    bHeaderWritten = True
                End If
            End If
            ReadLinesInFile(srIn, sLines, iLineCount, iMaxLines)
            ' With no more lines than outputs, the lines go out in file order to the first
            ' outputs, and the remaining outputs get only the path and a tab.
            If iLineCount <= iLinesToSelect Then
                'copy the lines, but pad out the others
                For iFiles = 1 To iLineCount
                    swFiles(iFiles).WriteLine(sFile & vbTab & sLines(iFiles))
                Next
                For iFiles = iLineCount + 1 To iLinesToSelect
                    swFiles(iFiles).WriteLine(sFile & vbTab)
                Next
            Else
                ''pick a number at random for each of the files
                For iFiles = 1 To iLinesToSelect
Search:
                    ' Rnd is below 1, so the index falls in 1 to iLineCount: for iLineCount = 10,
                    ' Rnd = 0.95 gives Int(10.5) = 10.
                    iLineIndex = Int(VBMath.Rnd() * iLineCount + 1)
                    ' A line already taken carries this marker text, so drawing it again jumps
                    ' back to draw once more; because iLineCount exceeds iLinesToSelect here, an
                    ' unpicked line always remains.
                    If sLines(iLineIndex) = "-1£$%" Then GoTo Search
                    swFiles(iFiles).WriteLine(sFile & vbTab & sLines(iLineIndex))
                    sLines(iLineIndex) = "-1£$%"
                Next
            End If
            srIn.Close()
            System.Windows.Forms.Application.DoEvents()
        Next
        For iFiles = 1 To iLinesToSelect
            swFiles(iFiles).Close()
        Next
    End Sub


    ''' <summary>
    ''' Fills sLines from index 1 with every line of the named file and sets iLineCount; a zero
    ''' iMaxLines first sizes sLines to the file's line count plus one, while any other value keeps
    ''' the caller's array.
    ''' </summary>
    Sub ReadLinesInFile(ByRef sFile As String, ByRef sLines() As String, ByRef iLineCount As Integer, ByRef iMaxLines As Integer)
        If iMaxLines = 0 Then
            iMaxLines = i_CountLinesInFile(sFile, False) + 1
            System.Windows.Forms.Application.DoEvents()
            ReDim sLines(iMaxLines)
        End If
        Dim srIn As New StreamReader(sFile)
        Call ReadLinesInFile(srIn, sLines, iLineCount, iMaxLines)
        srIn.Close()
    End Sub
    ''' <summary>
    ''' Reads the rest of srIn into sLines from index 1 and returns the number read in iLineCount;
    ''' the reader is not closed here and stays with the caller.
    ''' </summary>
    Sub ReadLinesInFile(ByRef srIn As StreamReader, ByRef sLines() As String, ByRef iLineCount As Integer, ByRef iMaxLines As Integer)
        ''this function is chiefly intended for a series of stream reads from a single file
        Dim sLine As String
        iLineCount = 0
        sLine = srIn.ReadLine
        Do While Not sLine Is Nothing
            iLineCount = iLineCount + 1
            If iLineCount = iMaxLines Then
                iMaxLines = iMaxLines * 2
                ReDim Preserve sLines(iMaxLines)
            End If
            sLines(iLineCount) = sLine
            sLine = srIn.ReadLine
        Loop
    End Sub


    ''' <summary>
    ''' Sends each non-empty line to sNonNullFile when its column iCheckCol (1-based) has text and
    ''' to sNullFile when that cell is empty; lines too short to have the column are counted as read
    ''' but written to neither file.
    ''' </summary>
    Function s_SplitLinesWhenColNotNull(ByRef sSourceFile As String, ByVal iCheckCol As Integer, ByVal bCopyHeader As Boolean, ByRef sNonNullFile As String, ByRef sNullFile As String) As String
        ' Converts the 1-based column number to the 0-based index used on Split results, so column
        ' 1 becomes index 0.
        iCheckCol -= 1
        Dim iLinesRead As Integer
        Dim iNullLineCount As Integer
        Dim iNonNullLineCount As Integer
        Dim sLineContents() As String
        Dim sLine As String
        Dim srIn As New StreamReader(sSourceFile)
        Dim swNullLines As New StreamWriter(sNullFile)
        Dim swNonNullLines As New StreamWriter(sNonNullFile)
        sLine = srIn.ReadLine
        ' The first line is copied to both outputs without being checked, and the summary's counts
        ' leave it out.
        If bCopyHeader = True Then
            swNonNullLines.WriteLine(sLine)
            swNullLines.WriteLine(sLine)
            sLine = srIn.ReadLine
        End If
        Do While Not sLine Is Nothing
            If sLine <> "" Then
                iLinesRead = iLinesRead + 1
                sLineContents = sLine.Split(vbTab)
                If iCheckCol <= UBound(sLineContents) Then
                    If sLineContents(iCheckCol) <> "" Then
                        swNonNullLines.WriteLine(sLine)
                        iNonNullLineCount = iNonNullLineCount + 1
                    Else
                        swNullLines.WriteLine(sLine)
                        iNullLineCount = iNullLineCount + 1
                    End If
                End If
            End If
            sLine = srIn.ReadLine
        Loop
        srIn.Close()
        swNullLines.Close()
        swNonNullLines.Close()
        Return iNullLineCount & " null lines And " & vbCrLf & iNonNullLineCount & " non-null lines saved (excluding header line) out Of " & iLinesRead
    End Function


    ''' <summary>
    ''' Copies to sTargetFile every non-empty line whose cell at 0-based index iCheckCol differs
    ''' from sValueToCheck. The first line is treated as data, lines without that column are
    ''' dropped, and the result reports lines saved against non-empty lines read.
    ''' </summary>
    Function s_CopyLinesWhenColNotNull(ByRef sSourceFile As String, ByVal iCheckCol As Integer, ByRef sValueToCheck As String, ByRef sTargetFile As String) As String
        Dim iLinesRead As Integer
        Dim iNonNullLineCount As Integer
        Dim sLineContents() As String
        Dim sLine As String
        Dim srIn As New StreamReader(sSourceFile)
        Dim swNonNullLines As New StreamWriter(sTargetFile)
        sLine = srIn.ReadLine
        Do While Not sLine Is Nothing
            If sLine <> "" Then
                iLinesRead = iLinesRead + 1
                sLineContents = sLine.Split(vbTab)
                If iCheckCol <= UBound(sLineContents) Then
                    If sLineContents(iCheckCol) <> sValueToCheck Then
                        swNonNullLines.WriteLine(sLine)
                        iNonNullLineCount = iNonNullLineCount + 1
                    End If
                End If
            End If
            sLine = srIn.ReadLine
        Loop
        srIn.Close()
        swNonNullLines.Close()
        Return iNonNullLineCount & " lines saved out Of " & iLinesRead
    End Function


    ''' <summary>
    ''' Writes, for each non-empty data line, the sum of the columns listed in sColList, one total
    ''' per output line. sColList holds 1-based column numbers separated by spaces, so "2 5" sums
    ''' indexes 1 and 4 of each line.
    ''' </summary>
    Function s_SumSpecifiedColsInFile(ByRef sSourceFile As String, ByRef sColList As String, ByVal bOnlySumIfPositive As Boolean, ByRef sTargetFile As String) As String
        Dim sLine As String
        Dim sLineContents() As String
        Dim sSeparateCols() As String
        sSeparateCols = sColList.Trim.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
        Dim iLinesRead As Integer, iNonNullLineCount As Integer, i As Integer, j As Integer, iTotal As Integer, iVal As Integer
        Dim iCols(UBound(sSeparateCols)) As Integer
        For i = 0 To UBound(sSeparateCols)
            iCols(i) = Val(sSeparateCols(i)) - 1
        Next
        Dim iLastCol As Integer = UBound(sSeparateCols)
        Dim srIn As New StreamReader(sSourceFile)
        Dim swNonNullLines As New StreamWriter(sTargetFile)
        sLine = srIn.ReadLine
        ' The source header is replaced by a line naming the summed columns; an empty file gets no
        ' header.
        If Not sLine Is Nothing Then
            swNonNullLines.WriteLine("Sum Of cols: " & sColList)
            sLine = srIn.ReadLine
        End If
        Do While Not sLine Is Nothing
            If sLine <> "" Then
                iLinesRead = iLinesRead + 1
                iTotal = 0
                sLineContents = sLine.Split(vbTab)
                For i = 0 To iLastCol
                    ' Val gives 0 for non-numeric text, and the Integer assignment rounds, so
                    ' "3.7" adds 4. A column the line lacks adds nothing.
                    If iCols(i) <= UBound(sLineContents) Then
                        iVal = Val(sLineContents(iCols(i)))
                        ' With bOnlySumIfPositive, zero and negative values are left out: cells 3,
                        ' -2 and 4 sum to 7 instead of 5.
                        If bOnlySumIfPositive = False OrElse iVal > 0 Then iTotal = iTotal + iVal
                    End If
                Next
                swNonNullLines.WriteLine(iTotal)
                iNonNullLineCount = iNonNullLineCount + 1
            End If
            sLine = srIn.ReadLine
        Loop
        srIn.Close()
        swNonNullLines.Close()
        Return iNonNullLineCount & " lines saved out of " & iLinesRead
    End Function


    ''' <summary>
    ''' Copies non-empty lines to sTargetFile, but within a run of consecutive lines that share the
    ''' same value in column iDupCol (1-based) it keeps only the first line plus iMinDupFreq
    ''' repeats.
    ''' </summary>
    Function s_CopyFileIgnoringLinesWithNConsecutiveColumnK(ByRef sSourceFile As String, ByVal iDupCol As Integer, ByVal iMinDupFreq As Integer, ByRef sTargetFile As String) As String
        Dim sLine As String
        Dim iDupColContent As String
        Dim sLineContents() As String
        Dim iLineCount As Integer, iFreq As Integer, iSaveCount As Integer
        iDupCol -= 1
        Dim srIn As New StreamReader(sSourceFile)
        Dim swNonNullLines As New StreamWriter(sTargetFile)
        sLine = srIn.ReadLine
        Do While Not sLine Is Nothing
            If sLine <> "" Then
                iLineCount = iLineCount + 1
                sLineContents = sLine.Split(vbTab)
                ' Lines without the column are dropped and do not break a run.
                If iDupCol <= UBound(sLineContents) Then
                    ' Before any line is kept the previous value is Nothing, which VB's string =
                    ' treats as equal to an empty cell.
                    If sLineContents(iDupCol) = iDupColContent Then
                        iFreq = iFreq + 1
                        ' iFreq counts repeats after the first line of a run: with iMinDupFreq =
                        ' 2, values A A A A B keep three A lines, drop the fourth, and keep B,
                        ' which starts a new run with iFreq back at 0.
                        If iFreq <= iMinDupFreq Then
                            swNonNullLines.WriteLine(sLine)
                            iSaveCount = iSaveCount + 1
                        End If
                    Else
                        swNonNullLines.WriteLine(sLine)
                        iFreq = 0
                        iDupColContent = sLineContents(iDupCol)
                        iSaveCount = iSaveCount + 1
                    End If
                End If
            End If
            sLine = srIn.ReadLine
        Loop
        srIn.Close()
        swNonNullLines.Close()
        Return iSaveCount & " lines saved out of " & iLineCount
    End Function

    ''' <summary>
    ''' Writes the header, if any, then the data lines, with each run of consecutive lines sharing
    ''' the numeric value of column iColConstant sorted on column iColSort; both column numbers are
    ''' 1-based. Runs stay in input order and only lines within a run move. Lines without both
    ''' columns are dropped.
    ''' </summary>
    Sub SortFileOnColumnKeepingColConstant(ByRef sInputFile As String, ByVal iColSort As Integer, ByVal iColConstant As Integer, ByVal bContainsHeader As Boolean, ByVal bSortAscending As Boolean, ByRef sOutputFile As String)
        Dim sLine As String
        Dim sSplitLine() As String
        Dim iLoop As Integer
        Dim iMaxColIndex As Integer
        Dim iLastConstValue As Integer = -1
        Dim iMaxLines As Integer
        ' The buffers are sized from the whole file's line count so that a single run covering
        ' every line fits; each run reuses them by resetting iArrayElement.
        iMaxLines = i_CountLinesInFile(sInputFile, False) + 1
        iColConstant -= 1
        iColSort -= 1
        If iColConstant > iColSort Then
            iMaxColIndex = iColConstant
        Else
            iMaxColIndex = iColSort
        End If

        Dim sLineArray() As String
        Dim iSortField() As Integer
        Dim iIndexField() As Integer
        Dim iArrayElement As Integer
        ReDim sLineArray(iMaxLines)
        ReDim iSortField(iMaxLines)
        ReDim iIndexField(iMaxLines)

        Dim srIn As New StreamReader(sInputFile)
        Dim swOut As New StreamWriter(sOutputFile)

        sLine = srIn.ReadLine()
        If sLine IsNot Nothing AndAlso bContainsHeader Then
            swOut.WriteLine(sLine)
            sLine = srIn.ReadLine()
        End If

        Do While sLine IsNot Nothing
            If sLine <> "" Then
                sSplitLine = sLine.Split(vbTab)

                If UBound(sSplitLine) >= iMaxColIndex Then
                    ' iLastConstValue = -1 marks that no run has started yet, so the first data
                    ' line starts one without writing anything.
                    If iLastConstValue <> Val(sSplitLine(iColConstant)) Then
                        'sort and write old constant
                        If iLastConstValue <> -1 Then
                            Call SortAndWrite(sLineArray, iSortField, iIndexField, iArrayElement, bSortAscending, swOut)
                        End If
                        iLastConstValue = Val(sSplitLine(iColConstant))
                        iArrayElement = 0
                    End If
                    iArrayElement += 1
                    sLineArray(iArrayElement) = sLine
                    ' Val gives 0 for non-numeric text and the Integer assignment rounds, so sort
                    ' keys "2.6" and "3" tie at 3.
                    iSortField(iArrayElement) = Val(sSplitLine(iColSort))
                    ' The index array restarts at 1 for each run, and SortAndWrite reorders it to
                    ' pick the lines.
                    iIndexField(iArrayElement) = iArrayElement
                End If
            End If
            sLine = srIn.ReadLine()
        Loop
        srIn.Close()
        ' The last run has no later change of value to trigger its output, so it is sorted and
        ' written here, after the loop.
        If iLastConstValue <> -1 Then
            Call SortAndWrite(sLineArray, iSortField, iIndexField, iArrayElement, bSortAscending, swOut)
        End If
        swOut.Close()

    End Sub

    ''' <summary>
    ''' Sorts the first iLineCount keys together with their index array, then writes the lines in
    ''' that order. For descending output it walks the same order backwards, so equal keys also come
    ''' out reversed. sLines, the keys and the indexes are all 1-based.
    ''' </summary>
    Sub SortAndWrite(ByRef sLines() As String, ByRef iColValue() As Integer, ByRef iColIndex() As Integer, ByRef iLineCount As Integer, ByVal bSortAscending As Boolean, ByRef swOut As StreamWriter)
        Call QuickSortNumbersViaIndex(iColValue, iColIndex, 1, iLineCount)
        Dim iLoop As Integer
        If bSortAscending = True Then
            For iLoop = 1 To iLineCount
                swOut.WriteLine(sLines(iColIndex(iLoop)))
            Next
        Else
            For iLoop = iLineCount To 1 Step -1
                swOut.WriteLine(sLines(iColIndex(iLoop)))
            Next
        End If
    End Sub


    ''' <summary>
    ''' Double-key form of the overload above, with the same 1-based arrays and the same reversal
    ''' for descending output.
    ''' </summary>
    Sub SortAndWrite(ByRef sLines() As String, ByRef fColValue() As Double, ByRef iColIndex() As Integer, ByRef iLineCount As Integer, ByVal bSortAscending As Boolean, ByRef swOut As StreamWriter)
        Call QuickSortDoubleViaIndex(fColValue, iColIndex, 1, iLineCount)
        Dim iLoop As Integer
        If bSortAscending = True Then
            For iLoop = 1 To iLineCount
                swOut.WriteLine(sLines(iColIndex(iLoop)))
            Next
        Else
            For iLoop = iLineCount To 1 Step -1
                swOut.WriteLine(sLines(iColIndex(iLoop)))
            Next
        End If
    End Sub

    ''' <summary>
    ''' Writes a header of sColHeader and "Freq", then each of the first iTextCount entries of sText
    ''' with its frequency, highest frequency first. A separate index array carries the order, so
    ''' sText keeps its own order; a zero count writes only the header.
    ''' </summary>
    Sub SortAndWriteFrequencyTable(ByRef sText() As String, ByRef sColHeader As String, ByRef iTextFreq() As Integer, ByRef iTextCount As Integer, ByRef sSaveFile As String)
        Dim iSortIndex() As Integer, i As Integer
        Dim swFile As New StreamWriter(sSaveFile)
        swFile.WriteLine(sColHeader & vbTab & "Freq")
        If iTextCount > 0 Then
            ReDim iSortIndex(iTextCount)
            For i = 1 To iTextCount
                iSortIndex(i) = i
            Next
            Call QuickSortNumbersDescendingViaIndex(iTextFreq, iSortIndex, 1, iTextCount)
            For i = 1 To iTextCount
                swFile.WriteLine(sText(iSortIndex(i)) & vbTab & iTextFreq(iSortIndex(i)))
            Next
        End If
        swFile.Close()
    End Sub


    Sub Merge2TabSeparatedFiles(ByRef sFile1 As String, ByRef sFile2 As String, ByRef sFileOut As String)
        'this routine will merge file2 with file1 by matching on teh first column of each and then 
        'conatenating what was in file two with what was in file 1 matching on the first col of
        Dim iUniqueLookupItems As Integer = i_CountLinesInFile(sFile2, False) + 2
        Dim sFile1List(iUniqueLookupItems) As String
        Dim sFile1Entries(iUniqueLookupItems) As String
        Dim iTrieBranch(iUniqueLookupItems) As Integer
        Dim iTrieLeaf(iUniqueLookupItems) As Integer
        Dim bFile1EntryHasBeenMatched(iUniqueLookupItems) As Boolean


        Dim i As Integer, j As Integer
        Dim sLine As String
        Dim sLineEntries() As String
        Dim srIn As New StreamReader(sFile2)
        Dim iEntryIndex As Integer
        Dim iTriePosition As Integer

        sLine = srIn.ReadLine
        Do While Not sLine Is Nothing
            If sLine <> "" Then
                sLineEntries = sLine.Split(vbTab)
                ' Each sFile2 line is stored at the position the trie call returns for its first
                ' column, with the last argument False; iEntryIndex is passed ByRef for the trie
                ' call to update.
                sFile1List(i_GetTriePositionForString(sLineEntries(0), sFile1Entries, iTrieBranch, iTrieLeaf, iEntryIndex, False)) = sLine
            End If
            sLine = srIn.ReadLine
        Loop
        srIn.Close()
        For i = 0 To iEntryIndex
            bFile1EntryHasBeenMatched(i) = False
        Next
        Dim srFile1 As New StreamReader(sFile1)
        Dim swMerge As New StreamWriter(sFileOut)
        sLine = srFile1.ReadLine
        Do While Not sLine Is Nothing
            If sLine <> "" Then
                sLineEntries = sLine.Split(vbTab)
                ' With the last argument True the call serves as a lookup, and only a position
                ' above zero counts as a match.
                iTriePosition = i_GetTriePositionForString(sLineEntries(0), sFile1Entries, iTrieBranch, iTrieLeaf, iEntryIndex, True)
                If iTriePosition > 0 Then
                    swMerge.WriteLine(sLine & vbTab & sFile1List(iTriePosition))
                    ' A second sFile1 line matching the same entry is still merged, but the user
                    ' is warned with a message box.
                    If bFile1EntryHasBeenMatched(iTriePosition) = True Then
                        MsgBox("Duplicate File 2 line first tab matched twice" & vbCrLf & sFile1List(iTriePosition))
                    Else
                        bFile1EntryHasBeenMatched(iTriePosition) = True
                    End If

                Else
                    swMerge.WriteLine(sLine)

                End If
            End If
            sLine = srFile1.ReadLine
        Loop
        srFile1.Close()
        swMerge.WriteLine()
        swMerge.WriteLine()
        ' Positions 0 to iEntryIndex that were never matched are listed in the tail section.
        For i = 0 To iEntryIndex
            If bFile1EntryHasBeenMatched(i) = False Then swMerge.WriteLine(vbTab & sFile1List(i))
        Next
        swMerge.Close()

    End Sub

    ''' <summary>
    ''' Collapses each run of consecutive lines sharing a non-empty value in column iEmail (0-based)
    ''' into one output line. A one-line run is copied as it is; for longer runs, columns iFirstCol
    ''' to iLastCol become the largest numeric value in the run, and all other columns come from the
    ''' run's first line.
    ''' </summary>
    Sub MaxColsInDuplicateRows(ByRef sFile As String, ByVal iEmail As Integer, ByVal iFirstCol As Integer, ByVal iLastCol As Integer, ByRef sOut As String)

        Dim iFileCols As Integer, iEmailAddress As Integer
        Dim i As Integer, j As Integer, iMaxValue As Integer


        Dim sLine As String
        Dim srIn As New StreamReader(sFile)
        Dim swOut As New StreamWriter(sOut)
        Dim sLineEntries() As String
        ' Holds 51 rows per group at first, and iLastCol + 21 columns per row or more for a wider
        ' file.
        Dim sLineContents(50, Math.Max(i_CountColumnsInFile(sFile), iLastCol + 20)) As String
        Dim iContentsCount(50) As Integer

        sLine = srIn.ReadLine
        Do While Not sLine Is Nothing
            If sLine <> "" Then

                sLineEntries = sLine.Split(vbTab)

                ' A run ends when a line lacks the key column, has it empty, or differs from the
                ' first stored line; because an empty key always ends a run, lines with no key are
                ' never combined.
                If iEmailAddress <> 0 AndAlso (UBound(sLineEntries) < iEmail OrElse sLineEntries(iEmail) = "" OrElse (sLineEntries(iEmail) <> sLineContents(0, iEmail))) Then
                    If iEmailAddress = 1 Then
                        swOut.Write(sLineContents(0, 0))
                        For j = 1 To iContentsCount(0)
                            swOut.Write(vbTab & sLineContents(0, j))
                        Next
                        swOut.WriteLine()

                    Else
                        swOut.Write(sLineContents(0, 0))
                        For j = 1 To iFirstCol - 1
                            swOut.Write(vbTab & sLineContents(0, j))
                        Next
                        For j = iFirstCol To iLastCol
                            ' The maximum starts at 0, so negative or non-numeric cells give 0,
                            ' and the Integer assignment rounds: cells 2.6, 1 and -4 give 3.
                            iMaxValue = 0
                            For i = 0 To iEmailAddress - 1
                                If Val(sLineContents(i, j)) > iMaxValue Then iMaxValue = Val(sLineContents(i, j))
                            Next
                            swOut.Write(vbTab & iMaxValue)
                        Next
                        ' Trailing columns are taken up to the first line's last index, as stored
                        ' in iContentsCount(0).
                        For j = iLastCol + 1 To iContentsCount(0)
                            swOut.Write(vbTab & sLineContents(0, j))
                        Next
                        swOut.WriteLine()
                    End If
                    ' Resetting the count reuses the buffer; stored rows are overwritten, not
                    ' cleared.
                    iEmailAddress = 0
                End If
                ' A group longer than the buffer doubles its rows, keeping the rows held so far.
                If iEmailAddress > UBound(iContentsCount) Then
                    ' When rows 0 to 50 are full, the new row index is 51, so the copy has rows 0
                    ' to 102.
                    Dim sMoreContents(2 * iEmailAddress, UBound(sLineContents, 2)) As String
                    For i = 0 To iEmailAddress - 1
                        For j = 0 To UBound(sLineContents, 2)
                            sMoreContents(i, j) = sLineContents(i, j)
                        Next
                    Next
                    sLineContents = sMoreContents
                    ReDim Preserve iContentsCount(2 * iEmailAddress)
                End If
                For j = 0 To UBound(sLineEntries)
                    sLineContents(iEmailAddress, j) = sLineEntries(j)
                Next
                ' Cells a short row lacks are blanked, so no value of an earlier group's row remains.
                For j = UBound(sLineEntries) + 1 To UBound(sLineContents, 2)
                    sLineContents(iEmailAddress, j) = ""
                Next
                ' Each row's last column index is kept, though only row 0's is read when writing.
                iContentsCount(iEmailAddress) = UBound(sLineEntries)
                iEmailAddress += 1

            End If
            sLine = srIn.ReadLine
        Loop

        ' After the loop, the last run is written with the same rules as inside it.
        If iEmailAddress = 1 Then
            swOut.Write(sLineContents(0, 0))
            For j = 1 To iContentsCount(0)
                swOut.Write(vbTab & sLineContents(0, j))
            Next
            swOut.WriteLine()

        Else
            swOut.Write(sLineContents(0, 0))
            For j = 1 To iFirstCol - 1
                swOut.Write(vbTab & sLineContents(0, j))
            Next
            For j = iFirstCol To iLastCol
                iMaxValue = 0
                For i = 0 To iEmailAddress - 1
                    If Val(sLineContents(i, j)) > iMaxValue Then iMaxValue = Val(sLineContents(i, j))
                Next
                swOut.Write(vbTab & iMaxValue)
            Next
            For j = iLastCol + 1 To iContentsCount(0)
                swOut.Write(vbTab & sLineContents(0, j))
            Next
            swOut.WriteLine()
        End If


        srIn.Close()
        swOut.Close()
    End Sub
    ''' <summary>
    ''' Copies to sResultsFile the lines of sSourceFile1 whose column iCol1 value, lowercased, is
    ''' not found in the index built from column iCol2 of sSourceFile2. With bCopyHeader the first
    ''' line is copied without a check. Lines without column iCol1 are dropped.
    ''' </summary>
    Sub CopyFileWhenColDoesntMatchFile2(ByRef sSourceFile1 As String, ByRef sSourceFile2 As String, ByVal iCol1 As Integer, ByVal iCol2 As Integer, ByVal bCopyHeader As Boolean, ByRef sResultsFile As String)
        Dim sFile2Entries() As String, sFile2List() As String, iFile2TrieBranch() As Integer, iFile2TrieLeaf() As Integer, iFile2Index As Integer
        ' ReadFileAndIndexColumn fills the entry list, the trie branch and leaf arrays and the
        ' entry count that the lookups below use.
        Call ReadFileAndIndexColumn(sSourceFile2, iCol2, sFile2Entries, sFile2List, iFile2TrieBranch, iFile2TrieLeaf, iFile2Index, True, False, False, 0, False)
        Dim sLine As String, sSplitLine() As String
        Dim srIn As New StreamReader(sSourceFile1)
        Dim swOut As New StreamWriter(sResultsFile)
        sLine = srIn.ReadLine
        If Not sLine Is Nothing And bCopyHeader = True Then
            swOut.WriteLine(sLine)
            sLine = srIn.ReadLine
        End If
        Dim iTriePosition As Integer
        Do While Not sLine Is Nothing
            sSplitLine = sLine.Split(vbTab)
            If UBound(sSplitLine) >= iCol1 Then
                iTriePosition = i_GetTriePositionForString(sSplitLine(iCol1).ToLower,
                    sFile2Entries, iFile2TrieBranch, iFile2TrieLeaf, iFile2Index, True)
                ' A position of zero or less means the key is absent from sSourceFile2, and only
                ' such lines are kept.
                If iTriePosition <= 0 Then swOut.WriteLine(sLine)
            End If
            sLine = srIn.ReadLine
        Loop
        srIn.Close()
        swOut.Close()
    End Sub

End Module
