' Helpers that fill in Windows Forms open, save and folder dialogs from candidate paths, stream
' text files to pull out random, leading, last or per-group extreme lines, report a file's
' encoding, estimate remaining time from progress, and turn text into words. The dialog helpers
' take either a '|'-separated list or a single path and pick the first candidate whose file or
' folder exists. Some of them only set the dialog's fields and return; others then show the dialog
' and return True only when the user presses OK. The extractors read with StreamReader and write
' with StreamWriter, and several of them append to the target. s_TimeLeft builds on f_HoursLeft,
' and the word converters build on s_StripNonAlphaNumeric.
Imports System.IO
Imports System.Text

Partial Module modBasicFileOperations
    ''' <summary>
    ''' Upper bound for the length checks below; the test is Length &gt; 260, so a 260-character
    ''' path is accepted and a 261-character one triggers the prompt.
    ''' </summary>
    Private Const igMaxWindowsFilenameAndPathLength As Integer = 260

    ''' <summary>
    ''' Never shows the dialog. It only preselects the first existing file and returns True, or
    ''' returns False and leaves FileName untouched. The title is changed only when a non-empty one
    ''' is passed.
    ''' </summary>
    Public Function b_SetFilenameIfExists(ByRef sFilenameList As String, ByRef ofdOpenFile As OpenFileDialog, Optional ByRef sDialogTitle As String = "") As Boolean
        If sDialogTitle <> "" Then ofdOpenFile.Title = sDialogTitle
        ' The list branch needs a bar after position 0. A string such as "|a.txt" goes to the
        ' single-name branch and is tested as one path.
        If sFilenameList.IndexOf("|") > 0 Then
            Dim asFiles() As String = sFilenameList.Split("|")
            ' Candidates are tried left to right, so for "x.txt|y.txt" where both exist, x.txt
            ' wins.
            For iFile As Integer = 0 To UBound(asFiles)
                If File.Exists(asFiles(iFile)) Then
                    ofdOpenFile.FileName = asFiles(iFile)
                    Return True
                End If
            Next iFile
            Return False
        ElseIf sFilenameList <> "" Then
            If File.Exists(sFilenameList) Then
                ofdOpenFile.FileName = sFilenameList
                Return True
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' When a candidate's folder exists but the file does not, this sets FileName and returns True
    ''' without showing the dialog. In every other case the dialog is shown.
    ''' </summary>
    Public Function b_SetFirstValidFilenameAndRequestConfirmationIfNotExisting(ByVal sSaveFilenameList As String, ByRef sSaveFileDialogMessage As String, ByRef sfdSaveFile As SaveFileDialog) As Boolean
        Dim asSaveFilename() As String = sSaveFilenameList.Split("|")
        Dim iFile As Integer
        Dim iValidFilePos As Integer = -1
        Dim bValidFolder As Boolean = False
        sfdSaveFile.Title = sSaveFileDialogMessage
        ' Any exception from examining a candidate is swallowed, and the loop moves on to the next
        ' candidate.
        For iFile = 0 To UBound(asSaveFilename)
            Try
                If Directory.Exists(s_FolderOfFile(asSaveFilename(iFile))) Then
                    sfdSaveFile.FileName = asSaveFilename(iFile)
                    bValidFolder = True
                    ' An existing file stops the search, keeps that name in the dialog and falls
                    ' through to ShowDialog, so the user confirms the overwrite there.
                    If File.Exists(asSaveFilename(iFile)) Then
                        Exit For
                    Else
                        Return True
                    End If
                End If
            Catch ex As Exception
                'Unsuccessful: try again
            End Try
        Next iFile
        ' Only reached when no candidate's folder exists. Each candidate is then rebuilt on its
        ' first three characters, e.g. "C:\Data\out.txt" gives "C:\" plus the value
        ' s_FileNameOfFile returns.
        If bValidFolder = False Then
            For iFile = 0 To UBound(asSaveFilename)
                Try
                    ' A candidate shorter than three characters makes Substring throw, and the
                    ' Catch skips it.
                    If Directory.Exists(asSaveFilename(iFile).Substring(0, 3)) Then
                        sfdSaveFile.FileName = asSaveFilename(iFile).Substring(0, 3) & s_FileNameOfFile(asSaveFilename(iFile))
                        Exit For
                    End If
                Catch ex As Exception
                    'Unsuccessful: try again
                End Try
            Next iFile
        End If
        ' Returns True only for OK. Cancel or closing the dialog returns False, and the chosen
        ' path is read from sfdSaveFile.FileName by the caller.
        If sfdSaveFile.ShowDialog() = DialogResult.OK Then Return True Else Return False
    End Function

    ''' <summary>
    ''' Same first pass as the ...IfNotExisting variant. The difference is in the drive-root
    ''' fallback, which can also return True without a dialog.
    ''' </summary>
    Public Function b_SetFirstValidFilenameAndRequestConfirmationIfExists(ByVal sSaveFilenameList As String, ByRef sSaveFileDialogMessage As String, ByRef sfdSaveFile As SaveFileDialog) As Boolean
        Dim asSaveFilename() As String = sSaveFilenameList.Split("|")
        Dim iFile As Integer
        Dim iValidFilePos As Integer = -1
        Dim bValidFolder As Boolean = False
        sfdSaveFile.Title = sSaveFileDialogMessage
        For iFile = 0 To UBound(asSaveFilename)
            Try
                If Directory.Exists(s_FolderOfFile(asSaveFilename(iFile))) Then
                    sfdSaveFile.FileName = asSaveFilename(iFile)
                    bValidFolder = True
                    If File.Exists(asSaveFilename(iFile)) Then
                        Exit For
                    Else
                        Return True
                    End If
                End If
            Catch ex As Exception
                'Unsuccessful: try again
            End Try
        Next iFile
        If bValidFolder = False Then
            For iFile = 0 To UBound(asSaveFilename)
                Try
                    If Directory.Exists(asSaveFilename(iFile).Substring(0, 3)) Then
                        sfdSaveFile.FileName = asSaveFilename(iFile).Substring(0, 3) & s_FileNameOfFile(asSaveFilename(iFile))
                        ' In the fallback, a root-level name that does not exist yet is returned
                        ' at once without a dialog. An existing one stops the search and goes to
                        ' the confirming dialog.
                        If File.Exists(sfdSaveFile.FileName) Then
                            ' see if another option 
                            Exit For
                        Else
                            Return True
                        End If
                    End If
                Catch ex As Exception
                    'Unsuccessful: try again
                End Try
            Next iFile
        End If
        If sfdSaveFile.ShowDialog() = DialogResult.OK Then Return True Else Return False
    End Function

    ''' <summary>
    ''' Returns False without touching FileName when the file already exists, when its folder does
    ''' not, or when checking either one throws.
    ''' </summary>
    Public Function b_SetFilenameIfDoesNotExist(ByRef sFilename As String, ByRef sfdSaveFile As SaveFileDialog) As Boolean
        ' set the filename if the folder exists but the file does not; avoiding accidental overwrites
        Try
            If Directory.Exists(s_FolderOfFile(sFilename)) Then
                If Not File.Exists(sFilename) Then
                    ' File safe to write to.
                    sfdSaveFile.FileName = sFilename
                    Return True
                End If
            End If
            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The loop ends only on three outcomes. It returns True when the name exists or the user picks
    ''' a file with OK, and False when the user agrees to give up on an over-long name. Cancelling
    ''' the dialog goes round again with the same sFilename.
    ''' </summary>
    Public Function b_SetFilenameIfExistsAndValidOrChooseAlternativeIfNot(ByRef sFilename As String, ByRef ofdOpenFile As OpenFileDialog) As Boolean
        Do
            If sFilename.Length > igMaxWindowsFilenameAndPathLength Then
                ' Answering No to "Give up instead?" falls through to the open dialog rather than
                ' returning.
                If MsgBox("File name is too long. Please choose an alternative, up to a maximum length of " & igMaxWindowsFilenameAndPathLength & " characters. The filename" & vbNewLine & sFilename & vbNewLine & "is too long (" & sFilename.Length & _
                          " characters)." & vbNewLine & "Give up instead?", vbYesNo) = vbYes Then Return False
            Else
                ' FileName is set before the existence test, so a missing file is still shown as
                ' the dialog's starting name.
                ofdOpenFile.FileName = sFilename
                If File.Exists(sFilename) Then Return True
            End If
            ofdOpenFile.Title = "Please select a file"
            If ofdOpenFile.ShowDialog() = Windows.Forms.DialogResult.OK Then
                ' The caller's variable is replaced with the chosen path, because the argument is
                ' ByRef.
                sFilename = ofdOpenFile.FileName
                Return True
            End If
        Loop
    End Function

    ''' <summary>
    ''' Returns True at once for any name of acceptable length that does not exist yet, without
    ''' setting sfdSaveFile.FileName. The dialog appears only for existing or over-long names.
    ''' </summary>
    Public Function b_SetFilenameIfValidAndNewOrChooseAlternative(ByRef sFilename As String, ByRef sfdSaveFile As SaveFileDialog) As Boolean
        Do
            If sFilename.Length > igMaxWindowsFilenameAndPathLength Then
                If MsgBox("File name is too long. Please choose an alternative, up to a maximum length of " & igMaxWindowsFilenameAndPathLength & " characters. The filename" & vbNewLine & sFilename & vbNewLine & "is too long (" & sFilename.Length & _
                          " characters)." & vbNewLine & "Give up instead?", vbYesNo) = vbYes Then Return False
            Else
                If Not File.Exists(sFilename) Then Return True
            End If
            sfdSaveFile.Title = "Please select a filename"
            ' A cancelled dialog loops back to the same checks, so an existing file keeps
            ' reopening the dialog until the user picks a name with OK.
            If sfdSaveFile.ShowDialog() = Windows.Forms.DialogResult.OK Then
                sFilename = sfdSaveFile.FileName
                Return True
            End If
        Loop
    End Function

    ''' <summary>
    ''' Only the length is checked: any name of 260 characters or fewer returns True immediately,
    ''' whether or not the file exists.
    ''' </summary>
    Public Function b_SetFilenameIfValidOrChooseAlternative(ByRef sFilename As String, ByRef sFileMessage As String, ByRef ofdOpenFile As OpenFileDialog) As Boolean
        Do
            If sFilename.Length > igMaxWindowsFilenameAndPathLength Then
                If MsgBox("File name is too long. Please choose an alternative, up to a maximum length of " & igMaxWindowsFilenameAndPathLength & " characters. The filename" & vbNewLine & sFilename & vbNewLine & "is too long (" & sFilename.Length & _
                          " characters)." & vbNewLine & "Give up instead?", vbYesNo) = vbYes Then Return False
            Else
                Return True
            End If
            ' Reached only after the user declines to give up on an over-long name. A cancel loops
            ' back to the length prompt with the unchanged name.
            ofdOpenFile.Title = sFileMessage
            If ofdOpenFile.ShowDialog() = Windows.Forms.DialogResult.OK Then
                sFilename = ofdOpenFile.FileName
                Return True
            End If
        Loop
    End Function

    ''' <summary>
    ''' Overload for FolderBrowserDialog that preselects the folder. The OpenFileDialog overload
    ''' below sets InitialDirectory instead.
    ''' </summary>
    Public Function b_SetFoldernameIfExists(ByRef sFoldername As String, ByRef fbdFolder As FolderBrowserDialog) As Boolean
        If Directory.Exists(sFoldername) Then
            fbdFolder.SelectedPath = sFoldername
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' The first existing folder in the list, or the single folder, is preselected. If none exists,
    ''' SelectedPath keeps its previous value. The dialog is always shown, and sFoldername is not
    ''' updated, so callers read fbdFolder.SelectedPath.
    ''' </summary>
    Public Function b_SelectFolder(ByRef sFoldername As String, ByRef sDescription As String, ByRef fbdFolder As FolderBrowserDialog) As Boolean
        fbdFolder.Description = sDescription
        If sFoldername.IndexOf("|") > 0 Then
            Dim asFolders() As String = sFoldername.Split("|")
            For iFolder As Integer = 0 To UBound(asFolders)
                If Directory.Exists(asFolders(iFolder)) Then
                    fbdFolder.SelectedPath = asFolders(iFolder)
                    Exit For
                End If
            Next iFolder
        Else
            If Directory.Exists(sFoldername) Then fbdFolder.SelectedPath = sFoldername
        End If
        If fbdFolder.ShowDialog = Windows.Forms.DialogResult.OK Then Return True Else Return False
    End Function

    ''' <summary>
    ''' Only sets where the open dialog starts browsing. FileName is left as it was.
    ''' </summary>
    Public Function b_SetFoldernameIfExists(ByRef sFoldername As String, ByRef ofd As OpenFileDialog) As Boolean
        If Directory.Exists(sFoldername) Then
            ofd.InitialDirectory = sFoldername
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Copies a random subset of iLinesToSelect data lines, plus the optional header, to
    ''' sTargetFile. The lines keep their original order, and the target is overwritten.
    ''' </summary>
    Public Sub ExtractRandomLinesOfFile(ByRef sSourceFile As String, ByVal iLinesToSelect As Integer, ByVal bHeaderLine As Boolean, ByRef sTargetFile As String)
        ' Static, so after the user answers Yes once, later calls in the same run skip the
        ' too-few-lines message.
        Static bShowFileErrors As Boolean = True
        Dim sData As String
        Dim iLinesToWrite() As Integer
        Dim iLine, iRandomNumber, iLinesInFile As Integer
        Dim bLinesPickedToWrite() As Boolean
        Dim fLinesRandomNumberToWrite() As Single
        Dim srReader As StreamReader
        Dim swWriter As StreamWriter

        iLinesInFile = i_CountLinesInFile(sSourceFile, False)
        Application.DoEvents()
        ' The header is not a candidate, so it is removed from the count before the size check.
        If bHeaderLine Then iLinesInFile -= 1
        ' Selecting exactly iLinesInFile lines is allowed and copies every data line. One more
        ' than that abandons the file and writes nothing.
        If iLinesToSelect > iLinesInFile Then
            If bShowFileErrors Then If MsgBox("Giving up on this file! Too few lines (" & iLinesInFile & ") in:" & vbNewLine & sSourceFile & vbNewLine & "Hide this message next time?", vbYesNo) = vbYes Then bShowFileErrors = False
        Else
            ' The arrays are 1-based over data lines; index 0 is allocated but never used.
            ReDim iLinesToWrite(iLinesInFile), bLinesPickedToWrite(iLinesInFile), fLinesRandomNumberToWrite(iLinesInFile)
            Randomize()
            ' first put the numbers in a random order
            For iLine = 1 To iLinesInFile
                iLinesToWrite(iLine) = iLine
                ' Each line number gets a random key. Sorting the keys, with the line numbers
                ' carried along, gives a random permutation in positions 1 to iLinesInFile.
                fLinesRandomNumberToWrite(iLine) = Rnd()
            Next iLine
            Call QuickSortNumbersWithNumbers(fLinesRandomNumberToWrite, iLinesToWrite, 1, iLinesInFile)
            Application.DoEvents()
            ' now pick the first values
            For iLine = 1 To iLinesToSelect
                bLinesPickedToWrite(iLinesToWrite(iLine)) = True
            Next iLine
            srReader = New System.IO.StreamReader(sSourceFile)
            swWriter = New System.IO.StreamWriter(sTargetFile)
            sData = srReader.ReadLine()
            iLine = 0
            ' The header is copied unconditionally and is not counted in iLine, so iLine numbers
            ' data lines from 1 and matches the flags.
            If bHeaderLine Then
                If Not sData Is Nothing Then
                    swWriter.WriteLine(sData)
                    sData = srReader.ReadLine()
                End If
            End If
            Do Until sData Is Nothing
                iLine += 1
                If bLinesPickedToWrite(iLine) Then
                    swWriter.WriteLine(sData)
                    Application.DoEvents()
                End If
                sData = srReader.ReadLine
            Loop
            swWriter.Close()
            srReader.Close()
        End If
    End Sub

    ''' <summary>
    ''' The target is opened in append mode, so repeated calls collect lines from several source
    ''' files into one output.
    ''' </summary>
    Public Sub ExtractFirstLinesOfFile(ByRef sSourceFile As String, ByVal iStart As Integer, ByVal iLines As Integer, ByRef sTargetFile As String, Optional ByVal bAddFileNameToFileStart As Boolean = False, Optional ByVal bCountLines As Boolean = False)
        ' Allows the sequence of lines to be extracted from a specified point (e.g. those after the header),
        ' up to a specified length;
        ' adds the filename to the start of each line if bAddFileNameToFileStart is set to true
        ' extracts the total number of lines to the end if bCountLines is set to true
        Dim sData As String
        Dim iLine As Integer
        Dim iLineStored As Integer
        Dim srReader As New System.IO.StreamReader(sSourceFile)
        Dim swWriter As New System.IO.StreamWriter(sTargetFile, True)
        sData = srReader.ReadLine()
        ' Stops as soon as iLines lines have been stored. With iLines of zero or less, no content
        ' lines are written.
        Do Until sData Is Nothing OrElse iLineStored >= iLines
            iLine += 1
            If iLine >= iStart Then
                iLineStored += 1
                If bAddFileNameToFileStart Then
                    swWriter.WriteLine(sSourceFile & vbTab & sData)
                Else
                    swWriter.WriteLine(sData)
                End If
            End If
            sData = srReader.ReadLine
        Loop
        If bCountLines Then
            ' Include the total count of lines in the file at the end of the output file into the last line of the output file
            Do Until sData Is Nothing
                iLine += 1
                sData = srReader.ReadLine
            Loop
            swWriter.WriteLine(sSourceFile & vbTab & iLine)
        End If
        swWriter.Close()
        srReader.Close()
    End Sub
    ''' <summary>
    ''' Appends two lines to sTargetFile: the source path with its line count, then the source's
    ''' final line.
    ''' </summary>
    Public Sub ExtractLastLineOfFile(ByRef sSourceFile As String, ByRef sTargetFile As String)
        Dim sLastLine As String
        Dim sData As String
        Dim iLine As Integer
        Dim srReader As New System.IO.StreamReader(sSourceFile)
        Dim swWriter As New System.IO.StreamWriter(sTargetFile, True)
        sData = srReader.ReadLine()
        Do Until sData Is Nothing
            iLine += 1
            ' Only the latest line is kept, so memory stays constant however long the file is.
            sLastLine = sData
            sData = srReader.ReadLine
        Loop
        swWriter.WriteLine(sSourceFile & " linecount: " & iLine)
        ' For an empty source the count is 0 and sLastLine is Nothing, which StreamWriter writes
        ' as an empty line.
        swWriter.WriteLine(sLastLine)
        swWriter.Close()
        srReader.Close()
    End Sub

    ''' <summary>
    ''' The reader is asked to detect byte order marks, and the single Read makes it inspect the
    ''' start of the file. Without a mark, or for an empty file, CurrentEncoding stays at the
    ''' reader's UTF-8 default.
    ''' </summary>
    Public Function e_FileEncoding(ByVal sFilePath As String) As Encoding
        Using r As StreamReader = New StreamReader(sFilePath, True)
            r.Read()
            Return r.CurrentEncoding
        End Using
    End Function

    ''' <summary>
    ''' Because e_FileEncoding reports UTF-8 when there is no byte order mark, a file without one
    ''' comes back as "UTF8".
    ''' </summary>
    Public Function s_FileEncoding(ByVal sFilePath As String) As String
        Dim eEncoding As Encoding = e_FileEncoding(sFilePath)
        ' Code pages are compared, so any instance of a listed encoding matches. Any other
        ' encoding returns "Unknown".
        If eEncoding.CodePage = Encoding.ASCII.CodePage Then
            Return "ASCII"
        ElseIf eEncoding.CodePage = Encoding.BigEndianUnicode.CodePage Then
            Return "BigEndianUnicode"
        ElseIf eEncoding.CodePage = Encoding.Unicode.CodePage Then
            Return "Unicode"
        ElseIf eEncoding.CodePage = Encoding.UTF32.CodePage Then
            Return "UTF32"
        ElseIf eEncoding.CodePage = Encoding.UTF7.CodePage Then
            Return "UTF7"
        ElseIf eEncoding.CodePage = Encoding.UTF8.CodePage Then
            Return "UTF8"
        Else
            Return "Unknown"
        End If
    End Function

    ''' <summary>
    ''' Groups consecutive rows that share a name column. For each group it writes the group's first
    ''' row, the line read just before the next group starts, the row with the lowest value and the
    ''' row with the highest value.
    ''' </summary>
    Public Sub ExtractRowsWithMaxCol2ForEachSameCol1(ByRef sInFileName As String, ByVal iNameCol As Integer, ByVal iDataCol As Integer, ByRef sSaveFileName As String)
        ' Copy from a file the rows which have the maximum value in col2 for each set of different names in col1
        Dim srReader As StreamReader = New StreamReader(sInFileName)
        Dim swWriter As StreamWriter = New StreamWriter(sSaveFileName)
        Dim sLine As String
        Dim asLines() As String
        Dim sLastName As String
        Dim sMaxLine, sMinLine As String
        Dim sPreviousLine As String
        Dim fMaxNumber, fMinNumber As Double

        ' The column numbers arrive 1-based and are converted to 0-based indexes for the Split
        ' result.
        iNameCol -= 1
        iDataCol -= 1
        sLine = srReader.ReadLine
        ' The first line is treated as a header and copied unchanged.
        swWriter.WriteLine(sLine)
        sLine = srReader.ReadLine
        Do Until sLine Is Nothing
            If sLine <> "" Then
                asLines = sLine.Split(vbTab)
                ' Rows too short to hold either column are skipped for grouping, but they still
                ' become sPreviousLine below.
                If UBound(asLines) >= iNameCol Then
                    If UBound(asLines) >= iDataCol Then
                        ' Only adjacent rows form a group. A name that reappears after a different
                        ' one starts a new group, with its own four output lines.
                        If asLines(iNameCol) <> sLastName Then
                            ' sLastName starts as Nothing, which VB compares equal to "", so
                            ' nothing is flushed before the first group.
                            If sLastName <> "" Then
                                swWriter.WriteLine(sPreviousLine)
                                swWriter.WriteLine(sMinLine)
                                swWriter.WriteLine(sMaxLine)
                            End If
                            swWriter.WriteLine(sLine)
                            sLastName = asLines(iNameCol)
                            sMaxLine = sLine
                            sMinLine = sLine
                            ' Val reads the leading number and gives 0 for text that does not
                            ' start with one.
                            fMaxNumber = Val(asLines(iDataCol))
                            fMinNumber = fMaxNumber
                        Else
                            ' The strict comparisons keep the earliest row when values tie. For
                            ' rows A 3, A 7, A 5, B 2, the output is the header, A 3, then on
                            ' reaching B: A 5, A 3, A 7, then B 2.
                            If Val(asLines(iDataCol)) > fMaxNumber Then
                                sMaxLine = sLine
                                fMaxNumber = Val(asLines(iDataCol))
                            End If
                            If Val(asLines(iDataCol)) < fMinNumber Then
                                sMinLine = sLine
                                fMinNumber = Val(asLines(iDataCol))
                            End If
                        End If
                    End If
                End If
            End If
            ' Updated for every line read, including blank and short ones, so the group-closing
            ' line is whatever line came directly before the new name.
            sPreviousLine = sLine
            sLine = srReader.ReadLine
        Loop
        ' The final group has no following name to trigger its flush, so it is written here. A
        ' single-row group gives the same row three more times.
        If sLastName <> "" Then
            swWriter.WriteLine(sPreviousLine)
            swWriter.WriteLine(sMinLine)
            swWriter.WriteLine(sMaxLine)
        End If
        srReader.Close()
        swWriter.Close()
    End Sub

    ''' <summary>
    ''' Works in two passes. First it indexes IDs from a tab-separated file of ID, name and domain,
    ''' with its first line skipped. It then writes each line of the space-separated file with a tab
    ''' and the matching ID appended.
    ''' </summary>
    Public Sub DetroitIDMatch(ByRef sBellarexIDTabNameTabDomainFile As String, ByRef sDomainSpaceNameFile As String, ByRef sResultsFile As String)
        ' The line count sizes the lookup arrays, so each array has room for one entry per input
        ' line plus spare slots.
        Dim iLines As Integer = i_CountLinesInFile(sBellarexIDTabNameTabDomainFile, False)
        Dim bHeader As Boolean
        Dim sIDNameMatchArray(iLines + 1) As String
        Dim sIDDomainMatchArray(iLines + 1) As String
        Dim sNameMatchToNameTriePathArray(iLines + 1) As String
        Dim sDomainMatchToNameTriePathArray(iLines + 1) As String
        Dim sFieldArray() As String
        Dim sBellarexText As String
        Dim iNameMatchLessPtrArray(iLines) As Integer
        Dim iNameMatchMorePtrArray(iLines) As Integer
        Dim iNameMatchToNameTriePathArrayCount As Integer
        Dim iDomainMatchLessPtrArray(iLines) As Integer
        Dim iDomainMatchMorePtrArray(iLines) As Integer
        Dim iDomainMatchToNameTriePathArrayCount As Integer
        Dim sData As String
        Dim iPos, iLoopCount, iDetroitMatchPos, iDetroitNamePos As Integer
        Dim bTrue As Boolean


        Dim srBellarex As New System.IO.StreamReader(sBellarexIDTabNameTabDomainFile)
        srBellarex.ReadLine()
        sData = srBellarex.ReadLine()
        Do Until sData Is Nothing
            If sData <> "" Then
                If sData.IndexOf(vbTab) > 0 Then
                    sFieldArray = sData.Split(vbTab)
                    If sFieldArray(0) <> "" Then
                        If sFieldArray(1) <> "" Then
                            ' name--dept to ID array
                            iPos = i_GetTriePositionForString(sFieldArray(1), sNameMatchToNameTriePathArray, iNameMatchLessPtrArray, iNameMatchMorePtrArray, iNameMatchToNameTriePathArrayCount, False)
                            ' Only the first ID seen for a given name is kept; later rows with the
                            ' same name do not overwrite it.
                            If sIDNameMatchArray(iPos) = "" Then sIDNameMatchArray(iPos) = sFieldArray(0)
                        End If
                        If sFieldArray(2) <> "" Then
                            'Domain to ID array
                            iLoopCount = i_GetTriePositionForString(sFieldArray(2), sDomainMatchToNameTriePathArray, iDomainMatchLessPtrArray, iDomainMatchMorePtrArray, iDomainMatchToNameTriePathArrayCount, False)
                            If sIDDomainMatchArray(iLoopCount) = "" Then sIDDomainMatchArray(iLoopCount) = sFieldArray(0)
                        End If
                    End If
                End If
            End If
            sData = srBellarex.ReadLine()
        Loop
        srBellarex.Close()
        Application.DoEvents()
        Dim swResults As New System.IO.StreamWriter(sResultsFile)
        srBellarex = New System.IO.StreamReader(sDomainSpaceNameFile)
        sData = srBellarex.ReadLine()
        Do Until sData Is Nothing
            If sData <> "" Then
                ' Only lines whose first space comes after position 0 are processed. Other lines
                ' produce no output.
                If sData.IndexOf(" ") > 0 Then
                    ' The name candidate is everything after the first space, trimmed.
                    sBellarexText = sData.Substring(sData.IndexOf(" ")).Trim
                    bHeader = False
                    If sBellarexText <> "" Then
                        ' first try name match
                        bTrue = True
                        iPos = i_GetTriePositionForString(sBellarexText, sNameMatchToNameTriePathArray, iNameMatchLessPtrArray, iNameMatchMorePtrArray, iNameMatchToNameTriePathArrayCount, bTrue)
                        ' A position above zero is taken as a match. bHeader here records that a
                        ' name match was written, so the domain lookup is skipped.
                        If iPos > 0 Then
                            swResults.WriteLine(sData & vbTab & sIDNameMatchArray(iPos))
                            bHeader = True
                        End If
                    End If
                    If Not bHeader Then
                        ' next try domain space name
                        sFieldArray = sData.Split(" ")
                        If sFieldArray(0) <> "" Then
                            bTrue = True
                            iLoopCount = i_GetTriePositionForString(sFieldArray(0), sDomainMatchToNameTriePathArray, iDomainMatchLessPtrArray, iDomainMatchMorePtrArray, iDomainMatchToNameTriePathArrayCount, bTrue)
                            If iLoopCount > 0 Then
                                swResults.WriteLine(sData & vbTab & sIDDomainMatchArray(iLoopCount))
                            Else
                                ' Unmatched lines are still written with a trailing tab, so every
                                ' output row has the same number of fields.
                                swResults.WriteLine(sData & vbTab)
                            End If
                        Else
                            swResults.WriteLine(sData & vbTab)
                        End If
                    End If
                End If
            End If
            sData = srBellarex.ReadLine()
        Loop
        swResults.Close()
        srBellarex.Close()
    End Sub

    ''' <summary>
    ''' Only the space character counts as leading whitespace. "  hello" gives "  Hello", while text
    ''' starting with a tab has the tab "uppercased", leaving it unchanged. Empty or all-space text
    ''' is returned as is.
    ''' </summary>
    Public Function s_CapilaliseFirstNonWhitespace(ByRef sText As String) As String
        Dim iPos As Integer
        If sText = "" Then Return ""
        For iPos = 0 To sText.Length - 1
            If sText.Substring(iPos, 1) <> " " Then
                If iPos = 0 Then
                    If sText.Length = 1 Then
                        Return sText.ToUpper
                    Else
                        Return sText.Substring(0, 1).ToUpper & sText.Substring(1)
                    End If
                ElseIf iPos < sText.Length - 1 Then
                    Return sText.Substring(0, iPos) & sText.Substring(iPos, 1).ToUpper & sText.Substring(iPos + 1)
                Else
                    Return sText.Substring(0, iPos) & sText.Substring(iPos, 1).ToUpper
                End If
            End If
        Next iPos
        Return sText
    End Function

    Public Function i_TimeLeft(ByVal dStartTime As Date, ByVal dEndTime As Date, ByRef sDaysHoursMinutesSeconds As String) As Integer
        ' Only the first letter of the unit decides, case-insensitively, so "Hours" and "h" both
        ' give hours. An empty unit string makes Substring throw.
        Select Case sDaysHoursMinutesSeconds.Substring(0, 1).ToLower
            Case "d"
                Return DateDiff(DateInterval.Day, dStartTime, dEndTime)
            Case "h"
                Return DateDiff(DateInterval.Hour, dStartTime, dEndTime)
            Case "m"
                Return DateDiff(DateInterval.Minute, dStartTime, dEndTime)
            Case "s"
                Return DateDiff(DateInterval.Second, dStartTime, dEndTime)
        End Select
        ' Any unit starting with another letter gives 0.
        Return 0
    End Function

    ''' <summary>
    ''' Chooses the largest unit in which the estimate is at least 1. For example, 0.5 h gives
    ''' "30.0m " and 30 h gives "1.3d ". Each result ends with a space.
    ''' </summary>
    Public Function s_TimeLeft(ByVal dStartTime As Date, ByVal iDoneSoFar As Integer, ByVal iTotalToDo As Integer) As String
        Dim fTimeLeft As Double = f_HoursLeft(dStartTime, iDoneSoFar, iTotalToDo)
        Dim fTimeLeftInDays As Double = fTimeLeft / 24

        If fTimeLeftInDays >= 1 Then
            Return Format(fTimeLeftInDays, "0.0") & "d "
        ElseIf fTimeLeft >= 1 Then
            Return Format(fTimeLeft, "0.0") & "h "
        ElseIf fTimeLeft * 60 >= 1 Then
            Return Format(fTimeLeft * 60, "0.0") & "m "
        Else
            ' Below one minute the value is shown as whole seconds.
            Return Format(fTimeLeft * 3600, "0") & "s "
        End If
    End Function

    ''' <summary>
    ''' Extrapolates from the average time per finished item. For example, 100 s elapsed with 20 of
    ''' 120 items done gives 5 s per item × 100 items left = 500 s, or about 0.139 h.
    ''' </summary>
    Public Function f_HoursLeft(ByVal dStartTime As Date, ByVal iDoneSoFar As Integer, ByVal iTotalToDo As Integer) As Double
        ' Returns hours needed
        Dim iSecondsSoFar As Integer = DateDiff(DateInterval.Second, dStartTime, DateTime.Now)

        ' Elapsed time is raised to at least one second, so a call in the first second still gives
        ' a positive rate.
        If iSecondsSoFar <= 0 Then
            iSecondsSoFar = 1
        End If
        Try
            Dim fSecondsPerItem As Double
            ' Nothing finished yet means no rate can be formed, and 0 is returned.
            If iDoneSoFar = 0 Then Return 0
            fSecondsPerItem = iSecondsSoFar / iDoneSoFar
            ' seconds per item * items left / (seconds in a minute * minutes in an hour) = hours left
            f_HoursLeft = (fSecondsPerItem * (iTotalToDo - iDoneSoFar) / 3600)
        Catch ex As Exception
            f_HoursLeft = 0
        End Try
    End Function

    ''' <summary>
    ''' Char.IsLetterOrDigit also accepts non-English letters, while underscores and hyphens become
    ''' separators. For example, "  Hi,  there!!" gives "Hi there".
    ''' </summary>
    Public Function s_StripNonAlphaNumeric(ByRef sText As String) As String
        ' Strip out punctuation from text, replacing with single spaces
        ' leading and trailing multiple spaces to a single space
        ' so only needs String.Trim if not converted to array of strings
        Dim iPos As Integer
        Dim sReturn As String = ""
        Dim bSpace As Boolean = True
        Dim cLetter As Char

        For iPos = 0 To sText.Length - 1
            cLetter = sText.Chars(iPos)
            If Char.IsLetterOrDigit(cLetter) Then
                sReturn &= cLetter
                bSpace = False
            Else
                If bSpace = False Then
                    sReturn &= " "
                    bSpace = True
                End If
            End If
        Next iPos
        ' A trailing separator is trimmed, so the result never ends in a space. Input with no
        ' letters or digits returns "".
        If bSpace And sReturn.Length > 0 Then Return sReturn.Trim Else Return sReturn
    End Function

    ''' <summary>
    ''' Only the straight apostrophe is kept, so "don't stop!" gives "don't stop". A curly
    ''' apostrophe becomes a space.
    ''' </summary>
    Public Function s_StripNonAlphaNumericExceptApostrophes(ByRef sText As String) As String
        ' Strip out punctuation from text, except apostrophes, replacing with single spaces
        ' leading and trailing multiple spaces to a single space
        ' so only needs String.Trim if not converted to array of strings
        Dim iPos As Integer
        Dim sReturn As String = ""
        Dim bSpace As Boolean = True
        Dim cLetter As Char

        For iPos = 0 To sText.Length - 1
            cLetter = sText.Chars(iPos)
            If Char.IsLetterOrDigit(cLetter) OrElse cLetter = "'" Then
                sReturn &= cLetter
                bSpace = False
            Else
                If bSpace = False Then
                    sReturn &= " "
                    bSpace = True
                End If
            End If
        Next iPos
        If bSpace And sReturn.Length > 0 Then Return sReturn.Trim Else Return sReturn
    End Function

    Public Sub ConvertTextToWordArray(ByVal sText As String, ByVal bToLowerCase As Boolean, ByRef sWordArray() As String)
        'sWordArray was ByVal; changed to ByRef 20081222
        Dim iPos As Integer
        ' Blank input gives Nothing rather than an empty array, so callers must check for Nothing.
        If sText.Trim = "" Then
            sWordArray = Nothing
        Else
            If bToLowerCase Then
                ' Lowercasing happens before stripping. The stripped text has single spaces only,
                ' so Split yields no empty words, except for text like "!!!", which becomes a
                ' one-element array holding "".
                sWordArray = s_StripNonAlphaNumeric(sText.ToLower).Split(" ")
            Else
                sWordArray = s_StripNonAlphaNumeric(sText).Split(" ")
            End If
        End If
    End Sub
 
    ''' <summary>
    ''' The word count is reset to 0 first. For blank text the method returns with the arrays left
    ''' exactly as the caller passed them.
    ''' </summary>
    Public Sub ConvertTextToWordTrie(ByVal sText As String, ByVal bToLowerCase As Boolean, _
                                     ByRef sWordArray() As String, _
                                     ByRef iWordArrayLessPtr() As Integer, ByRef iWordArrayMorePtr() As Integer, _
                                     ByRef iWordArrayCount As Integer)
        ' sWordArray, iWordArrayLessPtr and iWordArrayMorePtr were ByVal; changed to ByRef 20081222
        iWordArrayCount = 0
        Dim iPos As Integer
        If sText.Trim = "" Then
            Exit Sub
        End If
        Dim asTempWordArray() As String
        If bToLowerCase Then
            asTempWordArray = s_StripNonAlphaNumeric(sText.ToLower).Split(" ")
        Else
            asTempWordArray = s_StripNonAlphaNumeric(sText).Split(" ")
        End If
        If UBound(asTempWordArray) < 0 Then Exit Sub
        ' Each array is resized to the number of words plus one, discarding any earlier contents.
        ReDim iWordArrayLessPtr(UBound(asTempWordArray) + 1)
        ReDim iWordArrayMorePtr(UBound(asTempWordArray) + 1)
        ReDim sWordArray(UBound(asTempWordArray) + 1)
        For iPos = 0 To UBound(asTempWordArray)
            ' Words are added in text order, with the last argument False, and iWordArrayCount is
            ' passed by reference so the count carries over from word to word.
            i_GetTriePositionForString(asTempWordArray(iPos), sWordArray, iWordArrayLessPtr, iWordArrayMorePtr, iWordArrayCount, False)
        Next iPos
    End Sub

End Module
