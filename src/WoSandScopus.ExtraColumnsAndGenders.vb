' Holds file utilities for tab-separated result files. They list files whose names match method,
' UoA and panel fragments, and average actual and predicted scores per group. They gather top-N
' chi-square rows into one table per folder, append extra columns line by line from matching
' files, and add gender codes to author first names. Each "folder and subfolder" routine calls a
' per-folder routine, which calls a per-file routine. The per-folder confirmation routines keep a
' Static flag, so the user is asked only once per process. The per-file rewriters rename the
' original first and then write a new file under the original name.
Option Strict Off
Option Explicit On
Imports System.Runtime.InteropServices
Imports VB = Microsoft.VisualBasic
Imports System.Math
Imports System.IO
Partial Module WoSandScopus

    ''' <summary>
    ''' Builds the list in two passes over the same directory listing. The first pass counts the
    ''' matches so the output array can be sized exactly, and the second pass fills it. A file is
    ''' kept only if its name contains "_" &amp; sAiMethod &amp; " ". When iUoA is nonzero it must
    ''' also contain "Title-&lt;iUoA&gt;-20", and when iPanel is nonzero it must contain "Title-"
    ''' &amp; s_RefPanel(iPanel) &amp; "-20". For example, method "X" and UoA 4 require both "_X "
    ''' and "Title-4-20".
    ''' </summary>
    Private Sub RutraActualPredictedFilesList(ByRef sScopusRutraComboFolder As String, ByRef sFileNameEnding As String, ByVal iUoA As Integer,
                                                ByVal iPanel As Integer, ByRef sAiMethod As String,
                                              ByRef sScopusAiActualVsPredictedSummaryFile() As String)

        ' sFileNameEnding is used as a Directory.GetFiles search pattern, so it may hold
        ' wildcards.
        Dim sScopusAiActualVsPredictedFile() As String = Directory.GetFiles(sScopusRutraComboFolder, sFileNameEnding)
        Dim iTerm As Integer = -1
        Dim i As Integer
        Dim sFileName, sUoAMatch, sLookFor1, sLookFor2 As String
        sLookFor1 = "_" & sAiMethod & " "
        sLookFor2 = "Title-" & CStr(iUoA) & "-20"
        sUoAMatch = "Title-" & s_RefPanel(iPanel) & "-20"
        For i = 0 To UBound(sScopusAiActualVsPredictedFile)
            sFileName = s_FileNameOfFile(sScopusAiActualVsPredictedFile(i))
            If sLookFor1 = "" OrElse sFileName.IndexOf(sLookFor1) >= 0 Then
                If iUoA = 0 OrElse sFileName.IndexOf(sLookFor2) >= 0 Then
                    If iPanel = 0 OrElse sFileName.IndexOf(sUoAMatch) >= 0 Then
                        iTerm += 1
                    End If
                End If
            End If
        Next i
        ' iTerm is still -1 when nothing matched, so the caller gets Nothing rather than an empty
        ' array.
        If iTerm < 0 Then
            sScopusAiActualVsPredictedSummaryFile = Nothing
        Else
            ReDim sScopusAiActualVsPredictedSummaryFile(iTerm)
            iTerm = -1
            ' The tests here must stay identical to the counting pass above; otherwise the index
            ' would run past the array sized from that count.
            For i = 0 To UBound(sScopusAiActualVsPredictedFile)
                sFileName = s_FileNameOfFile(sScopusAiActualVsPredictedFile(i))
                If sLookFor1 = "" OrElse sFileName.IndexOf(sLookFor1) >= 0 Then
                    If iUoA = 0 OrElse sFileName.IndexOf(sLookFor2) >= 0 Then
                        If iPanel = 0 OrElse sFileName.IndexOf(sUoAMatch) >= 0 Then
                            iTerm += 1
                            sScopusAiActualVsPredictedSummaryFile(iTerm) = sScopusAiActualVsPredictedFile(i)
                        End If
                    End If
                End If
            Next i
        End If

    End Sub

    ''' <summary>
    ''' Sums per group across every file whose bUseFile entry is True, so bUseFile must be at least
    ''' as long as the file array. In each file the first line is skipped as a header. Every later
    ''' row with at least five tab fields adds column 2 to the article count and columns 3 and 4 to
    ''' the actual and predicted totals, keyed by the column 0 text. The output gives each group's
    ''' totals divided by its summed article count.
    ''' </summary>
    Private Sub ScopusAiActualVsPredictedFileAggregate(ByRef sScopusAiActualVsPredictedSummaryFile() As String, ByRef bUseFile() As Boolean, ByRef sSaveFile As String)
        ' Starting capacity of the six parallel arrays; it doubles whenever the number of groups
        ' reaches it, for example from 1000 to 2000.
        Dim iTerm As Integer = 1000
        Dim sGrouping(iTerm) As String
        Dim iNext(iTerm) As Integer
        Dim iPrevious(iTerm) As Integer
        Dim iFileTerms As Integer
        Dim iArticlesInPrediction(iTerm) As Integer
        Dim iActualTotal(iTerm), iPredictedTotal(iTerm) As Double
        Dim dActualAverage, dPredictedAverage As Double
        Dim i, iPosition As Integer
        Dim oReadFile As StreamReader
        Dim sLine As String
        Dim sLineSplit() As String
        Dim oWriteFile As StreamWriter
        For i = 0 To UBound(sScopusAiActualVsPredictedSummaryFile)
            If bUseFile(i) Then
                oReadFile = New StreamReader(sScopusAiActualVsPredictedSummaryFile(i))
                sLine = oReadFile.ReadLine
                If sLine IsNot Nothing Then
                    sLine = oReadFile.ReadLine
                End If
                Do While sLine IsNot Nothing
                    sLineSplit = sLine.Split(Chr(9))
                    If UBound(sLineSplit) >= 4 Then
                        ' The growth check runs before the lookup so that a group added by this
                        ' row still has a slot.
                        If iFileTerms = iTerm Then
                            iTerm = iTerm * 2
                            ReDim Preserve sGrouping(iTerm)
                            ReDim Preserve iNext(iTerm)
                            ReDim Preserve iPrevious(iTerm)
                            ReDim Preserve iArticlesInPrediction(iTerm)
                            ReDim Preserve iActualTotal(iTerm)
                            ReDim Preserve iPredictedTotal(iTerm)
                        End If
                        ' The returned position indexes all the parallel arrays, and the output
                        ' loop later reads positions 1 to iFileTerms.
                        iPosition = i_GetTriePositionForString(sLineSplit(0), sGrouping, iNext, iPrevious, iFileTerms, False)
                        ' Val yields 0 for text that does not start with a number, so malformed
                        ' cells add nothing.
                        iArticlesInPrediction(iPosition) += Val(sLineSplit(2))
                        iActualTotal(iPosition) += Val(sLineSplit(3))
                        iPredictedTotal(iPosition) += Val(sLineSplit(4))
                    End If
                    sLine = oReadFile.ReadLine
                Loop
                oReadFile.Close()
            End If
        Next i
        oWriteFile = New StreamWriter(sSaveFile)
        oWriteFile.WriteLine("Group" & vbTab & "Articles" & vbTab & "Actual score average" _
                             & vbTab & "Predicted score average" & vbTab & "Prediction gain average")
        For i = 1 To iFileTerms
            ' Worked example: two rows of one group with articles 10 and 30, actual totals 20 and
            ' 30, and predicted totals 25 and 35. They give an actual average of 50/40 = 1.25, a
            ' predicted average of 60/40 = 1.5 and a gain of 0.25. A group with zero articles
            ' yields Double NaN or infinity, not an exception.
            dActualAverage = iActualTotal(i) / iArticlesInPrediction(i)
            dPredictedAverage = iPredictedTotal(i) / iArticlesInPrediction(i)
            oWriteFile.WriteLine(sGrouping(i) & vbTab & CStr(iArticlesInPrediction(i)) _
                                 & vbTab & Format(dActualAverage, "0.000000") _
                                 & vbTab & Format(dPredictedAverage, "0.000000") _
                                 & vbTab & Format(dPredictedAverage - dActualAverage, "0.000000"))
        Next i
        oWriteFile.Close()

    End Sub

    ''' <summary>
    ''' Recurses depth first. The current folder is summarised before each subfolder, so every
    ''' folder at any depth gets its own summary file.
    ''' </summary>
    Public Sub ScopusApiSummariseTopNChisquareFilesInFolderAndAllSubfolders(ByRef sScopusFilesFolder As String,
                                                                            ByRef sFilenamePattern As String,
                                                                ByVal iTermsMax As Integer,
                                                                ByRef frmSearch As Search)

        ScopusApiSummariseTopNChisquareFilesInFolder(sScopusFilesFolder, sFilenamePattern, iTermsMax, frmSearch)

        LookBusyAgain(sScopusFilesFolder, frmSearch, 0, 0)
        Dim sSubFolders() As String = Directory.GetDirectories(sScopusFilesFolder)
        Dim i As Integer
        For i = 0 To UBound(sSubFolders)
            ScopusApiSummariseTopNChisquareFilesInFolderAndAllSubfolders(sSubFolders(i), sFilenamePattern, iTermsMax, frmSearch)
        Next i

    End Sub


    ''' <summary>
    ''' Writes one table per folder, and only when at least one file matches. Each input file
    ''' becomes one output row. That row holds the file name, then the second field of up to
    ''' iTermsMax data rows, then the annotator text from the file's second line, then the remainder
    ''' of each of those data rows after its first tab.
    ''' </summary>
    Public Sub ScopusApiSummariseTopNChisquareFilesInFolder(ByRef sScopusFilesFolder As String,
                                                            ByRef sFilenamePattern As String,
                                                            ByVal iTermsMax As Integer,
                                                            ByRef frmSearch As Search)

        Dim sScopusFiles() As String = Directory.GetFiles(sScopusFilesFolder, sFilenamePattern)
        If UBound(sScopusFiles) < 0 Then Exit Sub
        Dim iTerm As Integer
        Dim oWriteFile As StreamWriter = New StreamWriter(sScopusFilesFolder & "\Chi squared all top " & CStr(iTermsMax) & ".txt")
        oWriteFile.Write("File")
        Dim oReadFile As StreamReader
        Dim sLine As String
        Dim sLineSplit() As String
        Dim sAnnotator As String
        For iTerm = 1 To iTermsMax
            oWriteFile.Write(vbTab & "Term" & CStr(iTerm))
        Next iTerm
        ' The "1", "2" and "3" headings sit above the annotator columns. The per-term block that
        ' follows has five headings, because each appended row remainder is expected to carry that
        ' many tab-separated fields.
        oWriteFile.Write(vbTab & "1" & vbTab & "2" & vbTab & "3")
        For iTerm = 1 To iTermsMax
            oWriteFile.Write(vbTab & "Term" & CStr(iTerm) & vbTab & "chisq" & vbTab & "1" & vbTab & "2" & vbTab & "3")
        Next iTerm
        oWriteFile.WriteLine()
        For i As Integer = 0 To UBound(sScopusFiles)
            oReadFile = New StreamReader(sScopusFiles(i))
            iTerm = 0
            sAnnotator = ""
            oWriteFile.Write(s_FileNameOfFile(sScopusFiles(i)))

            ' The first line is skipped as a header, and the second line supplies the annotator
            ' text.
            sLine = oReadFile.ReadLine
            If sLine IsNot Nothing Then
                sLine = oReadFile.ReadLine
            End If
            If sLine IsNot Nothing Then
                Try
                    ' Adding 2 keeps the tab after "NA", so the annotator text starts with a field
                    ' separator. If the marker is absent, LastIndexOf gives -1 and only the first
                    ' character is dropped. On an empty line Substring throws, and the catch
                    ' leaves the text blank.
                    sAnnotator = sLine.Substring(sLine.LastIndexOf("NA" & vbTab) + 2)
                Catch ex As Exception
                    'Do nothing - keep sAnnotator as ""

                End Try
                sLine = oReadFile.ReadLine
            End If
            Do While sLine IsNot Nothing
                sLineSplit = sLine.Split(Chr(9))
                If UBound(sLineSplit) >= 3 Then
                    iTerm += 1
                    oWriteFile.Write(vbTab & sLineSplit(1))
                    ' A row with at least four fields always has a tab, and taking the substring
                    ' from the tab keeps the leading separator for the appended columns.
                    sAnnotator &= sLine.Substring(sLine.IndexOf(vbTab))
                End If
                ' Stops reading once iTermsMax qualifying rows have been taken, so later rows are
                ' ignored.
                If iTerm = iTermsMax Then Exit Do
                sLine = oReadFile.ReadLine
            Loop
            oWriteFile.WriteLine(sAnnotator)
            oReadFile.Close()
            Application.DoEvents()
        Next i
        oWriteFile.Close()

    End Sub

    ''' <summary>
    ''' The marker file in the top folder guards against adding the columns twice. Any answer other
    ''' than Yes cancels. Only the top folder and its immediate subfolders are processed, and
    ''' negative single values are always replaced by zero here.
    ''' </summary>
    Public Sub ScopusApiAddExtraColumnsToScopusAiFilesInFolderAndSubfolder(ByRef sScopusFilesFolder As String,
                                         ByRef sFilenamePattern As String,
                                         ByRef frmSearch As Search)

        Dim sSearchResultsFile As String = sScopusFilesFolder & "\Readability or other added to files"
        If File.Exists(sSearchResultsFile) AndAlso MsgBox("Looks like readability or other columns have already been added! Do it anyway?", vbYesNoCancel, sSearchResultsFile) <> vbYes Then Exit Sub
        Dim bChangeNegativeInExtraColumnToZero As Boolean = True
        ScopusApiAddExtraColumnsToScopusAiFilesInFolder(sScopusFilesFolder, sFilenamePattern, bChangeNegativeInExtraColumnToZero, frmSearch)
        Dim sSubFolders() As String = Directory.GetDirectories(sScopusFilesFolder)
        Dim i As Integer
        For i = 0 To UBound(sSubFolders)
            ScopusApiAddExtraColumnsToScopusAiFilesInFolder(sSubFolders(i), sFilenamePattern, bChangeNegativeInExtraColumnToZero, frmSearch)
        Next i

        ' The marker is written only after all folders are done, to the same path whose existence
        ' is checked at the start.
        SaveTextToFile("Readability or other added with pattern" & sFilenamePattern, sSearchResultsFile, False)

    End Sub

    ''' <summary>
    ''' Each file matching the pattern is treated as the extra-columns file, and the main file it
    ''' extends is named by s_ScopusFileMatchingExtension. The Static bUserOK flag survives between
    ''' calls for the life of the process, so only the very first file ever prompts. Answering No
    ''' ends the whole program through End.
    ''' </summary>
    Public Sub ScopusApiAddExtraColumnsToScopusAiFilesInFolder(ByRef sScopusFilesFolder As String,
                                             ByRef sFilenamePattern As String,
                                             ByVal bChangeNegativeInExtraColumnToZero As Boolean,
                                             ByRef frmSearch As Search)

        Static bUserOK As Boolean = False
        Dim sScopusFiles() As String
        sScopusFiles = Directory.GetFiles(sScopusFilesFolder, sFilenamePattern)

        Dim i As Integer
        For i = 0 To UBound(sScopusFiles)
            If Not bUserOK Then
                If MsgBox("About to add extra info from columns to" & vbCrLf _
                          & s_ScopusFileMatchingExtension(sScopusFiles(i), sFilenamePattern) _
                          & vbCrLf & "from" & vbCrLf & sScopusFiles(i) & vbCrLf & "Continue?",
                          vbYesNo) = vbNo Then
                    End
                Else
                    bUserOK = True
                End If
            End If
            ScopusApiAddExtraColumnsOneFile(s_ScopusFileMatchingExtension(sScopusFiles(i), sFilenamePattern), sScopusFiles(i),
                                            True, bChangeNegativeInExtraColumnToZero)
            LookBusyDoingArray(i, sScopusFiles, frmSearch)
        Next i

    End Sub

    ''' <summary>
    ''' Cuts the pattern length minus one from the end of the name, to allow for the leading
    ''' wildcard of the pattern. Example: pattern "*.extra" (7 characters) and file "a.txt.extra"
    ''' (11 characters) keep 11 - 7 + 1 = 5 characters, giving "a.txt".
    ''' </summary>
    Public Function s_ScopusFileMatchingExtension(ByRef sScopusFilenameWithExtension As String, ByRef sFilenamePattern As String) As String

        Return sScopusFilenameWithExtension.Substring(0, sScopusFilenameWithExtension.Length - sFilenamePattern.Length + 1)

    End Function

    ''' <summary>
    ''' Appends the text after the first tab of each extra-file line to the main-file line with the
    ''' same ordinal, counting only lines whose first tab is after position 0. The keys before the
    ''' first tab must match in order. Main-file lines without such a key are not written to the new
    ''' file. On a mismatch the program reports the line and ends, leaving the .bak copy and a
    ''' partly written file. When bDeleteAfter is set, the .bak and the extra file are deleted after
    ''' success.
    ''' </summary>
    Public Sub ScopusApiAddExtraColumnsOneFile(ByRef sScopusFile As String, ByRef sExtraColumnsFile As String, bDeleteAfter As Boolean,
                                               ByVal bChangeNegativeInExtraColumnToZero As Boolean)
        Dim sScopusFileWithoutExcelRowLimitSolution As String = sScopusFile & ".bak"
        Dim iLine As Integer = i_CountLinesInFile(sExtraColumnsFile, False)
        ' An extra file with fewer than two lines leaves the main file untouched.
        If iLine < 2 Then Exit Sub
        ' File.Move throws if the .bak name already exists, so a leftover backup from an earlier
        ' run stops the process here.
        File.Move(sScopusFile, sScopusFileWithoutExcelRowLimitSolution)
        Application.DoEvents()
        ' Sized to the line count of the extra file, with indices 1 to iLine used, so the extra
        ' file caps how many keyed lines can be matched.
        Dim sKeyExtra(iLine), sCountry(iLine) As String
        Dim oReadFile As StreamReader
        Dim oWriteFile As StreamWriter
        Dim sLine, sKey As String
        Dim iTab, iLineExtra, iLineScopus As Integer
        oReadFile = New StreamReader(sExtraColumnsFile)
        sLine = oReadFile.ReadLine
        Do While sLine IsNot Nothing
            iTab = sLine.IndexOf(vbTab)
            If iTab > 0 Then
                iLineExtra += 1
                sKeyExtra(iLineExtra) = sLine.Substring(0, iTab)
                sCountry(iLineExtra) = sLine.Substring(iTab + 1)
                ' A value with a minus sign but no further tab becomes "0", so "-3" turns into "0"
                ' while "-1<tab>2" is kept as it is.
                If bChangeNegativeInExtraColumnToZero AndAlso sCountry(iLineExtra).IndexOf("-") >= 0 AndAlso sCountry(iLineExtra).IndexOf(vbTab) < 0 Then sCountry(iLineExtra) = "0"
            End If
            sLine = oReadFile.ReadLine
        Loop
        oReadFile.Close()
        Application.DoEvents()
        oReadFile = New StreamReader(sScopusFileWithoutExcelRowLimitSolution)
        oWriteFile = New StreamWriter(sScopusFile)
        sLine = oReadFile.ReadLine
        Do While sLine IsNot Nothing
            iTab = sLine.IndexOf(vbTab)
            If iTab > 0 Then
                sKey = sLine.Substring(0, iTab)
                iLineScopus += 1
                If sKey = sKeyExtra(iLineScopus) Then
                    oWriteFile.WriteLine(sLine & vbTab & sCountry(iLineScopus))
                Else
                    MsgBox("File mismatch!" & sScopusFile & vbCrLf & sExtraColumnsFile & vbCrLf & "At line" _
                           & CStr(iLineScopus) & " with " & vbCrLf & sKey & " <>" & vbCrLf & sKeyExtra(iLineScopus))
                    oReadFile.Close() : oWriteFile.Close() : End
                End If
            End If
            sLine = oReadFile.ReadLine
        Loop
        oReadFile.Close() : oWriteFile.Close()
        Application.DoEvents()
        If bDeleteAfter Then
            File.Delete(sScopusFileWithoutExcelRowLimitSolution)
            File.Delete(sExtraColumnsFile)
        End If

    End Sub

    ''' <summary>
    ''' Loads the gender data once from sGenderFilesFolder and reuses that one Gender instance for
    ''' the top folder and its immediate subfolders. A marker file in the top folder guards against
    ''' repeating the run, and any answer other than Yes cancels.
    ''' </summary>
    Public Sub ScopusApiAnnotateFirstNamesWithGendersAllFilesInFolderAndSubfolder(ByRef sScopusFilesFolder As String,
                                             ByRef sFilenamePattern As String,
                                             ByRef sGenderFilesFolder As String,
                                             iCountryCol As Integer, iAuthorFirstNameCol As Integer,
                                             ByRef frmSearch As Search)
        Dim sSearchResultsFile As String = sScopusFilesFolder & "\gender added to files"
        If File.Exists(sSearchResultsFile) AndAlso MsgBox("Looks like gender is already done! Do it anyway?",
                                                                    vbYesNoCancel) <> vbYes Then Exit Sub
        Dim cGender As Gender
        Dim sSubFolders() As String
        LookBusyAgain("Loading genders...", frmSearch, 0, 0)
        cGender = New Gender(sGenderFilesFolder)
        LookBusyAgain(CStr(cGender.i_Countries) & " countries' genders loaded", frmSearch, 0, 0)
        ScopusApiAnnotateFirstNamesWithGendersAllFilesInFolder(sScopusFilesFolder, sFilenamePattern, cGender,
                                                               iCountryCol, iAuthorFirstNameCol, frmSearch)
        sSubFolders = Directory.GetDirectories(sScopusFilesFolder)
        Dim i As Integer
        For i = 0 To UBound(sSubFolders)
            ScopusApiAnnotateFirstNamesWithGendersAllFilesInFolder(sSubFolders(i), sFilenamePattern, cGender,
                                                                   iCountryCol, iAuthorFirstNameCol, frmSearch)
        Next i
        SaveTextToFile("Gender added", sSearchResultsFile, False)

    End Sub

    ''' <summary>
    ''' Uses the same once-per-process confirmation as the extra-columns routine, but with its own
    ''' Static flag. Answering No ends the program.
    ''' </summary>
    Public Sub ScopusApiAnnotateFirstNamesWithGendersAllFilesInFolder(ByRef sScopusFilesFolder As String,
                                             ByRef sFilenamePattern As String, ByRef cGender As Gender,
                                             iCountryCol As Integer, iAuthorFirstNameCol As Integer,
                                             ByRef frmSearch As Search)
        Static bUserOK As Boolean = False
        Dim sScopusFiles() As String
        sScopusFiles = Directory.GetFiles(sScopusFilesFolder, sFilenamePattern)

        Dim i As Integer
        For i = 0 To UBound(sScopusFiles)
            If Not bUserOK Then
                If MsgBox("About to add gender to" & vbCrLf & sScopusFiles(i) & vbCrLf _
                          & "Continue?", vbYesNo) = vbNo Then
                    End
                Else
                    bUserOK = True
                End If
            End If
            ScopusApiAnnotateFirstNamesWithGendersOneFile(sScopusFiles(i), cGender, iCountryCol, iAuthorFirstNameCol)
            LookBusyDoingArray(i, sScopusFiles, frmSearch)
        Next i

    End Sub

    ''' <summary>
    ''' Picks the first usable given name. Input under 3 characters gives "". With no space, or a
    ''' leading space, the whole text is returned. If the first space is at index 1 or 2 and at
    ''' least three characters follow it, the leading initial is skipped: "J. Robert" gives
    ''' "Robert". Otherwise the text before the space is kept: "Anna M." gives "Anna" and "A. Li"
    ''' gives "A.".
    ''' </summary>
    Public Function s_ScopusFirstFullFirstName(ByRef sScopusFirstNameSegment As String) As String
        If sScopusFirstNameSegment Is Nothing OrElse sScopusFirstNameSegment.Length < 3 Then Return ""
        Dim iSpace As Integer = sScopusFirstNameSegment.IndexOf(" ")
        If iSpace <= 0 Then Return sScopusFirstNameSegment
        If iSpace < 3 AndAlso iSpace < sScopusFirstNameSegment.Length - 3 Then
            Return sScopusFirstNameSegment.Substring(iSpace + 1)
        Else
            Return sScopusFirstNameSegment.Substring(0, iSpace)
        End If

    End Function

    ''' <summary>
    ''' Returns the text before the first "|". Input under 3 characters gives "", and a string with
    ''' no pipe or a pipe at the start is returned whole.
    ''' </summary>
    Public Function s_ScopusFirstAuthorCountryAffiliation(ByRef sAuthorCountrySet As String) As String

        If sAuthorCountrySet Is Nothing OrElse sAuthorCountrySet.Length < 3 Then Return ""
        Dim iPipe As Integer = sAuthorCountrySet.IndexOf("|")
        If iPipe <= 0 Then Return sAuthorCountrySet Else Return sAuthorCountrySet.Substring(0, iPipe)

    End Function

    ''' <summary>
    ''' Requires a non-Nothing string. Trims the name and cuts it at its first inner space, then
    ''' strips dots from both ends. It blanks the name if a dot remains inside or fewer than two
    ''' characters are left. For example, " Maria J. " becomes "Maria", and "J.-P." becomes "J.-P",
    ''' which is then blanked.
    ''' </summary>
    Public Sub ScopusFirstNameStandardise(ByRef sFirstNameOnly As String)

        If sFirstNameOnly.IndexOf(" ") >= 0 Then
            sFirstNameOnly = sFirstNameOnly.Trim
            Dim iSpace As Integer = sFirstNameOnly.IndexOf(" ")
            If iSpace > 0 Then
                sFirstNameOnly = sFirstNameOnly.Substring(0, iSpace)
            End If
        End If
        If sFirstNameOnly.IndexOf(".") >= 0 Then
            sFirstNameOnly = sFirstNameOnly.Trim("."c)
        End If
        If sFirstNameOnly.IndexOf(".") >= 0 Then
            sFirstNameOnly = ""
        End If
        If sFirstNameOnly.Length < 2 Then sFirstNameOnly = ""   'a single initial

    End Sub

    ''' <summary>
    ''' Usually returns the first word. When that word is at most 6 characters, at least three
    ''' characters follow the space, and the word is a listed particle (any case), the second word
    ''' is kept too. A third word is added when the second is der/den/la/de/'t and the third has no
    ''' dot. Examples: "van der Berg J." gives "van der Berg", "de Souza A." gives "de Souza" and
    ''' "Smith J." gives "Smith".
    ''' </summary>
    Public Function s_ScopusLastNameFromLastNameAndInitials(ByRef sScopusLastNameSegment As String) As String
        If sScopusLastNameSegment Is Nothing OrElse sScopusLastNameSegment.Length = 0 Then Return ""
        Dim iSpace As Integer = sScopusLastNameSegment.IndexOf(" ")
        If iSpace <= 0 Then Return sScopusLastNameSegment
        'iSpace > 0
        If iSpace <= 6 AndAlso iSpace < sScopusLastNameSegment.Length - 3 Then
            Select Case sScopusLastNameSegment.Substring(0, iSpace).ToLower
                'Reference: https://en.wikipedia.org/wiki/Given_name_and_family_name
                Case "de", "di", "du", "des", "del", "der", "el", "al",
                     "af", "aw", "op", "ten", "von", "van", "vanden", "vander", "zu",
                     "bin", "ibn", "binti", "bint", "binte"
                    'If sScopusLastNameSegment contains three names, preserve them all
                    Dim sNames() As String = sScopusLastNameSegment.Split(" "c)
                    Select Case sNames(1).ToLower  'VB array index starts at zero
                        Case "der", "den", "la", "de", "'t"
                            If UBound(sNames) >= 2 AndAlso sNames(2).IndexOf(".") < 0 Then
                                'two proper names with a preposition.
                                Return sNames(0) & " " & sNames(1) & " " & sNames(2)
                            Else
                                Return sNames(0) & " " & sNames(1)
                            End If
                        Case Else
                            Return sNames(0) & " " & sNames(1)
                    End Select
                Case Else
                    Return sScopusLastNameSegment.Substring(0, iSpace)
            End Select
        Else
            Return sScopusLastNameSegment.Substring(0, iSpace)
        End If
    End Function

    ''' <summary>
    ''' Keeps only the text before the first hyphen, so "Garcia-Lopez" becomes "Garcia". The
    ''' exception is a first part of "al" in any case: "Al-Sayed" stays whole. A leading hyphen
    ''' leaves an empty name.
    ''' </summary>
    Public Sub RetainOnlyFirstPartOfHyphenatedName(ByRef sName As String)
        If sName Is Nothing OrElse sName.Length = 0 Then Exit Sub
        Dim iHyphen As Integer = sName.IndexOf("-")
        If iHyphen < 0 Then Exit Sub
        Dim sFirstName As String = sName.Substring(0, iHyphen)
        Select Case sFirstName.ToLower
            ' The retainers are:
            'Al-
            Case "al"
                Exit Sub
            Case Else
        End Select
        sName = sFirstName

    End Sub

    ''' <summary>
    ''' Rewrites the file in place through a "temp"-suffixed copy, passing the header line through
    ''' unchanged. In each row, the pipe-separated name and country lists are paired by position.
    ''' Each name longer than 2 characters whose country is longer than 1 character is looked up,
    ''' and any non-empty result is appended to that name. A row is rebuilt only if at least one
    ''' name was annotated; otherwise the original line is written.
    ''' </summary>
    Public Sub ScopusApiAnnotateFirstNamesWithGendersOneFile(ByRef sFilename As String, ByRef cGender As Gender,
                                                             iCountryCol As Integer, iAuthorFirstNameCol As Integer)
        Dim iLastColumn As Integer = Max(iCountryCol, iAuthorFirstNameCol)
        Dim iNameSets, iFirstAuthorName As Integer
        Dim sGender As String
        Dim bAnnotated As Boolean
        Dim sWriteFilename As String = sFilename & "temp"
        File.Move(sFilename, sWriteFilename)
        Application.DoEvents()
        Dim oReadFile As New StreamReader(sWriteFilename)
        Dim oWriteFile As New StreamWriter(sFilename)
        Dim sLineSplit(), sSets(), sCountries() As String
        Dim sLine As String = oReadFile.ReadLine
        If sLine IsNot Nothing Then
            oWriteFile.WriteLine(sLine)
            sLine = oReadFile.ReadLine
        End If
        Do While sLine IsNot Nothing
            sLineSplit = sLine.Split(Chr(9))
            bAnnotated = False
            ' Rows too short to hold both columns, or with either column empty, are copied
            ' unchanged.
            If UBound(sLineSplit) >= iLastColumn Then
                If sLineSplit(iAuthorFirstNameCol) <> "" AndAlso sLineSplit(iCountryCol) <> "" Then
                    sSets = sLineSplit(iAuthorFirstNameCol).Split("|"c)
                    sCountries = sLineSplit(iCountryCol).Split("|"c)
                    ' Pairs only as far as the shorter list. For example, 3 names and 2 countries
                    ' look up just the first 2 names, and the third name is kept as it is.
                    iNameSets = Min(UBound(sSets), UBound(sCountries))
                    For iFirstAuthorName = 0 To iNameSets
                        If sSets(iFirstAuthorName).Length > 2 _
                                    AndAlso sCountries(iFirstAuthorName).Length > 1 Then
                            ' Anything from the first " [" onward is dropped before the lookup.
                            ' That stripped form reaches the output only when some name in the
                            ' same row is annotated.
                            Dim iSpace As Integer = sSets(iFirstAuthorName).IndexOf(" [")
                            If iSpace > 0 Then
                                sSets(iFirstAuthorName) = sSets(iFirstAuthorName).Substring(0, iSpace)
                            End If
                            iSpace = sSets(iFirstAuthorName).IndexOf(" ")
                            If iSpace > 0 Then
                                ' Names that contain a space are first reduced to one given name,
                                ' so that an initial such as "J. Robert" is looked up as "Robert".
                                sGender = cGender.s_GenderCodeInBrackets(s_ScopusFirstFullFirstName(sSets(iFirstAuthorName)), sCountries(iFirstAuthorName))
                            Else
                                sGender = cGender.s_GenderCodeInBrackets(sSets(iFirstAuthorName), sCountries(iFirstAuthorName))
                            End If
                            If sGender <> "" Then
                                sSets(iFirstAuthorName) &= sGender
                                bAnnotated = True
                            End If
                        End If
                    Next iFirstAuthorName
                End If
            End If
            If bAnnotated Then
                ' The name list is joined back with pipes in its original order, and that column
                ' is replaced before the row is written as tab-separated fields.
                sLineSplit(iAuthorFirstNameCol) = s_ConvertArrayToList(sSets, 0, UBound(sSets), "|")
                WriteArrayToTabSeparatedFile(sLineSplit, oWriteFile)
            Else
                oWriteFile.WriteLine(sLine)
            End If
            sLine = oReadFile.ReadLine
        Loop
        oWriteFile.Close()
        oReadFile.Close()
        Application.DoEvents()
        ' The temp copy is deleted only when the rewritten file exists under the original name.
        If File.Exists(sFilename) Then File.Delete(sWriteFilename)

    End Sub

End Module
