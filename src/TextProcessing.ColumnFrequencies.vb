Partial Module TextProcessing
#Region "Text manipulation"
#Region "Specific tasks"


    Public Sub ConvertColumnCase(ByRef sSourceFile As String, ByVal iCol As Integer, ByVal bConvertToLowerCase As Boolean, ByRef sTargetFile As String)

        'replaces the string in iCol with either the lower- or upper-case version
        '-*- Note that iCol starts at 1, not 0
        Dim sData As String
        Dim sDataArray() As String
        Dim oFileReader As System.IO.StreamReader
        Dim oFileWriter As System.IO.StreamWriter
        ' iCol is taken as one-based. Rows with fewer columns are written back unchanged.
        iCol -= 1
        oFileReader = New System.IO.StreamReader(sSourceFile)
        oFileWriter = New System.IO.StreamWriter(sTargetFile)
        sData = oFileReader.ReadLine()
        While Not sData Is Nothing
            If sData <> "" Then
                sDataArray = sData.Split(ControlChars.Tab)
                If UBound(sDataArray) >= iCol Then
                    If bConvertToLowerCase Then
                        sDataArray(iCol) = sDataArray(iCol).ToLower()
                    Else
                        sDataArray(iCol) = sDataArray(iCol).ToUpper()
                    End If
                End If
                oFileWriter.WriteLine(s_ConvertStringArrayToString(sDataArray, ControlChars.Tab))
            Else
                ' Blank lines are kept, so the output has the same number of lines as the input.
                oFileWriter.WriteLine()
            End If
            sData = oFileReader.ReadLine()
        End While
        oFileReader.Close()
        oFileWriter.Close()
    End Sub

    Public Sub ConvertToNameCase(ByRef sText As String)

        'converts a string to name case: first letter
        'capitalized, the rest in lower case
        If sText Is Nothing OrElse sText.Length = 0 Then Exit Sub
        If sText.Length = 1 Then
            sText = sText.ToUpper
        Else
            ' Only the first character is kept in capitals, so "mcDONALD" becomes "Mcdonald". The
            ' caller's string is replaced through ByRef.
            sText = sText.Substring(0, 1).ToUpper & sText.Substring(1).ToLower
        End If
    End Sub

    Public Function s_ConvertStringArrayToString(ByRef sData() As String, ByRef sSeparator As String) As String

        'takes a string array and returns the data as a string, beginning with element 0
        Dim sTempText As String
        Dim iCount As Integer
        If sData Is Nothing Then
            s_ConvertStringArrayToString = ""
        ElseIf UBound(sData) = 0 Then
            s_ConvertStringArrayToString = sData(0)
        Else
            sTempText = sData(0)
            For iCount = 1 To UBound(sData)
                sTempText = sTempText & sSeparator & sData(iCount)
            Next iCount
            s_ConvertStringArrayToString = sTempText
        End If
    End Function

    Public Function s_ConvertStringDoubleArrayToString(ByRef sData(,) As String, ByVal iCol1Value As Integer, _
            ByVal iCol2Start As Integer, ByVal iCol2End As Integer, ByRef sSeparator As String) As String

        'takes a 2d string array and returns the data as a string
        '-*- NOTE: This handles arrays that are indexed to 0, EXCEPT the first dimension

        Dim sTempText As String
        Dim iCount As Integer
        If sData Is Nothing Then
            s_ConvertStringDoubleArrayToString = ""
        Else
            sTempText = sData(iCol1Value, iCol2Start)
            ' Joins row iCol1Value from iCol2Start to iCol2End inclusive. If iCol2End is not above
            ' iCol2Start, only the start element is returned.
            For iCount = iCol2Start + 1 To iCol2End
                sTempText = sTempText & sSeparator & sData(iCol1Value, iCount)
            Next iCount
            s_ConvertStringDoubleArrayToString = sTempText
            '-*- No third dimension, for now
        End If
    End Function

    Public Sub SaveLinesWithAtLeastNCols(ByRef sInFile As String, ByVal iColsMin As Integer, _
           ByVal iColsMax As Integer, ByRef sOutFile As String)
        'searches for all lines in the file with at least iCol columns
        'and saves to another file
        'Used to prepare ExtLinks data for further analysis: such as
        'eliminating in-site links

        Dim sData As String
        Dim sDataArray() As String
        Dim oReader As System.IO.StreamReader
        Dim oWriter As System.IO.StreamWriter
        oReader = New System.IO.StreamReader(sInFile)
        oWriter = New System.IO.StreamWriter(sOutFile)
        sData = oReader.ReadLine
        While Not sData Is Nothing
            If sData <> "" Then
                sDataArray = sData.Split(ControlChars.Tab)
                ' GetUpperBound is the number of tabs, one less than the column count. With
                ' iColsMin 2 and iColsMax 4, lines of 3 to 5 columns are kept. Blank lines are
                ' always dropped.
                If sDataArray.GetUpperBound(0) >= iColsMin AndAlso sDataArray.GetUpperBound(0) <= iColsMax Then
                    'sufficient # of cols: save
                    oWriter.WriteLine(sData)
                End If
            End If
            sData = oReader.ReadLine
        End While
        oReader.Close()
        oWriter.Close()
    End Sub

    Public Function i_CopyLinesOfFileUntilTextInColN(ByRef sSourceFile As String, ByVal iCol As Integer, _
        ByRef sTextToStartAt As String, ByRef sTextToStopAt As String, ByVal bIncludeHeader As Boolean, _
        ByRef sTargetFile As String) _
        As Integer

        'First occurence of text in sTextToStartAt (if not "") in column iCol begins copying lines from sSourceFile
        'to sTargetFile; the first occurence of sTextToStopAt in col iCol after that stops copying and subsequent
        'lines are NOT written to the new file
        '-*- Note this routine is case-senstive!
        Dim sData As String
        Dim sDataArray() As String
        Dim bAreWeCopying As Boolean
        Dim iRowsCopied As Integer
        Dim oReader As System.IO.StreamReader
        Dim oWriter As System.IO.StreamWriter

        iCol -= 1
        bAreWeCopying = False
        ' An empty start text makes copying begin at the first data row.
        If sTextToStartAt = "" Then bAreWeCopying = True
        'ready to go
        oReader = New System.IO.StreamReader(sSourceFile)
        oWriter = New System.IO.StreamWriter(sTargetFile)
        sData = oReader.ReadLine
        ' The header is written regardless of the start text and is not included in the returned
        ' row count.
        If bIncludeHeader AndAlso sData IsNot Nothing Then
            oWriter.WriteLine(sData)
            sData = oReader.ReadLine()
        End If
        While Not sData Is Nothing
            sDataArray = sData.Split(ControlChars.Tab)
            ' Rows too short to hold column iCol can neither start nor stop copying, but they are
            ' still written while copying is on.
            If UBound(sDataArray) >= iCol Then
                'enough columns to start searching
                If Not bAreWeCopying Then
                    'if currently not copying search for the starting text
                    If sDataArray(iCol).IndexOf(sTextToStartAt) >= 0 Then
                        'cell contains the starting text: start copying
                        bAreWeCopying = True
                    End If
                End If
                ' Start and stop are tested on the same row, so a row holding both texts ends the
                ' copy without being written. The stop row itself is never written.
                If bAreWeCopying Then
                    'if currently copying stop if we find text indicating when to stop
                    If sTextToStopAt <> "" AndAlso sDataArray(iCol).IndexOf(sTextToStopAt) >= 0 Then
                        oReader.Close()
                        oWriter.Close()
                        Return iRowsCopied
                    End If
                End If
            End If
            If bAreWeCopying Then
                oWriter.WriteLine(sData)
                iRowsCopied += 1
            End If
            sData = oReader.ReadLine
        End While
        oReader.Close()
        oWriter.Close()
        Return iRowsCopied
    End Function

    Public Sub SubtractCols(ByRef sSourceFile As String, ByVal iMainCol As Integer, _
        ByVal iSubtractCols() As Integer, ByVal iPeriodicity As Integer, ByRef sTargetFile As String)

        'subtracts the stated columns from the main column to give a new column containing the revised counts

        'get ready
        Dim iCount As Integer
        Dim sData As String
        Dim sDataArray() As String
        Dim iRowNum As Integer
        Dim oFileReader As System.IO.StreamReader
        Dim oFileWriter As System.IO.StreamWriter
        iMainCol -= 1
        ' The array is passed by reference even though it is ByVal, so these decrements change the
        ' caller's array, and a second call with the same array shifts the indices again. Only
        ' elements 0 and 1 are ever used.
        iSubtractCols(0) -= 1
        iSubtractCols(1) -= 1
        oFileReader = New System.IO.StreamReader(sSourceFile)
        oFileWriter = New System.IO.StreamWriter(sTargetFile)

        'read through the source file line-by-line
        sData = oFileReader.ReadLine()
        sDataArray = sData.Split(ControlChars.Tab)

        ' The number of blocks is the column count divided by iPeriodicity, rounded down. For
        ' example, 10 columns with iPeriodicity 4 give 2 blocks, and columns 9 and 10 are not
        ' written.
        For iRowNum = 0 To CType(Int((UBound(sDataArray) + 1) / iPeriodicity) - 1d, Integer)
            For iCount = 0 To iPeriodicity - 1
                ' Every cell is followed by a tab, so each output row ends with a trailing tab.
                oFileWriter.Write(sDataArray(iRowNum * iPeriodicity + iCount) & ControlChars.Tab)
            Next
            ' Every block gets one extra column after its own columns. Its header is the block's
            ' main column header plus "_sub".
            oFileWriter.Write(sDataArray(iRowNum * iPeriodicity + iMainCol) & "_sub" & ControlChars.Tab)
        Next
        oFileWriter.WriteLine()

        sData = oFileReader.ReadLine()
        While Not sData Is Nothing
            sDataArray = sData.Split(ControlChars.Tab)
            For iRowNum = 0 To CType(Int((UBound(sDataArray) + 1) / iPeriodicity) - 1d, Integer)
                For iCount = 0 To iPeriodicity - 1
                    oFileWriter.Write(sDataArray(iRowNum * iPeriodicity + iCount) & ControlChars.Tab)
                Next
                ' A blank or "-1" main value yields an empty cell instead of a difference.
                If sDataArray(iRowNum * iPeriodicity + iMainCol) = "" OrElse sDataArray(iRowNum * iPeriodicity + iMainCol) = "-1" Then
                    'if there is no value or the value is -1 write out "" and move on
                    oFileWriter.Write(ControlChars.Tab)
                Else
                    Try
                        ' Val turns non-numeric text into 0, so a main value of 10 with subtract
                        ' cells of 3 and "x" gives 7.
                        oFileWriter.Write(Val(sDataArray(iRowNum * iPeriodicity + iMainCol)) _
                            - Val(sDataArray(iRowNum * iPeriodicity + iSubtractCols(0))) _
                            - Val(sDataArray(iRowNum * iPeriodicity + iSubtractCols(1))) _
                            & ControlChars.Tab)
                    Catch ex As Exception
                        oFileWriter.Write(ControlChars.Tab)
                    End Try
                End If
            Next
            oFileWriter.WriteLine()
            sData = oFileReader.ReadLine()
        End While
        oFileReader.Close()
        oFileWriter.Close()
    End Sub

    Public Sub ExtractColsFomFileAllFilesInFolderToOneFileTextMatch(ByRef sFilenameList() As String, _
        ByVal sColToMatchName As String, ByRef sStringToMatchInCol As String, ByRef sColList As String, _
        ByRef sTextToRemoveFromFilenames As String, ByRef sSaveFile As String, ByRef frmSearch As Search)

        'As described below, but only takes rows from source files that contain sStringToMatchInCol in col sColToMatch

        'given a list of files, this finds the files from the main folder with a given name
        'and extracts the listed columns (separated by ';') in the files and saves to an output file

        'local variables
        Dim iCount1 As Integer
        Dim iCount3 As Integer 'file index
        Dim iCount4 As Integer 'column (i.e., variable) index
        Dim iCount5 As Integer 'row index
        Dim sData As String
        Dim sDataArray() As String
        Dim sColListArray() As String = sColList.Split(";"c)
        Dim iNextCol As Integer
        Dim iMaxRows As Integer
        Dim iRowCount As Integer
        Dim sDummyArray() As String
        Dim sMergeArray(,,) As String 'row, file, col
        Dim iColIndexList() As Integer
        Dim oViewReader As System.IO.StreamReader
        Dim oSaveWriter As System.IO.StreamWriter
        Dim iColNum As Integer

        'initialize
        For iCount1 = 0 To UBound(sColListArray)
            ' Names are trimmed so "a; b" matches header "b". The match against the header is
            ' exact and case-sensitive.
            sColListArray(iCount1) = sColListArray(iCount1).Trim
        Next
        For iCount1 = 0 To UBound(sFilenameList)
            'find the greatest number of rows in any file: this will be the number of rows in the merge array
            frmSearch.Text = sFilenameList(iCount1)
            ' DoEvents lets the form repaint its title during the long count.
            Application.DoEvents()
            ' Row counts include the header, so the merge array has one more row than the largest
            ' data row count. Row 0 is never filled because data rows start at 1.
            iRowCount = modBasicFileOperations.i_CountLinesInFile(sFilenameList(iCount1), False)
            If iRowCount > iMaxRows Then
                iMaxRows = iRowCount
            End If
        Next
        'now create the merge array with the max # of rows, 1 extra, 
        ReDim sMergeArray(iMaxRows, UBound(sFilenameList), UBound(sColListArray))
        ReDim iColIndexList(UBound(sColListArray))

        For iCount3 = 0 To UBound(sFilenameList)
            frmSearch.Text = sFilenameList(iCount3)
            Application.DoEvents()
            'find the column index for each of the columns in the list
            For iCount4 = 0 To UBound(sColListArray)
                ' Reset for every file, so a column missing from this file leaves empty cells
                ' instead of reusing the previous file's index.
                iColIndexList(iCount4) = -1
            Next
            oViewReader = New System.IO.StreamReader(sFilenameList(iCount3))
            sData = oViewReader.ReadLine
            ' An empty file has no header line, so none of its columns is found.
            If sData Is Nothing Then sData = ""
            sDummyArray = sData.Split(ControlChars.Tab)

            'find the column index of each variable
            For iCount4 = 0 To UBound(sColListArray)
                For iNextCol = 0 To UBound(sDummyArray)
                    If sColListArray(iCount4) = sDummyArray(iNextCol) Then
                        iColIndexList(iCount4) = iNextCol
                        Exit For
                    End If
                Next
            Next
            'and the col index for the match column
            iColNum = -1
            If sColToMatchName <> "" Then
                For iNextCol = 0 To UBound(sDummyArray)
                    If sColToMatchName = sDummyArray(iNextCol) Then
                        iColNum = iNextCol
                        Exit For
                    End If
                Next
                ' After this warning every row of the file is kept, the same as when no match
                ' column is given.
                If iColNum = -1 Then
                    MsgBox("Warning! Column to match " & sColToMatchName & " not found in " & sFilenameList(iCount3) & ". No filtering will be peformed on this file.")
                End If
            End If

            'now, start reading line-by-line
            sData = oViewReader.ReadLine
            iRowCount = 1 'the first row after the header
            While Not sData Is Nothing
                sDataArray = sData.Split(ControlChars.Tab)
                'now search column iColNum for sStringToMatch
                If iColNum = -1 OrElse (iColNum <= UBound(sDataArray) AndAlso sDataArray(iColNum).IndexOf(sStringToMatchInCol) >= 0) Then
                    'either no column match is being done: column to match name = "" or column found as well as string match
                    'enough cols in this row to match: let's attempt to extract the info
                    For iCount4 = 0 To UBound(sColListArray)
                        If UBound(sDataArray) >= iColIndexList(iCount4) AndAlso iColIndexList(iCount4) >= 0 Then
                            sMergeArray(iRowCount, iCount3, iCount4) = sDataArray(iColIndexList(iCount4))
                        End If
                    Next
                    iRowCount += 1
                End If
                sData = oViewReader.ReadLine
            End While
            oViewReader.Close()
            System.Windows.Forms.Application.DoEvents()
        Next

        'OK now create the output file
        oSaveWriter = New System.IO.StreamWriter(sSaveFile)

        'write header = file name and variable separated by underscores
        For iCount3 = 0 To UBound(sFilenameList)
            For iCount4 = 0 To UBound(sColListArray)
                ' Replace runs on the full path before the file name is taken, so text matching
                ' part of a folder name is removed too.
                oSaveWriter.Write(modSiteNameExtractionAndSiteADMs.s_ChopFileNameExtension(modBasicFileOperations.s_FileNameOfFile( _
                    Replace(sFilenameList(iCount3), sTextToRemoveFromFilenames, ""))) & "_" & sColListArray(iCount4) & ControlChars.Tab)
            Next
        Next
        oSaveWriter.WriteLine()

        'write out the rows
        For iCount5 = 1 To iMaxRows
            For iCount3 = 0 To UBound(sFilenameList)
                For iCount4 = 0 To UBound(sColListArray)
                    oSaveWriter.Write(sMergeArray(iCount5, iCount3, iCount4) & ControlChars.Tab)
                Next
            Next
            oSaveWriter.WriteLine()
        Next

        oSaveWriter.Close()
    End Sub

    ''' <summary>
    ''' Takes a tab-separated file and loads the data into a zero-indexed string array
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub ReadTabSepFileIntoZeroIndexedTextArray(ByRef sSourceFile As String, ByRef sArray(,) As String, _
         ByRef iRows As Integer, ByRef iCols As Integer)
        Dim iNextRow As Integer
        Dim iCol As Integer
        Dim oNetReader As System.IO.StreamReader
        Dim sData As String
        Dim sDataArray() As String
        'first count the number of rows in the file
        iRows = modBasicFileOperations.i_CountLinesInFile(sSourceFile, False)
        ' A result of -1 tells the caller the file has no lines. In that case sArray and iCols are
        ' left as they were.
        If iRows < 1 Then
            iRows = -1 'no data in the file
            Exit Sub
        End If
        oNetReader = New System.IO.StreamReader(sSourceFile)
        sData = oNetReader.ReadLine()
        sDataArray = sData.Split(ControlChars.Tab)
        ' The header fixes the column count. Extra cells in later rows are dropped, and short rows
        ' leave the remaining cells as Nothing.
        iCols = UBound(sDataArray)
        ReDim sArray(iRows, iCols)
        ' From here iRows is the index of the last filled row. Row 0 holds the header and data
        ' starts at 1. On return iRows and iCols are upper bounds, not counts, and skipped blank
        ' lines leave unused rows at the end.
        iRows = 0 'reinitialize the number of rows variables before beginning to increment

        'read the 1st line to initialize the col names
        For iCol = 0 To iCols
            sArray(iRows, iCol) = sDataArray(iCol)
        Next
        If Not sData Is Nothing Then sData = oNetReader.ReadLine()

        While Not sData Is Nothing
            If sData <> "" Then 'skip blank lines
                sDataArray = sData.Split(ControlChars.Tab)
                iRows += 1
                For iCol = 0 To iCols
                    If iCol <= UBound(sDataArray) Then
                        sArray(iRows, iCol) = sDataArray(iCol)
                    End If
                Next
            End If
            sData = oNetReader.ReadLine()
        End While
        oNetReader.Close()
    End Sub

    Public Sub CountFrequencyOfTextsInColumnNNoDuplicates(ByRef sSourceFile As String, _
            ByVal iSourceCol As Integer, ByVal bIgnoreHeader As Boolean, ByRef iLineCount As Integer, _
            ByRef iNonDuplicateCount As Integer)

        'counts the unique strings in sSourceFile that are in column iSourceCol

        'local variables
        Dim iPtrArraySize As Integer = 10000 'size of initial pointer arrays
        Dim iTextLast As Integer
        Dim sData As String
        Dim sDataArray() As String
        Dim sTextArray(iPtrArraySize) As String 'text: either sub-string of the main text or a string of counts
        Dim iLessPtr(iPtrArraySize) As Integer 'iLessPtr for the iNthText string if the string is less than iNthText string
        Dim iMorePtr(iPtrArraySize) As Integer 'iMorePtr for the iNthText string if the string is more than iNthText string
        Dim ITextCountArray(iPtrArraySize) As Integer 'counts of the text elements.

        'initialize
        iSourceCol -= 1
        iLineCount = 0
        Dim oViewReader As System.IO.StreamReader = New System.IO.StreamReader(sSourceFile)
        sData = oViewReader.ReadLine
        If bIgnoreHeader AndAlso Not sData Is Nothing Then
            sData = oViewReader.ReadLine
        End If
        While Not sData Is Nothing
            If sData <> "" Then
                sDataArray = sData.Split(ControlChars.Tab)
                'check the count
                iLineCount += 1
                If UBound(sDataArray) >= iSourceCol Then 'enough cols?
                    ' The arrays are doubled (10000 to 20000, and so on) once iTextLast reaches
                    ' the top index, so the trie call always has a spare slot for a new entry.
                    If iTextLast = iPtrArraySize Then
                        'need to increase arrays
                        iPtrArraySize = iPtrArraySize * 2
                        ReDim Preserve sTextArray(iPtrArraySize)
                        ReDim Preserve iLessPtr(iPtrArraySize)
                        ReDim Preserve iMorePtr(iPtrArraySize)
                        ReDim Preserve ITextCountArray(iPtrArraySize)
                    End If
                    'get the current position of the working string in the Trie and record it's current count in a dummy variable
                    'also, add this issue ID if it isn't already there
                    Trie.i_GetTriePositionForStringAndRecordCount(sDataArray(iSourceCol).Trim, 1, _
                        sTextArray, ITextCountArray, iLessPtr, iMorePtr, iTextLast)
                End If
            End If
            sData = oViewReader.ReadLine
        End While
        oViewReader.Close()
        iNonDuplicateCount = iTextLast
    End Sub

    Public Sub CountFrequencyOfTextsInColumnNAndSave(ByRef sSourceFile As String, _
        ByVal iSourceCol As Integer, ByVal bSkipHeaderLine As Boolean, _
        ByVal sTruncateSourceColAtText As String, ByVal sTargetFile As String)

        'for fast search on sSearchText, we put the data into a trie
        'to find records matching a particular piece of text
        Dim iPos As Integer
        Dim iCount As Integer

        'get ready
        If sTruncateSourceColAtText = "" Then
            ' An empty truncation text needs no per-cell change, so the plain overload does the
            ' counting and writes a "Text" header instead.
            CountFrequencyOfTextsInColumnNAndSave(sSourceFile, iSourceCol, bSkipHeaderLine, sTargetFile)
            Exit Sub
        End If

        Dim iPtrArraySize As Integer = 10000 'size of initial pointer arrays
        Dim iTextLast As Integer
        Dim sData As String
        Dim sDataArray() As String
        Dim sTextArray(iPtrArraySize) As String 'text: either sub-string of the main text or a string of counts
        Dim iLessPtr(iPtrArraySize) As Integer 'iLessPtr for the iNthText string if the string is less than iNthText string
        Dim iMorePtr(iPtrArraySize) As Integer 'iMorePtr for the iNthText string if the string is more than iNthText string
        Dim iFreqArray(iPtrArraySize) As Integer 'frequency array table
        Dim oViewReader As System.IO.StreamReader

        'initialize
        oViewReader = New System.IO.StreamReader(sSourceFile)
        sData = oViewReader.ReadLine
        If bSkipHeaderLine AndAlso Not sData Is Nothing Then
            sData = oViewReader.ReadLine
        End If
        While Not sData Is Nothing
            If sData <> "" Then
                'skip blank lines
                sDataArray = sData.Split(ControlChars.Tab)

                ' iSourceCol is used here as a zero-based index with no decrement, as in the
                ' four-argument overload and CountFrequencyOfTextsInColumnN, whereas
                ' ConvertColumnCase, SubtractCols, CountFrequencyOfTextsInColumnNNoDuplicates,
                ' CountFrequencyOfTextsInColumnNForAllFilesInFolder and
                ' CountFrequencyOfTextsInColumnNVariableSeparator take it as one-based.
                If UBound(sDataArray) >= iSourceCol Then 'enough cols?
                    'truncate sSourceCol at the first position of the iTruncateSourceColAtText
                    iPos = sDataArray(iSourceCol).IndexOf(sTruncateSourceColAtText)
                    If iPos >= 0 Then
                        ' The value is cut before the first occurrence, so "x.com/page" cut at "/"
                        ' gives "x.com". A value starting with the text becomes "" and is still
                        ' counted.
                        sDataArray(iSourceCol) = sDataArray(iSourceCol).Substring(0, iPos)
                    End If
                    'check array size
                    If iTextLast = iPtrArraySize Then
                        'need to increase arrays
                        iPtrArraySize *= 2
                        ReDim Preserve sTextArray(iPtrArraySize)
                        ReDim Preserve iLessPtr(iPtrArraySize)
                        ReDim Preserve iMorePtr(iPtrArraySize)
                        ReDim Preserve iFreqArray(iPtrArraySize)
                    End If
                    'get the current position of the working string in the Trie and record it's current count in a dummy variable
                    'also, add this issue ID if it isn't already there
                    Trie.i_GetTriePositionForStringAndRecordCount(sDataArray(iSourceCol), 1, sTextArray, iFreqArray, iLessPtr, iMorePtr, iTextLast)

                End If
            End If
            sData = oViewReader.ReadLine
        End While
        oViewReader.Close()

        'finally, output the data
        Dim oWriter As System.IO.StreamWriter = New System.IO.StreamWriter(sTargetFile, False)
        oWriter.WriteLine("Text_truncated_at_" & sTruncateSourceColAtText & ControlChars.Tab & "Frequency")
        For iCount = 1 To iTextLast
            oWriter.WriteLine(sTextArray(iCount) & ControlChars.Tab & iFreqArray(iCount))
        Next


        'finish up
        oWriter.Close()
    End Sub

    Public Sub CountFrequencyOfTextsInColumnNForAllFilesInFolder(ByRef sSourceFolder As String, _
            ByVal iSourceCol As Integer, ByRef sFileNameEndingPattern As String, ByRef sTargetFile As String, _
            ByRef frmForm As Form)

        'counts the # of filename variables (typically, link files, but could be any variables) in sSourceFolder
        'that contain sFileNameEndingPattern as a file ending and output to sTargetFile

        'for fast search on sSearchText, we put the data into a trie
        'to find records matching a particular piece of text
        Dim iCount As Integer

        'get ready
        Dim iPtrArraySize As Integer = 1000000 'size of initial pointer arrays
        Dim iTextLast As Integer
        Dim sData As String
        Dim sDataArray() As String
        Dim sTextArray(iPtrArraySize) As String 'text: either sub-string of the main text or a string of counts
        Dim iLessPtr(iPtrArraySize) As Integer 'iLessPtr for the iNthText string if the string is less than iNthText string
        Dim iMorePtr(iPtrArraySize) As Integer 'iMorePtr for the iNthText string if the string is more than iNthText string
        Dim iFreqArray(iPtrArraySize) As Integer 'frequency array table

        'get ready
        iSourceCol -= 1
        ' Only the top folder is searched, and sFileNameEndingPattern is a search pattern such as
        ' "*.txt". Counts are summed over all matching files.
        Dim sFileArray() As String = System.IO.Directory.GetFiles(sSourceFolder, sFileNameEndingPattern)
        Dim oWriter As System.IO.StreamWriter

        For iCount = 0 To UBound(sFileArray)
            Dim oViewReader As System.IO.StreamReader = New System.IO.StreamReader(sFileArray(iCount))
            ' Shows progress in the form title, for example "3/10: name".
            frmForm.Text = iCount + 1 & "/" & UBound(sFileArray) + 1 & ": " & modBasicFileOperations.s_FileNameOfFile(sFileArray(iCount))
            System.Windows.Forms.Application.DoEvents()
            ' No header is skipped, so each file's header cell is counted as a value.
            sData = oViewReader.ReadLine

            While Not sData Is Nothing
                If sData <> "" Then
                    'skip blank lines
                    sDataArray = sData.Split(ControlChars.Tab)

                    If UBound(sDataArray) >= iSourceCol Then 'enough cols?

                        'check array size
                        If iTextLast = iPtrArraySize Then
                            'need to increase arrays
                            iPtrArraySize *= 2
                            ReDim Preserve sTextArray(iPtrArraySize)
                            ReDim Preserve iLessPtr(iPtrArraySize)
                            ReDim Preserve iMorePtr(iPtrArraySize)
                            ReDim Preserve iFreqArray(iPtrArraySize)
                        End If
                        'get the current position of the working string in the Trie and record it's current count in a dummy variable
                        'also, add this issue ID if it isn't already there
                        Trie.i_GetTriePositionForStringAndRecordCount(sDataArray(iSourceCol), 1, sTextArray, iFreqArray, _
                            iLessPtr, iMorePtr, iTextLast)

                    End If
                End If
                sData = oViewReader.ReadLine
            End While
            oViewReader.Close()
        Next

        'finally, output the data
        oWriter = New System.IO.StreamWriter(sTargetFile, False)
        oWriter.WriteLine("Text" & ControlChars.Tab & "Frequency")
        For iCount = 1 To iTextLast
            oWriter.WriteLine(sTextArray(iCount) & ControlChars.Tab & iFreqArray(iCount))
        Next

        'finish up
        oWriter.Close()
    End Sub

    ''' <summary>
    ''' Counts the # of times each record occurs in a tab-sep text file
    ''' </summary>
    ''' <param name="sTargetFile">Fully qualified filename for the tab-sep target file</param>
    ''' <remarks></remarks>
    Public Sub CountFrequencyOfTextsInColumnNAndSave(ByRef sSourceFile As String, ByVal iSourceCol As Integer, _
            ByVal bSkipHeaderLine As Boolean, ByRef sTargetFile As String)

        'count the frequencies first, then save them
        Dim sTextArray() As String = Nothing
        Dim iLessPtr() As Integer = Nothing
        Dim iMorePtr() As Integer = Nothing
        Dim iFreqArray() As Integer = Nothing
        Dim iTextLast As Integer
        CountFrequencyOfTextsInColumnN(sSourceFile, iSourceCol, bSkipHeaderLine, sTextArray, iLessPtr, iMorePtr, iFreqArray, iTextLast)

        'finally, output the data
        Dim oWriter As System.IO.StreamWriter = New System.IO.StreamWriter(sTargetFile, False)
        oWriter.WriteLine("Text" & ControlChars.Tab & "Frequency")
        For iCount As Integer = 1 To iTextLast
            oWriter.WriteLine(sTextArray(iCount) & ControlChars.Tab & iFreqArray(iCount))
        Next

        'finish up
        oWriter.Close()
    End Sub

    Public Sub CountFrequencyOfTextsInColumnN(ByRef sSourceFile As String, ByVal iSourceCol As Integer, _
           ByVal bSkipHeaderLine As Boolean, ByRef sText() As String, _
           ByRef iTextLessPtr() As Integer, ByRef iTextMorePtr() As Integer, ByRef iTextFreq() As Integer, _
           ByRef iTextCount As Integer)

        'Returns the arrays for content analysis: text strings, left pointer, right pointer and frequency array
        'That is, we only count frequencies, not save, don't sort.

        'We put the data into a trie-like structure
        'to find records matching a particular piece of text
        Dim iPtrArraySize As Integer = 10000 'size of initial pointer arrays
        Dim sData As String
        Dim sDataArray() As String

        'get ready
        ReDim sText(iPtrArraySize)
        ReDim iTextFreq(iPtrArraySize)
        ReDim iTextLessPtr(iPtrArraySize)
        ReDim iTextMorePtr(iPtrArraySize)
        Dim oViewReader As New System.IO.StreamReader(sSourceFile)
        sData = oViewReader.ReadLine
        If bSkipHeaderLine AndAlso Not sData Is Nothing Then
            sData = oViewReader.ReadLine
        End If
        While Not sData Is Nothing
            If sData <> "" Then
                'skip blank lines
                sDataArray = sData.Split(ControlChars.Tab)

                If UBound(sDataArray) >= iSourceCol Then 'enough cols?
                    'check array size
                    If iTextCount = iPtrArraySize Then
                        'need to increase arrays
                        iPtrArraySize *= 2
                        ReDim Preserve sText(iPtrArraySize)
                        ReDim Preserve iTextLessPtr(iPtrArraySize)
                        ReDim Preserve iTextMorePtr(iPtrArraySize)
                        ReDim Preserve iTextFreq(iPtrArraySize)
                    End If
                    'get the current position of the working string in the Trie and record it's current count in a dummy variable
                    'also, add this issue ID if it isn't already there
                    Trie.i_GetTriePositionForStringAndRecordCount(sDataArray(iSourceCol), 1, sText, _
                                        iTextFreq, iTextLessPtr, iTextMorePtr, iTextCount)
                End If
            End If
            sData = oViewReader.ReadLine
        End While
        oViewReader.Close()
    End Sub

    ''' <summary>
    ''' Counts the frequency of given variable values when the data in the file look like
    ''' 1[sep]2[sep]2, etc. where the values occur only once in each cell and the separator may be
    ''' expressed in non-zero number of spaces 
    ''' </summary>
    ''' <param name="sSeparator">Text separator between values in each cell</param>
    ''' <param name="bEliminateDuplicatesWithinCells">If true eliminate cell duplicates before the 
    ''' counting process: each value string is counted only once per cell</param>
    ''' <remarks></remarks>
    Public Sub CountFrequencyOfTextsInColumnNVariableSeparator(ByRef sSourceFile As String, ByVal iSourceCol As Integer, _
            ByRef sTargetFile As String, ByVal sSeparator As String, ByVal bEliminateDuplicatesWithinCells As Boolean)

        Dim iPtrArraySize As Integer = 10000 'size of initial pointer arrays
        Dim iTextCount As Integer
        Dim iCount1 As Integer
        Dim sData As String
        Dim sDataArray() As String
        Dim sSubdataArray() As String
        Dim sTextArray(iPtrArraySize) As String 'text: either sub-string of the main text or a string of counts
        Dim iFreqArray(iPtrArraySize) As Integer 'frequency array table
        Dim iLessPtr(iPtrArraySize) As Integer 'iLessPtr for the iNthText string if the string is less than iNthText string
        Dim iMorePtr(iPtrArraySize) As Integer 'iMorePtr for the iNthText string if the string is more than iNthText string
        Dim isMemberIndex As Integer
        Dim iNewMemberCount As Integer
        Dim iSubTextPosition As Integer
        Dim iTempTextCount As Integer
        Dim sTempTextArray() As String
        Dim iTempPosArray() As Integer
        Dim iTempFreqArray() As Integer
        Dim oDataReader As System.IO.StreamReader
        Dim oWriter As System.IO.StreamWriter
        Dim dFracFreqArray(iPtrArraySize) As Double
        Dim iTempOrderArray() As Integer

        'get ready
        iSourceCol -= 1
        oDataReader = New System.IO.StreamReader(sSourceFile)
        sData = oDataReader.ReadLine()
        While Not sData Is Nothing
            If sData <> "" Then
                sDataArray = sData.Split(ControlChars.Tab)
                If UBound(sDataArray) >= iSourceCol AndAlso sDataArray(iSourceCol) <> "" Then
                    'we have enough cols and a non-blank entry in the iSourceCol cell
                    sSubdataArray = sDataArray(iSourceCol).Split(CChar(sSeparator))
                    iNewMemberCount = 0 'keep count of duplicates removed from the cell
                    If bEliminateDuplicatesWithinCells AndAlso UBound(sSubdataArray) > 0 Then
                        'better be careful to restart this list in each row
                        ReDim sTempTextArray(UBound(sSubdataArray) + 2)
                        ReDim iTempPosArray(UBound(sSubdataArray) + 2)
                        ReDim iTempFreqArray(UBound(sSubdataArray) + 2)
                        iTempTextCount = 0
                        For iCount1 = 0 To UBound(sSubdataArray)
                            sSubdataArray(iCount1) = sSubdataArray(iCount1).Trim()
                            If sSubdataArray(iCount1) <> "" Then

                                '-*- find the right node
                                iSubTextPosition = iTempTextCount
                                Trie.i_GetTriePositionForString(sSubdataArray(iCount1), sTempTextArray, iTempPosArray, _
                                    iTempFreqArray, iTempTextCount, False)
                                ' An unchanged iTempTextCount is taken to mean the piece is
                                ' already in this cell's list. The repeat is blanked so the second
                                ' loop skips it, and it is counted so the divisor for the
                                ' fractional frequency leaves it out.
                                If iSubTextPosition = iTempTextCount Then
                                    sSubdataArray(iCount1) = ""
                                    iNewMemberCount += 1
                                End If
                            End If
                        Next
                    End If
                    For iCount1 = 0 To UBound(sSubdataArray)
                        'for each subtext that is non-null
                        sSubdataArray(iCount1) = sSubdataArray(iCount1).Trim()

                        If sSubdataArray(iCount1) <> "" Then
                            If iTextCount = iPtrArraySize Then
                                'need to increase arrays
                                iPtrArraySize *= 2
                                ReDim Preserve sTextArray(iPtrArraySize)
                                ReDim Preserve iLessPtr(iPtrArraySize)
                                ReDim Preserve iMorePtr(iPtrArraySize)
                                ReDim Preserve iFreqArray(iPtrArraySize)
                                ' The fractional array grows with the others so that any index
                                ' returned by the trie stays in range.
                                ReDim Preserve dFracFreqArray(iPtrArraySize)
                            End If
                            'get the current position of the working string in the Trie and record it's current count in a dummy variable
                            'also, add this issue ID if it isn't already there
                            isMemberIndex = Trie.i_GetTriePositionForStringAndRecordCount(sSubdataArray(iCount1), 1, sTextArray, iFreqArray, _
                                            iLessPtr, iMorePtr, iTextCount)
                            'modify the fractional frequency array for word i
                            dFracFreqArray(isMemberIndex) += 1 / ((UBound(sSubdataArray) + 1 - iNewMemberCount))
                        End If
                    Next
                End If
            End If
            sData = oDataReader.ReadLine()
        End While
        oDataReader.Close()


        'Sort the results: show the counts so that the highest counts are listed first
        'finally, output the data in the order of the key array
        'for this, we have to create a second array for sorting with quicksortnumbersdescendingviaindex
        oWriter = New System.IO.StreamWriter(sTargetFile, False)
        oWriter.WriteLine("Text" & ControlChars.Tab & "Frequency" & ControlChars.Tab & "Fractional frequency")
        ' With no values counted, only the header line is written.
        If iTextCount > 0 Then
            ' The order array starts as 1..iTextCount so that after the sort it lists entry
            ' numbers by frequency, highest first, while the text and both frequency arrays keep
            ' their positions.
            ReDim iTempOrderArray(iTextCount)
            For iCount1 = 1 To iTextCount
                iTempOrderArray(iCount1) = iCount1
            Next

            Sort.QuickSortNumbersDescendingViaIndex(iFreqArray, iTempOrderArray, 1, iTextCount)

            For iCount1 = 1 To iTextCount
                oWriter.WriteLine(sTextArray(iTempOrderArray(iCount1)) & ControlChars.Tab & iFreqArray(iTempOrderArray(iCount1)) _
                    & ControlChars.Tab & Format(dFracFreqArray(iTempOrderArray(iCount1)), "0.000"))
            Next
        End If
        'finish up
        oWriter.Close()
    End Sub

#End Region
#End Region

End Module
