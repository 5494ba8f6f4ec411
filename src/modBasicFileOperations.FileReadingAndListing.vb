' Helpers for plain-text files: writing and reading first lines, filtering lines, splitting paths,
' listing folder contents, and reporting elapsed or remaining time. They also pause while pumping
' window messages, load tab-separated files into 1-based parallel arrays, and convert between CSV
' and tab-separated text. The loaders size their arrays from i_CountLinesInFile plus a small
' margin before reading. The indexing loaders pass their arrays and count to
' i_GetTriePositionForString and store each original line at the position it returns. Most readers
' open files without catching errors, so I/O exceptions reach the caller.
Imports System.IO

Partial Module modBasicFileOperations

#Region "Basic file IO functions"


    ''' <summary>
    ''' Writes sText plus a line terminator, replacing any existing file; every failure is
    ''' swallowed, and a message is shown only when bVerbose is set.
    ''' </summary>
    Public Sub MakeTextFile(ByRef sFilename As String, ByVal sText As String, ByVal bVerbose As Boolean)
        Try
            Dim sw As StreamWriter
            sw = New StreamWriter(sFilename)
            sw.WriteLine(sText)
            sw.Close()
        Catch ex As Exception
            If bVerbose Then
                MsgBox("Could not create file " & sFilename)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' ReadLine returns Nothing for an empty file, which is mapped to an empty string so callers
    ''' can always call string methods on the result.
    ''' </summary>
    Public Function s_FirstLineOfFile(ByRef sFileName As String) As String
        Dim sr As New StreamReader(sFileName)
        Dim sLine As String = sr.ReadLine()
        sr.Close()
        If sLine Is Nothing Then
            Return ""
        End If
        Return sLine
    End Function

    Public Function s_FirstLineOfFileAsArray(ByRef sFileName As String, ByRef sSeparator As String) As String()
        '' usage e.g. to use sLine = s_FirstLineOfFileArray(out.csv, ",")(1)
        Dim sLine As String = s_FirstLineOfFile(sFileName)
        ' CChar keeps only the first character of sSeparator, so a multi-character separator
        ' splits on its first character; "a,b,c" with "," gives {"a","b","c"}.
        Dim sBits() As String = sLine.Split(CChar(sSeparator))
        Return sBits
    End Function

    Public Function s_FirstLineOfText(ByVal sText As String) As String
        If sText Is Nothing Then
            Return ""
        ElseIf sText.Length = 0 Then
            Return ""
        End If

        ' A CRLF also contains an LF, so whichever ending comes first wins: "ab" & vbCrLf & "cd"
        ' gives CrLf=2, Lf=3 and returns "ab"; "ab" & vbLf & "cd" & vbCrLf gives CrLf=5, Lf=2 and
        ' also returns "ab". A lone CR is not treated as a line end.
        Dim iLineEndCrLf As Int32 = sText.IndexOf(vbCrLf)
        Dim iLineEndLf As Int32 = sText.IndexOf(vbLf)
        If iLineEndCrLf < 0 AndAlso iLineEndLf < 0 Then
            Return sText
        ElseIf iLineEndCrLf < 0 Then
            Return sText.Substring(0, iLineEndLf)
        ElseIf iLineEndLf < 0 Then
            Return sText.Substring(0, iLineEndCrLf)
        ElseIf iLineEndCrLf < iLineEndLf Then
            Return sText.Substring(0, iLineEndCrLf)
        End If
        Return sText.Substring(0, iLineEndLf)
    End Function

    Public Function s_FirstLineOfFileInArray(ByRef sFileName As String, ByRef sSeparator As String) As String()
        '' use e.g. sLine = s_FirstLineOfFileArray(out.csv, ",")(1)
        Dim sLine As String = s_FirstLineOfFile(sFileName)
        If sLine Is Nothing Then
            Return Nothing
        End If
        Dim sBits() As String = sLine.Split(CChar(sSeparator))
        Return sBits
    End Function

    ''' <summary>
    ''' Copies lines from the source to a target that is overwritten, dropping every line that
    ''' contains sFind. The match is a case-sensitive substring test, so an empty sFind matches
    ''' every line and drops all of them.
    ''' </summary>
    Public Sub RemoveLinesMatchingTextFromFile( _
                            ByRef sSourceFile As String,
                            ByRef sFind As String,
                            ByRef sTargetFile As String)
        '' reads each line from a file, writes out diff to another file


        Dim sr As StreamReader = Nothing
        Dim sw As StreamWriter
        Try
            sr = New StreamReader(sSourceFile)
            sw = New StreamWriter(sTargetFile)
        Catch ex As Exception
            ' The reader is opened first, so if only the writer fails the reader is closed here
            ' before returning and no exception reaches the caller.
            If sr IsNot Nothing Then
                sr.Close()
            End If
            MsgBox("Sorry, can't open files" & vbCrLf & ex.Message)
            Return
        End Try
        Dim sReadString As String
        sReadString = sr.ReadLine()
        Do While sReadString IsNot Nothing
            If sReadString.IndexOf(sFind) < 0 Then
                sw.WriteLine(sReadString)
            End If
            sReadString = sr.ReadLine()
        Loop
        sr.Close()
        sw.Close()
    End Sub

#End Region

#Region "Path and file name extraction"
    Public Function s_PathOfFile(ByRef sFileNameAndPath As String) As String
        Dim iBackslash As Integer = sFileNameAndPath.LastIndexOfAny({"\"c, "/"c})
        ' Backslashes and slashes count as separators. With none after the first character, the whole
        ' input is returned.
        If iBackslash > 0 Then
            ' For "C:\data\x.txt" the last separator is at 7, giving "C:\data" without the
            ' trailing separator.
            Return sFileNameAndPath.Substring(0, iBackslash)
        Else
            Return sFileNameAndPath
        End If
    End Function

    Public Function s_FileNameOfFile(ByRef sFileNameAndPath As String) As String
        Dim iBackslash As Integer = sFileNameAndPath.LastIndexOfAny({"\"c, "/"c})
        ' Backslashes and slashes count as separators. With none after the first character, the whole
        ' input is returned as the name.
        If iBackslash > 0 Then
            ' For "C:\data\x.txt" this gives "x.txt"; a path ending in a separator gives an empty
            ' string.
            Return sFileNameAndPath.Substring(iBackslash + 1)
        Else
            Return sFileNameAndPath
        End If
    End Function

    ''' <summary>
    ''' Only the name part reaches the extension helper, so dots in folder names are never
    ''' considered.
    ''' </summary>
    Public Function s_FileNameOfFileWithoutExtension(ByRef sFileNameAndPath As String) As String
        Dim sFileName As String = s_FileNameOfFile(sFileNameAndPath)
        Return s_ChopFileNameExtension(sFileName)
    End Function
#End Region

#Region "File listing and search"

    ''' <summary>
    ''' Resets both ByRef counters, overwrites the save file, and fills it through one of the
    ''' private overloads that share the same writer, closing it afterwards.
    ''' </summary>
    Public Sub ListFilesInFolder(ByRef sFolder As String, ByRef sPattern As String, _
   ByRef sSaveFileName As String, ByVal bIncludeSubfolders As Boolean, _
  ByRef iFileCount As Integer, ByRef iFolderCount As Integer)
        iFileCount = 0
        iFolderCount = 0
        Dim swSave As StreamWriter = New StreamWriter(sSaveFileName, False)
        If bIncludeSubfolders Then
            ListFilesInFolderAndSubfolders(sFolder, sPattern, swSave, iFileCount, iFolderCount)
        Else
            ' The four-argument call resolves to the private overload that takes the already-open
            ' StreamWriter.
            ListFilesInFolder(sFolder, sPattern, swSave, iFileCount)
        End If
        swSave.Close()
    End Sub

    ''' <summary>
    ''' Reads each matching file in the top folder only. On each hit the user is asked whether to
    ''' continue, and any answer but Yes returns the hit. When no file holds the query, or the user
    ''' keeps going to the end, the same text as the no-files case is returned.
    ''' </summary>
    Public Function s_FindFileInFolderContainingText(ByRef sFolder As String, ByRef sPattern As String, _
 ByRef sQuery As String) As String
        Dim sFiles() As String = Directory.GetFiles(sFolder, sPattern)
        If UBound(sFiles) < 0 Then
            Return "No files matched pattern"
        End If

        Dim i As Integer
        For i = 0 To UBound(sFiles)
            If b_StringInFile(sFiles(i), sQuery) Then
                If (MsgBox(sQuery & " found in " & sFiles(i) & vbCrLf & "Keep going?", vbYesNoCancel) <> vbYes) Then
                    Return sQuery & " found in " & sFiles(i)
                End If
            End If
        Next
        Return "No files matched pattern"
    End Function


    ''' <summary>
    ''' Callers must compare the result with the "No files matched pattern" text to tell failure
    ''' from a path.
    ''' </summary>
    Public Function s_GetAnyFileInFolder(ByRef sFolder As String, ByRef sPattern As String) As String

        Dim sFiles() As String = Directory.GetFiles(sFolder, sPattern)
        If UBound(sFiles) < 0 Then
            Return "No files matched pattern"
        End If
        Return sFiles(0)
    End Function


    ''' <summary>
    ''' Loads the whole file through s_ReadFile and does a case-sensitive substring test; an empty
    ''' query always gives True.
    ''' </summary>
    Public Function b_StringInFile(ByRef sFile As String, ByRef sQuery As String) As Boolean
        Dim sInput As String = s_ReadFile(sFile)
        If sInput.IndexOf(sQuery) >= 0 Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Counters are not reset here, so repeated calls keep adding to the caller's totals.
    ''' </summary>
    Private Sub ListFilesInFolder(ByRef sFolder As String, ByRef sPattern As String, _
 ByRef swSave As StreamWriter, ByRef iFileCount As Integer)
        Dim sFiles As String() = Directory.GetFiles(sFolder, sPattern)
        For Each sFile As String In sFiles
            swSave.WriteLine(sFile)
            iFileCount = iFileCount + 1
        Next
    End Sub

    ''' <summary>
    ''' Depth-first: a folder's own files are written before any subfolder is visited. iFolderCount
    ''' rises once per subfolder after its recursion returns, so it counts every descendant folder
    ''' but not the root; root containing A containing B gives 2.
    ''' </summary>
    Private Sub ListFilesInFolderAndSubfolders(ByRef sFolder As String, ByRef sPattern As String, _
        ByRef swSave As StreamWriter, ByRef iFileCount As Integer, ByRef iFolderCount As Integer)
        Dim sFiles As String() = Directory.GetFiles(sFolder, sPattern)
        For Each sFile As String In sFiles
            swSave.WriteLine(sFile)
            iFileCount = iFileCount + 1
        Next
        Dim sSubFolders() As String = Directory.GetDirectories(sFolder, "*.*")
        Dim i As Integer
        For i = 0 To UBound(sSubFolders)
            ListFilesInFolderAndSubfolders(sSubFolders(i), sPattern, swSave, iFileCount, iFolderCount)
            iFolderCount = iFolderCount + 1
        Next
    End Sub

    Public Sub ListFilesInFolderAndSubfolder1(ByRef sFolder As String, ByRef sSaveFileName As String)
        Dim swSave As StreamWriter = New StreamWriter(sSaveFileName, False)
        Dim sFiles() As String = Directory.GetFiles(sFolder, "*.*")
        For Each sFile As String In sFiles
            swSave.WriteLine(sFile)
        Next
        swSave.Close()
    End Sub

#End Region

#Region "Time conversions"

    ''' <summary>
    ''' TimeSpan parts are components, not totals: one day two hours gives "Duration (d) 1" and
    ''' "Duration (h) 2", not 26.
    ''' </summary>
    Public Function s_TimeTakenBreakdown(ByVal dStartDate As Date, ByVal dEndDate As Date) As String
        Dim dateDiff As TimeSpan = dEndDate.Subtract(dStartDate)
        Return "Started " & Format(dStartDate, "General Date") & vbCrLf & _
                "Ended " & Format(dEndDate, "General Date") & vbCrLf & _
                "Duration (d) " & dateDiff.Days & vbCrLf & _
                "Duration (h) " & dateDiff.Hours & vbCrLf & _
                "Duration (m) " & dateDiff.Minutes & vbCrLf & _
                "Duration (s) " & dateDiff.Seconds & vbCrLf & _
                "Duration (ms) " & dateDiff.Milliseconds
    End Function

    Public Function s_TimeTaken(ByVal dStartDate As Date, ByVal dEndDate As Date) As String
        Dim dblDateDiff As Double = dEndDate.ToOADate - dStartDate.ToOADate
        ' The OLE-date difference in days becomes a date on the OLE base day, and "Long Time"
        ' shows only its time of day, so durations of 24 hours or more wrap: 25 hours prints like
        ' a 1 o'clock time.
        Dim dDuration As Date = Date.FromOADate(dblDateDiff)
        Return Format(dDuration, "Long Time")
    End Function

    Public Function s_TimeLeftHrs(ByVal dStartDate As Date, _
                                  ByVal dEndDate As Date, _
                                  ByVal iDone As Int32, _
                                  ByVal iTotal As Int32) As String
        If iDone = 0 Then
            Return "Unknown"
        ElseIf iDone = iTotal Then
            Return "0 h left"
        Else
            ' Linear estimate from the average time per item: 2 h elapsed with 10 of 50 done gives
            ' 2/10*40 = "8.0 h left". The iDone = 0 branch keeps the division from being by zero.
            Return Format(dEndDate.Subtract(dStartDate).TotalHours / iDone * (iTotal - iDone), "0.0") & " h left "
        End If
    End Function


    Public Sub ResponsiveSleep(ByVal iMilliSeconds As Int32)
        ' CInt rounds half to even, so 1250 ms gives 2 slices (about 1000 ms) and 1750 gives 4;
        ' under 250 ms there are no slices and no wait.
        Dim iWait As Int32 = CInt(iMilliSeconds / 500)
        Dim iWaitCount As Int32
        Dim dStopTime As Date = Now.AddMilliseconds(iMilliSeconds)
        For iWaitCount = 1 To iWait
            System.Threading.Thread.Sleep(500)
            Application.DoEvents()
            ' DoEvents can run long handlers, so the wall-clock check stops the loop once the
            ' planned end has passed.
            If Now > dStopTime Then
                Exit Sub
            End If
        Next
    End Sub

    Public Sub ResponsiveSleep(ByVal iMilliSeconds As Int32, ByVal iMilliSecondsInterval As Int32)
        ' The interval must be positive: zero makes the Double division infinite and CInt then
        ' throws.
        Dim iWait As Int32 = CInt(iMilliSeconds / iMilliSecondsInterval)
        Dim iWaitCount As Int32
        Dim dStopTime As Date = Now.AddMilliseconds(iMilliSeconds)
        For iWaitCount = 1 To iWait
            System.Threading.Thread.Sleep(iMilliSecondsInterval)
            Application.DoEvents()
            If Now > dStopTime Then
                Exit Sub
            End If
        Next
    End Sub

    ''' <summary>
    ''' Int64 total allows waits longer than an Int32 count of milliseconds.
    ''' </summary>
    Public Sub ResponsiveSleepLong(ByVal iMilliSeconds As Int64, ByVal iMilliSecondsInterval As Int32)
        Dim iWait As Int64 = CLng(iMilliSeconds / iMilliSecondsInterval)
        Dim iWaitCount As Int32
        Dim dStopTime As Date = Now.AddMilliseconds(iMilliSeconds)
        For iWaitCount = 1 To iWait
            System.Threading.Thread.Sleep(iMilliSecondsInterval)
            Application.DoEvents()
            If Now > dStopTime Then
                Exit Sub
            End If
        Next
    End Sub

    ''' <summary>
    ''' Waits until dStartDate plus iSecondsToWait, not from now. The Do...Loop While always sleeps
    ''' at least once, so even a past stop time costs 500 ms. The title prefix is added to the
    ''' existing text, so repeated calls stack prefixes.
    ''' </summary>
    Public Sub ResponsiveSleep(ByVal dStartDate As Date, ByVal iSecondsToWait As Int32, Optional ByRef frmForm As Search = Nothing)
        Dim dStopDate As Date = dStartDate.AddSeconds(iSecondsToWait)
        If frmForm IsNot Nothing Then
            frmForm.Text = "Pausing until " & Format(dStopDate, "General Date") & " " & frmForm.Text
            Application.DoEvents()
        End If
        Do
            System.Threading.Thread.Sleep(500)
            Application.DoEvents()
        Loop While Now < dStopDate
    End Sub

#End Region

#Region "Read files and store (and index if applicable)"

    ''' <summary>
    ''' Keeps only rows whose key column contains "*", turning each wildcard pattern into a bare
    ''' host fragment. Results go into sDomainNameMiddle and sWholeLine from index 1; index 0 is
    ''' left unused.
    ''' </summary>
    Public Sub ReadDomainNameMiddles( _
                        ByRef sDomainNamesFile As String, _
                        ByVal iColToIndex As Int32, _
                        ByRef sDomainNameMiddle() As String, _
                        ByRef sWholeLine() As String, _
                        ByRef iDomainNameMiddleCount As Integer, _
                        ByVal bToLowerCase As Boolean)
        Dim iLineCount As Int32 = i_CountLinesInFile(sDomainNamesFile, False) + 2

        ReDim sDomainNameMiddle(iLineCount)
        ReDim sWholeLine(iLineCount)
        iDomainNameMiddleCount = 0

        Dim sInputLine As String, sBits() As String, i As Int32
        Dim sr As New StreamReader(sDomainNamesFile)

        sInputLine = sr.ReadLine()
        Do While sInputLine IsNot Nothing
            If sInputLine <> "" Then
                sBits = sInputLine.Split(CChar(vbTab))
                If UBound(sBits) >= iColToIndex Then
                    If sBits(iColToIndex).IndexOf("*") >= 0 Then
                        If bToLowerCase Then
                            sBits(iColToIndex) = sBits(iColToIndex).ToLower()
                        End If
                        ' Replace("..", ".") makes one pass: "*.example.*" becomes "..example.."
                        ' and then ".example.", but three dots in a row would leave two.
                        sBits(iColToIndex) = sBits(iColToIndex).Replace("*", ".").Replace("..", ".").Trim()
                        Try
                            i = sBits(iColToIndex).IndexOf("://")
                            ' The scheme is removed only when "://" starts after position 0, and
                            ' the path only when "/" is after the first character.
                            If i > 0 Then
                                sBits(iColToIndex) = sBits(iColToIndex).Substring(i + 3)
                            End If
                            i = sBits(iColToIndex).IndexOf("/")
                            If i > 0 Then
                                sBits(iColToIndex) = sBits(iColToIndex).Substring(0, i)
                            End If
                        Catch ex As Exception
                        End Try
                        iDomainNameMiddleCount = iDomainNameMiddleCount + 1
                        sDomainNameMiddle(iDomainNameMiddleCount) = sBits(iColToIndex)
                        sWholeLine(iDomainNameMiddleCount) = sInputLine
                    End If
                End If
            End If
            sInputLine = sr.ReadLine()
        Loop
        sr.Close()
    End Sub

    ''' <summary>
    ''' The complement of the wildcard reader: only rows without "*" are kept, normalised to a host
    ''' name and added through the trie helper. If the helper returns an existing position for a
    ''' repeated key, the later line replaces the earlier one.
    ''' </summary>
    Public Sub ReadFileAndIndexDomainNames( _
                        ByRef sDomainNamesFile As String, _
                        ByVal iColToIndex As Int32, _
                        ByRef sCol() As String, _
                        ByRef sWholeLine() As String, _
                        ByRef iColLessPtr() As Int32, _
                        ByRef iColMorePtr() As Int32, _
                        ByRef iDomainNameCount As Integer, _
                        ByVal bToLowerCase As Boolean)
        Dim iLineCount As Int32 = i_CountLinesInFile(sDomainNamesFile, False) + 2

        ReDim sCol(iLineCount)
        ReDim sWholeLine(iLineCount)
        ReDim iColLessPtr(iLineCount)
        ReDim iColMorePtr(iLineCount)
        iDomainNameCount = 0

        Dim sInputLine As String, sBits() As String, i As Int32, iPtr As Int32
        Dim sr As New StreamReader(sDomainNamesFile)

        sInputLine = sr.ReadLine()
        Do While sInputLine IsNot Nothing
            If sInputLine <> "" Then
                sBits = sInputLine.Split(CChar(vbTab))
                If UBound(sBits) >= iColToIndex Then
                    If sBits(iColToIndex).IndexOf("*") < 0 Then
                        If bToLowerCase Then
                            sBits(iColToIndex) = sBits(iColToIndex).ToLower()
                        End If
                        sBits(iColToIndex) = sBits(iColToIndex).Trim()

                        Try
                            i = sBits(iColToIndex).IndexOf("://")
                            If i > 0 Then
                                sBits(iColToIndex) = sBits(iColToIndex).Substring(i + 3)
                            End If
                            i = sBits(iColToIndex).IndexOf("/")
                            If i > 0 Then
                                sBits(iColToIndex) = sBits(iColToIndex).Substring(0, i)
                            End If
                            i = sBits(iColToIndex).IndexOf(".")
                            If i = 0 Then
                                sBits(iColToIndex) = sBits(iColToIndex).Substring(1)
                            End If
                        Catch ex As Exception
                        End Try

                        iPtr = i_GetTriePositionForString(sBits(iColToIndex), sCol, iColLessPtr, iColMorePtr, iDomainNameCount, False)
                        sWholeLine(iPtr) = sInputLine
                    End If
                End If
            End If
            sInputLine = sr.ReadLine()
        Loop
        sr.Close()
    End Sub

    ''' <summary>
    ''' Each read goes into the current slot, and the slot advances only for kept lines, so blank or
    ''' rejected lines are overwritten by the next read. The final Nothing lands in the slot past
    ''' the last kept line, which is why the count is reduced by one afterwards.
    ''' </summary>
    Public Sub ReadFileLines(ByRef sInputFile As String, _
                             ByRef sLine() As String, _
                             ByRef iLineCount As Integer, _
                             Optional ByVal bDoiOnly As Boolean = False)
        Dim iPtr As Integer = i_CountLinesInFile(sInputFile, False) + 1
        ReDim sLine(iPtr)
        iLineCount = 1
        Dim sr As New StreamReader(sInputFile)
        sLine(iLineCount) = sr.ReadLine()
        Do While sLine(iLineCount) IsNot Nothing
            If sLine(iLineCount) <> "" Then
                ' In DOI mode a line is kept only if its first "/" is after position 0: "10.1/abc"
                ' is kept, while "xyz" and "/abc" are not.
                If (Not bDoiOnly) OrElse (sLine(iLineCount).IndexOf("/") > 0) Then
                    iLineCount = iLineCount + 1
                End If
            End If
            sLine(iLineCount) = sr.ReadLine()
        Loop
        iLineCount = iLineCount - 1
        sr.Close()
    End Sub


    Public Sub ReadAndStandardiseDois(ByRef sInputFile As String, _
                             ByRef sDoi() As String, _
                             ByRef iDoiCount As Integer)
        ' Cleaning runs after loading, over slots 1 to iDoiCount only.
        ReadFileLines(sInputFile, sDoi, iDoiCount, True)
        Dim i As Integer
        For i = 1 To iDoiCount
            sDoi(i) = s_CleanDoi(sDoi(i))
        Next
    End Sub

    ''' <summary>
    ''' The first line becomes sHeaders; later rows need at least four tab-separated fields, and
    ''' shorter rows are skipped without affecting iRowCount.
    ''' </summary>
    Public Sub ReadFileStringIntegerDoubleInteger( _
                          ByRef sInputFile As String, _
                          ByRef sHeaders() As String, _
                          ByRef sCol0() As String, _
                          ByRef iCol1() As Int32, _
                          ByRef fCol2() As Double, _
                          ByRef iCol3() As Int32, _
                          ByRef iRowCount As Int32)
        Dim iMax As Int32 = i_CountLinesInFile(sInputFile, False) + 1

        ReDim sCol0(iMax)
        ReDim iCol1(iMax)
        ReDim fCol2(iMax)
        ReDim iCol3(iMax)

        iRowCount = 0
        ' End stops the whole application after the message, not just this call.
        If Not File.Exists(sInputFile) Then
            MsgBox("File does not exist!" & vbCrLf & sInputFile)
            End
        End If
        Dim sr As New StreamReader(sInputFile)
        Dim sLine As String = sr.ReadLine()
        Dim sBits() As String
        If sLine IsNot Nothing Then
            sHeaders = sLine.Split(vbTab)
            sLine = sr.ReadLine()
        Else
            sHeaders = Nothing
        End If
        Do While sLine IsNot Nothing
            If sLine <> "" Then
                sBits = sLine.Split(vbTab)
                If UBound(sBits) >= 3 Then
                    iRowCount = iRowCount + 1
                    sCol0(iRowCount) = sBits(0)
                    ' Val reads the leading numeric part and gives 0 for text, and CInt rounds
                    ' half to even: "12.5" gives 12 and "abc" gives 0.
                    iCol1(iRowCount) = CInt(Val(sBits(1)))
                    fCol2(iRowCount) = Val(sBits(2))
                    iCol3(iRowCount) = CInt(Val(sBits(3)))
                End If
            End If
            sLine = sr.ReadLine
        Loop
        sr.Close()
    End Sub

    ''' <summary>
    ''' Same layout as the four-column reader but needs three fields per row.
    ''' </summary>
    Public Sub ReadFileStringIntegerDouble( _
                            ByRef sInputFile As String, _
                            ByRef sHeaders() As String, _
                            ByRef sCol0() As String, _
                            ByRef iCol1() As Int32, _
                            ByRef fCol2() As Double, _
                            ByRef iRowCount As Int32)
        Dim iMax As Int32 = i_CountLinesInFile(sInputFile, False) + 1

        ReDim sCol0(iMax)
        ReDim iCol1(iMax)
        ReDim fCol2(iMax)

        iRowCount = 0

        Dim sr As New StreamReader(sInputFile)
        Dim sLine As String = sr.ReadLine()
        Dim sBits() As String
        If sLine IsNot Nothing Then
            sHeaders = sLine.Split(vbTab)
            sLine = sr.ReadLine()
        Else
            sHeaders = Nothing
        End If
        Do While sLine IsNot Nothing
            If sLine <> "" Then
                sBits = sLine.Split(vbTab)
                If UBound(sBits) >= 2 Then
                    iRowCount = iRowCount + 1
                    sCol0(iRowCount) = sBits(0)
                    iCol1(iRowCount) = CInt(Val(sBits(1)))
                    fCol2(iRowCount) = Val(sBits(2))
                End If
            End If
            sLine = sr.ReadLine
        Loop
        sr.Close()
    End Sub


    ''' <summary>
    ''' Each non-empty row with enough fields has its key column normalised on the split copy, while
    ''' sWholeLine keeps the raw line. In DOI mode only CleanDoi is applied. Otherwise the steps run
    ''' as lowercase, word limit, punctuation removal, then trim. No header row is skipped.
    ''' </summary>
    Public Sub ReadFileAndIndexColumn( _
                            ByRef sInputFile As String, _
                            ByVal iColToIndex As Int32, _
                            ByRef sCol() As String, _
                            ByRef sWholeLine() As String, _
                            ByRef iColLessPtr() As Int32, _
                            ByRef iColMorePtr() As Int32, _
                            ByRef iLineCount As Integer, _
                            ByVal bToLowerCase As Boolean, _
                            ByVal bTrimColumns As Boolean, _
                            ByVal bStripPunctuation As Boolean, _
                            ByVal iMaxWordsToMatch As Integer, _
                            ByVal bColIsDoi As Boolean)

        Dim sInputLine As String, sBits() As String, iPtr As Integer
        Dim iFileLineCount As Int32 = i_CountLinesInFile(sInputFile, False) + 2

        ReDim sCol(iFileLineCount)
        ReDim sWholeLine(iFileLineCount)
        ReDim iColLessPtr(iFileLineCount)
        ReDim iColMorePtr(iFileLineCount)
        iLineCount = 0

        Dim sr As New StreamReader(sInputFile)

        sInputLine = sr.ReadLine()
        Do While sInputLine IsNot Nothing
            If sInputLine <> "" Then
                sBits = sInputLine.Split(CChar(vbTab))
                If UBound(sBits) >= iColToIndex Then
                    If bColIsDoi Then
                        CleanDoi(sBits(iColToIndex))
                    Else
                        If bToLowerCase Then
                            sBits(iColToIndex) = sBits(iColToIndex).ToLower()
                        End If
                        If iMaxWordsToMatch > 0 Then
                            TruncateToNWords(sBits(iColToIndex), iMaxWordsToMatch)
                        End If
                        If bStripPunctuation Then
                            PunctuationRemove(sBits(iColToIndex))
                        End If
                        If bTrimColumns Then
                            sBits(iColToIndex) = sBits(iColToIndex).Trim()
                        End If
                    End If
                    ' iLineCount is changed only by being passed ByRef to the helper; the method
                    ' itself just starts it at 0.
                    iPtr = i_GetTriePositionForString(sBits(iColToIndex), sCol, iColLessPtr, iColMorePtr, iLineCount, False)
                    sWholeLine(iPtr) = sInputLine
                End If
            End If
            sInputLine = sr.ReadLine()
        Loop
        sr.Close()
    End Sub

    Public Sub ReadFileAndIndexSortColumn( _
                                        ByRef sInputFile As String, _
                                        ByVal iColToIndex As Int32, _
                                        ByRef sCol() As String, _
                                        ByRef sWholeLine() As String, _
                                        ByRef iColLessPtr() As Int32, _
                                        ByRef iColMorePtr() As Int32, _
                                        ByRef iColIndex() As Int32, _
                                        ByRef iLineCount As Int32, _
                                        ByVal bToLowerCase As Boolean, _
                                        ByVal bTrimColumns As Boolean, _
                                        ByVal bColIsDoi As Boolean)
        ' Punctuation stripping is off and the word limit is 0 here.
        ReadFileAndIndexColumn(sInputFile, iColToIndex, sCol, sWholeLine, iColLessPtr, _
                    iColMorePtr, iLineCount, bToLowerCase, bTrimColumns, False, 0, bColIsDoi)

        ReDim iColIndex(iLineCount + 2)
        Dim i As Int32
        For i = 1 To iLineCount
            iColIndex(i) = i
        Next
        ' Starts from the identity index 1..iLineCount and hands it with sCol to
        ' QuickSortStringsViaIndex over that same range, leaving sCol itself unmoved.
        QuickSortStringsViaIndex(sCol, iColIndex, 1, iLineCount)
    End Sub

#End Region

#Region "Make list of files"

    ''' <summary>
    ''' Adds to the caller's array after the current iFileCount, so the caller must initialise both.
    ''' Files come before subfolders, in depth-first order, and slots past iFileCount are unused.
    ''' </summary>
    Public Sub MakeListOfFilesInFolderAndSubFolder( _
                            ByRef sInputFolder As String, _
                            ByRef sFileAndPath() As String, _
                            ByRef sPattern As String, _
                            ByRef iFileCount As Integer)
        Dim sFile As String
        Dim sFiles As String() = Directory.GetFiles(sInputFolder, sPattern)
        For Each sFile In sFiles
            iFileCount = iFileCount + 1
            ' Grows by doubling: with upper bound 10, the 11th file resizes the array to bound 22.
            If iFileCount > UBound(sFileAndPath) Then
                ReDim Preserve sFileAndPath(iFileCount * 2)
            End If
            sFileAndPath(iFileCount) = sFile
        Next
        Dim sSubFolder As String
        Dim sSubFolders As String() = Directory.GetDirectories(sInputFolder)
        For Each sSubFolder In sSubFolders
            MakeListOfFilesInFolderAndSubFolder(sSubFolder, sFileAndPath, sPattern, iFileCount)
        Next
    End Sub

#End Region

#Region "CSV and TXT conversions"

    ''' <summary>
    ''' Lines without a double quote, or every line when forced, have all commas turned into tabs.
    ''' Other lines go through the quote-aware converter, so a,"b,c",d becomes a, tab, b,c, tab, d
    ''' with the quotes dropped.
    ''' </summary>
    Public Sub ConvertCSVtoTabSeparated( _
                                    ByRef sInputFile As String, _
                                    ByVal bJustConvertCommasToTabs As Boolean, _
                                    ByRef sOutputFile As String)
        Dim sr As New StreamReader(sInputFile)
        Dim sw As New StreamWriter(sOutputFile)
        Dim sLine As String = sr.ReadLine()
        Do While sLine IsNot Nothing
            If (bJustConvertCommasToTabs OrElse InStr(sLine, """") = 0) Then
                sw.WriteLine(Replace(sLine, ",", vbTab))
            Else
                sw.WriteLine(s_CSVLineWtihQuotesConvertCommasToTabs(sLine, True))
            End If
            sLine = sr.ReadLine()
        Loop
        sr.Close()
        sw.Close()
    End Sub

    ''' <summary>
    ''' The header line only has tabs swapped for commas. Data columns flagged in bColIsText are
    ''' wrapped in double quotes, others have commas changed to periods, and columns past the
    ''' array's end count as unflagged. With {True, False}, x tab 1,5 tab y gives "x",1.5,y. Blank
    ''' lines are dropped.
    ''' </summary>
    Public Sub ConvertTabSeparatedToCSV( _
                            ByRef sInputFile As String, _
                            ByRef bColIsText() As Boolean, _
                            ByRef sOutputFile As String)
        Dim iMaxColToCheck As Int32 = -1
        If bColIsText IsNot Nothing Then
            iMaxColToCheck = UBound(bColIsText)
        End If
        Dim sr As New StreamReader(sInputFile)
        Dim sw As New StreamWriter(sOutputFile)
        Dim sLine As String = sr.ReadLine()
        Dim sBits() As String, i As Int32
        If sLine IsNot Nothing Then
            sw.WriteLine(sLine.Replace(vbTab, ","))
            sLine = sr.ReadLine()
        End If
        Do While sLine IsNot Nothing
            If sLine <> "" Then
                sBits = sLine.Split(CChar(vbTab))
                ' The bound test is evaluated first, so a Nothing flag array (bound -1) is never
                ' indexed.
                If 0 <= iMaxColToCheck AndAlso bColIsText(0) Then
                    sw.Write("""" & sBits(0) & """")
                Else
                    sw.Write(sBits(0))
                End If
                For i = 1 To UBound(sBits)
                    If i <= iMaxColToCheck AndAlso bColIsText(i) Then
                        sw.Write(",""" & sBits(i) & """")
                    Else
                        If sBits(i).IndexOf(",") >= 0 Then
                            sBits(i) = sBits(i).Replace(",", ".")
                        End If
                        sw.Write("," & sBits(i))
                    End If
                Next
                sw.WriteLine()
            End If
            sLine = sr.ReadLine()
        Loop
        sr.Close()
        sw.Close()
    End Sub

    ''' <summary>
    ''' Walks the line with 1-based InStr/Mid. Commas outside quotes become tabs, commas inside are
    ''' kept, quote characters are dropped, and a doubled quote inside quotes becomes one quote. For
    ''' x,"a,""b""",y the result is x, tab, a,"b", tab, y. An empty line returns Nothing.
    ''' </summary>
    Public Function s_CSVLineWtihQuotesConvertCommasToTabs( _
                                    ByRef sLine As String, _
                                    ByVal bDealWithEscapedQuotes As Boolean) As String

        '' Horrendous code to handle what MS calls CSV files
        Static QUOTE_PLACEHOLDER As String = ")$%a#("

        Dim iLineLength As Int32
        If bDealWithEscapedQuotes Then
            ' Looping removes every backslash pair, including runs such as four backslashes.
            Do While sLine.IndexOf("\\") >= 0
                sLine = sLine.Replace("\\", "")
            Loop
        End If
        If bDealWithEscapedQuotes AndAlso sLine.IndexOf("\'") >= 0 Then
            sLine = sLine.Replace("\'", QUOTE_PLACEHOLDER)
        Else
            ' The flag is cleared when no \' exists, so the restore step after the loop is
            ' skipped.
            bDealWithEscapedQuotes = False
        End If

        '' Get the length of the original CSV line.
        iLineLength = Len(sLine)
        Dim sOutputLine As String

        Dim iPos As Int32 = 1
        Dim bInQuotes As Boolean = False
        Dim iQuoteCount As Int32

        Do While iPos <= iLineLength
            '' Get the next quote.
            Dim iNextQuote As Int32 = InStr( _
                Mid$(sLine, iPos, iLineLength - iPos + 1), _
                """")

            '' Note the position of the next quote.
            If iNextQuote = 1 Then
                '' Process quote.
                If iPos < iLineLength Then
                    '' See if the next character is also a quote.
                    If Mid$(sLine, iPos, 2) = "" & """" & "" & """" And bInQuotes Then
                        '' Convert
                        '' "" -> "
                        sOutputLine = sOutputLine & """"
                        iPos = iPos + 2
                    Else
                        '' Toggle inside quotes variable and move to next character.
                        iQuoteCount = iQuoteCount + 1
                        ' Quotes pair up by count: the first opens a quoted run and the second
                        ' closes it and resets the count. A quote that is the last character is
                        ' skipped without toggling.
                        If iQuoteCount = 2 Then
                            bInQuotes = False
                            iQuoteCount = 0
                        Else
                            bInQuotes = True
                        End If
                        iPos = iPos + 1
                    End If
                Else
                    '' Move to next character.
                    iPos = iPos + 1
                End If

            ElseIf iNextQuote > 1 Then
                '' Process characters up to the next quote.
                If bInQuotes Then
                    '' Copy these characters.
                    sOutputLine = sOutputLine & _
                        Mid$(sLine, iPos, iNextQuote - 1)
                Else
                    '' Convert commas to tabs.
                    sOutputLine = sOutputLine & Replace( _
                        Mid$(sLine, iPos, iNextQuote - 1), _
                        ",", vbTab)
                End If

                '' Move to the next quote.
                iPos = iPos + (iNextQuote - 1)

            ElseIf iNextQuote = 0 Then
                '' Process the rest of the line.
                sOutputLine = sOutputLine & Replace( _
                    Mid$(sLine, iPos, (iLineLength - iPos + 1)), _
                    ",", vbTab)

                '' Move to the end of the line.
                iPos = iLineLength + 1
            End If
        Loop

        If bDealWithEscapedQuotes Then
            sOutputLine = sOutputLine.Replace(QUOTE_PLACEHOLDER, "'")
            ' sLine is ByRef, so the caller's variable keeps the backslash-pair removal; only the
            ' \' escapes are put back, while the output holds a plain apostrophe.
            sLine = sLine.Replace(QUOTE_PLACEHOLDER, "\'")
        End If
        Return sOutputLine
    End Function

    ''' <summary>
    ''' Tracks open or closed double quotes across lines. When a line ends inside an open quote it
    ''' is written followed by a space instead of a line break, so a,"x followed by y",b becomes
    ''' a,"x y",b.
    ''' </summary>
    Public Sub ReplaceCrLfWithSpaceInsideDoubleQuotes( _
                   ByRef sInFile As String, ByRef sOutFile As String)
        Dim srRead As StreamReader = New StreamReader(sInFile)
        Dim swWrite As StreamWriter = New StreamWriter(sOutFile)
        Dim i As Int32
        Dim bWithinDoubleQuotes As Boolean = False
        Dim sReadLine As String = srRead.ReadLine()
        Dim sChar As String
        Do While sReadLine IsNot Nothing
            For i = 0 To sReadLine.Length - 1
                sChar = sReadLine.Substring(i, 1)
                If sChar = """" Then
                    ' A quote preceded by a backslash does not toggle the state; a doubled quote
                    ' toggles twice and leaves it unchanged.
                    If i = 0 OrElse Not (sReadLine.Substring(i - 1, 1) = "\") Then
                        bWithinDoubleQuotes = Not bWithinDoubleQuotes
                    End If
                End If
            Next
            ' If the quotes never close, the rest of the file is joined onto one line and the
            ' output ends without a final line break.
            If bWithinDoubleQuotes Then
                swWrite.Write(sReadLine & " ")
            Else
                swWrite.WriteLine(sReadLine)
            End If
            sReadLine = srRead.ReadLine()
        Loop
        srRead.Close()
        swWrite.Close()
    End Sub

#End Region

End Module
