Partial Module modBasicFileOperations
    Public Sub ReadNamePairsTabSeparatedFile(ByRef sNameIDListFile As String, ByRef sNameWithoutIDLC() As String, ByRef sNameWithoutID() As String, _
      ByRef sNameWithID() As String, ByRef iNameWithoutIDLCLessPtr() As Int32, _
      ByRef iNameWithoutIDLCMorePtr() As Int32, ByRef iNameCount As Int32, ByRef iMaxPairs As Int32, ByRef swLog As System.IO.StreamWriter)
        'Read in NameID list of names with assigned IDs & check
        Dim srNameIDList As New System.IO.StreamReader(sNameIDListFile)
        Dim sNameIDListLine() As String
        Dim sAddress, sNameValue, sPaperID As String
        Dim iPos As Int32

        sAddress = srNameIDList.ReadLine
        Do While sAddress IsNot Nothing

            ' Lines with no tab, or with a tab at the very start, are skipped. Only the first two
            ' fields are used.
            If sAddress.IndexOf(vbTab) > 0 Then
                sNameIDListLine = sAddress.Split(vbTab)
                ' Capacity doubles (20000 to 40000) before the insert, so the trie always has a
                ' free slot.
                If iMaxPairs = iNameCount Then
                    iMaxPairs = iMaxPairs * 2
                    ReDim Preserve sNameWithoutIDLC(iMaxPairs), sNameWithoutID(iMaxPairs), sNameWithID(iMaxPairs)
                    ReDim Preserve iNameWithoutIDLCLessPtr(iMaxPairs), iNameWithoutIDLCMorePtr(iMaxPairs)
                End If
                iPos = i_GetTriePositionForString(sNameIDListLine(0).Trim.ToLower, sNameWithoutIDLC, iNameWithoutIDLCLessPtr, iNameWithoutIDLCMorePtr, iNameCount, False)
                sNameWithoutID(iPos) = sNameIDListLine(0).Trim
                sNameWithID(iPos) = sNameIDListLine(1).Trim
                swLog.WriteLine(sNameWithoutID(iPos) & vbTab & sNameWithID(iPos))
            End If
            sAddress = srNameIDList.ReadLine
        Loop
        srNameIDList.Close()
    End Sub
    Public Sub ReadNamePairsListFile(ByRef sNameIDListFile As String, ByRef sNameWithoutIDLC() As String, ByRef sNameWithoutID() As String, _
         ByRef sNameWithID() As String, ByRef iNameWithoutIDLCLessPtr() As Int32, _
         ByRef iNameWithoutIDLCMorePtr() As Int32, ByRef iNameCount As Int32, ByRef iMaxPairs As Int32, ByRef swLog As System.IO.StreamWriter)
        'Read in name/ID list of names with assigned IDs & check consecutive lines are the same (with incomplete name in 1st)
        Dim srNameIDList As New System.IO.StreamReader(sNameIDListFile)
        Dim sAddress, sName, sPrevName As String, iPos, iFound, iLinesCount As Int32

        sAddress = srNameIDList.ReadLine
        sPrevName = ""
        Do While sAddress IsNot Nothing
            iLinesCount += 1
            If sPrevName = "" Then
                If sAddress.IndexOf("]") < 0 Then
                    sPrevName = sAddress
                End If
            Else ' sPrevName is not blank
                If sAddress.IndexOf("]") < 0 Then
                    sPrevName = sAddress
                Else
                    ' A line containing "]" pairs only with the bare name on the line just before
                    ' it, and only if it starts with that name, ignoring case.
                    If sAddress.ToLower.IndexOf(sPrevName.ToLower) = 0 Then
                        If iMaxPairs = iNameCount Then
                            iMaxPairs = iMaxPairs * 2
                            ReDim Preserve sNameWithoutIDLC(iMaxPairs), sNameWithoutID(iMaxPairs), sNameWithID(iMaxPairs)
                            ReDim Preserve iNameWithoutIDLCLessPtr(iMaxPairs), iNameWithoutIDLCMorePtr(iMaxPairs)
                        End If
                        iPos = iNameCount
                        iFound = i_GetTriePositionForString(sPrevName.ToLower, sNameWithoutIDLC, iNameWithoutIDLCLessPtr, iNameWithoutIDLCMorePtr, iNameCount, False)
                        ' The count does not grow when the name is already in the trie. That
                        ' happens when a second tagged line follows the same bare name, because
                        ' sPrevName is kept after a pairing, or when the name is paired again
                        ' later in the file. The name is then ambiguous.
                        If iPos = iNameCount Then
                            swLog.WriteLine(sPrevName & " removed from matches as there is more than one match, e.g., " & sNameWithID(iFound) & ", " & sAddress)
                            sPrevName = ""
                            ' A name that is the last trie element is dropped from the trie. One
                            ' paired earlier stays in the trie with its tagged form cleared, which
                            ' lookups treat as no match.
                            If iFound = iNameCount Then
                                RemoveLastElementFromTrie(iNameWithoutIDLCLessPtr, iNameWithoutIDLCMorePtr, iNameCount)
                            Else
                                sNameWithID(iFound) = Nothing
                            End If
                        Else 'Name not already there
                            swLog.WriteLine(sPrevName & vbTab & sAddress)
                            ' The trie put the new name at iNameCount, so the display and tagged
                            ' forms are stored in the same slot.
                            sNameWithoutID(iNameCount) = sPrevName
                            sNameWithID(iNameCount) = sAddress
                        End If
                    Else
                        'SAddress is different from SPrevName, so forget SPrevName
                        sPrevName = ""
                    End If
                End If
            End If
            sAddress = srNameIDList.ReadLine
        Loop
        srNameIDList.Close()
    End Sub
    Public Sub ReplaceTabSeparatedListItems(ByRef sNameIDListFile As String, ByRef sTabSepFile As String, _
           ByVal bReplacePrevColWithBracketContents As Boolean, ByRef sResultsFileName As String, ByRef sLogFileName As String)
        Dim iNameCount, iReplacementCount, iNameIDMaxPairs, iPos, iCol, iLine As Int32
        ' This is only the initial capacity. The reader receives it ByRef and grows the arrays.
        iNameIDMaxPairs = 20000
        'Reading Name/ID pairs
        Dim sIDListAddress, sLine, sColValue() As String
        Dim sNameWithoutIDLC(iNameIDMaxPairs), sNameWithoutID(iNameIDMaxPairs), sNameWithID(iNameIDMaxPairs) As String
        Dim iNameWithoutIDLCLessPtr(iNameIDMaxPairs), iNameWithoutIDLCMorePtr(iNameIDMaxPairs) As Int32
        Dim srTabSepFile As System.IO.StreamReader, swLog As System.IO.StreamWriter
        Dim swResultsFile As System.IO.StreamWriter
        Dim sKey As String, bExactMatch As Boolean

        Dim sNameIDPairsFilename, sTabSepFilename As String
        Dim sTabSepLine() As String

        swLog = New System.IO.StreamWriter(sLogFileName, False, System.Text.Encoding.UTF8)
        Try
            ReadNamePairsFile(sNameIDListFile, sNameWithoutIDLC, sNameWithoutID, sNameWithID, iNameWithoutIDLCLessPtr, iNameWithoutIDLCMorePtr, iNameCount, iNameIDMaxPairs, swLog)

            srTabSepFile = New System.IO.StreamReader(sTabSepFile)
        Catch
            swLog.Close()
            Throw
        End Try
        swResultsFile = New System.IO.StreamWriter(sResultsFileName, False, System.Text.Encoding.UTF8)
        iLine = 0
        sLine = srTabSepFile.ReadLine
        Do While sLine IsNot Nothing
            sTabSepLine = sLine.Split(vbTab)
            For iCol = 0 To UBound(sTabSepLine)
                If sTabSepLine(iCol) <> "" Then
                    ' Cells are matched lowercased but untrimmed, while stored keys were trimmed.
                    sKey = sTabSepLine(iCol).ToLower
                    bExactMatch = True
                    iPos = i_GetTriePositionForString(sKey, sNameWithoutIDLC, iNameWithoutIDLCLessPtr, iNameWithoutIDLCMorePtr, iNameCount, bExactMatch)
                    ' Position 0 is never a trie slot, so it signals no match, as does a name
                    ' whose tagged form was cleared for being paired more than once.
                    If iPos > 0 AndAlso sNameWithID(iPos) IsNot Nothing Then
                        swLog.WriteLine("Replaced " & sTabSepLine(iCol) & " with " & sNameWithID(iPos))
                        'Replace sTabSepLine(iCol) with sNameWithID(iPos)
                        sTabSepLine(iCol) = sNameWithID(iPos)
                        iReplacementCount += 1
                        ' The previous column is overwritten with the text between the brackets of
                        ' the new value. The loop runs left to right, so the overwritten column is
                        ' not looked up again.
                        If bReplacePrevColWithBracketContents Then
                            If iCol > 0 Then
                                'Replace iCol - 1 with the bracket contents of iCol
                                sTabSepLine(iCol - 1) = s_TextInMiddleStartingWithLastMatchingStart(sTabSepLine(iCol), "[", "]")
                            End If
                        End If
                    Else
                        swLog.WriteLine("No match for " & sTabSepLine(iCol))
                    End If
                End If
            Next
            If UBound(sTabSepLine) >= 0 Then
                swResultsFile.Write(sTabSepLine(0))
            End If
            For iCol = 1 To UBound(sTabSepLine)
                swResultsFile.Write(vbTab & sTabSepLine(iCol))
            Next
            swResultsFile.WriteLine()
            sLine = srTabSepFile.ReadLine
            iLine += 1
        Loop
        srTabSepFile.Close()
        swResultsFile.Close()
        swLog.Close()

        MsgBox(iReplacementCount & " changes made. Results in " & sResultsFileName)
    End Sub
    Public Function i_ExtractFilesFromSubfoldersAndDeleteSubfolders(ByRef sFolder As String, ByRef sFilePatternMatch As String, _
          ByVal iFilesToAction As Int32) As Int32
        Dim sSubfolders() As String = System.IO.Directory.GetDirectories(sFolder)
        Dim sSubfolder, sSubFName, sMainfolderSubfolder As String
        Dim sSubfolderFiles() As String, sSubfolderFile As String

        ' iFilesToAction is turned into an upper bound, so only subfolders with exactly that many
        ' matching files are emptied. Example: 2 means UBound 1.
        iFilesToAction -= 1
        For Each sSubfolder In sSubfolders
            sSubfolderFiles = System.IO.Directory.GetFiles(sSubfolder, sFilePatternMatch)
            If UBound(sSubfolderFiles) = iFilesToAction Then

                Try 'Move files
                    For Each sSubfolderFile In sSubfolderFiles
                        sSubFName = sFolder & "\" & s_FileNameOfFile(sSubfolderFile)
                        ' A file of the same name in the main folder is replaced.
                        If System.IO.File.Exists(sSubFName) Then
                            System.IO.File.Delete(sSubFName)
                        End If
                        System.IO.File.Move(sSubfolderFile, sSubFName)
                        ' The return value counts moved files across all subfolders.
                        i_ExtractFilesFromSubfoldersAndDeleteSubfolders += 1
                    Next

                    'Delete all files from subfolder & then subfolder
                    sSubfolderFiles = System.IO.Directory.GetFiles(sSubfolder, "*.*")
                    For Each sSubfolderFile In sSubfolderFiles
                        System.IO.File.Delete(sSubfolderFile)
                    Next
                    ' A non-recursive delete fails if the subfolder still holds folders. The error
                    ' is shown and the next subfolder is still processed.
                    System.IO.Directory.Delete(sSubfolder, False)
                Catch ex As Exception
                    MsgBox("Error " & ex.Message)
                End Try


            End If
        Next
    End Function
    Public Sub MergeFolderAddingFilenameToCol1(ByRef sFolder As String, ByRef sMergedFile As String)
        Dim sTxtFiles() As String = System.IO.Directory.GetFiles(sFolder, "*.txt")
        ' Fewer than two .txt files means nothing is written.
        If UBound(sTxtFiles) < 1 Then Exit Sub

        Dim swMergedFile As New System.IO.StreamWriter(sMergedFile)
        Dim iFileNum As Int32, srTxtFile As System.IO.StreamReader, sInLine As String

        For iFileNum = 0 To UBound(sTxtFiles)
            srTxtFile = New System.IO.StreamReader(sTxtFiles(iFileNum))
            sInLine = srTxtFile.ReadLine 'Assume header line and omit from merged file
            ' Only the first file's header is kept, with "File" added in front. Column 1 of each
            ' data row holds the full path.
            If iFileNum = 0 Then swMergedFile.WriteLine("File" & vbTab & sInLine)
            If sInLine IsNot Nothing Then
                sInLine = srTxtFile.ReadLine
            End If
            Do Until sInLine Is Nothing
                swMergedFile.WriteLine(sTxtFiles(iFileNum) & vbTab & sInLine)
                sInLine = srTxtFile.ReadLine
            Loop
            srTxtFile.Close()
        Next
        swMergedFile.Close()
    End Sub
    Public Sub ExtractColNValuesFromAllFiles(ByRef sFilenames() As String, ByVal iColN As Int32, _
     ByRef sColNValues() As String, ByRef iColNValuesLessPtr() As Int32, ByRef iColNValuesMorePtr() As Int32, _
     ByRef iColNValuesCount As Int32, ByRef iRowsMax As Int32)
        Dim sInLine, sCol() As String, iFileCount As Int32
        Dim srTxtFile As System.IO.StreamReader

        For iFileCount = 0 To UBound(sFilenames)
            srTxtFile = New System.IO.StreamReader(sFilenames(iFileCount))
            sInLine = srTxtFile.ReadLine 'Assume header line and omit
            If sInLine IsNot Nothing Then sInLine = srTxtFile.ReadLine
            Do While sInLine IsNot Nothing
                sCol = sInLine.Split(vbTab)
                ' Rows too short to have column N are ignored, and values are kept once each.
                If UBound(sCol) >= iColN Then
                    If iRowsMax = iColNValuesCount Then
                        iRowsMax = iRowsMax * 2
                        ReDim Preserve sColNValues(iRowsMax), iColNValuesLessPtr(iRowsMax), iColNValuesMorePtr(iRowsMax)
                    End If
                    i_GetTriePositionForString(sCol(iColN), sColNValues, iColNValuesLessPtr, iColNValuesMorePtr, iColNValuesCount, False)
                End If
                sInLine = srTxtFile.ReadLine
            Loop
            srTxtFile.Close()
            System.Windows.Forms.Application.DoEvents()
        Next
    End Sub
    ''' <summary>
    ''' A heading that is in the list gets the nearest earlier heading that is not in the list as a
    ''' prefix. Example: Title, Count, Year, Count with list Count gives Title, Title_Count, Year,
    ''' Year_Count. If the first heading is itself in the list, it is prefixed by itself, as
    ''' Count_Count.
    ''' </summary>
    Public Sub HeadingsAppendEarlierHeadingsWhenNecessary(ByRef sHeadings() As String, ByRef sHeadersToAppendEarlier() As String)
        Dim iHeadingsFromCount, iAppendNCount, iHeadingsToCount As Int32, bAppended As Boolean

        'If a header name is in list of names for appending then so do so
        iHeadingsToCount = 0
        For iHeadingsFromCount = 0 To UBound(sHeadings)
            bAppended = False
            For iAppendNCount = 0 To UBound(sHeadersToAppendEarlier)
                If sHeadings(iHeadingsFromCount) = sHeadersToAppendEarlier(iAppendNCount) Then
                    sHeadings(iHeadingsFromCount) = sHeadings(iHeadingsToCount) & "_" & sHeadings(iHeadingsFromCount)
                    bAppended = True
                    Exit For
                End If
            Next
            If Not bAppended Then
                iHeadingsToCount = iHeadingsFromCount 'To last without appending preceding
            End If
        Next
    End Sub
    Public Sub ExtractHeadingsFromAllFiles(ByRef sFilenames() As String, ByRef sHeadersToAppendEarlier() As String, ByRef sHeadings() As String, _
     ByRef iHeadingsLessPtr() As Int32, ByRef iHeadingsMorePtr() As Int32, ByRef iHeadingsCount As Int32, ByRef iHeadingsMax As Int32)
        Dim sInLine, sCol() As String, iFileCount, iColCount As Int32
        Dim srTxtFile As System.IO.StreamReader

        For iFileCount = 0 To UBound(sFilenames)
            srTxtFile = New System.IO.StreamReader(sFilenames(iFileCount))
            sInLine = srTxtFile.ReadLine
            ' An empty file gives Nothing here and adds no headings.
            If sInLine Is Nothing Then sCol = New String() {} Else sCol = sInLine.Split(vbTab)

            HeadingsAppendEarlierHeadingsWhenNecessary(sCol, sHeadersToAppendEarlier)

            For iColCount = 0 To UBound(sCol)
                If iHeadingsMax = iHeadingsCount Then
                    iHeadingsMax = iHeadingsMax * 2
                    ReDim Preserve sHeadings(iHeadingsMax), iHeadingsLessPtr(iHeadingsMax), iHeadingsMorePtr(iHeadingsMax)
                End If
                i_GetTriePositionForString(sCol(iColCount), sHeadings, iHeadingsLessPtr, iHeadingsMorePtr, iHeadingsCount, False)
            Next
            srTxtFile.Close()
            System.Windows.Forms.Application.DoEvents()
        Next
    End Sub
    Public Sub MergeAllFilesInFolderByCol(ByRef sFolder As String, ByRef sFilenamePattern As String, ByVal iColToIndex As Int32, ByRef sHeadersToAppendEarlier As String, _
     ByVal bRecordFilenameInLine1 As Boolean, ByRef sSaveFile As String)
        'Combines columns in all files according to col N values for keys & col headers for fields
        'Header col N typically contains the unique key for combining. e.g., files (books or WoS) with a given ISBN or item or DE

        Dim sHeadersToIndexFirst() As String = sHeadersToAppendEarlier.Split("|")
        ' Put the Col N values in a sorted list with their array positions
        Dim iColNValuesMax As Int32 = 1000
        Dim sColNValues(iColNValuesMax) As String, iColNValuesMorePtr(iColNValuesMax), iColNValuesLessPtr(iColNValuesMax) As Int32
        Dim iColNValuesCount As Int32
        ' Put the Col N Heading values in a sorted list with their array positions
        Dim iColHeadingsMax As Int32 = 1000
        Dim sColHeadings(iColHeadingsMax) As String, iColHeadingsMorePtr(iColHeadingsMax) As Int32
        Dim iColHeadingsLessPtr(iColHeadingsMax) As Int32, iColHeadingsCount As Int32
        Dim sHeaderCol(), sCol(), sInLine As String, iFileCount, iCol As Int32

        Dim sFilenames() As String = System.IO.Directory.GetFiles(sFolder, sFilenamePattern)
        ExtractColNValuesFromAllFiles(sFilenames, iColToIndex, sColNValues, iColNValuesLessPtr, iColNValuesMorePtr, iColNValuesCount, iColNValuesMax)
        ExtractHeadingsFromAllFiles(sFilenames, sHeadersToIndexFirst, sColHeadings, iColHeadingsLessPtr, iColHeadingsMorePtr, iColHeadingsCount, iColHeadingsMax)

        ' sData is indexed by file, key-value position and heading position. A file with the same
        ' key on two rows keeps only the values of the later row.
        Dim sData(UBound(sFilenames), iColNValuesCount, iColHeadingsCount) As String
        Dim srTxtFile As System.IO.StreamReader, swSaveFile As System.IO.StreamWriter
        Dim iCol_ColHeadings, iPos_Col, iPos_ColHeadings As Int32

        'Go thru all the FileNames
        For iFileCount = 0 To UBound(sFilenames)
            srTxtFile = New System.IO.StreamReader(sFilenames(iFileCount))
            sInLine = srTxtFile.ReadLine 'Header line
            If sInLine IsNot Nothing Then
                sHeaderCol = sInLine.Split(vbTab)
                HeadingsAppendEarlierHeadingsWhenNecessary(sHeaderCol, sHeadersToIndexFirst)
                sInLine = srTxtFile.ReadLine
            End If
            Do While sInLine IsNot Nothing
                sCol = sInLine.Split(vbTab)
                If UBound(sCol) >= iColToIndex Then
                    iPos_Col = i_GetTriePositionForString(sCol(iColToIndex), sColNValues, iColNValuesLessPtr, iColNValuesMorePtr, iColNValuesCount, False)
                    For iCol_ColHeadings = 0 To UBound(sCol)
                        ' The header row is indexed by the data row's column count, so the header
                        ' needs at least as many columns as every row.
                        iPos_ColHeadings = i_GetTriePositionForString(sHeaderCol(iCol_ColHeadings), sColHeadings, iColHeadingsLessPtr, iColHeadingsMorePtr, iColHeadingsCount, False)
                        sData(iFileCount, iPos_Col, iPos_ColHeadings) = sCol(iCol_ColHeadings)
                    Next
                End If
                sInLine = srTxtFile.ReadLine
            Loop
            srTxtFile.Close()
            System.Windows.Forms.Application.DoEvents()
        Next

        'Go thru remaining ColumnHeadings and write them
        swSaveFile = New System.IO.StreamWriter(sSaveFile)
        'Write 1st header line
        'Write col n header
        swSaveFile.Write(sColHeadings(iColToIndex + 1))
        'Writing heading once per file for each col other than Col N
        For iCol_ColHeadings = 1 To iColHeadingsCount
            If iCol_ColHeadings <> (iColToIndex + 1) Then
                For iFileCount = 0 To UBound(sFilenames)
                    swSaveFile.Write(vbTab & sColHeadings(iCol_ColHeadings))
                Next
            End If
        Next
        swSaveFile.WriteLine()
        'Write 2nd header line
        'Write col N header
        swSaveFile.Write(sColHeadings(iColToIndex + 1))
        'Writing filename for each col other than Col N
        For iCol_ColHeadings = 1 To iColHeadingsCount
            If iCol_ColHeadings <> (iColToIndex + 1) Then
                For iFileCount = 0 To UBound(sFilenames)
                    swSaveFile.Write(vbTab & s_ChopFileNameExtension(s_FileNameOfFile(sFilenames(iFileCount))))
                Next
            End If
        Next
        swSaveFile.WriteLine()
        'Now write the data
        For iPos_Col = 1 To iColNValuesCount
            swSaveFile.Write(sColNValues(iPos_Col))
            For iCol_ColHeadings = 1 To iColHeadingsCount
                If iCol_ColHeadings <> (iColToIndex + 1) Then
                    For iFileCount = 0 To UBound(sFilenames)
                        swSaveFile.Write(vbTab & sData(iFileCount, iPos_Col, iCol_ColHeadings))
                    Next
                End If
            Next
            swSaveFile.WriteLine()
        Next

        swSaveFile.Close()
    End Sub
    Public Sub MergeAllFilesInFolderLineByLine(ByRef sFolder As String, ByRef sMergedFile As String, _
          Optional ByVal iFilenamesAsHeaderRowCols As Int32 = 0)
        'If iFilenamesAsHeaderRowCols > 0 then the filenames of all the files to be merged are put in line 1 with each
        'filename for that number of columns. eg 2 would put filename in cols 1 & 2 which is followed by col 2 contents
        '(less col 1 contents)

        Dim sFiles() As String = System.IO.Directory.GetFiles(sFolder)
        MergeAllFilesInSetLineByLine(sFiles, 0, UBound(sFiles), iFilenamesAsHeaderRowCols, sMergedFile)
    End Sub
    Public Sub MergeAllFilesInSetLineByLine(ByRef sFiles() As String, ByVal iFirst As Int32, ByVal iLast As Int32, _
     ByVal iFilenamesAsHeaderRowCols As Int32, ByRef sMergedFile As String)
        'If iFilenamesAsHeaderRowCols > 0 then the filenames of all the files to be merged are put in line 1 with each
        'filename for that number of columns. eg 2 would put filename in cols 1 & 2 which is followed by col 2 contents
        '(less col 1 contents)

        Dim swMergedFile As New System.IO.StreamWriter(sMergedFile)
        Dim iCount, iCount2, iRound As Int32, srFiles() As System.IO.StreamReader
        Dim sLine As String

        If iFilenamesAsHeaderRowCols > 0 Then
            For iCount = iFirst To iLast
                For iCount2 = 1 To iFilenamesAsHeaderRowCols
                    ' The full path is repeated iFilenamesAsHeaderRowCols times, and each copy
                    ' ends with a tab.
                    swMergedFile.Write(sFiles(iCount) & vbTab)
                Next
            Next
            swMergedFile.WriteLine()
        End If

        ' srFiles is sized to the whole array, but only iFirst to iLast are opened and closed.
        ReDim srFiles(UBound(sFiles))
        For iCount = iFirst To iLast
            srFiles(iCount) = New System.IO.StreamReader(sFiles(iCount))
        Next

        ' The loop ends only when some file runs out, so the shortest file sets the number of
        ' rows.
        Do
            iRound += 1
            For iCount = iFirst To iLast - 1
                sLine = srFiles(iCount).ReadLine
                If sLine Is Nothing Then
                    MsgBox("Ending after " & iRound & "th line was null in " & sFiles(iCount))
                    ' The row in progress has already had earlier files' text written, so it is
                    ' left without a line ending.
                    Exit Do
                End If
                swMergedFile.Write(sLine & vbTab)
            Next
            sLine = srFiles(iLast).ReadLine
            If sLine Is Nothing Then
                MsgBox("Ending after " & iRound & "th line was null in " & sFiles(iLast))
                Exit Do
            End If
            swMergedFile.WriteLine(sLine)
        Loop
        swMergedFile.Close()
        For iCount = iFirst To iLast
            srFiles(iCount).Close()
        Next
    End Sub
    Public Function s_ExtractAndCleanFirstNWordsQuoted(ByVal sRawText As String, ByRef iMaxTerms As Int32, ByVal bMinusQuery As Boolean, ByVal bPlusQuery As Boolean) As String
        'Query based on book title - input sRawText as raw text, extracted the first iMaxTerms words, and return results within quotes if more than one term
        Dim iTermsQueried, I As Int32
        Dim bQuoteOpen As Boolean = False
        Dim sReturnedQuery As String = ""
        Dim sBookTerms() As String

        RemoveUnwantedCharactersFromBookTitle(sRawText)
        'If there is a '|' in the book title, then this causes a problem so omit everything after the first one (page info after first |)
        I = sRawText.IndexOf("|")
        ' A "|" at position 0 does not cut the title.
        If I > 0 Then sRawText = sRawText.Substring(0, I)
        ' Splitting on single spaces turns repeated spaces into empty terms, and each empty term
        ' counts toward iMaxTerms.
        sBookTerms = sRawText.Split(" ")

        For I = 0 To UBound(sBookTerms)
            Select Case sBookTerms(I)
                Case "-" 'Skip these words
                Case Else
                    If Not bQuoteOpen Then ' Initialise quote
                        bQuoteOpen = True
                        If bMinusQuery Then
                            sReturnedQuery &= "-""" & sBookTerms(I) 'Hopefully this will exclude next words in quotes
                        ElseIf bPlusQuery Then
                            sReturnedQuery &= "+""" & sBookTerms(I)
                        Else
                            sReturnedQuery &= """" & sBookTerms(I)
                        End If 'End If bMinusQuery
                    Else ' There are at least 2 words in quotes
                        sReturnedQuery &= " " & sBookTerms(I)
                    End If 'BQuoteOpen
                    iTermsQueried += 1
                    ' With iMaxTerms at 0 or below the count never matches, so every term is used.
                    ' Example: "The Art of War" with 3 and bPlusQuery gives +"The Art of".
                    If iTermsQueried = iMaxTerms Then Exit For
            End Select
        Next
        If bQuoteOpen Then sReturnedQuery &= """"
        ' -"A" is only 4 characters, so a minus query built from a single one-letter term is
        ' dropped.
        If bMinusQuery AndAlso (sReturnedQuery.Length < 5) Then sReturnedQuery = ""
        s_ExtractAndCleanFirstNWordsQuoted = sReturnedQuery
    End Function
    ''' <summary>
    ''' The arrays must already be large enough. They are filled from index 1 and never resized.
    ''' </summary>
    Public Sub ReadFileWithDataFilenamesAndLines(ByRef sInFile As String, ByRef sDataLine() As String, ByRef sFileName() As String, ByRef iFileLine() As Int32, ByRef iDataLineCount As Int32, ByRef sDummyData As String, ByRef sHeader As String)
        Dim sr As New System.IO.StreamReader(sInFile)
        Dim sLine As String, iTabCol, iTabCol4th, iTabCol3rd As Int32
        Dim iCountCol, iTabsCount As Int32
        Dim sTabs As New System.Text.StringBuilder(10000)

        iDataLineCount = 0
        sHeader = sr.ReadLine
        iTabsCount = i_CountMatchingCharsInString(sHeader, vbTab)
        For iCountCol = 1 To iTabsCount
            sTabs.Append(vbTab)
        Next
        ' sDummyData holds as many tabs as the header does, making a blank row with the same
        ' column count.
        sDummyData = sTabs.ToString
        sLine = sr.ReadLine
        Do While sLine IsNot Nothing
            If sLine <> "" Then
                iTabCol = sLine.LastIndexOf(vbTab)
                If iTabCol > 0 Then ' Data not in col 1
                    iTabCol3rd = sLine.LastIndexOf(vbTab, iTabCol - 1)
                    If iTabCol3rd > 0 Then
                        iTabCol4th = sLine.LastIndexOf(vbTab, iTabCol3rd - 1)
                        If iTabCol4th > 0 Then
                            iDataLineCount += 1
                            sDataLine(iDataLineCount) = sLine
                            sFileName(iDataLineCount) = sLine.Substring(iTabCol3rd + 1, iTabCol - iTabCol3rd - 1)
                            iFileLine(iDataLineCount) = CInt(Val(sLine.Substring(iTabCol + 1)))
                        End If
                    End If
                End If
            End If
            sLine = sr.ReadLine
        Loop
        sr.Close()
    End Sub
    Public Sub FolderSortXMLFilesByTag(ByRef sFolder As String, sStartTag As String, sEndTag As String, ByRef sFilename() As String, ByRef sTag() As String, ByRef iTagIndex() As Int32, ByRef iFileCount As Int32)
        Dim sXMLFiles() As String = System.IO.Directory.GetFiles(sFolder, "*.xml")
        Dim iNum As Int32, sFileText As String

        iFileCount = UBound(sXMLFiles) + 1
        ' The arrays are used from 1, hence the extra slot.
        ReDim sFilename(iFileCount), sTag(iFileCount), iTagIndex(iFileCount)
        iFileCount = 0

        For iNum = 0 To UBound(sXMLFiles)
            sFileText = s_ReadFile(sXMLFiles(iNum))
            iFileCount += 1
            sTag(iFileCount) = s_TextInMiddle(sFileText, sStartTag, sEndTag)
            ' Files where the tag is missing or empty are dropped, and their slot is reused.
            If sTag(iFileCount) = "" Then
                iFileCount -= 1
            Else
                iTagIndex(iFileCount) = iFileCount
                sFilename(iFileCount) = sXMLFiles(iNum)
            End If
        Next
        ' Only slots 1 to iFileCount are sorted. Each iTagIndex entry starts equal to its own
        ' slot.
        If iFileCount > 0 Then QuickSortStringsViaIndex(sTag, iTagIndex, 1, iFileCount)
    End Sub
    Public Function s_SplitFileIntoTwoAlternateLines(ByRef sInputFile As String, ByRef sOutputFileOdd As String, ByRef sOutputFileEven As String) As String
        Dim srInputFile As New System.IO.StreamReader(sInputFile)
        Dim swOutputFileOdd As New System.IO.StreamWriter(sOutputFileOdd)
        Dim swOutputFileEven As New System.IO.StreamWriter(sOutputFileEven)
        Dim sLine As String, iCount As Int32

        sLine = srInputFile.ReadLine
        Do While sLine IsNot Nothing
            iCount += 1
            If iCount Mod 2 = 1 Then 'odd line number
                swOutputFileOdd.WriteLine(sLine)
            Else
                swOutputFileEven.WriteLine(sLine)
            End If
            sLine = srInputFile.ReadLine
        Loop
        srInputFile.Close()
        swOutputFileOdd.Close()
        swOutputFileEven.Close()

        s_SplitFileIntoTwoAlternateLines = CStr(iCount) & " texts found and saved from " & sInputFile
    End Function
    Public Function i_MergeTextFilesIgnoringDuplicates(ByRef sInfile() As String, ByVal iFirstFile As Int32, ByVal iLastFile As Int32, ByVal bIgnoreFirstLineOfNotFirstFiles As Boolean, ByRef sSaveFile As String, ByRef frmSearch As Search) As Int32
        'As long as the vocab lists are within the Trie list size then duplicates will be removed, otherwise if larger than that limit the Trie capacity will be exceeded & an error results
        'Saves only original lines during the file reading, i.e., no duplicates
        Dim srFile As System.IO.StreamReader, sLine As String, iFileNum, iLineCount, iPreviousLineCount As Int32

        'Merge file, browse it & add lines that are not already present in the merged file, i.e., only unique lines
        Dim iMergedFileLineCountEstimate As Int32 = iLastFile
        For iFileNum = iFirstFile To iLastFile
            iMergedFileLineCountEstimate += i_CountLinesInFile(sInfile(iFileNum), False)
        Next
        Dim iMaxMerged As Int32 = iMergedFileLineCountEstimate, iMergedCount As Int32
        Dim sMerged(iMaxMerged) As String, iMerged_LessPtr(iMaxMerged) As Int32, iMerged_MorePtr(iMaxMerged) As Int32
        ' The file is opened for appending. Lines already in it are not checked for duplicates.
        Dim swMergedFile As System.IO.StreamWriter = New System.IO.StreamWriter(sSaveFile, True)

        For iFileNum = iFirstFile To iLastFile
            frmSearch.Text = "Saving non-duplicate lines from file " & sInfile(iFileNum)
            System.Windows.Forms.Application.DoEvents()


            srFile = New System.IO.StreamReader(sInfile(iFileNum))
            sLine = srFile.ReadLine
            If bIgnoreFirstLineOfNotFirstFiles Then
                If sLine IsNot Nothing Then
                    If iFileNum <> iFirstFile Then
                        sLine = srFile.ReadLine
                    End If
                End If
            End If
            Do While sLine IsNot Nothing
                iPreviousLineCount = iMergedCount
                iLineCount += 1
                ' The title is updated every 1000 lines to limit repainting. The estimate includes
                ' skipped header lines.
                If iLineCount Mod 1000 = 0 Then
                    frmSearch.Text = iLineCount & " / " & iMergedFileLineCountEstimate & ": " & Format(iLineCount / iMergedFileLineCountEstimate, "0.0%")
                    System.Windows.Forms.Application.DoEvents()
                End If

                ' Matching is on the whole line, exactly as read. A line is new only if the insert
                ' raised the count.
                i_GetTriePositionForString(sLine, sMerged, iMerged_LessPtr, iMerged_MorePtr, iMergedCount, False)
                If iPreviousLineCount < iMergedCount Then ' line is new so save it
                    swMergedFile.WriteLine(sLine)
                End If
                sLine = srFile.ReadLine
            Loop
            srFile.Close()
        Next
        swMergedFile.Close()
        i_MergeTextFilesIgnoringDuplicates = iMergedCount
    End Function
    Public Function i_MergeTextFiles(ByRef sInfile() As String, ByVal iFirstFile As Int32, ByVal iLastFile As Int32, ByRef sTargetFile As String, ByVal bIgnoreFirstLineOfNotFirstFiles As Boolean, bAddFilenameTabToEachLine As Boolean, ByRef frmSearch As Search) As Int32
        ' The file is opened for appending. Only the file name, not its folder, is put before each
        ' line.
        Dim swMergedFile As System.IO.StreamWriter = New System.IO.StreamWriter(sTargetFile, True)
        Dim srFile As System.IO.StreamReader, sLine As String, iFileNum, iLineCount As Int32

        For iFileNum = iFirstFile To iLastFile
            frmSearch.Text = "Adding file " & sInfile(iFileNum)
            System.Windows.Forms.Application.DoEvents()

            srFile = New System.IO.StreamReader(sInfile(iFileNum))
            sLine = srFile.ReadLine
            If bIgnoreFirstLineOfNotFirstFiles Then
                If sLine IsNot Nothing Then
                    If iFileNum <> iFirstFile Then
                        sLine = srFile.ReadLine
                    End If
                End If
            End If
            Do While sLine IsNot Nothing
                If bAddFilenameTabToEachLine Then
                    swMergedFile.WriteLine(s_FileNameOfFile(sInfile(iFileNum)) & vbTab & sLine)
                Else
                    swMergedFile.WriteLine(sLine)
                End If
                iLineCount += 1
                sLine = srFile.ReadLine
            Loop
            srFile.Close()
        Next
        swMergedFile.Close()
        i_MergeTextFiles = iLineCount
    End Function
    Public Function i_MergeHTMLFiles(ByRef sInfile() As String, ByVal iFirstFile As Int32, ByVal iLastFile As Int32, ByRef sTargetFile As String, ByRef frmSearch As Search) As Int32
        'Assumes the input html files have <body> and </body> whose first and last occurrences are used to extract the body contents
        Dim swMergedFile As System.IO.StreamWriter = New System.IO.StreamWriter(sTargetFile, True)
        Dim srFile As System.IO.StreamReader, sLine As String, iFileNum, iLineCount As Int32, bBodyOpened As Boolean

        For iFileNum = iFirstFile To iLastFile
            bBodyOpened = False
            frmSearch.Text = "Adding file " & sInfile(iFileNum)
            System.Windows.Forms.Application.DoEvents()
            srFile = New System.IO.StreamReader(sInfile(iFileNum))
            sLine = srFile.ReadLine
            Do While sLine IsNot Nothing
                ' For every file but the last, the line holding </body> and anything after it are
                ' dropped, including text before the tag on that same line.
                If sLine.ToLower.IndexOf("</body>") >= 0 Then ' End of body in all but last file
                    If iFileNum < iLastFile Then Exit Do ' Except write for last file, if </body> there write it
                End If
                ' The first file is written from its very start, so its head section is the only
                ' one kept.
                If iFileNum = iFirstFile Then
                    swMergedFile.WriteLine(sLine)
                Else
                    If bBodyOpened Then
                        swMergedFile.WriteLine(sLine)
                    End If
                End If
                If Not bBodyOpened Then ' Note - the line holding <body> itself is not written for files after the first
                    ' "<body" also matches a tag with attributes. For later files, the line
                    ' holding the tag is itself skipped.
                    If sLine.ToLower.IndexOf("<body") >= 0 Then
                        bBodyOpened = True 'Find the first <body> tag and start writing contents after that point
                    End If
                End If

                ' This counts lines read, including unwritten head lines, not lines written.
                iLineCount += 1
                sLine = srFile.ReadLine
            Loop
            srFile.Close()
        Next
        swMergedFile.Close()
        i_MergeHTMLFiles = iLineCount
    End Function

End Module
