' Reads tab-separated text files line by line, and each routine does one of these jobs: totals or
' counts words in one column, copies chosen columns into a combined output, splits a file by
' column count or by year, or rewrites one column and saves the result. The folder-level replace
' routines parse their settings once. They then call the matching per-file routine for every *.txt
' file beside the source file, or only for the source file, and save each result under the same
' name in a target folder. The per-file rewriters write untouched lines back as read and rebuild
' changed lines with WriteLineTabSepData. Column numbers used directly for indexing are
' zero-based, except in the two column-summing routines, which take a one-based number and
' subtract one. Several routines take the Search form, show progress in its title and call
' DoEvents so the window keeps responding during long scans.
Partial Module TextProcessing
    ''' <summary>
    ''' Counts words in zero-based column iCol of each non-empty line and writes one tab-separated
    ''' summary line to swResults: file name, record count, total words, then mean, geometric mean
    ''' and standard deviation of words per record, each to three decimals. Lines with too few
    ''' columns are not counted as records.
    ''' </summary>
    Public Sub CountWordsInColumnN(ByRef sFile As String, _
                                   ByVal iCol As Integer, _
                                   ByRef bIgnoreFirstLine As Boolean, _
                                   ByRef swResults As System.IO.StreamWriter)

        'count words in a abstract files
        'with one record per line, abstract in col iCol
        'output total abstracts, total words, mean, geometric mean, and std dev

        'assume at least 20 words in each abstract

        Dim sLine As String
        Dim sColItems() As String
        Dim iRecordCount As Integer
        Dim iTotals As Integer
        Dim iRawLines As Integer = i_CountLinesInFile(sFile, False)
        Dim sTerminatingSpace As String = " "
        Dim sDoubleSpaces As String = "  "
        Dim iCount() As Integer
        Dim iWordCount As Integer
        Dim iSpaceCount As Integer
        Dim iPrevLen As Integer
        Dim iWordsInCol As Integer
        ' The raw line count gives each record its own slot. Records are stored from index 1 up to
        ' iRecordCount, so index 0 stays unused, which is why the statistics calls below pass 1
        ' and iRecordCount as their range.
        ReDim iCount(iRawLines)

        Dim srStream As New System.IO.StreamReader(sFile)
        sLine = srStream.ReadLine
        ' The header is skipped only if the file has a first line; an empty file leaves the loop
        ' with zero records.
        If bIgnoreFirstLine Then
            If Not sLine Is Nothing Then
                sLine = srStream.ReadLine
            End If
        End If

        Do Until sLine Is Nothing
            If sLine <> vbNullString Then
                sColItems = sLine.Split(Chr(9))
                If UBound(sColItems) >= iCol Then
                    iRecordCount += 1
                    'remove all doubled spaces
                    Do Until sColItems(iCol).IndexOf(sDoubleSpaces) < 0
                        ' Each pass halves runs of spaces, so "a    b" becomes "a  b" and then "a
                        ' b". The length check ends the loop if a Replace ever fails to shorten
                        ' the text, so it cannot spin forever.
                        iPrevLen = sColItems(iCol).Length
                        sColItems(iCol) = sColItems(iCol).Replace(sDoubleSpaces, sTerminatingSpace)
                        If iPrevLen <= sColItems(iCol).Length Then Exit Do
                    Loop
                    'strip leading and trailing spaces
                    If sColItems(iCol).Length > 0 Then
                        ' Trim removes spaces from both ends whichever branch runs. After the
                        ' collapse above, at most one space remains at each end, so a single Trim
                        ' leaves only inner single spaces.
                        If sColItems(iCol).IndexOf(sTerminatingSpace) = 0 Then
                            sColItems(iCol) = sColItems(iCol).Trim(sTerminatingSpace)
                        ElseIf sColItems(iCol).LastIndexOf(sTerminatingSpace) = sColItems(iCol).Length - 1 Then
                            sColItems(iCol) = sColItems(iCol).Trim(sTerminatingSpace)
                        End If
                    End If
                    'now the col should be words separated by single spaces
                    'number of words= spaces+1
                    iSpaceCount = i_CountMatchingStringsInString(sColItems(iCol), sTerminatingSpace)
                    ' An empty cell has no spaces but would otherwise count as one word, so it is
                    ' set to zero. Example: "  the  cat " collapses to " the cat ", trims to "the
                    ' cat", has one space and counts 2 words; a cell of only spaces ends empty and
                    ' counts 0.
                    If sColItems(iCol) <> "" Then
                        iWordsInCol = iSpaceCount + 1
                    Else
                        iWordsInCol = 0
                    End If
                    ' iRecordCount was incremented before this point, so the first record lands in
                    ' iCount(1).
                    iCount(iRecordCount) = iWordsInCol
                    iWordCount += iWordsInCol
                End If

            End If
            sLine = srStream.ReadLine
        Loop
        srStream.Close()
        iTotals = iWordCount
        Dim fmean As Double = f_SampleMean(iCount, 1, iRecordCount)
        Dim fgm As Double = f_GeometricMean1(iCount, 1, iRecordCount)
        Dim fstdev As Double = f_SampleStandardDeviation(iCount, fmean, 1, iRecordCount)
        swResults.WriteLine(sFile & Chr(9) & CStr(iRecordCount) & Chr(9) & CStr(iTotals) & Chr(9) & Format(fmean, "0.000") & Chr(9) & Format(fgm, "0.000") & Chr(9) & Format(fstdev, "0.000"))

    End Sub
    ''' <summary>
    ''' Totals one column of a tab-separated file. iColNumber is one-based and is turned into a
    ''' zero-based index, so 3 reads the third field; because it is ByVal, the caller's value is
    ''' unchanged. All four ByRef outputs are reset first, so they describe this file only.
    ''' </summary>
    Public Sub SumDoubleColumnOfFile(ByRef sFilename As String, _
                               ByVal iColNumber As Integer, _
                               ByVal bSkipHeaderLine As Boolean, _
                               ByRef fTotal As Double, _
                               ByRef iValidCols As Integer, _
                               ByRef iNonNullValidCols As Integer, _
                               ByRef iLines As Integer)


        Dim sLine As String
        Dim sColItems() As String
        iColNumber = iColNumber - 1
        fTotal = 0
        iValidCols = 0
        iNonNullValidCols = 0
        iLines = 0
        Dim srStream As New System.IO.StreamReader(sFilename)
        sLine = srStream.ReadLine
        If bSkipHeaderLine Then
            If Not sLine Is Nothing Then
                sLine = srStream.ReadLine
            End If
        End If

        Do Until sLine Is Nothing
            If sLine <> vbNullString Then
                ' iLines counts non-empty lines after the optional header. iValidCols counts those
                ' long enough to have the column, and iNonNullValidCols counts those whose cell is
                ' also non-empty.
                iLines = iLines + 1
                sColItems = sLine.Split(Chr(9))
                If UBound(sColItems) >= iColNumber Then
                    iValidCols = iValidCols + 1
                    If sColItems(iColNumber) <> vbNullString Then
                        Try
                            ' Val reads the leading numeric part of the text, so "12.5kg" adds
                            ' 12.5, while a cell such as "n/a" adds 0 yet still counts as
                            ' non-null.
                            fTotal = fTotal + Val(sColItems(iColNumber))
                            iNonNullValidCols = iNonNullValidCols + 1
                        Catch ex As Exception

                        End Try
                    End If
                End If
            End If

            sLine = srStream.ReadLine
        Loop
        srStream.Close()

    End Sub
    ''' <summary>
    ''' Same scan and counters as SumDoubleColumnOfFile, but the total is kept as an Integer.
    ''' </summary>
    Public Sub SumIntegerColumnOfFile(ByRef sFilename As String, _
                                      ByVal iColNumber As Integer, _
                                      ByVal bSkipHeaderLine As Boolean, _
                                      ByRef iTotal As Integer, _
                                      ByRef iValidCols As Integer, _
                                      ByRef iNonNullValidCols As Integer, _
                                      ByRef iLines As Integer)


        Dim sLine As String
        Dim sColItems() As String
        iColNumber = iColNumber - 1
        iTotal = 0
        iValidCols = 0
        iNonNullValidCols = 0
        iLines = 0
        Dim srStream As New System.IO.StreamReader(sFilename)
        sLine = srStream.ReadLine
        If bSkipHeaderLine Then
            If Not sLine Is Nothing Then
                sLine = srStream.ReadLine
            End If
        End If

        Do Until sLine Is Nothing
            If sLine <> vbNullString Then
                iLines = iLines + 1
                sColItems = sLine.Split(Chr(9))
                If UBound(sColItems) >= iColNumber Then
                    iValidCols = iValidCols + 1
                    If sColItems(iColNumber) <> vbNullString Then
                        Try
                            ' CInt rounds the running sum after each cell, using banker's
                            ' rounding, so two cells of "2.5" give CInt(0+2.5)=2 and then
                            ' CInt(2+2.5)=4. A sum beyond the Integer range throws, and the catch
                            ' leaves both the total and the non-null count as they were before
                            ' that cell.
                            iTotal = CInt(iTotal + Val(sColItems(iColNumber)))
                            iNonNullValidCols = iNonNullValidCols + 1
                        Catch ex As Exception

                        End Try
                    End If
                End If
            End If

            sLine = srStream.ReadLine
        Loop
        srStream.Close()

    End Sub
    ''' <summary>
    ''' Writes a header row and then the named columns, in the order given in sHeadersOfColsToCopy,
    ''' for the last iNumberOfLastRows lines of the file. Output goes to swOut, which the caller
    ''' owns and keeps open, so rows from several files can be appended to one table.
    ''' </summary>
    Public Sub CopyLastFewRowsOfSpecifiedColsOfAllFilesInFolder(ByRef sSourceFile As String, _
                                                                ByVal iNumberOfLastRows As Integer, _
                                                                ByVal sHeadersOfColsToCopy As String, _
                                                                ByRef swOut As System.IO.StreamWriter)

        'reads the last few rows from each file, prints the requested columns from the last 'iNumberOfLastRows' rows of each file
        '(or from the entirity of smaller files)
        'sHeadersOfColsToCopy is a pipe separated list of headers; each output line starts with the file name without its extension
        Dim iRawLines As Integer = i_CountLinesInFile(sSourceFile, False)
        Dim sFileID As String
        Dim sHeadersList() As String
        Dim iColsList() As Integer
        Dim sLine As String
        Dim sColItems() As String
        Dim i As Integer
        Dim iCol As Integer
        Dim iLine As Integer
        Dim srStream As System.IO.StreamReader
        Dim sFileName As String = s_FileNameOfFile(sSourceFile)
        sFileID = s_ChopFileNameExtension(sFileName)
        ' Both the requested headers and the file's header line are lowercased, so matching
        ' ignores case, and the header row written out is in lowercase.
        sHeadersList = sHeadersOfColsToCopy.ToLower.Split("|")
        ReDim iColsList(UBound(sHeadersList))

        'need an index from sHeadersList to iColsList
        For i = 0 To UBound(sHeadersList)
            iColsList(i) = -1 'means header not found in this file
        Next

        'open the file
        srStream = New System.IO.StreamReader(sSourceFile)
        'get header line from file
        sLine = srStream.ReadLine
        ' An empty file has no header line, so nothing is written for it, not even its file ID.
        If sLine Is Nothing Then
            srStream.Close()
            Exit Sub
        Else
            'find the indexes of the requested headers, store them in iColsList
            sColItems = sLine.ToLower.Split(Chr(9))
            ' The inner loop does not stop at a match, so if a header appears twice in the file,
            ' the later column is used.
            For i = 0 To UBound(sColItems)
                For iCol = 0 To UBound(sHeadersList)
                    If sColItems(i) = sHeadersList(iCol) Then
                        iColsList(iCol) = i
                    End If
                Next
            Next

            'write the header to the output file
            swOut.Write(sFileID)
            For iCol = 0 To UBound(sHeadersList)
                If iColsList(iCol) >= 0 Then 'found the header
                    swOut.Write(Chr(9) & sColItems(iColsList(iCol))) 'write the header, but don't prepend the file 
                Else
                    ' A tab is still written for a header that was not found, which keeps every
                    ' requested column in the same output position for every file.
                    swOut.Write(Chr(9)) 'write a tab to represent the missing header
                End If
            Next
            swOut.WriteLine()

            'now read the data set
            sLine = srStream.ReadLine
            iLine = 2
            Do Until sLine Is Nothing
                If iLine > iRawLines - iNumberOfLastRows Then
                    If sLine <> vbNullString Then
                        sColItems = sLine.Split(Chr(9))
                        'copy the data from the required cols
                        swOut.Write(sFileID)
                        For iCol = 0 To UBound(sHeadersList)
                            If iColsList(iCol) >= 0 Then 'found the header in this file
                                ' A row too short for the column yields an empty cell rather than
                                ' an index error.
                                If UBound(sColItems) >= iColsList(iCol) Then
                                    swOut.Write(Chr(9) & sColItems(iColsList(iCol))) 'write the data for this col, but don't prepend the file 
                                Else
                                    swOut.Write(Chr(9)) 'write a tab to represent the missing col
                                End If
                            Else
                                swOut.Write(Chr(9)) 'write a tab to represent the missing header
                            End If
                        Next
                        swOut.WriteLine()
                    End If

                End If
                sLine = srStream.ReadLine
                iLine = iLine + 1
            Loop
            srStream.Close()
        End If


    End Sub
    ''' <summary>
    ''' Copies every non-empty line of sInFile into one of two output files, which are created anew,
    ''' so existing files of those names are overwritten.
    ''' </summary>
    Public Sub SplitFileBasedOnColumnCount(ByRef sInFile As String, _
                                           ByVal bSaveFirstLineToEachFile As Boolean, _
                                           ByRef sOutputMajorityFile As String, _
                                           ByRef sOutputMinorityFile As String)

        'determine the most common column count in the file 
        'save the entire file into two files based on whether it matches the majority column count (first file) or not (second file)
        Dim iModeColCount As Integer = i_MostCommonColumnCountInFileZI(sInFile)
        Dim sLine As String
        Dim sColItems() As String
        Dim srStream As New System.IO.StreamReader(sInFile)

        'set up the output files
        Dim swMajorityFile As New System.IO.StreamWriter(sOutputMajorityFile)
        Dim swMinorityFile As New System.IO.StreamWriter(sOutputMinorityFile)

        sLine = srStream.ReadLine
        If bSaveFirstLineToEachFile Then
            If Not sLine Is Nothing Then
                swMajorityFile.WriteLine(sLine)
                swMinorityFile.WriteLine(sLine)
                sLine = srStream.ReadLine
            End If
        End If

        Do Until sLine Is Nothing
            If sLine <> vbNullString Then
                sColItems = sLine.Split(Chr(9))
                ' UBound is one less than the number of fields, so a line goes to the majority
                ' file only when that value equals iModeColCount; a five-field line matches only a
                ' value of 4. Without bSaveFirstLineToEachFile, the first line is classified like
                ' any data line. Empty lines go to neither file.
                If UBound(sColItems) = iModeColCount Then
                    swMajorityFile.WriteLine(sLine)
                Else
                    swMinorityFile.WriteLine(sLine)
                End If
            End If

            sLine = srStream.ReadLine

        Loop
        srStream.Close()
        swMajorityFile.Close()
        swMinorityFile.Close()

    End Sub
    ''' <summary>
    ''' Builds one table from several files. For each file and each name in the semicolon-separated
    ''' sColList, it writes one output column holding that file's values, placed side by side. The
    ''' whole grid is held in memory before the save file is written.
    ''' </summary>
    Public Sub ExtractColsFomFileAllFilesInFolderToOneFile(ByRef sFilenameList() As String, _
                                                           ByRef sColList As String, _
                                                           ByRef sTextToRemoveFromFilenames As String, _
                                                           ByRef sSaveFile As String, _
                                                           ByRef frmSearch As Search)


        Dim iFile As Integer
        Dim iRow As Integer
        Dim iCol As Integer
        Dim iRawLines As Integer
        Dim sLine As String
        Dim sColItems() As String
        Dim sColNames() As String
        ' Names are trimmed so "a; b" matches headers "a" and "b"; matching below is exact and
        ' case-sensitive.
        sColNames = sColList.Split(";")
        Dim i As Integer
        For i = 0 To UBound(sColNames)
            sColNames(i) = sColNames(i).Trim
        Next
        Dim iMaxRows As Integer

        'cycle through all the selected files
        For iFile = 0 To UBound(sFilenameList)
            frmSearch.Text = sFilenameList(iFile)
            System.Windows.Forms.Application.DoEvents()
            iRawLines = i_CountLinesInFile(sFilenameList(iFile), False)
            If iRawLines > iMaxRows Then iMaxRows = iRawLines
        Next
        ' The dimensions are row, file and column; row 0 is never filled because data rows are
        ' numbered from 1.
        Dim saCell(iMaxRows, UBound(sFilenameList), UBound(sColNames)) As String
        Dim iColsList() As Integer
        Dim iLine As Integer

        ReDim iColsList(UBound(sColNames))

        'process each file
        For iFile = 0 To UBound(sFilenameList)
            frmSearch.Text = sFilenameList(iFile)
            System.Windows.Forms.Application.DoEvents()

            'need an index from sColNames to iColsList
            For iCol = 0 To UBound(sColNames)
                iColsList(iCol) = -1 'means header not found in this file
            Next

            'open the file
            Dim srStream As New System.IO.StreamReader(sFilenameList(iFile))
            'get header line from file
            sLine = srStream.ReadLine
            ' An empty file has no header line, so none of its columns is found.
            If sLine Is Nothing Then sLine = ""
            sColItems = sLine.Split(Chr(9))

            'find the indexes of the requested headers, store them in iColsList
            For iCol = 0 To UBound(sColNames)
                ' Exit For keeps the first matching header when a name appears more than once in a
                ' file.
                For i = 0 To UBound(sColItems)
                    If sColNames(iCol) = sColItems(i) Then
                        iColsList(iCol) = i
                        Exit For
                    End If
                Next
            Next

            'now read the data set
            sLine = srStream.ReadLine
            iLine = 1
            Do Until sLine Is Nothing
                ' Empty lines are not skipped here, so each one takes a row of its own with empty
                ' cells.
                sColItems = sLine.Split(Chr(9))
                'copy the data from the required cols
                For iCol = 0 To UBound(sColNames)
                    'make sure cell not in dead row in code results
                    If UBound(sColItems) >= iColsList(iCol) Then
                        If iColsList(iCol) >= 0 Then
                            saCell(iLine, iFile, iCol) = sColItems(iColsList(iCol))
                        End If
                    End If
                Next
                sLine = srStream.ReadLine
                iLine = iLine + 1
            Loop
            srStream.Close()
            System.Windows.Forms.Application.DoEvents()
        Next

        'write the table
        Dim swStreamOut As New System.IO.StreamWriter(sSaveFile)
        'write the header col
        For iFile = 0 To UBound(sFilenameList)
            For iCol = 0 To UBound(sColNames)
                'the filename without the removed text, followed by the colname
                swStreamOut.Write(s_ChopFileNameExtension(s_FileNameOfFile(Replace(sFilenameList(iFile), sTextToRemoveFromFilenames, ""))) & "_" & sColNames(iCol) & Chr(9))
            Next
        Next
        swStreamOut.WriteLine()

        Dim j As Integer

        ' Rows run to the longest line count. A shorter file leaves its remaining cells as
        ' Nothing, which concatenates as an empty string.
        For j = 1 To iMaxRows
            'write the table
            For iFile = 0 To UBound(sFilenameList)
                For iCol = 0 To UBound(sColNames)
                    swStreamOut.Write(saCell(j, iFile, iCol) & Chr(9))
                Next
            Next
            swStreamOut.WriteLine()
        Next
        swStreamOut.Close()

    End Sub
    ''' <summary>
    ''' sRange takes the form "low|high", for example "1990|2010". Both parts go through CInt, so a
    ''' missing bar or a non-numeric part throws before any file is opened.
    ''' </summary>
    Public Sub ReplaceNumbersInColOutisideRangeWithNumber(ByRef sSourceFile As String, _
                                                          ByVal bReplaceAllFilesInFolder As Boolean, _
                                                          ByVal iCol As Integer, _
                                                          ByRef sRange As String, _
                                                          ByRef sChangeText As String, _
                                                          ByRef sTargetFolder As String)

        Dim sFolder As String
        Dim sFiles() As String
        Dim iFile As Integer

        'parse range into low and up bounds
        Dim sLowHighCheck() As String
        sLowHighCheck = sRange.Split("|")
        Dim iLowCheck As Integer = CInt(sLowHighCheck(0))
        Dim iHighCheck As Integer = CInt(sLowHighCheck(1))


        ' In folder mode, every *.txt file in the source file's folder is processed, and each
        ' result is saved under its own name in sTargetFolder.
        If bReplaceAllFilesInFolder Then
            'process all files in folder, storing the results in target folder
            sFolder = s_PathOfFile(sSourceFile)
            sFiles = System.IO.Directory.GetFiles(sFolder, "*.txt")
            For iFile = 0 To UBound(sFiles)
                ReplaceNumbersInColOutisideRangeWithNumberFile(sFiles(iFile), _
                                                               iCol, _
                                                               iLowCheck, _
                                                               iHighCheck, _
                                                               sChangeText, _
                                                               sTargetFolder & "\" & s_FileNameOfFile(sFiles(iFile)))
            Next
        Else
            'just process the source file, save to target file
            ReplaceNumbersInColOutisideRangeWithNumberFile(sSourceFile, _
                                                           iCol, _
                                                           iLowCheck, _
                                                           iHighCheck, _
                                                           sChangeText, _
                                                           sTargetFolder & "\" & s_FileNameOfFile(sSourceFile))
        End If

    End Sub
    ''' <summary>
    ''' Copies sSourceFile to sTargetFile, replacing zero-based column iCol with sChangeText
    ''' wherever its value is outside iFirstYear to iLastYear inclusive. The first line is copied as
    ''' a header without being checked.
    ''' </summary>
    Public Sub ReplaceNumbersInColOutisideRangeWithNumberFile(ByRef sSourceFile As String, _
                                                              ByVal iCol As Integer, _
                                                              ByVal iFirstYear As Integer, _
                                                              ByVal iLastYear As Integer, _
                                                              ByRef sChangeText As String, _
                                                              ByRef sTargetFile As String)

        Dim sLine As String
        Dim sColItems() As String
        Dim iNum As Integer
        Dim bTrigger As Boolean

        Dim srStream As New System.IO.StreamReader(sSourceFile)
        Dim swStream As New System.IO.StreamWriter(sTargetFile)

        sLine = srStream.ReadLine
        If Not sLine Is Nothing Then
            'copy the file header
            swStream.WriteLine(sLine)
            sLine = srStream.ReadLine
        End If
        Do Until sLine Is Nothing
            'replace col with sChangeText if col is not a number between iFirstYear and iLastYear
            sColItems = sLine.Split(Chr(9))
            bTrigger = False
            If iCol <= UBound(sColItems) Then
                Try
                    ' Val takes the leading number and CInt rounds it. With bounds 1990 and 2010:
                    ' "1985" is replaced; "2000.6" rounds to 2001, so its original text is kept;
                    ' and "abc" gives 0 and is replaced. A value too large for Integer throws, and
                    ' the catch replaces it too.
                    iNum = CInt(Val(sColItems(iCol)))
                    If iNum < iFirstYear Or iNum > iLastYear Then
                        sColItems(iCol) = sChangeText
                        bTrigger = True
                    End If
                Catch ex As Exception
                    sColItems(iCol) = sChangeText
                    bTrigger = True
                End Try
            End If

            ' Only changed lines are rebuilt from the split fields. All others, including lines
            ' too short to have the column, are written back as read.
            If bTrigger Then
                WriteLineTabSepData(sColItems, swStream)
            Else
                swStream.WriteLine(sLine)
            End If

            sLine = srStream.ReadLine
        Loop
        srStream.Close()
        swStream.Close()
        System.Windows.Forms.Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Reads the find/replace pairs once from the lookup file, then applies them to one file or to
    ''' every *.txt file beside it. iChecks and iChanges are not reset here or in the per-file
    ''' routine, so their totals accumulate across files and the caller must zero them first.
    ''' </summary>
    Public Sub ReplaceTextInColNAllFilesWithFileLookup(ByRef sSourceFile As String, _
                                         ByVal bReplaceAllFilesInFolder As Boolean, _
                                         ByVal iSourceCol As Integer, _
                                         ByRef sMatchTextLookupFile As String, _
                                         ByVal iFindCol As Integer, _
                                         ByVal iReplaceCol As Integer, _
                                         ByVal bIgnoreCase As Boolean, _
                                         ByVal bRemoveTagsFromSourceCol As Boolean, _
                                         ByVal sCharToRemoveFromSourceCol As String, _
                                         ByRef iChecks As Integer, _
                                         ByRef iChanges As Integer, _
                                         ByRef sTargetFolder As String)

        'read the lookup file
        Dim sFindText() As String
        Dim sReplaceText() As String
        Dim iFindIndex() As Integer
        Dim iFindCount As Integer

        ' The arrays filled here are passed unchanged to each file's processing: the find texts
        ' with their sort index, the partner replacement texts and the number of entries.
        Call Stats.ReadTwoStringColumnsIndexedSortFirst(sMatchTextLookupFile, _
                                                  True, _
                                                  iFindCol, _
                                                  iReplaceCol, _
                                                  sFindText, _
                                                  iFindIndex, _
                                                  sReplaceText, _
                                                  bIgnoreCase, _
                                                  iFindCount)


        Dim sFolder As String
        Dim sFiles() As String
        Dim iFile As Integer

        If bReplaceAllFilesInFolder Then
            'process all files in folder, storing the results in target folder
            sFolder = s_PathOfFile(sSourceFile)
            sFiles = System.IO.Directory.GetFiles(sFolder, "*.txt")
            For iFile = 0 To UBound(sFiles)
                ReplaceTextInColNFromLookupArrays(sFiles(iFile), _
                                                  iSourceCol, _
                                                  sFindText, _
                                                  iFindIndex, _
                                                  sReplaceText, _
                                                  iFindCount, _
                                                  bRemoveTagsFromSourceCol, _
                                                  sCharToRemoveFromSourceCol, _
                                                  bIgnoreCase, _
                                                  iChecks, _
                                                  iChanges, _
                                                  sTargetFolder & "\" & s_FileNameOfFile(sFiles(iFile)))
            Next
        Else
            'just process the source file, save to target file
            ReplaceTextInColNFromLookupArrays(sSourceFile, _
                                              iSourceCol, _
                                              sFindText, _
                                              iFindIndex, _
                                              sReplaceText, _
                                              iFindCount, _
                                              bRemoveTagsFromSourceCol, _
                                              sCharToRemoveFromSourceCol, _
                                              bIgnoreCase, _
                                              iChecks, _
                                              iChanges, _
                                              sTargetFolder & "\" & s_FileNameOfFile(sSourceFile))
        End If
    End Sub
    ''' <summary>
    ''' Copies the source to sTargetFile, cleaning and then looking up zero-based column iCol of
    ''' each data line. Because the cell is cleaned first, the lookup searches for the cleaned text.
    ''' The first line is copied as a header without changes.
    ''' </summary>
    Public Sub ReplaceTextInColNFromLookupArrays(ByRef sSourceFile As String, _
                                                 ByVal iCol As Integer, _
                                                 ByRef sFindText() As String, _
                                                 ByRef iFindIndex() As Integer, _
                                                 ByRef sReplaceText() As String, _
                                                 ByVal iFindTextCount As Integer, _
                                                 ByVal bRemoveTagsFromSourceCol As Boolean, _
                                                 ByVal sCharToRemoveFromSourceCol As String, _
                                                 ByVal bIgnoreCase As Boolean, _
                                                 ByRef iChecks As Integer, _
                                                 ByRef iChanges As Integer, _
                                                 ByRef sTargetFile As String)

        'read the source file
        'for each line
        'copy to output
        'flush output buffer at end

        Dim sLine As String
        Dim sColItems() As String
        Dim iRes As Integer
        Dim bTrigger As Boolean

        Dim srStream As New System.IO.StreamReader(sSourceFile)
        Dim swStream As New System.IO.StreamWriter(sTargetFile)

        sLine = srStream.ReadLine
        If Not sLine Is Nothing Then
            'copy the file header
            swStream.WriteLine(sLine)
            sLine = srStream.ReadLine
        End If
        Do Until sLine Is Nothing
            sColItems = sLine.Split(Chr(9))

            If iCol <= UBound(sColItems) Then

                bTrigger = False
                ' iChecks counts every line that has the column. iChanges below counts lines that
                ' were rewritten, which includes lines where only characters or tags were removed
                ' and no lookup matched.
                iChecks = iChecks + 1
                'replace each matching entry with its new partner
                'e.g., chemical names from a descriptors file

                'remove unwanted chars 
                If sCharToRemoveFromSourceCol <> "" AndAlso sColItems(iCol).IndexOf(sCharToRemoveFromSourceCol) >= 0 Then
                    ' The removal text may be longer than one character, and every occurrence of
                    ' it is removed.
                    sColItems(iCol) = sColItems(iCol).Replace(sCharToRemoveFromSourceCol, "")
                    bTrigger = True
                End If
                'specifically remove italics and chemical lookup tags if set
                If bRemoveTagsFromSourceCol Then
                    If sColItems(iCol).IndexOf("<") >= 0 OrElse sColItems(iCol).IndexOf("&#") >= 0 Then
                        ' "&#x00026;" is the numeric character reference for "&". It and the
                        ' italic tags are only touched when "<" or "&#" appears in the cell.
                        If sColItems(iCol).IndexOf("&#x00026;") >= 0 Then sColItems(iCol) = sColItems(iCol).Replace("&#x00026;", "&")
                        sColItems(iCol) = sColItems(iCol).Replace("<italic>", "")
                        sColItems(iCol) = sColItems(iCol).Replace("</italic>", "")
                        bTrigger = True
                    End If
                End If
                'search for the match
                If bIgnoreCase Then
                    Dim sChem As String = sColItems(iCol).ToLower
                    ' Only the cell is lowercased here; the find list is searched as given,
                    ' between positions 1 and iFindTextCount.
                    iRes = Sort.i_FastFindStringInIndexSortedList(sChem, sFindText, iFindIndex, 1, iFindTextCount)
                Else
                    iRes = Sort.i_FastFindStringInIndexSortedList(sColItems(iCol), sFindText, iFindIndex, 1, iFindTextCount)
                End If
                If iRes > 0 Then
                    ' iRes is a position in the index-sorted search, and iFindIndex maps it to the
                    ' row holding the partner text: if that entry is 7, the cell becomes
                    ' sReplaceText(7).
                    sColItems(iCol) = sReplaceText(iFindIndex(iRes))
                    bTrigger = True
                End If

                If bTrigger Then
                    WriteLineTabSepData(sColItems, swStream)
                    iChanges = iChanges + 1
                Else
                    swStream.WriteLine(sLine)
                End If

            Else
                ' Lines too short for the column are copied unchanged and are not counted as
                ' checks.
                swStream.WriteLine(sLine)
            End If

            sLine = srStream.ReadLine

        Loop

        srStream.Close()
        swStream.Close()
        System.Windows.Forms.Application.DoEvents()

    End Sub
    ''' <summary>
    ''' Applies ReplaceTextInColN to one file or to every *.txt file in the source file's folder,
    ''' and saves each result under its own name in sTargetFolder.
    ''' </summary>
    Public Sub ReplaceTextInColNAllFiles(ByRef sSourceFile As String, _
                                         ByVal bReplaceAllFilesInFolder As Boolean, _
                                         ByVal iCol As Integer, _
                                         ByRef sMatchText As String, _
                                         ByVal sSeparator As String, _
                                         ByVal bMatchWholeColumn As Boolean, _
                                         ByRef sChangeText As String, _
                                         ByVal bIgnoreCase As Boolean, _
                                         ByRef sTargetFolder As String, _
                                         ByRef frmSearch As Search)

        Dim sFolder As String
        Dim sFiles() As String
        Dim iFile As Integer

        If bReplaceAllFilesInFolder Then
            'process all files in folder, storing the results in target folder
            sFolder = s_PathOfFile(sSourceFile)
            sFiles = System.IO.Directory.GetFiles(sFolder, "*.txt")
            For iFile = 0 To UBound(sFiles)
                ReplaceTextInColN(sFiles(iFile), _
                                  iCol, _
                                  sMatchText, _
                                  sSeparator, _
                                  bMatchWholeColumn, _
                                  sChangeText, _
                                  bIgnoreCase, _
                                  sTargetFolder & "\" & s_FileNameOfFile(sFiles(iFile)), _
                                  frmSearch)
            Next
        Else
            'just process the source file, save to target file
            ReplaceTextInColN(sSourceFile, _
                              iCol, _
                              sMatchText, _
                              sSeparator, _
                              bMatchWholeColumn, _
                              sChangeText, _
                              bIgnoreCase, _
                              sTargetFolder & "\" & s_FileNameOfFile(sSourceFile), _
                              frmSearch)
        End If
    End Sub
    ''' <summary>
    ''' Copies a file, replacing zero-based column iCol with the change text paired with the first
    ''' matching find text. sMatchText and sChangeText are split on sSeparator and paired by
    ''' position, so sChangeText needs at least as many parts as sMatchText.
    ''' </summary>
    Public Sub ReplaceTextInColN(ByRef sSourceFile As String, _
                                 ByVal iCol As Integer, _
                                 ByVal sMatchText As String, _
                                 ByVal sSeparator As String, _
                                 ByVal bMatchWholeColumn As Boolean, _
                                 ByRef sChangeText As String, _
                                 ByVal bIgnoreCase As Boolean, _
                                 ByRef sTargetFile As String, _
                                 ByRef frmSearch As Search)

        If bIgnoreCase Then
            ' sMatchText is ByVal, so lowercasing it does not reach the caller. sChangeText is not
            ' lowercased, so replacements keep their case.
            sMatchText = sMatchText.ToLower
        End If

        'parse Find into separator delimited parts
        Dim sFindText() As String = sMatchText.Split(sSeparator)
        'parse Change into separator delimited parts
        Dim sChangeArray() As String = sChangeText.Split(sSeparator)

        Dim sLine As String
        Dim sColItems() As String
        Dim i As Integer
        Dim bTrigger As Boolean

        Dim srStream As New System.IO.StreamReader(sSourceFile)
        Dim swStream As New System.IO.StreamWriter(sTargetFile)

        sLine = srStream.ReadLine
        ' The first line is set aside as a header only when sMatchText is empty; otherwise it is
        ' checked like data and can be changed as well.
        If sMatchText = vbNullString And Not sLine Is Nothing Then
            'copy the file header
            swStream.WriteLine(sLine)
            sLine = srStream.ReadLine
        End If
        Do Until sLine Is Nothing
            sColItems = sLine.Split(Chr(9))
            bTrigger = False
            If iCol <= UBound(sColItems) Then
                'replace each matching entry with its new partner
                If bIgnoreCase Then
                    'case insensitive
                    For i = 0 To UBound(sFindText)
                        ' An empty sMatchText matches every line, so the column becomes the first
                        ' change part on every line. Without whole-column matching, a substring
                        ' hit replaces the entire cell: with finds "cat;dog", changes
                        ' "feline;canine", separator ";" and bIgnoreCase set, the cell "Hotdog"
                        ' becomes "canine". Exit For keeps the first find that matches.
                        If (sMatchText = vbNullString OrElse (bMatchWholeColumn AndAlso sColItems(iCol).ToLower = sFindText(i)) _
                                    OrElse (Not bMatchWholeColumn AndAlso sColItems(iCol).ToLower.IndexOf(sFindText(i)) >= 0)) Then
                            sColItems(iCol) = sChangeArray(i)
                            bTrigger = True
                            Exit For
                        End If
                    Next
                Else
                    For i = 0 To UBound(sFindText)
                        If (sMatchText = vbNullString OrElse (bMatchWholeColumn AndAlso sColItems(iCol) = sFindText(i)) _
                                    OrElse (Not bMatchWholeColumn AndAlso sColItems(iCol).IndexOf(sFindText(i)) >= 0)) Then
                            sColItems(iCol) = sChangeArray(i)
                            bTrigger = True
                            Exit For
                        End If
                    Next
                End If
            End If
            If bTrigger Then
                WriteLineTabSepData(sColItems, swStream)
            Else
                swStream.WriteLine(sLine)
            End If

            sLine = srStream.ReadLine
            ' DoEvents runs once per line, so the form stays responsive while large files are
            ' rewritten.
            System.Windows.Forms.Application.DoEvents()
        Loop

        srStream.Close()
        swStream.Close()
        System.Windows.Forms.Application.DoEvents()

    End Sub
    ''' <summary>
    ''' Writes the fields joined by single tabs and ends the line. An array with no elements (UBound
    ''' -1) produces only a line break, and the writer is left open for further lines.
    ''' </summary>
    Public Sub WriteLineTabSepData(ByRef sData() As String, _
                                   ByRef swOut As System.IO.StreamWriter)

        Dim iItems As Integer

        If UBound(sData) >= 0 Then
            swOut.Write(sData(0))
            For iItems = 1 To UBound(sData)
                swOut.Write(Chr(9) & sData(iItems))
            Next
        End If
        swOut.WriteLine()

    End Sub
    ''' <summary>
    ''' Writes each data line of sInFile into a file for its year, named from the input path without
    ''' its extension plus "-", the year and ".txt". sMsg reports the number of files made. The
    ''' input's first line is kept as the header for each new file.
    ''' </summary>
    Public Sub SplitFileByDate(ByRef sInFile As String, _
                               ByVal iDateCol As Integer, _
                               ByRef sMsg As String, _
                               ByRef frmForm As Search)

        'creates a series of files, one for each unique date in the Date column

        Dim iMaxFiles As Integer = 100
        Dim srOut() As System.IO.StreamWriter
        ' The writer and date arrays start with 101 slots and are doubled once the number of
        ' distinct years reaches the current size.
        ReDim srOut(iMaxFiles)
        Dim iRecordCount As Integer
        Dim sLine As String
        Dim scLine As String
        Dim sOutFile As String
        Dim sColItems() As String
        Dim sDate As String
        Dim iDate As Integer
        Dim iOut As Integer

        Dim sDistinctDates(iMaxFiles) As String
        Dim iNextDateIndex(iMaxFiles) As Integer
        Dim iLastDateIndex(iMaxFiles) As Integer
        Dim iDateIndex As Integer
        Dim i As Integer
        Dim iPrevDateIndex As Integer
        Dim iItem As Integer
        Dim sName As String

        Dim srStream As New System.IO.StreamReader(sInFile)

        sLine = srStream.ReadLine
        If sLine IsNot Nothing Then
            scLine = sLine
            sLine = srStream.ReadLine
        End If
        Do Until sLine Is Nothing
            If sLine <> vbNullString Then
                sColItems = sLine.Split(Chr(9))
                iRecordCount += 1
                ' Progress is shown in the form title every 1000 non-empty lines.
                If iRecordCount Mod 1000 = 0 Then
                    frmForm.Text = CStr(iRecordCount) & ": " & sInFile
                    System.Windows.Forms.Application.DoEvents()
                End If
                If UBound(sColItems) >= iDateCol Then
                    ' iDateIndex is passed ByRef to the trie lookup and grows when a year is seen
                    ' for the first time. Comparing it with its earlier value is how a new year,
                    ' and so a new output file, is detected.
                    iPrevDateIndex = iDateIndex
                    sDate = s_GetYearOrScopusYear(sColItems(iDateCol))
                    Try
                        iDate = CInt(Val(sDate))
                    Catch ex As Exception
                    End Try
                    ' Only years 1901 through 2029 are kept. Other lines, and lines too short for
                    ' iDateCol, are written nowhere.
                    If iDate > 1900 AndAlso iDate < 2030 Then
                        ' The arrays grow before the lookup can add an entry at the next index; at
                        ' 100 distinct years, for example, they grow to 201 slots.
                        If iDateIndex = iMaxFiles Then
                            iMaxFiles = iMaxFiles * 2
                            ReDim Preserve srOut(iMaxFiles)
                            ReDim Preserve sDistinctDates(iMaxFiles)
                            ReDim Preserve iNextDateIndex(iMaxFiles)
                            ReDim Preserve iLastDateIndex(iMaxFiles)
                        End If
                        iOut = i_GetTriePositionForString(sDate, sDistinctDates, iNextDateIndex, iLastDateIndex, iDateIndex, False)
                        If iDateIndex <> iPrevDateIndex Then
                            'create a new file
                            sOutFile = s_ChopFileNameExtension(sInFile) & "-" & sDate & ".txt"
                            Try
                                srOut(iDateIndex) = New System.IO.StreamWriter(sOutFile)
                            Catch ex As Exception
                                ' If the default name cannot be opened, a save dialog asks for
                                ' another name; cancelling it ends the routine at once.
                                frmForm.sfdSaveFileDialog.Title = "Choose filename for match " & sName
                                frmForm.sfdSaveFileDialog.FileName = sOutFile
                                If frmForm.sfdSaveFileDialog.ShowDialog = Windows.Forms.DialogResult.OK Then
                                    srOut(iDateIndex) = New System.IO.StreamWriter(frmForm.sfdSaveFileDialog.FileName)
                                Else
                                    Exit Sub
                                End If
                            End Try
                            srOut(iOut).WriteLine(scLine) 'write header
                        End If

                        ' iOut is the slot the lookup returned for this year, so later lines of
                        ' the same year reuse the writer already opened for it.
                        srOut(iOut).WriteLine(sLine)
                    End If
                End If
            End If
            sLine = srStream.ReadLine
        Loop
        srStream.Close()
        ' The loop closes slots 1 through iDateIndex, one for each distinct year found.
        For iItem = 1 To iDateIndex
            srOut(iItem).Close()
        Next

        sMsg = CStr(iDateIndex) & " splits created"


    End Sub

End Module
