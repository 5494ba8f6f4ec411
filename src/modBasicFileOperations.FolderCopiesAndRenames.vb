Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports System.Math
Imports System.IO
Partial Module modBasicFileOperations
    Public Sub CopyLinesWithColnValueNewAllFilesToNewFolder _
        (ByRef sSourceFolder As String, _
        ByVal sPattern As String, ByVal iCol As Integer, _
        ByRef sTargetFolder As String)
        'Walk through all files in the folder sSourceFolder matching sPattern, 
        'copy all rows with any non-zero and non-null values in those columns to files of the same name in the folder sTargetFolder

        If Not Directory.Exists(sTargetFolder) Then
            ' CreateDirectory also creates any missing parent folders.
            Directory.CreateDirectory(sTargetFolder)
        End If

        Dim i As Integer
        For Each sSourceFile As String In Directory.GetFiles(sSourceFolder, sPattern)
            ' Each output file has the same name as its source, placed in sTargetFolder.
            s_CopyLinesWithColnValueNew(sSourceFile, iCol, sTargetFolder & "\" & s_FileNameOfFile(sSourceFile))
        Next sSourceFile

    End Sub

    Public Sub ExtractUniqueColNWithColMFromAllFiles _
        (ByRef sFiles() As String, ByVal iMainCol As Integer, _
        ByVal iSecondaryCol As Integer, ByRef sSaveFile As String, ByRef frmSearch As Search)
        'Extract a single file containing a unique list in terms of the iMainCol column 
        'and the iSecondaryCol column related to the first, from all the files in sFiles.

        Dim lENTRIES_COUNT_MAX As Integer = 10000000
        Dim i As Integer
        Dim sFirstCols() As String, sSecondCol() As String
        Dim iFirstColLessPtr() As Integer, iFirstColMorePtr() As Integer
        Dim iFirstColsCount As Integer

        frmSearch.sbrStatusBar.Text = sSaveFile
        'Initialize the arrays
        ReDim sFirstCols(lENTRIES_COUNT_MAX), sSecondCol(lENTRIES_COUNT_MAX)
        ReDim iFirstColLessPtr(lENTRIES_COUNT_MAX), iFirstColMorePtr(lENTRIES_COUNT_MAX)
        frmSearch.Text = "Starting..."
        Application.DoEvents()
        ' All files feed the same arrays, so a value repeated across files is written once, with
        ' the secondary value from the first file that holds it.
        For i = 0 To UBound(sFiles)
            'Read each source file in turn.
            ExtractUniqueColNWithColMFromFile _
                (sFiles(i), iMainCol, iSecondaryCol, _
                sFirstCols, sSecondCol, _
                iFirstColLessPtr, iFirstColMorePtr, _
                iFirstColsCount, lENTRIES_COUNT_MAX, frmSearch)
            ' i + 1 shows the files done as a one-based count.
            frmSearch.Text = "Done " & i + 1 & " and found " & iFirstColsCount & ": " & s_FileNameOfFile(sFiles(i))
            Application.DoEvents()
        Next i

        Dim baOut As System.IO.StreamWriter
        'Initialize the output file
        baOut = New StreamWriter(sSaveFile)

        'Write each line, as a string
        Dim iCount As Integer
        For iCount = 1 To iFirstColsCount
            baOut.WriteLine(sFirstCols(iCount) & vbTab & sSecondCol(iCount))
        Next iCount

        baOut.Close()
    End Sub

    Private Sub ExtractUniqueColNWithColMFromFile _
        (ByRef sSourceFile As String, _
        ByVal iMainCol As Integer, ByVal iSecondaryCol As Integer, _
        ByRef sFirstCols() As String, ByRef sSecondCol() As String, _
        ByRef iFirstColsLessPtr() As Integer, ByRef iFirstColsMorePtr() As Integer, _
        ByRef iFirstColsCount As Integer, ByRef iColsMax As Integer, ByRef frmSearch As Search)
        'Add the iMainColth cells and related iSecondaryColth cells in the source file to the array iFirstCols()(). 
        'Expand iFirstCols()() if it is getting full
        Dim sInputBuffer As String
        Dim sSplitArray() As String

        Dim pSourceFile As System.IO.StreamReader
        Dim iWhichCol As Integer
        Dim iColPtrOut As Integer 'new position in the array
        Dim iHighestCol As Integer
        Dim bFound As Boolean
        Dim ptrPosition As Integer

        iHighestCol = Max(iMainCol, iSecondaryCol)
        'Initialize stream reader
        pSourceFile = New StreamReader(sSourceFile)

        sInputBuffer = pSourceFile.ReadLine

        Do Until sInputBuffer Is Nothing
            If Not sInputBuffer = "" Then
                sSplitArray = sInputBuffer.Split(vbTab)
                'If this row has a value for that column, 
                'and does not duplicate a column heading (if there is one),
                If Not UBound(sSplitArray) < iHighestCol Then
                    'take note of the cell's value.
                    ptrPosition = iFirstColsCount
                    ' The arrays double before the lookup so that a new entry always has a slot.
                    ' iColsMax and all four arrays are ByRef, so the caller's limit and arrays
                    ' carry the larger size into the next file.
                    If iColsMax = iFirstColsCount Then
                        'Expand the array
                        iColsMax *= 2
                        ReDim Preserve sFirstCols(iColsMax), sSecondCol(iColsMax)
                        ReDim Preserve iFirstColsLessPtr(iColsMax), iFirstColsMorePtr(iColsMax)
                    End If
                    iColPtrOut = i_GetTriePositionForString _
                        (sSplitArray(iMainCol), _
                        sFirstCols, _
                        iFirstColsLessPtr, iFirstColsMorePtr, iFirstColsCount, False)
                    ' The count is passed ByRef, and a returned position above the count held
                    ' before the call is taken as a new entry. So for each iMainCol value only the
                    ' first iSecondaryCol value seen is kept, across all files.
                    If iColPtrOut > ptrPosition Then
                        'The string wasn't there, is now added, so add it's related string
                        sSecondCol(iColPtrOut) = sSplitArray(iSecondaryCol)
                    Else
                        'The string was already there, don't add it's related string
                    End If
                Else
                    'Ignore the string: it wasn't there to start with.
                End If
            End If
            sInputBuffer = pSourceFile.ReadLine
        Loop
        pSourceFile.Close()
    End Sub
    ''' <summary>
    ''' Files in this folder are handled before any subfolder. The return value is the number of
    ''' files moved or copied, summed over the whole tree.
    ''' </summary>
    Public Function i_MoveFilesInFolderToNewFolder _
        (ByRef sFromFolder As String, ByRef sPattern As String, ByRef sToFolder As String, _
        ByVal bIncludeSubfolders As Boolean, ByVal bCopyInsteadOfMove As Boolean, ByRef frmSearch As Search, Optional ByRef bGaveUp As Boolean = False) As Integer
        'Moves all files in sFromFolder matching sPattern 
        'to the folder sToFolder, 
        'and if bIncludeSubfolders is true all files in its subfolders.

        Dim iFilesMoved As Integer
        Dim sFromFile As String
        Dim sToFile As String
        Dim i As Integer
        Dim sFilename As String

        Dim sActionDescription As String
        sActionDescription = " move "
        If bCopyInsteadOfMove Then
            sActionDescription = " copy "
        End If

        For Each sFromFile In Directory.GetFiles(sFromFolder, sPattern)
            sFilename = s_FileNameOfFile(sFromFile)
            sToFile = sToFolder & "\" & sFilename
            LookBusyAgain(sFilename, frmSearch)
            Try
                If bCopyInsteadOfMove Then
                    System.IO.File.Copy(sFromFile, sToFile)
                Else
                    System.IO.File.Move(sFromFile, sToFile)
                End If
                iFilesMoved += 1
            Catch ex As Exception
                ' Yes or Cancel stops and returns the count so far; No skips this file and carries
                ' on. Copy and Move here do not overwrite, so an existing target file ends up in
                ' this handler.
                If Not MsgBox("Can't" & sActionDescription & sFromFile & " to " & sToFile & vbCrLf & ex.Message & ". Give up?", MsgBoxStyle.YesNoCancel) = MsgBoxResult.No Then
                    bGaveUp = True
                    Return iFilesMoved
                End If
            End Try
        Next sFromFile

        If bIncludeSubfolders Then
            Dim sFromSubFolders() As String
            sFromSubFolders = Directory.GetDirectories(sFromFolder)
            Dim sToSubFolder As String
            For i = 0 To UBound(sFromSubFolders)
                ' The subfolder tree is recreated under sToFolder, so each file keeps its path
                ' relative to sFromFolder.
                sToSubFolder = sToFolder & "\" & s_FolderFinalOfDirectory(sFromSubFolders(i))
                If Not Directory.Exists(sToSubFolder) Then
                    Directory.CreateDirectory(sToSubFolder)
                End If
                ' A give-up inside a subfolder ends this loop too, after adding that subfolder's count.
                iFilesMoved += i_MoveFilesInFolderToNewFolder(sFromSubFolders(i), sPattern, sToSubFolder, bIncludeSubfolders, bCopyInsteadOfMove, frmSearch, bGaveUp)
                If bGaveUp Then
                    Return iFilesMoved
                End If
            Next i
        End If
        Return iFilesMoved
    End Function
    Public Function s_ExtractColOfTextWithoutDuplicates(ByRef sSourceFile As String, ByVal iCol As Integer, ByRef sOutputFile As String, ByRef frmSearch As Search) As String

        Dim bParseUnit As Boolean
        Dim sInputBuffer As String
        Dim sSplitArray() As String
        Dim pSourceFile As System.IO.StreamReader
        Dim pOutputFile As System.IO.StreamWriter
        Dim iCount As Integer
        Dim iHeaderStringsAdded As Integer
        Dim SplitBuffer() As String
        Dim lSTRING_MAXIMUM As Integer = 10000
        Dim strSourceData() As String
        Dim iFirstInTrie() As Integer, iBreakString() As Integer
        Dim iBufferPos As Integer, iInputStringPos As Integer, iFirstFirstInTrie As Integer
        Dim iUniqueStringsCount As Integer
        Dim bNewString As Boolean
        Dim iUnitPos As Integer

        ReDim strSourceData(lSTRING_MAXIMUM), iFirstInTrie(lSTRING_MAXIMUM), iBreakString(lSTRING_MAXIMUM)
        pSourceFile = New StreamReader(sSourceFile)
        OpenFileForWriteOrAskForNewFilename(sOutputFile, pOutputFile, frmSearch.sfdSaveFileDialog)

        sInputBuffer = pSourceFile.ReadLine()

        Do Until sInputBuffer Is Nothing
            If Not sInputBuffer = "" Then
                sSplitArray = sInputBuffer.Split(vbTab)
                If Not UBound(sSplitArray) < iCol Then
                    ' The arrays double before the lookup so the next new string fits.
                    ' lSTRING_MAXIMUM is updated after the ReDim, so both use the old size times
                    ' two, e.g. 10000 becomes 20000.
                    If iUniqueStringsCount = lSTRING_MAXIMUM Then
                        'Enlarge the arrays
                        ReDim Preserve strSourceData(lSTRING_MAXIMUM * 2), iFirstInTrie(lSTRING_MAXIMUM * 2), iBreakString(lSTRING_MAXIMUM * 2)
                        lSTRING_MAXIMUM *= 2
                    End If
                    iBufferPos = i_GetTriePositionForString _
                        (sSplitArray(iCol) _
                        , strSourceData, iFirstInTrie, iBreakString, iUniqueStringsCount, False)
                    ' iFirstFirstInTrie holds the unique count after the last new string. A
                    ' position above it marks a string not seen before, so each value is written
                    ' once, at its first occurrence, in file order.
                    If iBufferPos > iFirstFirstInTrie Then
                        pOutputFile.WriteLine(sSplitArray(iCol))
                        iFirstFirstInTrie = iUniqueStringsCount
                    End If
                End If
            End If
            sInputBuffer = pSourceFile.ReadLine()
        Loop
        pSourceFile.Close()
        pOutputFile.Close()
        frmSearch.Text = iUniqueStringsCount & " lines"

        ' The count includes a header cell and an empty cell, since neither is filtered out.
        Return iUniqueStringsCount & " unique lines, including header and empty"
    End Function
    Public Sub MakeOneFileFromMultipleTextFiles _
        (ByRef sSourceFolder As String, ByRef sTargetFile As String)
        'Combine a folder full text files into one single multiline file
        Dim sFile As String
        Dim sFollows As String
        Dim sPrecedes As String
        Dim sFilename As String
        Dim pSourceFile As System.IO.StreamReader
        Dim pTargetFile As System.IO.StreamWriter

        pTargetFile = New StreamWriter(sTargetFile)
        For Each sFile In Directory.GetFiles(sSourceFolder, "*.txt")
            pSourceFile = New StreamReader(sFile)
            ' Lines are joined with single spaces and blank lines after the first are dropped. An
            ' empty file leaves Nothing here and writes its name with an empty second column.
            sFollows = pSourceFile.ReadLine
            If Not sFollows Is Nothing Then
                sPrecedes = pSourceFile.ReadLine
            Else
                sPrecedes = Nothing
            End If
            Do Until sPrecedes Is Nothing
                If Not sPrecedes = "" Then
                    sFollows += " " & sPrecedes
                End If
                sPrecedes = pSourceFile.ReadLine
            Loop
            pSourceFile.Close()
            ' Tabs become spaces so each output row stays two columns: the file name without
            ' extension, then the text.
            If Not sFollows Is Nothing And Not sFollows = "" Then
                'Clean the line from prying tab, carriage returns and new lines
                If Not sFollows.IndexOf(vbTab) < 0 Then
                    sFollows = sFollows.Replace(vbTab, " ")
                End If
                If Not sFollows.IndexOf(vbCr) < 0 Then
                    sFollows = sFollows.Replace(vbCr, " ")
                End If
                If Not sFollows.IndexOf(vbLf) < 0 Then
                    sFollows = sFollows.Replace(vbLf, " ")
                End If
            End If
            sFilename = s_FileNameOfFileWithoutExtension(sFile)
            pTargetFile.WriteLine(sFilename & vbTab & sFollows)
        Next
        pTargetFile.Close()
    End Sub

    Public Sub CopySpecifiedRowsOfFile _
        (ByRef sInputFile As String, ByRef bOneColNonEmptyInRow() As Boolean, ByRef sSaveFile As String) 'Copy all the rows in sInputFile for which one 
        'column in bOneColNonEmptyInRow(rowno) is not zero, null or blank in sSaveFile
        Dim pInput As System.IO.StreamReader
        Dim pSaveFile As System.IO.StreamWriter
        Dim sBuffer As String
        Dim iRow As Integer
        pInput = New StreamReader(sInputFile)
        pSaveFile = New StreamWriter(sSaveFile)
        sBuffer = pInput.ReadLine
        Do Until sBuffer Is Nothing
            ' iRow is zero-based, so bOneColNonEmptyInRow(0) decides the first line. Lines beyond
            ' the end of the array are never copied.
            If iRow <= UBound(bOneColNonEmptyInRow) Then
                If bOneColNonEmptyInRow(iRow) Then
                    pSaveFile.WriteLine(sBuffer)
                End If
            End If
            sBuffer = pInput.ReadLine
            iRow += 1
        Loop
        pInput.Close()
        pSaveFile.Close()
    End Sub 'CopySpecifiedRowsOfFile
    ''' <summary>
    ''' Works line by line, so the output always has the same number of lines as the input.
    ''' </summary>
    Public Sub FixFunnyCharactersInUtf8SavedAsAscii(ByRef sSourceFile As String, ByRef sTargetFile As String)
        'When looking for pliagirisms in PDFs and 
        'PDF to Excel converts a UTF-8 character to 2 ASCII characters
        'change them back to the foreign character the source document originally had.

        Dim pInput As StreamReader
        Dim pOutput As StreamWriter

        Dim sLine As String

        pInput = New StreamReader(sSourceFile)
        pOutput = New StreamWriter(sTargetFile)

        sLine = pInput.ReadLine
        Do Until sLine Is Nothing
            ConvertMangledUTF8(sLine)
            pOutput.WriteLine(sLine)
            sLine = pInput.ReadLine
        Loop
        pInput.Close()
        pOutput.Close()
    End Sub

    ''' <summary>
    ''' Each pair turns a two-character sequence back into one character; the IndexOf tests only
    ''' skip needless Replace calls. The Ã plus ChrW(&amp;HA0) form is replaced only after a space,
    ''' gaining a trailing space, or between hyphens, so that pair is never matched on its own.
    ''' </summary>
    Public Sub ConvertMangledUTF8(ByRef sText As String)
        If Not sText.IndexOf("Ã©") < 0 Then
            sText = sText.Replace("Ã©", "é")
        End If
        If Not sText.IndexOf("â€™") < 0 Then
            sText = sText.Replace("â€™", "'")
        End If
        If Not sText.IndexOf("Ã¯") < 0 Then
            sText = sText.Replace("Ã¯", "ï")
        End If
        If Not sText.IndexOf("Ã¨") < 0 Then
            sText = sText.Replace("Ã¨", "è")
        End If
        If Not sText.IndexOf(" Ã" & ChrW(&HA0)) < 0 Then
            sText = sText.Replace(" Ã" & ChrW(&HA0), " à ")
        End If
        If Not sText.IndexOf("Ã‰") < 0 Then
            sText = sText.Replace("Ã‰", "É")
        End If
        If Not sText.IndexOf("â€œ") < 0 Then
            sText = sText.Replace("â€œ", """")
        End If
        If Not sText.IndexOf("â€" & ChrW(&H9D)) < 0 Then
            sText = sText.Replace("â€" & ChrW(&H9D), """")
        End If
        If Not sText.IndexOf("Ãª") < 0 Then
            sText = sText.Replace("Ãª", "ê")
        End If
        If Not sText.IndexOf("Ã»") < 0 Then
            sText = sText.Replace("Ã»", "û")
        End If
        If Not sText.IndexOf("Ã®") < 0 Then
            sText = sText.Replace("Ã®", "î")
        End If
        If Not sText.IndexOf("-Ã" & ChrW(&HA0) & "-") < 0 Then
            sText = sText.Replace("-Ã" & ChrW(&HA0) & "-", "-à-")
        End If
        If Not sText.IndexOf("Ã§") < 0 Then
            sText = sText.Replace("Ã§", "ç")
        End If
        If Not sText.IndexOf("â€" & ChrW(&H90)) < 0 Then
            sText = sText.Replace("â€" & ChrW(&H90), "-")
        End If
        If Not sText.IndexOf("Ã¶") < 0 Then
            sText = sText.Replace("Ã¶", "ö")
        End If
        If Not sText.IndexOf("Ã¢") < 0 Then
            sText = sText.Replace("Ã¢", "â")
        End If
        If Not sText.IndexOf("Ãº") < 0 Then
            sText = sText.Replace("Ãº", "ú")
        End If
        If Not sText.IndexOf("Ã±") < 0 Then
            sText = sText.Replace("Ã±", "ñ")
        End If
        If Not sText.IndexOf("Ã³") < 0 Then
            sText = sText.Replace("Ã³", "ó")
        End If
        If Not sText.IndexOf("Ãµ") < 0 Then
            sText = sText.Replace("Ãµ", "õ")
        End If
        If Not sText.IndexOf("Ã¡") < 0 Then
            sText = sText.Replace("Ã¡", "á")
        End If
        If Not sText.IndexOf("Ã£") < 0 Then
            sText = sText.Replace("Ã£", "ã")
        End If
        If Not sText.IndexOf("Ã" & ChrW(&HAD)) < 0 Then
            sText = sText.Replace("Ã" & ChrW(&HAD), "í")
        End If
    End Sub

    ''' <summary>
    ''' Rows are count, file name, folder. The running total and swOut are shared ByRef through the
    ''' recursion, so the caller opens and closes swOut once.
    ''' </summary>
    Public Sub CountLinesInTextFilesInFolder _
    (ByRef sFolder As String _
    , ByRef sFilenamePattern As String _
    , ByVal bIncludeSubfolders As Boolean _
    , ByRef sSaveFile As String _
    , ByRef iFilesFoundRunningTotal As Integer _
    , ByRef swOut As System.IO.StreamWriter _
    , ByRef frmForm As Form)
        'Write a table of all the text files in the folder sFolder matching sFilenamePattern
        'and all its subfolders if bIncludeSubfolders is ticked
        'to count the number of lines in each and write the results to the file sSaveFile
        'and to add to iFilesFoundRunningTotal
        'So the subprocedure can be called again and again, swOut is a printstream, already open.

        Dim iFileCount As Integer
        Dim sFiles() As String
        Dim sDirectories() As String
        Dim i As Integer
        sFiles = Directory.GetFiles(sFolder, sFilenamePattern)
        For i = 0 To UBound(sFiles)
            ' The results file is skipped by its default name and by its path, so a file still
            ' being written is not counted into itself.
            If Not s_FileNameOfFile(sFiles(i)) = "CountLinesInFiles.txt" _
            AndAlso Not sFiles(i) = sSaveFile Then
                iFileCount = i_CountLinesInFile(sFiles(i), False)
                LookBusyAgain(Format(iFilesFoundRunningTotal, "#,###,##0") & " lines so far.", frmForm, i + 1, UBound(sFiles) + 1)
                ' An Integer overflow of the total is caught. The total then stays at its previous
                ' value, while this file's own count is still written.
                Try
                    iFilesFoundRunningTotal += iFileCount
                Catch ex As Exception
                End Try
                swOut.WriteLine(iFileCount & vbTab & s_FileNameOfFile(sFiles(i)) & vbTab & sFolder)
            End If
        Next i

        If bIncludeSubfolders Then
            sDirectories = Directory.GetDirectories(sFolder)
            For i = 0 To UBound(sDirectories)
                CountLinesInTextFilesInFolder _
                (sDirectories(i) _
                , sFilenamePattern _
                , bIncludeSubfolders _
                , sSaveFile _
                , iFilesFoundRunningTotal _
                , swOut, frmForm)
            Next i
        End If
    End Sub

    Public Sub RenameAllSubfoldersInFolderAndSubfolders _
        (ByRef sFolder As String _
        , ByRef sFind As String _
        , ByRef sReplace As String _
        , ByRef bShowDialog As Boolean _
        , ByRef frmForm As Search)
        'Recursive subroutine: Replace sFind with sReplace in the names of all subfolders of sFolder and all their subfolders.
        '2017.02.04

        Dim sSubfolders() As String
        Dim i As Integer
        If Not Directory.Exists(sFolder) Then
            Return
        End If
        frmForm.Text = sFolder
        Application.DoEvents()
        RenameAllSubfoldersInFolder _
            (sFolder _
        , sFind _
        , sReplace _
        , bShowDialog _
        , frmForm)
        sSubfolders = Directory.GetDirectories(sFolder)
        For i = 0 To UBound(sSubfolders)
            RenameAllSubfoldersInFolderAndSubfolders _
                (sSubfolders(i) _
            , sFind _
            , sReplace _
            , bShowDialog _
            , frmForm)
        Next i
    End Sub
    Public Sub RenameAllSubfoldersInFolder _
        (ByRef sFolder As String _
        , ByRef sFind As String _
        , ByRef sReplace As String _
        , ByRef bShowDialog As Boolean _
        , ByRef frmForm As Search)
        'Replace sFind with sReplace in the names of all subfolders of sFolder
        '2019.03.12
        Dim i As Integer
        Dim sContains() As String
        Dim sOriginalFilename As String
        Dim sRenamedFile As String

        ' The prompt is re-armed for every folder. The first match in each folder asks. Yes stops
        ' asking for the rest of that folder; No or Cancel leaves the rest of that folder
        ' unrenamed.
        bShowDialog = True
        sContains = Directory.GetDirectories(sFolder, "*.*")
        frmForm.Text = sFolder
        Application.DoEvents()
        For Each sOriginalFile As String In sContains
            If sOriginalFile.IndexOf(sFind) > 0 Then
                sOriginalFilename = s_FileNameOfFile(sOriginalFile)
                sRenamedFile = Left(sOriginalFile, Len(sOriginalFile) - Len(sOriginalFilename)) & sOriginalFilename.Replace(sFind, sReplace)
                If bShowDialog Then
                    If Not MsgBox("Renaming folder " & vbCrLf & sOriginalFile & " as " & vbCrLf & sRenamedFile & vbCrLf & "OK?", MsgBoxStyle.YesNoCancel) = MsgBoxResult.Yes Then
                        Exit For
                    End If
                    bShowDialog = False
                End If
                Try
                    ' A Replace that changes nothing needs no move.
                    If Not (sOriginalFile = sRenamedFile) Then
                        Directory.Move(sOriginalFile, sRenamedFile)
                    End If
                Catch ex As Exception
                    ' Yes or Cancel abandons this folder; No goes on with the next subfolder.
                    If Not MsgBox("Can't rename folder " & sOriginalFile & " as " & sRenamedFile & " because" & vbCrLf & ex.Message & "Give up?", MsgBoxStyle.YesNoCancel) = MsgBoxResult.No Then
                        Return
                    End If
                End Try
            End If
        Next sOriginalFile
    End Sub
    Public Sub RenameAllFilesInFolderAndSubfolders _
        (ByRef sFolder As String _
        , ByRef sFind As String _
        , ByRef sReplace As String _
        , ByRef bShowDialog As Boolean _
        , ByRef frmForm As Search)
        'Recursive subroutine: Replace sFind with sReplace in the names of all subfolders and files of sFolder and all their subfolders.
        '2017.02.04

        Dim sSubfolders() As String
        Dim i As Integer
        sSubfolders = Directory.GetDirectories(sFolder)
        frmForm.Text = sFolder
        Application.DoEvents()
        ' Only files reach File.Move; subfolders are walked but keep their names.
        RenameAllFilesInFolder _
            (sFolder _
        , sFind _
        , sReplace _
        , bShowDialog _
        , frmForm)
        For i = 0 To UBound(sSubfolders)
            RenameAllFilesInFolderAndSubfolders _
                (sSubfolders(i) _
            , sFind _
            , sReplace _
            , bShowDialog _
            , frmForm)
        Next i
    End Sub
    Public Sub RenameAllFilesInFolder _
        (ByRef sFolder As String _
        , ByRef sFind As String _
        , ByRef sReplace As String _
        , ByRef bShowDialog As Boolean _
        , ByRef frmForm As Search)
        'Replace sFind with sReplace in the names of all files in sFolder
        '2017.02.04
        Dim i As Integer
        Dim sContains() As String
        Dim sOriginalFilename As String
        Dim sRenamedFile As String

        ' Same prompt rule as for folders: it is asked once per folder, on the first matching
        ' file.
        bShowDialog = True
        sContains = Directory.GetFiles(sFolder, "*.*")
        frmForm.Text = sFolder
        Application.DoEvents()
        For Each sOriginalFile As String In sContains
            If sOriginalFile.IndexOf(sFind) > 0 Then
                sOriginalFilename = s_FileNameOfFile(sOriginalFile)
                sRenamedFile = Left(sOriginalFile, Len(sOriginalFile) - Len(sOriginalFilename)) & sOriginalFilename.Replace(sFind, sReplace)
                If bShowDialog Then
                    If Not MsgBox("Renaming file " & vbCrLf & sOriginalFile & " as " & vbCrLf & sRenamedFile & vbCrLf & "OK?", MsgBoxStyle.YesNoCancel) = MsgBoxResult.Yes Then
                        Exit For
                    End If
                    bShowDialog = False
                End If
                Try
                    If Not (sOriginalFile = sRenamedFile) Then
                        File.Move(sOriginalFile, sRenamedFile)
                    End If
                Catch ex As Exception
                    ' Yes or Cancel abandons this folder; No goes on with the next file.
                    If Not MsgBox("Can't rename file " & sOriginalFile & " as " & sRenamedFile & " because" & vbCrLf & ex.Message & "Give up?", MsgBoxStyle.YesNoCancel) = MsgBoxResult.No Then
                        Return
                    End If
                End Try
            End If
        Next sOriginalFile
    End Sub

    Public Sub SaveListOfIntegersAsTable _
        (ByRef sListFile As String, ByVal iRowCol As Integer, ByVal iHeadingsCol As Integer, _
        ByVal iDataCol As Integer, ByRef sSaveFile As String)
        'Note number of unique entries in each column iHeadingsCol and iRowCol, 
        'write as tab-delimited sSaveFile, find the cell of each combination, 
        'note value from column iDataCol, and record it in the cell.

        Dim lHEADINGS_MAX_DEFAULT As Integer = 10000
        Dim sHeadings_Arr(), sRowStart_Arr() As String
        Dim iLessThan_Arr(), iMoreThan_Arr() As Integer
        Dim iHeadingsCount As Integer

        Dim lROWS_MAX_DEFAULT As Integer = 10000
        Dim iRowLessThan_Arr(), iRowMoreThan_Arr() As Integer
        Dim lRowsCount As Integer

        Dim sBuffer As String
        Dim iData_Arr(,) As Integer
        Dim sSplitText() As String
        Dim iCurrentRowNo As Integer, iCurrentHeadingNo As Integer
        Dim pList As System.IO.StreamReader


        'List all the unique headings and rowstarts
        ReDim _
            sHeadings_Arr(lHEADINGS_MAX_DEFAULT), _
            iLessThan_Arr(lHEADINGS_MAX_DEFAULT), iMoreThan_Arr(lHEADINGS_MAX_DEFAULT)
        ReDim _
            sRowStart_Arr(lROWS_MAX_DEFAULT), _
            iRowLessThan_Arr(lROWS_MAX_DEFAULT), iRowMoreThan_Arr(lROWS_MAX_DEFAULT)
        pList = New StreamReader(sListFile)
        sBuffer = pList.ReadLine
        Dim sHeadingsColName As String, sRowsColName As String
        ' The first line is the header and supplies only the corner label; later lines are data.
        ' An empty list file writes nothing.
        If sBuffer Is Nothing Then
            'List is empty
            pList.Close()
            Exit Sub
        End If
        ' iHeadingsCol and iRowCol must exist in the header line.
        sSplitText = sBuffer.Split(vbTab)
        sHeadingsColName = sSplitText(iHeadingsCol)
        sRowsColName = sSplitText(iRowCol)
        sBuffer = pList.ReadLine

        Do Until sBuffer Is Nothing
            sSplitText = sBuffer.Split(vbTab)
            ' In the first pass only rows reaching iDataCol add headings and row names.
            If Not UBound(sSplitText) < iDataCol Then
                If lHEADINGS_MAX_DEFAULT = iHeadingsCount Then
                    lHEADINGS_MAX_DEFAULT *= 2
                    ReDim Preserve sHeadings_Arr(lHEADINGS_MAX_DEFAULT), _
                        iLessThan_Arr(lHEADINGS_MAX_DEFAULT), iMoreThan_Arr(lHEADINGS_MAX_DEFAULT)
                End If
                i_GetTriePositionForString _
                    (sSplitText(iHeadingsCol) _
                    , sHeadings_Arr, iLessThan_Arr, iMoreThan_Arr, iHeadingsCount, False)
                If lROWS_MAX_DEFAULT = lRowsCount Then
                    lROWS_MAX_DEFAULT *= 2
                    ReDim Preserve sRowStart_Arr(lROWS_MAX_DEFAULT), _
                        iRowLessThan_Arr(lROWS_MAX_DEFAULT), iRowMoreThan_Arr(lROWS_MAX_DEFAULT)
                End If
                i_GetTriePositionForString _
                    (sSplitText(iRowCol) _
                    , sRowStart_Arr, iRowLessThan_Arr, iRowMoreThan_Arr, lRowsCount, False)
            End If
            sBuffer = pList.ReadLine
        Loop
        pList.Close()
        Application.DoEvents()

        ' The array is sized from the final counts. The loops below use indices 1 to count in both
        ' dimensions.
        ReDim iData_Arr(lRowsCount, iHeadingsCount)

        ' The file is read a second time because the table size is known only after the first
        ' pass.
        pList = New StreamReader(sListFile)
        'Ignore first row
        sBuffer = pList.ReadLine
        sBuffer = pList.ReadLine

        Do Until sBuffer Is Nothing
            sSplitText = sBuffer.Split(vbTab)
            ' Rows skipped in the first pass are skipped here too.
            If Not UBound(sSplitText) < iDataCol Then
                iCurrentHeadingNo = i_GetTriePositionForString _
                    (sSplitText(iHeadingsCol) _
                    , sHeadings_Arr, iLessThan_Arr, iMoreThan_Arr, iHeadingsCount, False)
                iCurrentRowNo = i_GetTriePositionForString _
                    (sSplitText(iRowCol) _
                    , sRowStart_Arr, iRowLessThan_Arr, iRowMoreThan_Arr, lRowsCount, False)

                ' Val reads only a leading number, so non-numeric text gives 0. A repeated row and
                ' heading pair keeps the last value: "a x 3" then "a x 5" leaves 5.
                iData_Arr(iCurrentRowNo, iCurrentHeadingNo) _
                = CInt(Val(sSplitText(iDataCol)))
            End If
            sBuffer = pList.ReadLine
        Loop
        pList.Close()

        'Write the headings
        Dim pTextFile As System.IO.StreamWriter
        pTextFile = New StreamWriter(sSaveFile)
        pTextFile.Write(sRowsColName & "\" & sHeadingsColName)
        For iCurrentHeadingNo = 1 To iHeadingsCount
            pTextFile.Write(vbTab & sHeadings_Arr(iCurrentHeadingNo))
        Next
        pTextFile.WriteLine()

        'Step though the rows,
        For iCurrentRowNo = 1 To lRowsCount
            'Print its name,
            pTextFile.Write(sRowStart_Arr(iCurrentRowNo))
            'then from each column in turn of the same row,
            For iCurrentHeadingNo = 1 To iHeadingsCount
                'Print the value from that cell of the array.
                pTextFile.Write(vbTab & iData_Arr(iCurrentRowNo, iCurrentHeadingNo))
            Next
            'Start a new line in each row to tidy up at the end of each row.
            pTextFile.WriteLine()
        Next
        pTextFile.Close()
    End Sub

    Public Function s_FirstLineOfAnyTextFileInFolderOrSubfolders _
        (ByRef sFolder As String _
        , ByRef sFilenamePattern As String _
        , ByVal bColumnHeaders As Boolean) As String
        'return the first line of a textfile in that folder or its subfolders,
        'or its column headers if bColumnHeaders

        Dim sFiles() As String
        Dim sDirectories() As String
        Dim i As Integer
        Dim sText As String

        sFiles = Directory.GetFiles(sFolder, sFilenamePattern)
        ' The first matching file in this folder wins. Only when none match are subfolders
        ' searched, depth first.
        If UBound(sFiles) >= 0 Then
            If bColumnHeaders Then
                Return s_ColumnHeaders(sFiles(0), 0, 13, 150)
            Else
                Return s_FirstLineOfFile(sFiles(0))
            End If
        Else
            sDirectories = Directory.GetDirectories(sFolder)
            For i = 0 To UBound(sDirectories)
                sText = s_FirstLineOfAnyTextFileInFolderOrSubfolders _
                (sDirectories(i), sFilenamePattern, bColumnHeaders)
                ' An empty result means nothing was found, so a matching file whose first line is
                ' empty does not end the search.
                If Not sText = "" Then
                    Return sText
                End If
            Next i
            'This is just a step in a loop, so return nothing unless found something
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Shows the zero-based entry as one-based: entry 0 of a three-item array shows as 1/3.
    ''' </summary>
    Public Sub LookBusyDoingArray _
        (ByVal iArrayEntry As Integer _
        , ByRef sArray() As String _
        , ByRef frmSearch As Search)
        'Show progress as you work your way through the source files in an old freeware-style style box: just pass it the array with the text
        LookBusyAgain(sArray(iArrayEntry), frmSearch _
        , iArrayEntry + 1 _
        , UBound(sArray) + 1)

    End Sub

    Public Sub LookBusyAgain(ByRef sText As String, ByRef frmSearch As Search, Optional ByVal iNumber As Integer = 0, Optional ByVal iOutOf As Integer = 0)
        If iOutOf > 0 Then
            'Give estimated time left, when asked to do so by suppying the number done vs number it it
            Dim sEta As String
            Try
                ' An estimate needs both counts positive. Any failure in s_TimeLeft falls back to
                ' showing no estimate.
                If iOutOf > 0 AndAlso iNumber > 0 Then
                    sEta = s_TimeLeft(dgProcessingStart, iNumber, iOutOf) & "left. "
                Else
                    sEta = ""
                End If
            Catch ex As Exception
                sEta = ""
            End Try
            Try
                ' The percentage comes from iNumber / iOutOf, e.g. 3 of 12 shows "3/12 25.0%".
                frmSearch.Text = iNumber & "/" & iOutOf & " " _
                    & Format(iNumber / iOutOf, "0.0%") _
                    & ": " & sEta & sText
            Catch ex As Exception
                frmSearch.Text = iNumber & "/" & iOutOf & ": " & sEta & sText
            End Try
        Else
            frmSearch.Text = sText
        End If
        If iOutOf > 0 Then
            Try
                ' Maximum is set only when the bar first becomes visible, so a new iOutOf takes
                ' effect only after the bar has been hidden. A Value outside the range throws, and
                ' the bar is hidden.
                If Not frmSearch.progSearchProgressBar.Visible Then
                    frmSearch.progSearchProgressBar.Visible = True
                    frmSearch.progSearchProgressBar.Maximum = iOutOf
                End If
                frmSearch.progSearchProgressBar.Value = iNumber
                ' Reaching the last item hides the bar, so the next run sets its own Maximum.
                If iNumber = iOutOf Then
                    frmSearch.progSearchProgressBar.Visible = False
                End If
            Catch ex As Exception
                frmSearch.progSearchProgressBar.Visible = False
            End Try
        End If
        ' Lets the form repaint and respond during long loops.
        Application.DoEvents()
    End Sub

    Public Sub LookBusyProcessingArray _
        (ByRef sArray() As String, ByVal iArrayNumber As Integer, ByRef frmForm As Form)
        'Show progress as you work your way through the source files in an old freeware-style style box: just pass it the array with the text
        frmForm.Text = iArrayNumber + 1 & "/" & UBound(sArray) + 1 & ": " & sArray(iArrayNumber)
        Application.DoEvents()
    End Sub
End Module
