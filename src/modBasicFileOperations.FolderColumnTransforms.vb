' Batch utilities for tab-separated text files, whose first line is treated as a header. They
' rewrite files in place across a folder tree, extract columns, fill zeros with a median, and
' delete, rename, re-date, watch-and-copy, search and merge files. The in-place rewrites all
' follow one order: move the file to a backup name, stream a changed copy back under the original
' name, then delete the backup if asked. Key lookups share one set of parallel arrays (keys, less
' and more pointers, count), which are built once and passed ByRef unchanged through the
' recursion.
Option Strict Off
Option Explicit On

Imports System.io
Imports System.Text.RegularExpressions
Imports PelneRel.Trie
Imports PelneRel.Strings
Imports PelneRel.Files
Imports PelneRel.TextProcessing
Partial Module modBasicFileOperations
    Public Sub RutraAddEcrStatusToScopusRutraFiles(ByRef sKeyFile As String, ByVal iRef2Col As Integer, ByVal iIsEcrCol As Integer, ByRef sFolder As String, ByRef sFilenamePattern As String, ByVal iRef2ColInFolders As Integer, ByVal bDeleteBackups As Boolean, ByRef frmSearch As Search)
        '        25-26 Aug 2017
        '        Create new target files with extra column.

        Dim iKeys As Integer = i_CountLinesInFile(sKeyFile, False)
        Call LookBusyAgain("Reading " & iKeys & " keys from " & sKeyFile, frmSearch, 0, 0)
        Dim sKey(iKeys) As String, sIsEcr(iKeys) As String
        Dim iKeyLessPtr(iKeys) As Integer, iKeyMorePtr(iKeys) As Integer
        Dim iKeyCount As Integer, iKeyPtr As Integer
        Dim srKeysIn As New System.IO.StreamReader(sKeyFile)
        Dim sInLine As String = srKeysIn.ReadLine
        ' The first line is a header and is skipped; an empty key file leaves the arrays empty and
        ' every later lookup unmatched.
        If sInLine IsNot Nothing Then
            sInLine = srKeysIn.ReadLine
        End If
        Dim sArray() As String
        While sInLine IsNot Nothing
            sArray = sInLine.Split(vbTab)
            ' The call with False returns a slot for the key, and the ECR value is stored at the
            ' same index in sIsEcr so the two arrays stay in step. A repeated key gets the value
            ' from its last line.
            iKeyPtr = i_GetTriePositionForString(sArray(iRef2Col), sKey, iKeyLessPtr, iKeyMorePtr, iKeyCount, False)
            ' The progress text is refreshed on every 1000th count rather than every line.
            If iKeyCount Mod 1000 = 0 Then
                Call LookBusyAgain(iKeyCount & "/" & iKeys & " keys read from " & sKeyFile, frmSearch, 0, 0)
            End If
            sIsEcr(iKeyPtr) = sArray(iIsEcrCol)
            sInLine = srKeysIn.ReadLine
        End While
        srKeysIn.Close()
        ' The key structure is built once here and then shared read-only by every file in the
        ' tree.
        Call RutraAddEcrStatusToScopusRutraFilesFolderAndSubfolders(sKey, iKeyLessPtr, iKeyMorePtr, iKeyCount, sIsEcr, sFolder, sFilenamePattern, iRef2ColInFolders, bDeleteBackups, frmSearch)
    End Sub

    ''' <summary>
    ''' Depth-first walk that processes matching files in a folder before descending into its
    ''' subfolders.
    ''' </summary>
    Private Sub RutraAddEcrStatusToScopusRutraFilesFolderAndSubfolders(ByRef sKey() As String, ByRef iKeyLessPtr() As Integer, ByRef iKeyMorePtr() As Integer, ByRef iKeyCount As Integer, ByRef sIsEcr() As String, ByRef sFolder As String, ByRef sFilenamePattern As String, ByVal iRef2ColInFolders As Integer, ByVal bDeleteBackups As Boolean, ByRef frmSearch As Search)
        '        25 Aug 2017

        Dim iFile As Integer
        Dim sFolders() As String, sFiles() As String

        sFiles = Directory.GetFiles(sFolder, sFilenamePattern)
        For iFile = 0 To UBound(sFiles)
            Call RutraAddEcrStatusToScopusRutraFile(sKey, iKeyLessPtr, iKeyMorePtr, iKeyCount, sIsEcr, sFiles(iFile), iRef2ColInFolders, bDeleteBackups)
            Call LookBusyAgain(sFiles(iFile), frmSearch, 0, 0)
        Next
        sFolders = Directory.GetDirectories(sFolder)
        For iFile = 0 To UBound(sFolders)
            Call RutraAddEcrStatusToScopusRutraFilesFolderAndSubfolders(sKey, iKeyLessPtr, iKeyMorePtr, iKeyCount, sIsEcr, sFolders(iFile), sFilenamePattern, iRef2ColInFolders, bDeleteBackups, frmSearch)
        Next iFile

    End Sub

    ''' <summary>
    ''' Rewrites one file with an extra IsEcr column filled by key lookup.
    ''' </summary>
    Private Sub RutraAddEcrStatusToScopusRutraFile(ByRef sKey() As String, ByRef iKeyLessPtr() As Integer, ByRef iKeyMorePtr() As Integer, ByRef iKeyCount As Integer, ByRef sIsEcr() As String, ByRef sFile As String, ByVal iRef2Col As Integer, ByVal bDeleteBackup As Boolean)
        '        25-26 Aug 2017
        '        Create new target files with extra column.

        Static bAsk As Boolean = True
        Dim bNoMoreAsk As Boolean = False, bNoMoreWarn As Boolean = False, bProcessing As Boolean = True
        Dim sTempFile As String = sFile & ".bak2"
        Dim iKeyFound As Integer

        ' File.Move throws if a .bak2 from an earlier run was kept, so backups must be deleted or
        ' removed before a rerun.
        File.Move(sFile, sTempFile)
        Application.DoEvents()

        ' Now open source file to read, destination file to write to:

        Dim swTargetFile As New StreamReader(sTempFile)
        Dim srOutputFile As New StreamWriter(sFile)
        Dim sSourceFileLine As String = swTargetFile.ReadLine()
        ' Adds the header of the new column. For an empty file the Nothing line concatenates as
        ' empty, so only a tab and IsEcr are written.
        srOutputFile.WriteLine(sSourceFileLine & vbTab & "IsEcr")

        ' Read src file, get key value from defined col, process record in (bProcessing) or copy record (~bProcessing):

        Dim sArray() As String
        sSourceFileLine = swTargetFile.ReadLine()
        Do While (Not sSourceFileLine Is Nothing)
            ' bProcessing is never set to False here, so every row goes through this branch.
            If bProcessing Then
                sArray = sSourceFileLine.Split(vbTab)
                ' A row too short to hold the key column still gets a trailing tab, so every
                ' output row has one more field than its input.
                If UBound(sArray) < iRef2Col Then
                    srOutputFile.WriteLine(sSourceFileLine & vbTab)
                Else
                    ' With True the call is used as a pure lookup, and a negative result is
                    ' treated as no match.
                    iKeyFound = i_GetTriePositionForString(sArray(iRef2Col), sKey, iKeyLessPtr, iKeyMorePtr, iKeyCount, True)
                    If iKeyFound < 0 Then
                        ' Warns only on the first unmatched key in each file. Answering Yes does
                        ' not stop this file; it ends the whole application once this file is
                        ' written.
                        If Not bNoMoreWarn Then
                            If MsgBox("Can't find key match for key <" & sArray(iRef2Col) & "> in " & sFile & vbCr & vbCrLf & "Stop processing files after this one?", MsgBoxStyle.YesNo) = vbYes Then
                                bNoMoreAsk = True
                            End If
                            bNoMoreWarn = True
                        End If
                        srOutputFile.WriteLine(sSourceFileLine & vbTab)
                    Else
                        srOutputFile.WriteLine(sSourceFileLine & vbTab & sIsEcr(iKeyFound))
                    End If
                End If
            End If
            sSourceFileLine = swTargetFile.ReadLine()
        Loop
        srOutputFile.Close()

        ' Close source file, destination file:
        swTargetFile.Close()
        Application.DoEvents()

        ' Delete temp file:

        If bDeleteBackup Then
            File.Delete(sTempFile)
            Application.DoEvents()
        End If

        ' End stops the program immediately, after both streams are closed and the backup is
        ' handled.
        If bNoMoreAsk Then
            End
        End If

    End Sub
    ''' <summary>
    ''' Applies the ln(1+x) transform to the listed columns in every matching file of the folder
    ''' tree.
    ''' </summary>
    Public Sub ColumnLogTransformFolderAndSubfolders(ByRef sFolder As String, ByRef sFilenamePattern As String, ByRef iColNumbers() As Integer, ByRef sColHeadings() As String, ByVal bDeleteBackups As Boolean, ByRef frmSearch As Search)
        '        18 July 2018

        Dim iFile As Integer
        Dim sFolders() As String, sFiles() As String

        sFiles = Directory.GetFiles(sFolder, sFilenamePattern)
        For iFile = 0 To UBound(sFiles)
            Call ColumnLogTransformFile(sFiles(iFile), iColNumbers, sColHeadings, bDeleteBackups)
            Call LookBusyAgain(sFiles(iFile), frmSearch, 0, 0)
        Next
        sFolders = Directory.GetDirectories(sFolder)
        For iFile = 0 To UBound(sFolders)
            Call ColumnLogTransformFolderAndSubfolders(sFolders(iFile), sFilenamePattern, iColNumbers, sColHeadings, bDeleteBackups, frmSearch)
        Next iFile

    End Sub

    ''' <summary>
    ''' iColNumbers and sColHeadings are parallel: heading i must sit at column iColNumbers(i) in
    ''' the header line.
    ''' </summary>
    Private Sub ColumnLogTransformFile(ByRef sFile As String, ByRef iColNumbers() As Integer, ByRef sColHeadings() As String, ByVal bDeleteBackup As Boolean)
        '        18 July 2018

        Dim bNoMoreAsk As Boolean = False, bProcessing As Boolean = True
        Dim sTempFile As String = sFile & ".bak", i As Integer

        ' The .bak name is fixed, so a leftover .bak makes File.Move throw.
        File.Move(sFile, sTempFile)
        Application.DoEvents()

        ' Now open source file to read, destination file to write to:

        Dim swTargetFile As New StreamReader(sTempFile)
        Dim srOutputFile As New StreamWriter(sFile)
        Dim sSourceFileLine As String = swTargetFile.ReadLine()
        ' An empty file gives a Nothing line here and Split fails. A header shorter than the
        ' highest listed column also throws when indexed.
        Dim sArray() As String = sSourceFileLine.Split(vbTab)
        For i = 0 To UBound(iColNumbers)
            If bProcessing Then
                ' Answering Yes on a mismatch turns bProcessing off, so the rest of the file is
                ' copied unchanged.
                If sArray(iColNumbers(i)) <> sColHeadings(i) Then
                    If MsgBox("Headings do not match! Give up?" & vbCrLf & sArray(iColNumbers(i)) & " <>" & vbCrLf & sColHeadings(i), MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                        bProcessing = False
                    End If
                End If
            End If
        Next
        srOutputFile.WriteLine(sSourceFileLine)
        sSourceFileLine = swTargetFile.ReadLine()

        ' Because the flag is Static, it starts True only once per run. Choosing No or Cancel
        ' silences the prompt for all later files.
        Static bWarnedAboutLog1x As Boolean = True


        Do While (Not sSourceFileLine Is Nothing)
            If bProcessing Then
                sArray = sSourceFileLine.Split(vbTab)
                For i = 0 To UBound(iColNumbers)
                    ' Cells beyond the end of a short row are skipped rather than added.
                    If UBound(sArray) >= iColNumbers(i) Then
                        If bWarnedAboutLog1x Then
                            ' Cancel stops changes in this file, copies its remaining rows as they
                            ' are, and ends the program after the file is closed.
                            Select Case MsgBox("About to ln(1+x) to " & sArray(iColNumbers(i)) & " in col " & sColHeadings(i) & vbCrLf & "Show this message again? Cancel to not change in this file, then stop changing files", MsgBoxStyle.YesNoCancel, sFile)
                                Case MsgBoxResult.No
                                    bWarnedAboutLog1x = False
                                Case MsgBoxResult.Cancel
                                    bWarnedAboutLog1x = False
                                    bProcessing = False
                                    bNoMoreAsk = True
                                    ' The current row may already have some columns changed, but
                                    ' bProcessing is now False, so the original line is written
                                    ' instead.
                                    Exit For
                            End Select
                        End If
                        ' Val reads the leading number of the cell and gives 0 for text, so "3"
                        ' becomes ln(4) ≈ 1.386, and "" or "n/a" becomes ln(1) = 0. Values at or
                        ' below −1 give NaN or −Infinity.
                        sArray(iColNumbers(i)) = Math.Log(1 + Val(sArray(iColNumbers(i))))
                    End If
                Next
            End If
            If bProcessing Then
                WriteArrayToTabSeparatedFile(sArray, srOutputFile)
            Else
                srOutputFile.WriteLine(sSourceFileLine)
            End If
            sSourceFileLine = swTargetFile.ReadLine()
        Loop
        srOutputFile.Close()

        ' Close source file, destination file:
        swTargetFile.Close()
        Application.DoEvents()

        ' Delete temp file:

        If bDeleteBackup Then
            File.Delete(sTempFile)
            Application.DoEvents()
        End If

        If bNoMoreAsk Then
            End
        End If

    End Sub

    ''' <summary>
    ''' Returns the total from i_ExtractColumnsFomFile summed over every matching file in the tree.
    ''' Each output file is named from its source with the extra text and a .txt ending.
    ''' </summary>
    Public Function i_ExtractColumnsFomFileAllFilesInFolderAndSubfolders(ByRef sFolder As String, ByRef sFilenamePattern As String, ByRef sCopyFilenameExtraText As String, ByRef iColList() As Integer) As Integer
        '        15 October 2019 - Extracts together IN COL ORDER
        '        Copy headers to each file too (bad)

        Dim sFiles() As String = Directory.GetFiles(sFolder, sFilenamePattern)
        Dim i As Integer, iCopied As Integer, sTargetFile As String, sFolders() As String

        For i = 0 To UBound(sFiles)
            sTargetFile = s_FilenameNewEnding(sFiles(i), sCopyFilenameExtraText & ".txt")
            ' The output goes beside its source. If sFilenamePattern also matches the new names, a
            ' rerun extracts from the outputs too.
            iCopied += i_ExtractColumnsFomFile(sFiles(i), iColList, sTargetFile, True)
        Next

        ' Recurse through subfolders

        sFolders = Directory.GetDirectories(sFolder)
        For i = 0 To UBound(sFolders)
            iCopied += i_ExtractColumnsFomFileAllFilesInFolderAndSubfolders(sFolders(i), sFilenamePattern, sCopyFilenameExtraText, iColList)
        Next

        i_ExtractColumnsFomFileAllFilesInFolderAndSubfolders = iCopied

    End Function
    ''' <summary>
    ''' Copies every .txt in the source folder to the target folder, replacing zeros in column iCol
    ''' with that file's median.
    ''' </summary>
    Public Sub CopyFilesFromFolder1To2ReplacingZerosWithMedianInCol(ByRef sSourceFolder As String, ByVal iCol As Integer, ByRef sTargetFolder As String, ByRef frmSearch As Search)
        '        04 December 2018

        Dim i As Integer, iMissingGives As Integer
        Dim sSourceFiles() As String = Directory.GetFiles(sSourceFolder, "*.txt")
        Dim sTargetFile As String
        Dim sLine As String, sArray() As String

        For i = 0 To UBound(sSourceFiles)
            sTargetFile = sTargetFolder & "\" & s_FileNameOfFile(sSourceFiles(i))
            ' The median is taken with 0 as the missing value, so zeros do not pull it down.
            iMissingGives = i_MedianOfColumnN(sSourceFiles(i), iCol, 0)
            Call LookBusyAgain(iMissingGives & " med " & sTargetFile, frmSearch, i + 1, UBound(sSourceFiles) + 1)
            Dim sr As New StreamReader(sSourceFiles(i))
            Dim sw As New StreamWriter(sTargetFile)
            sLine = sr.ReadLine()
            If Not sLine Is Nothing Then
                ' Copy header to output file
                sw.WriteLine(sLine)
                sLine = sr.ReadLine()
            End If
            ' Read, process and write file records:
            While sLine IsNot Nothing
                sArray = sLine.Split(vbTab)
                ' Rows with fewer than iCol+1 fields are not written to the target at all.
                If UBound(sArray) >= iCol Then
                    ' CDbl raises an error on a non-numeric cell, whereas the median pass uses Val
                    ' and reads such a cell as 0.
                    If CDbl(sArray(iCol)) = 0 Then
                        ' For example, a column of 0, 4, 6, 9 has median 6, so the 0 row is
                        ' rewritten with 6. Rows that are not zero are copied byte for byte.
                        sArray(iCol) = iMissingGives
                        Call WriteArrayToTabSeparatedFile(sArray, sw)
                    Else
                        sw.WriteLine(sLine)
                    End If
                End If
                sLine = sr.ReadLine()
            End While
            sr.Close()
            sw.Close()
        Next i

    End Sub
    ''' <summary>
    ''' Median of column iCol below the header, skipping cells equal to iMissing. It returns
    ''' iMissing when no value remains.
    ''' </summary>
    Public Function i_MedianOfColumnN(ByRef sFile As String, ByVal iCol As Integer, ByVal iMissing As Integer) As Integer
        '        04 December 2018

        Dim iArraySize As Integer = 100000, iArray(iArraySize) As Integer, iArrayPtr As Integer, iNum As Integer

        Dim sr As New StreamReader(sFile)
        Dim sLine As String = sr.ReadLine
        If Not sLine Is Nothing Then
            sLine = sr.ReadLine
        End If
        Dim sArray() As String

        While sLine IsNot Nothing
            sArray = sLine.Split(vbTab)
            If UBound(sArray) >= iCol Then
                ' Val's result is rounded into an Integer under Option Strict Off, so 2.5 becomes
                ' 2 and 3.5 becomes 4 (banker's rounding).
                iNum = Val(sArray(iCol))
                If Not iNum = iMissing Then
                    ' The buffer doubles when full (100000, 200000, …). Values are stored from
                    ' index 1, so iArrayPtr is also the count passed to f_Median.
                    If iArraySize = iArrayPtr Then
                        iArraySize *= 2
                        ReDim Preserve iArray(iArraySize)
                    End If
                    iArrayPtr += 1
                    iArray(iArrayPtr) = iNum
                End If
            End If
            sLine = sr.ReadLine
        End While
        sr.Close()

        If iArrayPtr = 0 Then
            i_MedianOfColumnN = iMissing
        Else
            Dim fMed As Single = f_Median(iArray, iArrayPtr)
            ' Adding Rnd() in [0,1) before Int rounds at random: a median of 4.5 gives 4 or 5 with
            ' equal odds, and 4.2 gives 5 about one time in five.
            i_MedianOfColumnN = Int(fMed + Rnd())
        End If

    End Function
    ''' <summary>
    ''' Deletes the matching files in one folder only, with no recursion, after a single
    ''' confirmation.
    ''' </summary>
    Public Sub DeleteFilesMatchingPattern(ByRef sFolder As String, ByRef sPattern As String, ByRef frmSearch As Search)
        '        17 May 2005
        '        16 July 2012 Copy of DeleteFilesMatchingPattern for Limelight File Loader
        '        01 Nov 2013 Add search feedback
        '        07 Sept 2014 Ask are you sure you want to delete them?

        Dim sFiles() As String, i As Integer

        sFiles = System.IO.Directory.GetFiles(sFolder, sPattern)
        ' No matches exits quietly, without a prompt.
        If UBound(sFiles) < 0 Then
            Exit Sub
        End If
        ' The prompt names the count and the first and last paths. Only Yes proceeds; No and
        ' Cancel both leave every file in place.
        If Not MsgBox("WHAAAAAAT!!!" & vbCrLf & vbCrLf & "Sure you want to PERMANENTLY DELETE " & UBound(sFiles) + 1 & " files from" & vbCrLf & vbCrLf & sFiles(0) & vbCrLf & vbCrLf & "to" & vbCrLf & vbCrLf & sFiles(UBound(sFiles)), MsgBoxStyle.YesNoCancel, "Don't do it, not worth it.") = MsgBoxResult.Yes Then
            Exit Sub
        End If
        For i = 0 To UBound(sFiles)
            File.Delete(sFiles(i))
            Call LookBusyAgain(sFiles(i), frmSearch, i, UBound(sFiles))
        Next i

    End Sub
    ''' <summary>
    ''' Fills sFiles through ByRef and returns whether any file matched, telling the user when none
    ''' did.
    ''' </summary>
    Public Function b_FilesFound(ByRef sFolder As String, ByRef sPattern As String, ByRef sFiles() As String) As Boolean
        '        16 July 2012

        sFiles = System.IO.Directory.GetFiles(sFolder, sPattern)

        If sFiles Is Nothing OrElse UBound(sFiles) < 0 Then
            MsgBox("No " & sPattern & "  files found in folder " & sFolder)
            b_FilesFound = False
        Else
            b_FilesFound = True
        End If ' filestream is nothing or ubound(filesintorage)<0

    End Function
    ''' <summary>
    ''' Shifts each file's creation time by iAddMonths and sets the last-write and last-access times
    ''' to that same shifted value. A negative count moves them back.
    ''' </summary>
    Public Sub FileChangeDates(ByRef sFolder As String, ByVal iAddMonths As Integer)

        Dim i As Integer, dDateBefore As Date, sFiles() As String = System.IO.Directory.GetFiles(sFolder, "*.*")

        For i = 0 To UBound(sFiles)
            dDateBefore = File.GetCreationTime(sFiles(i))
            ' AddMonths clamps the day to the end of the target month, so 31 January plus one
            ' month becomes the last day of February.
            System.IO.File.SetCreationTime(sFiles(i), dDateBefore.AddMonths(iAddMonths))
            System.IO.File.SetLastWriteTime(sFiles(i), dDateBefore.AddMonths(iAddMonths))
            System.IO.File.SetLastAccessTime(sFiles(i), dDateBefore.AddMonths(iAddMonths))
        Next

    End Sub
    ''' <summary>
    ''' Polls a folder each second and copies every file that appears after the first scan into the
    ''' target folder. The loop has no exit, so it runs until the program ends.
    ''' </summary>
    Public Sub CopyNewFilesWhenDownloadComplete(ByRef sSourceFolder As String, ByRef sPattern As String, ByRef sTargetFolder As String, ByRef frmSearch As Search)
        '        11 July 2018
        '        Note: Assumes do not delete, just copy to new folder for manual processing.

        Dim sFileInStoredTrie(10000) As String, iFileInStoredTriePtrLess(10000) As Integer, iFileInStoredTriePtrMore(10000) As Integer, iFileInStoredTrieCount As Integer
        Dim sFiles() As String, iFilesRead As Integer, iPass As Integer
        Dim iFilesProcessed As Integer, iFilesInBlinkOfThe As Integer

        Do ' loop enables file copy while subsequent file copying is still going on

            Call ResponsiveSleep(1000)
            ' The count saved before the scan lets the loop tell whether a name was new. The code
            ' relies on the count rising only when an unseen name is added.
            iFilesInBlinkOfThe = iFileInStoredTrieCount
            sFiles = Directory.GetFiles(sSourceFolder, sPattern)
            For iFilesRead = 0 To UBound(sFiles) ' record set of files in folder
                Call i_GetTriePositionForString(sFiles(iFilesRead), sFileInStoredTrie, iFileInStoredTriePtrLess, iFileInStoredTriePtrMore, iFileInStoredTrieCount, False)
                ' Pass 0 only records the files already present, so those are never copied.
                If iPass > 0 Then
                    ' Copy files in sFiles(iFilesRead) which were added on the last loop, or just now
                    If iFileInStoredTrieCount > iFilesInBlinkOfThe Then
                        iFilesProcessed += 1
                        ' The pauses around the copy give a download still in progress time to
                        ' finish. ResponsiveSleep keeps the form updating meanwhile.
                        Call ResponsiveSleep(500)
                        frmSearch.Text = "Copying " & sFiles(iFilesRead) & " to " & sTargetFolder
                        Call ResponsiveSleep(1000)
                        ' File.Copy without overwrite throws if the target already holds that
                        ' name.
                        File.Copy(sFiles(iFilesRead), sTargetFolder & "\" & s_FileNameOfFile(sFiles(iFilesRead)))
                        frmSearch.Text = iFilesProcessed & " Copied " & sFiles(iFilesRead) & " to " & sTargetFolder
                        Call ResponsiveSleep(1000)
                        ' Resetting the baseline after each copy lets the next new name in the
                        ' same scan be detected as well.
                        iFilesInBlinkOfThe = iFileInStoredTrieCount
                    End If
                End If
            Next

            iPass += 1

        Loop

    End Sub
    ''' <summary>
    ''' Prefixes each filename with a running number and a space. For example, with start 5,
    ''' C:\a\x.txt becomes C:\a\5 x.txt and the next file gets 6.
    ''' </summary>
    Public Sub RenameFilesByNumberingThem(ByRef sFiles() As String, ByVal iStartNumber As Integer)

        Dim sOldFile As String, sNewFile As String, iFileNow As Integer, iEndOfPath As Integer
        Dim bAsk As Boolean = True
        iFileNow = iStartNumber - 1

        For Each sOldFile In sFiles
            iEndOfPath = sOldFile.LastIndexOf("\")
            ' Only paths with a backslash after position 0 are renamed and counted.
            If iEndOfPath > 0 Then
                iFileNow += 1
                sNewFile = sOldFile.Substring(0, iEndOfPath + 1) & iFileNow & " " & sOldFile.Substring(iEndOfPath + 1)
                ' Only the first rename is confirmed. Anything but Yes stops before any file is
                ' moved, and afterwards no more prompts appear.
                If bAsk Then
                    If Not MsgBox("Renaming file " & vbCrLf & sOldFile & " as " & vbCrLf & sNewFile & vbCrLf & "OK?", MsgBoxStyle.YesNoCancel) = MsgBoxResult.Yes Then
                        Exit Sub
                    End If
                    bAsk = False
                End If
                Try
                    If Not sOldFile = sNewFile Then
                        System.IO.File.Move(sOldFile, sNewFile)
                    End If
                Catch ex As Exception
                    ' On a failed move, only No carries on with the next file; Yes or Cancel stops
                    ' the batch, leaving earlier renames done.
                    If Not MsgBox("Can't rename file " & sOldFile & " as " & sNewFile & " because" & vbCrLf & ex.Message & "Give up?", MsgBoxStyle.YesNoCancel) = MsgBoxResult.No Then
                        Exit Sub
                    End If
                End Try
            End If ' have not got to end of the path
        Next
    End Sub
    ''' <summary>
    ''' Moves the first run of digits in a filename to its front. For example, C:\d\song12.mp3
    ''' becomes C:\d\12 song.mp3 when the helpers find 12 there.
    ''' </summary>
    Public Sub RenameFilesByMovingNumberToFilenameStart(ByRef sFiles() As String)

        Dim sOldFile As String, sNewFile As String, sNumber As String
        Dim iEndOfPath As Integer, iStartOfNumber As Integer, iEndOfNumber As Integer
        Dim bAsk As Boolean = True

        For Each sOldFile In sFiles
            iEndOfPath = sOldFile.LastIndexOf("\")
            If iEndOfPath > 0 Then
                iStartOfNumber = i_FindDigitInString(sOldFile, iEndOfPath)
                ' A number that already starts right after the separator, or none found, leaves
                ' the file alone.
                If iStartOfNumber > iEndOfPath + 1 Then
                    iEndOfNumber = i_FindNonDigitInString(sOldFile, iStartOfNumber)
                    If iEndOfNumber > iStartOfNumber Then
                        sNumber = sOldFile.Substring(iStartOfNumber, iEndOfNumber - iStartOfNumber)
                        ' The number is cut out first, then put back at the filename start with a
                        ' space, so the path part is kept as it was.
                        sNewFile = sOldFile.Substring(0, iStartOfNumber) & sOldFile.Substring(iEndOfNumber)
                        sNewFile = sNewFile.Substring(0, iEndOfPath + 1) & sNumber & " " & sNewFile.Substring(iEndOfPath + 1)
                        If bAsk Then
                            If Not MsgBox("Moving number " & sNumber & " in to start of filename." & vbCrLf & vbCrLf & "Renaming file " & vbCrLf & sOldFile & " as " & vbCrLf & sNewFile & vbCrLf & "OK?", MsgBoxStyle.YesNoCancel) = MsgBoxResult.Yes Then
                                Exit Sub
                            End If
                            bAsk = False
                        End If
                        Try
                            If Not sOldFile = sNewFile Then
                                System.IO.File.Move(sOldFile, sNewFile)
                            End If
                        Catch ex As Exception
                            If Not MsgBox("Can't rename file " & sOldFile & " as " & sNewFile & " because" & vbCrLf & ex.Message & "Give up?", MsgBoxStyle.YesNoCancel) = MsgBoxResult.No Then
                                Exit Sub
                            End If
                        End Try
                    End If
                End If
            End If ' have not got to end of the path
        Next
    End Sub

    ''' <summary>
    ''' Checks each matching file for any of the |-separated texts. It reports either the files
    ''' lacking all of them or the files containing one, with the user able to quit at each report.
    ''' </summary>
    Public Sub FindFileMatchingText(ByRef sSourceFolder As String, ByRef sFilenamePattern As String, ByRef sSearchTexts As String, ByVal bReportWhenStringNotInText As Boolean)
        '        06 Sept 2018
        '        Handles | character delimiters for list of text tests: if any test fits, file is adjudged to include the text(s)

        Dim sSearchText() As String = sSearchTexts.Split("|"c)
        Dim sFiles() As String = Directory.GetFiles(sSourceFolder, sFilenamePattern)
        Dim sAnswer As String, sFile As String, sLinesWith As String, iSearchTextsPtr As Integer
        Dim iReported As Integer
        For Each sFile In sFiles
            sLinesWith = ""
            ' The first text found in a file wins, and its matching lines are what is shown.
            For iSearchTextsPtr = 0 To UBound(sSearchText)
                sAnswer = s_FindTextInFile(sFile, sSearchText(iSearchTextsPtr))
                If Not sAnswer = "" Then
                    sLinesWith = sAnswer
                    Exit For ' bail out since searchtext is found at least once
                End If
            Next
            If bReportWhenStringNotInText Then
                If sLinesWith = "" Then
                    iReported += 1
                    If MsgBox(sFile & vbCrLf & " does not contain text(s): " & sSearchTexts & vbCrLf & "Quit?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                        Exit Sub
                    End If
                End If
            Else
                If Not sLinesWith = "" Then
                    iReported += 1
                    If MsgBox(sFile & vbCrLf & "contains text(s) in line(s) " & vbCrLf & sLinesWith & vbCrLf & "Quit?", MsgBoxStyle.YesNo, sSearchTexts) = MsgBoxResult.Yes Then
                        Exit Sub
                    End If
                End If
            End If
        Next
        If bReportWhenStringNotInText Then
            ' iReported counts the reported files, so the other figure is found by subtraction.
            ' The E.g. text is from the last file checked and is empty if that file lacked the
            ' texts.
            MsgBox(sSearchTexts & " found in " & UBound(sFiles) + 1 - iReported & " of " & UBound(sFiles) + 1 & " files" & vbCrLf & "E.g.," & vbCrLf & sLinesWith)
        Else
            MsgBox(sSearchTexts & " not found in " & UBound(sFiles) + 1 - iReported & " of " & UBound(sFiles) + 1 & " files")
        End If
    End Sub
    ''' <summary>
    ''' Largest value in column iCol across all files. With no files, or no usable rows,
    ''' Integer.MinValue comes back.
    ''' </summary>
    Public Function i_MaxColInfiles(ByRef sFiles() As String, ByVal iCol As Integer, Optional ByRef frmSearch As Search = Nothing) As Integer
        '        Detects maximum in col iCol in files sFiles()
        '        16 Aug 2018

        Dim i As Integer

        i_MaxColInfiles = Integer.MinValue
        For i = 0 To UBound(sFiles)
            i_MaxColInfiles = Math.Max(i_MaxColInfile(sFiles(i), iCol), i_MaxColInfiles)
            If Not frmSearch Is Nothing Then
                LookBusyDoingArray(i, sFiles, frmSearch)
            End If
        Next i

    End Function
    ''' <summary>
    ''' Scans the rows below the header and keeps the largest Val of column iCol.
    ''' </summary>
    Public Function i_MaxColInfile(ByRef sFile As String, ByVal iCol As Integer) As Integer
        '        Detects maximum in col iCol in file sFile
        '        16 Aug 2018

        i_MaxColInfile = Integer.MinValue

        ' For one file
        Dim sr As New StreamReader(sFile)
        Dim sTextLine As String = sr.ReadLine
        Dim sArray() As String

        If Not sTextLine Is Nothing Then
            sTextLine = sr.ReadLine
        End If

        While (Not sTextLine Is Nothing)
            sArray = sTextLine.Split(vbTab)
            If UBound(sArray) >= iCol Then
                Try
                    ' The Double maximum is stored back into an Integer, so a value is rounded.
                    ' One outside the Integer range raises an error, which is swallowed, leaving
                    ' the running maximum unchanged.
                    i_MaxColInfile = Math.Max(CDbl(i_MaxColInfile), Val(sArray(iCol)))
                Catch ex As Exception
                End Try
            End If
            sTextLine = sr.ReadLine
        End While
        sr.Close()

    End Function
    ''' <summary>
    ''' Keeps trying until a StreamWriter opens, asking for another name after each failure. The
    ''' name that worked is returned through the ByRef sFilename.
    ''' </summary>
    Public Sub OpenFileForWriteOrAskForNewFilename(ByRef sFilename As String, ByRef swOut As StreamWriter, ByRef sfdSaveFile As SaveFileDialog)
        '       22 Jan 2021
        Do
            Try
                swOut = New StreamWriter(sFilename)
                Exit Do
            Catch ex As Exception
                MsgBox("Error! Can't open file for writing!" & vbCrLf & ex.Message)
            End Try
            sfdSaveFile.Title = "Choose another file to write to"
            sfdSaveFile.FileName = sFilename
            ' The dialog's result is not checked, so whatever name it holds afterwards is tried
            ' next, including the same one after Cancel.
            sfdSaveFile.ShowDialog()
            sFilename = sfdSaveFile.FileName
        Loop
    End Sub
    ''' <summary>
    ''' Copies each .txt from the source folder into the target folder. Where a file of the same
    ''' name exists, the two are merged through Merge2TextFilesExceptWhenColumnDuplicate, keyed on
    ''' the given column.
    ''' </summary>
    Public Sub MergeCopyFilesFromFolder1IntoFolder1IgnoringColNDuplicates(ByRef sSourceFolder As String, ByVal iColToCheckForDuplicates As Integer, ByRef sTargetFolder As String, ByRef frmSearch As Search)
        '        31 Jan 2021
        '        Copy files in sSourceFolder into sTargetFolder, merging into file of same name in target if it exists
        '        There should be no duplicates in column iColToCheckForDuplicates
        Dim bAsk As Boolean = True
        Dim sSourceFiles() As String = Directory.GetFiles(sSourceFolder, "*.txt")
        Dim sNewFile As String, sNewTempFile As String, i As Integer
        For i = 0 To UBound(sSourceFiles)
            LookBusyDoingArray(i, sSourceFiles, frmSearch)
            sNewFile = sTargetFolder & "\" & s_FileNameOfFile(sSourceFiles(i))
            If File.Exists(sNewFile) Then
                sNewTempFile = sNewFile & "_temp"
                ' We have a match on disk, so rename the target as the temp and
                ' merge the source file into it
                If File.Exists(sNewTempFile) Then
                    ' The overwrite warning for an existing _temp file is shown each time. The
                    ' merge confirmation below is shown only once per call.
                    If MsgBox("About to overwrite " & sNewTempFile & " OK to continue?", MsgBoxStyle.YesNo) = MsgBoxResult.No Then
                        Exit Sub
                    End If
                End If
                If bAsk Then
                    If MsgBox("About to merge " & sSourceFiles(i) & " to " & sNewFile & ". OK to continue?", MsgBoxStyle.YesNo) = MsgBoxResult.No Then
                        Exit Sub
                    Else
                        bAsk = False
                    End If
                End If
                If File.Exists(sNewTempFile) Then
                    ' The old _temp must go first because File.Move fails when the destination
                    ' exists. The target is then renamed to _temp and merged back into its
                    ' original name.
                    File.Delete(sNewTempFile)
                End If
                File.Move(sNewFile, sNewTempFile)
                Call Merge2TextFilesExceptWhenColumnDuplicate(sNewTempFile, sSourceFiles(i), iColToCheckForDuplicates, True, sNewFile)
            Else
                File.Copy(sSourceFiles(i), sNewFile)
            End If
        Next

    End Sub
End Module
