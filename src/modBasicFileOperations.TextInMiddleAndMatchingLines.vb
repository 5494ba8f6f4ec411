Option Strict Off
Option Explicit On
Imports System.Text
Imports System.IO
Partial Module modBasicFileOperations
    Function i_OrderArrayToWidelySpaceElements(ByRef sArray() As String,
                                               ByVal iFirst As Integer,
                                               ByVal iLast As Integer,
                                               ByRef iIndex() As Integer) As Integer
        'Finds the max number of repeats of any element in array, and hence assigns order  to elements that
        'is as widely spaced as possible.
        ReDim iIndex(iLast)
        'sArray() As string
        'iFirst            the element index in array of first entry
        'iLast            the element index in array of last entry
        'iMaxRepeats    the max number of repeats of an array ellement in last-first+1 elements
        'iIndex()       number showing how widely spaced the element entries are ( set to iMaxRepeats if it needs to be larger)
        'Allocate memory for sortedArray() and iIndexTemp()
        Dim iIndexTemp(iLast) As Integer
        Dim iRepeats, iMaxRepeats, iIndexMaxRepeats As Integer
        Dim iPos, iCandidatePos, iSoFar, i, iMaxInterval As Integer
        'iIndexTemp() is a fresh call to modSort5.vb routine sorts array - in this case gives id sort order
        'It is required to pass sort order to other array
        For i = iFirst To iLast : iIndexTemp(i) = i : Next
        'Put the array into sort order, and set up index to element order
        Call QuickSortStringsViaIndex(sArray, iIndexTemp, iFirst, iLast)
        ' The first entry starts a run of one. iMaxRepeats starts at 0, so the first completed run
        ' always sets it.
        iRepeats = 1
        For i = iFirst + 1 To iLast
            'Need to get max number of repeats first, iMaxRepeats
            If sArray(iIndexTemp(i)) = sArray(iIndexTemp(i - 1)) Then
                iRepeats = iRepeats + 1
            Else
                If iRepeats > iMaxRepeats Then
                    iMaxRepeats = iRepeats
                    iIndexMaxRepeats = i - 1
                End If
                iRepeats = 1
            End If
        Next i
        ' The last run ends at the end of the array, not at a change of value, so it is only
        ' checked after the loop.
        If iRepeats > iMaxRepeats Then
            iMaxRepeats = iRepeats
            iIndexMaxRepeats = iLast        'Last one in List was the max repeat
        End If
        ' Worked example: 10 entries where the commonest value occurs 3 times gives 10 \ 3 = 3, so
        ' those 3 can sit 3 slots apart. Integer division rounds down, so the interval never
        ' exceeds the spacing the commonest value allows.
        iMaxInterval = (iLast - iFirst + 1) \ iMaxRepeats
        ' An interval of 1 arises whenever one value fills more than half the entries, e.g. 3 of 5
        ' or 4 of 7. The order then stays as it was.
        If iMaxInterval = 1 Then
            'No way to get an interval other than 1, so no spacing, so set up output and return iMaxInterval = 1
            For i = iFirst To iLast
                iIndex(i) = i
            Next i
            i_OrderArrayToWidelySpaceElements = 1
            Exit Function

        End If
        iPos = iIndexMaxRepeats
        iCandidatePos = iFirst
        'Now make arrays as widely spread as possible
        Do
            ' iIndex(slot) holds the sArray index of the entry placed at that slot, so callers
            ' read sArray(iIndex(i)) in slot order.
            iIndex(iCandidatePos) = iIndexTemp(iPos)
            iPos = iPos - 1
            ' Walks backwards through the sorted order, wrapping from iFirst round to iLast, so
            ' each sorted position is taken once over the iLast - iFirst + 1 placements.
            If iPos < iFirst Then iPos = iLast    'wraparound
            ' Consecutive entries in sorted order hold equal values one after another, so stepping
            ' iMaxInterval slots puts repeats of one value at least iMaxInterval apart.
            iCandidatePos = iCandidatePos + iMaxInterval
            If iCandidatePos > iLast Then
                ' When a sweep passes iLast, the next sweep starts one slot further right. After
                ' iMaxInterval sweeps every slot from iFirst to iLast has been filled exactly
                ' once. For 7 slots from 1 with interval 2 the fill order is 1, 3, 5, 7, then 2,
                ' 4, 6.
                iSoFar = iSoFar + 1
                'Bug only showed up with large numbers of widelyspaced columns
                If iSoFar = iMaxInterval Then Exit Do
                iCandidatePos = iFirst + iSoFar
            End If
        Loop
        Return iMaxInterval
    End Function
    ''' <summary>
    ''' Returns 0 without writing the output file when no DOIs are read, otherwise the spacing
    ''' interval. Arrays here run from 1 to iLines.
    ''' </summary>
    Function i_OrderDoisToWidelySpacePublishers(ByRef sDoiFile As String, ByRef sDoiStripedSaveFile As String) As Integer
        'reads in DOI file, orders it so that occurrences of Publisher  flags are spaced as widely from each other as possible.
        Dim sDoiArray() As String
        Dim iLines As Integer
        Call ReadAndStandardiseDois(sDoiFile, sDoiArray, iLines)
        If iLines = 0 Then Return 0
        Dim sPublisherArray(iLines) As String
        'Avoid warning msg by serting iOrderForWideSpacingOfPublishers = 0
        Dim iOrderForWideSpacingOfPublishers As Integer = 0
        Dim iIndex() As Integer
        Dim i As Integer
        'Extract Publisher msg in front of Doi
        'Order them so as widely spaced as possible
        For i = 1 To iLines : sPublisherArray(i) = s_TextAtStart(sDoiArray(i), "/") : Next
        ' The publisher key is the text before the first "/". DOIs with no "/", or starting with
        ' one, all share the empty key and are spread as one group.
        iOrderForWideSpacingOfPublishers = i_OrderArrayToWidelySpaceElements(sPublisherArray, 1, iLines, iIndex)
        'Save the sDoi listing reordered using order in iIndex
        Dim sw As New StreamWriter(sDoiStripedSaveFile)
        ' Each DOI is written exactly once, in the slot order from iIndex.
        For i = 1 To iLines : sw.WriteLine(sDoiArray(iIndex(i))) : Next
        sw.Close()

        Return iOrderForWideSpacingOfPublishers
    End Function

    Function s_TextAtEnd(ByRef sMainText As String, ByRef sLastStartText As String) As String
        Dim I As Integer = sMainText.LastIndexOf(sLastStartText)
        ' Returns everything after the last occurrence, and "" both when the marker is missing and
        ' when it ends the text.
        If I < 0 Then Return ""
        I = I + sLastStartText.Length
        Try
            Return sMainText.Substring(I)
        Catch ex As Exception
            Return ""
        End Try
    End Function
    Function s_TextAtStart(ByRef sMainText As String, ByRef sEndText As String) As String
        'Extacts subtext from start to first occurrence of sEndText
        Dim I As Integer = sMainText.IndexOf(sEndText)
        ' I < 1 also rejects a marker at position 0, so text beginning with sEndText gives "" just
        ' as when sEndText is absent.
        If I < 1 Then Return ""
        'want to remove endtext
        Try
            Return sMainText.Substring(0, I)
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Takes the first sEnd after the first sStart found from iStartPos. Returns "" when either is
    ''' missing, so an empty match and no match look the same. iStartPos must lie within the text or
    ''' IndexOf throws.
    ''' </summary>
    Function s_TextInMiddle(ByRef sMainText As String, ByRef sStart As String, sEnd As String, iStartPos As Integer) As String
        Dim I As Integer = sMainText.IndexOf(sStart, iStartPos)
        If I < 0 Then Return ""
        I = I + sStart.Length
        'Reset I to  = pos in sMainText of first sEnd after textstring  starting at I
        Dim I2 As Integer
        I2 = sMainText.IndexOf(sEnd, I)
        If I2 < 0 Then Return ""
        Return sMainText.Substring(I, I2 - I)
    End Function
    Function s_TextInMiddle(ByRef sMainText As String, ByRef sStart As String, sEnd As String, iStartPos As Integer, iEndPos As Integer) As String
        'Restricted to search within iEndPos of sMainTExt
        'If end is not found with Maintext before IEndPos, then returnss blank.
        Dim I As Integer = sMainText.IndexOf(sStart, iStartPos)
        If I < 0 Then Return ""
        I = I + sStart.Length
        'Reset I to  = pos in sMainText of first sEnd after textstring  starting at I
        Dim I2 As Integer
        ' sEnd may start at iEndPos but not after it. sStart itself is not checked against
        ' iEndPos.
        I2 = sMainText.IndexOf(sEnd, I)
        'Do not look for random endText far away in the text, outside range
        'End text  ebfore I start iEndPos anywhere else
        'Care: startPos may be after endPos or ... just not be in range.
        If I2 < 0 Or I2 > iEndPos Then Return ""
        Return sMainText.Substring(I, I2 - I)

    End Function
    Function s_TextInMiddleAfterQualifyingText(ByRef sMainText As String,
                                               ByRef sBeforeStartText As String,
                                               ByRef sStart As String, sEnd As String,
                                               iStartPos As Integer,
                                               iEndPos As Integer) As String
        'Only look for sStart text after an occurrence of sBeforeStartText.
        'THis gives qualifying info for getting text after sStart.
        Dim iBeforeStart As Integer = sMainText.IndexOf(sBeforeStartText, iStartPos)
        ' The qualifying text must begin at or before iEndPos. sStart is then looked for only
        ' after the qualifying text ends, with no upper bound, and only sEnd is held to iEndPos
        ' again. iStartPos is ByVal, so reusing it leaves the caller's value alone.
        If iBeforeStart < 0 OrElse iBeforeStart > iEndPos Then Return ""
        'REset iStartPos to look just after iBeforeStart for sStart
        iStartPos = sMainText.IndexOf(sStart, iBeforeStart + Len(sBeforeStartText))
        If iStartPos < 0 Then Return ""
        iStartPos = iStartPos + sStart.Length
        Dim I2 As Integer
        'Reset I to  = pos in sMainText of first sEnd after textstring  starting at I
        I2 = sMainText.IndexOf(sEnd, iStartPos)
        'Do not look for random endText far away in the text, outside range
        'End text  ebfore I start iEndPos anywhere else
        'Care: startPos may be after endPos or ... just not be in range.
        If I2 < 0 Or I2 > iEndPos Then Return ""
        Return sMainText.Substring(iStartPos, I2 - iStartPos)
    End Function

    Function s_TextInMiddle(ByRef sMainText As String, ByRef sStart As String, sEnd As String) As String
        Dim I As Integer = sMainText.IndexOf(sStart)
        If I < 0 Then Return ""
        I = I + sStart.Length
        'Reset I to  = pos in sMainText of first sEnd after textstring  starting at I
        Dim I2 As Integer
        I2 = sMainText.IndexOf(sEnd, I)
        If I2 < 0 Then Return ""
        Return sMainText.Substring(I, I2 - I)
    End Function
    Function s_TextInMiddleMultiple(ByRef sHTMLFile As String, ByRef sStartText As String, ByRef sEndText As String, ByRef sSeparator As String) As String
        'Gets an array of string between instances between matching start and end strings
        'Both go together, max number of pairs is determined from those with tarst form First item of the pair found First Substring
        Dim sFind As String
        ' Left as Nothing, so Nothing rather than "" is returned when no pair is found. Comparing
        ' with "" still treats Nothing as empty.
        Dim s_TextInMiddleMultiple2 As String
        Dim I As Integer = sHTMLFile.IndexOf(sStartText)
        While I >= 0
            I = I + sStartText.Length
            Dim I2 As Integer = sHTMLFile.IndexOf(sEndText, I)
            If I2 < 0 Then Return s_TextInMiddleMultiple2
            sFind = sHTMLFile.Substring(I, I2 - I)
            If s_TextInMiddleMultiple2 = "" Then
                s_TextInMiddleMultiple2 = sFind
            Else
                s_TextInMiddleMultiple2 = (s_TextInMiddleMultiple2) & sSeparator & sFind
            End If
            ' Resuming at I2, the start of sEnd, lets one marker close a match and open the next.
            I = sHTMLFile.IndexOf(sStartText, I2)
        End While
        Return s_TextInMiddleMultiple2
    End Function
    Function s_TextInMiddleAll(ByRef sMainText As String, ByRef sStart As String, sEnd As String, ByRef sSeparator As String) As String
        'Gets all matches for text between a sStart and sEnd string from a function.
        Dim sMatch As String = ""
        ' With sStart and sEnd both ",", the text a,b,c,d gives b and c joined by sSeparator,
        ' because each search for the next sStart resumes at the sEnd just found.
        Dim I As Integer = sMainText.IndexOf(sStart)
        While I >= 0
            I = I + sStart.Length
            'Reset I to  = pos in sMainText of first sEnd after textstring  starting at I
            Dim I2 As Integer
            I2 = sMainText.IndexOf(sEnd, I)
            If I2 < 0 Then Exit While
            'Save matching line
            If sMatch = "" Then
                ' An empty first match leaves sMatch as "", so the next match is added without a
                ' leading separator.
                sMatch &= sMainText.Substring(I, I2 - I)
            Else
                sMatch = (sMatch) & sSeparator & sMainText.Substring(I, I2 - I)
            End If
            'Set I to start from end of last match I2
            I = sMainText.IndexOf(sStart, I2)
        End While
        Return sMatch

    End Function
    Function s_TextInMiddleStartingWithEndText(ByRef sMainText As String, ByRef sStart As String, sEnd As String) As String
        Dim I2 As Integer = sMainText.IndexOf(sEnd)
        If I2 < 0 Then Return ""
        ' LastIndexOf from I2 picks the sStart nearest before the first sEnd. In <a>x<a>y</a> with
        ' sStart "<a>" and sEnd "</a>" the result is y.
        Dim I As Integer = sMainText.LastIndexOf(sStart, I2)
        If I < 0 Then Return ""
        I = I + sStart.Length
        Return sMainText.Substring(I, I2 - I)
    End Function
    Function s_TextInMiddleStartingWithEndText(ByRef sMainText As String, ByRef sStart As String, sEnd As String, iStartPos As Integer, iEndPos As Integer) As String
        'Like above, but only looks as far as iEndPos
        Dim I2 As Integer = sMainText.IndexOf(sEnd, iStartPos)
        If I2 < 0 Then Return ""
        Dim I As Integer = sMainText.LastIndexOf(sStart, I2)
        If I < 0 Then Return ""
        I = I + sStart.Length
        'Insist that starting point matches the restrictions: after iStartpos, and before iEndPos
        If I < iStartPos OrElse I2 > iEndPos Then Return ""
        Return sMainText.Substring(I, I2 - I)
    End Function
    ''' <summary>
    ''' Uses the last sEnd in the text and the nearest sStart before it.
    ''' </summary>
    Function s_TextInMiddleStartingWithLastMatchingEnd(ByRef sMainText As String, ByRef sStart As String, sEnd As String) As String
        'Gets minimum text containing the txt string between a sStart tag and the last  sEnd string
        Dim I2 As Integer = sMainText.LastIndexOf(sEnd)
        If I2 < 0 Then Return ""
        Dim I As Integer = sMainText.LastIndexOf(sStart, I2)
        If I < 0 Then Return ""
        I = I + sStart.Length
        Return sMainText.Substring(I, I2 - I)
    End Function
    Function s_TextInMiddleStartingWithLastMatchingStart(ByRef sMainText As String, ByRef sStart As String, sEnd As String) As String
        'Gets minimum text containing the txt string between an sStart tag and the next sEnd string
        ' but starting at last occurrence of pattern
        Dim I As Integer = sMainText.LastIndexOf(sStart)
        If I < 0 Then Return ""
        I = I + sStart.Length
        'Reset I to  = pos in sMainText of first sEnd after textstring  starting at I
        Dim I2 As Integer
        I2 = sMainText.IndexOf(sEnd, I)
        If I2 < 0 Then Return ""
        Return sMainText.Substring(I, I2 - I)

    End Function

    ''' <summary>
    ''' Counts matching files in sFolder and every folder below it. GetFiles returns an empty array
    ''' rather than Nothing when none match, giving 0 here. An unreadable folder throws and ends the
    ''' whole count.
    ''' </summary>
    Private Function i_CountFilesInFolderAndSubfolders(ByRef sFolder As String, ByRef sFilenamePattern As String) As Integer
        Dim sSubDirectories() As String
        Dim iSub As Integer
        'Below must be fiounds in ROOT directory
        Dim sFiles() As String = Directory.GetFiles(sFolder, sFilenamePattern)
        If sFiles IsNot Nothing Then
            i_CountFilesInFolderAndSubfolders = 1 + UBound(sFiles) 'for all subdirectories with files of sPattern
        End If
        sSubDirectories = Directory.GetDirectories(sFolder)
        For iSub = 0 To UBound(sSubDirectories)
            'dducs with the number of files in the dub directotries
            i_CountFilesInFolderAndSubfolders = i_CountFilesInFolderAndSubfolders + i_CountFilesInFolderAndSubfolders(sSubDirectories(iSub), sFilenamePattern)
        Next iSub
    End Function
    ''' <summary>
    ''' Counts every folder below sFolder, not sFolder itself.
    ''' </summary>
    Private Function i_CountSubFoldersAndSubSubfolders(ByRef sFolder As String) As Integer
        Dim sSubDirectories() As String
        Dim iSub As Integer
        'Below must be fiounds in ROOT directory
        sSubDirectories = Directory.GetDirectories(sFolder)
        If sSubDirectories IsNot Nothing Then
            i_CountSubFoldersAndSubSubfolders = 1 + UBound(sSubDirectories)  'for all subdirectories with files of sPattern
        End If
        For iSub = 0 To UBound(sSubDirectories)
            'Adds this number of subdirectories with the number of subdirecories in ththemselves subdirotries
            i_CountSubFoldersAndSubSubfolders = i_CountSubFoldersAndSubSubfolders + i_CountSubFoldersAndSubSubfolders(sSubDirectories(iSub))
        Next iSub
    End Function
    ''' <summary>
    ''' Nothing is deleted here. The batch file does the deleting when run, and it ends with PAUSE
    ''' so its window stays open.
    ''' </summary>
    Sub DeleteAllFilesInFolder(ByRef sFolder As String, ByRef sDeletePattern As String, ByRef sBatchFile As String)
        'This routihnw writes out a batch file to delete all files in given folder with the string sDeletePattern
        Dim sw As New StreamWriter(sBatchFile)
        Call DeleteAllFilesInFolder(sFolder, sDeletePattern, sw)
        sw.WriteLine("ECHO Finished deleting all " & sDeletePattern & " files in " & sFolder & " and subfolders")
        sw.WriteLine("PAUSE")
        sw.Close()
    End Sub
    Private Sub DeleteAllFilesInFolder(ByRef sFolder As String, ByRef sDeletePattern As String, ByRef swOutBatchFile As StreamWriter)
        Dim sSubDirectories() As String
        Dim iSub As Integer
        ' The folder list is taken before this folder's lines are written. Each folder gets its CD
        ' and DEL before its subfolders, depth first.
        sSubDirectories = Directory.GetDirectories(sFolder)
        swOutBatchFile.WriteLine("CD " & Chr(34) & sFolder & Chr(34))
        swOutBatchFile.WriteLine("DEL " & sDeletePattern)
        ' DoEvents keeps the form responsive while deep trees are walked.
        System.Windows.Forms.Application.DoEvents()
        For iSub = 0 To UBound(sSubDirectories)
            Call DeleteAllFilesInFolder(sSubDirectories(iSub), sDeletePattern, swOutBatchFile)
        Next iSub
    End Sub
    Sub SaveFileCopy(ByRef sFileName As String, ByRef sSaveFile As String)
        Dim sr As New StreamReader(sFileName)
        Dim sw As New StreamWriter(sSaveFile)
        Dim sline As String
        Dim iLines As Integer
        Dim ibadlines As Integer
        Dim i As Integer
        Dim bFlag As Boolean
        Dim ch As Char
        ' A line with any character that is not a letter, digit, punctuation, symbol or white
        ' space goes to a .bad.txt file beside sSaveFile instead. That includes a control
        ' character other than tab, or either half of a surrogate pair, so characters outside the
        ' Basic Multilingual Plane send a line there. Empty lines pass.
        Dim swBadFile As New StreamWriter(s_ChopFileNameExtension(sSaveFile) & ".bad.txt")
        sline = sr.ReadLine
        Do Until sline Is Nothing
            ' iLines counts every line read, so the total in the message includes the bad lines.
            iLines = iLines + 1
            'Check each chata=acter is normal
            bFlag = True
            For i = 0 To sline.Length - 1
                ch = sline.Chars(i)
                If Not Char.IsPunctuation(ch) AndAlso
                        Not Char.IsLetterOrDigit(ch) AndAlso
                        Not Char.IsPunctuation(ch) AndAlso
                        Not Char.IsWhiteSpace(ch) AndAlso
                        Not Char.IsSymbol(ch) Then
                    bFlag = False
                    Exit For
                End If

            Next

            If bFlag Then
                sw.WriteLine(sline)
            Else
                swBadFile.WriteLine(sline)
                ibadlines = ibadlines + 1
            End If
            sline = sr.ReadLine
        Loop
        sr.Close()
        sw.Close()
        swBadFile.Close()

        MsgBox(iLines & " lines copied from " & sFileName & " to " & sSaveFile & " bad= " & ibadlines)
    End Sub
    Sub FindTextInFile(ByRef sFileName As String, ByRef sFind As String, iLinesToCopy As Integer, ByRef sEnd As String, ByRef sSaveFile As String, ByRef frmSearch As Search)
        'The line is not copied ueless is contains sFind
        'Then iLinesToCopy Lines  are copied from this line.
        'If sEnd <> "" then a line that matchnes this text means that this find stop instantly.
        Dim sr As New StreamReader(sFileName)
        Dim sw As New StreamWriter(sSaveFile)
        Dim sline As String
        Dim iLines As Integer
        Dim iLinesLeftToCopy As Integer
        Dim iFinds As Integer
        Dim sBusyMsg As String
        sw.WriteLine("Searching " & sFileName & " for " & sFind & " and saving matching lines and " & iLinesToCopy & " following lines following match")
        sline = sr.ReadLine
        Do Until sline Is Nothing
            iLines = iLines + 1
            ' Progress is shown every 1000 lines.
            If iLines Mod 1000 = 0 Then
                sBusyMsg = iFinds & " found in lines: " & iLines
                Call LookBusyAgain(sBusyMsg, frmSearch, 0, 0)
            End If
            ' Blank lines are neither searched nor copied and do not use up the iLinesToCopy
            ' allowance.
            If sline <> "" Then
                If Not sline.IndexOf(sFind) < 0 Then
                    ' The +1 covers the matching line itself. A further match inside the window
                    ' restarts it.
                    iLinesLeftToCopy = iLinesToCopy + 1
                    sw.WriteLine(vbCrLf & "Found match at line " & iLines)
                    iFinds = iFinds + 1
                End If
                If iLinesLeftToCopy > 0 Then
                    sw.WriteLine(sline)
                    iLinesLeftToCopy = iLinesLeftToCopy - 1
                    If sEnd <> "" Then
                        ' The line holding sEnd is still written before copying stops. An empty
                        ' sFind matches every non-blank line, since IndexOf("") returns 0.
                        If Not sline.IndexOf(sEnd) < 0 Then
                            iLinesLeftToCopy = 0
                        End If
                    End If
                End If
            End If
            sline = sr.ReadLine
        Loop
        sw.WriteLine(vbCrLf & iFinds & " out of " & iLines)
        sr.Close()
        sw.Close()
        sBusyMsg = iFinds & " out of " & iLines & " saved to " & sSaveFile
        Call LookBusyAgain(sBusyMsg, frmSearch, 0, 0)

        frmSearch.Cursor = System.Windows.Forms.Cursors.Default
    End Sub
    Function i_MakeNewFileFromAllLinesMatching(ByRef sSourceFile As String, ByRef sSearchText As String,
                                               bCaseInsensitive As Boolean, bCopyHeader As Boolean,
                                               bSaveMatching As Boolean, ByRef sTargetFile As String) As Integer
        'Finds all lines in sSourceFile that contain sSearchText, and copies them to sTargetFile, with or w/o header.
        'Is nor case sensitive if bCaseInsensitive is set to true.
        'iot matrching lines if bMatching = true, otherwise copies non-matching lines.
        'Returns the number of matching lines found.
        Dim swTargetFile As New StreamWriter(sTargetFile)
        i_MakeNewFileFromAllLinesMatching = i_SaveMatchingLinesToFile(sSourceFile, sSearchText,
                                                                      bCaseInsensitive, bCopyHeader,
                                                                      bSaveMatching, swTargetFile)
        swTargetFile.Close()

    End Function
    Function i_MakeNewFileFromAllLinesMatching(ByRef sSourceFiles() As String, ByRef sSearchText As String,
                                    bCaseInsensitive As Boolean, bCopyHeader As Boolean,
                                    bSaveMatching As Boolean, ByRef sTargetFile As String, ByRef frmSearch As Search) As Integer
        'Merges all files in sSourceFiles(), finding all lines in sSourceFiles that contain sSearchText,
        'and copies them to sTargetFile
        'sets bCopyHeader = false after copying header of fiorst file.
        'Is nor case sensitive if bCaseInsensitive is set to true.
        'iot matrching lines if bMatching = true, otherwise copies non-matching lines.
        'Returns the number of matching lines found.
        If UBound(sSourceFiles) < 0 Then Return 0
        ' An empty array returns 0 before the target file is created.
        Dim swTargetFile As New StreamWriter(sTargetFile)
        i_MakeNewFileFromAllLinesMatching = i_SaveMatchingLinesToFile(sSourceFiles(0), sSearchText,
                                                                      bCaseInsensitive, bCopyHeader,
                                                                      bSaveMatching, swTargetFile)
        Dim iFile As Integer
        ' Later files pass False, so their first line is tested like data and only the first
        ' file's header is kept.
        For iFile = 1 To UBound(sSourceFiles)
            i_MakeNewFileFromAllLinesMatching = i_MakeNewFileFromAllLinesMatching + i_SaveMatchingLinesToFile(sSourceFiles(iFile), sSearchText,
                                                                                                              bCaseInsensitive, False, bSaveMatching,
                                                                                                              swTargetFile)
            ' Progress is shown every 100 files. iFile is 0-based, so index 99 shows as 100/N.
            If iFile Mod 100 = 99 Then
                frmSearch.Text = iFile + 1 & "/" & UBound(sSourceFiles) + 1 & ". Copied: " & i_MakeNewFileFromAllLinesMatching & ". " & sSourceFiles(iFile)
                System.Windows.Forms.Application.DoEvents()
            End If
        Next

        swTargetFile.Close()

    End Function
    ''' <summary>
    ''' The header is written only when the file has a first line, and it is not counted. The reader
    ''' is closed here; swTargetFile belongs to the caller and stays open.
    ''' </summary>
    Function i_SaveMatchingLinesToFile(ByRef sSourceFile As String, ByRef sSearchText As String,
                                       bCaseInsensitive As Boolean, bCopyHeader As Boolean,
                                       bSaveMatching As Boolean, ByRef swTargetFile As StreamWriter) As Integer
        'Returns the number of matches (Or non-matches) put in  swTargetFile
        Dim srSourceFile As New StreamReader(sSourceFile)
        Dim sLine As String = srSourceFile.ReadLine()
        If sLine IsNot Nothing AndAlso bCopyHeader Then
            swTargetFile.WriteLine(sLine)
            sLine = srSourceFile.ReadLine()
        End If

        Do Until sLine Is Nothing
            If bCaseInsensitive Then
                ' Case is folded with ToLower on both sides for every line.
                If Not sLine.ToLower.IndexOf(sSearchText.ToLower) < 0 Then
                    If bSaveMatching Then
                        swTargetFile.WriteLine(sLine)
                        i_SaveMatchingLinesToFile = i_SaveMatchingLinesToFile + 1
                    End If
                Else
                    If Not bSaveMatching Then
                        swTargetFile.WriteLine(sLine)
                        i_SaveMatchingLinesToFile = i_SaveMatchingLinesToFile + 1
                    End If
                End If
            Else
                If Not sLine.IndexOf(sSearchText) < 0 Then
                    If bSaveMatching Then
                        swTargetFile.WriteLine(sLine)
                        i_SaveMatchingLinesToFile = i_SaveMatchingLinesToFile + 1
                    End If
                Else
                    If Not bSaveMatching Then
                        swTargetFile.WriteLine(sLine)
                        i_SaveMatchingLinesToFile = i_SaveMatchingLinesToFile + 1
                    End If
                End If
            End If
            sLine = srSourceFile.ReadLine
        Loop
        srSourceFile.Close()
    End Function

    Sub FileAddTextToLineEnds(ByRef sSourceFile As String, ByRef sTextToAdd As String, ByRef sMatchFile As String)
        Dim sSearch As String
        Dim sr As New StreamReader(sSourceFile)
        Dim sw As New StreamWriter(sMatchFile)

        sSearch = sr.ReadLine
        Do Until sSearch Is Nothing
            sw.WriteLine(sSearch & sTextToAdd)
            sSearch = sr.ReadLine
        Loop
        sr.Close()
        sw.Close()
    End Sub
    ''' <summary>
    ''' Each non-blank line is cut just before the first sText. Lines without sText are copied
    ''' whole, a line starting with sText becomes an empty line, and blank lines are dropped.
    ''' </summary>
    Sub ChopTextFileLines(ByRef sSourceFile As String, ByRef sText As String, ByRef sMatchFile As String)
        Dim sSearch As String
        Dim iPosition As Integer
        Dim sr As New StreamReader(sSourceFile)
        Dim sw As New StreamWriter(sMatchFile)

        sSearch = sr.ReadLine
        Do Until sSearch Is Nothing
            If sSearch <> "" Then
                iPosition = sSearch.IndexOf(sText)
                If iPosition = -1 Then
                    sw.WriteLine(sSearch)
                Else
                    sw.WriteLine(sSearch.Substring(0, iPosition))
                End If
            End If
            sSearch = sr.ReadLine
        Loop
        sr.Close()
        sw.Close()
    End Sub

    Sub SplitTextFileInTwo(ByRef sSourceFile As String, ByRef sText As String, ByRef sMatchFile As String, ByRef sNonMatchFile As String)
        'Makes two files . For those whos get lines have matched and not matche sText.
        Dim sSearch As String
        Dim sr As New StreamReader(sSourceFile)
        Dim swMatch As New StreamWriter(sMatchFile)
        Dim swNonMatch As New StreamWriter(sNonMatchFile)

        sSearch = sr.ReadLine
        Do Until sSearch Is Nothing
            ' Blank lines go to neither file.
            If sSearch <> "" Then
                If sSearch.IndexOf(sText) > -1 Then
                    swMatch.WriteLine(sSearch)
                Else
                    swNonMatch.WriteLine(sSearch)
                End If
            End If
            sSearch = sr.ReadLine
        Loop
        sr.Close()
        swMatch.Close()
        swNonMatch.Close()
    End Sub
    Sub SplitTextFileInTwo(ByRef sSourceFile As String, ByRef sListOfMatches() As String,
                           ByVal iMatches As Integer, ByRef sMatchFile As String,
                           ByRef sNonMatchFile As String)
        'Like above, but compares How the String starts after removing all spaces and forcing to lower case
        'Makes two files . For those whos get lines have matched and not matche sText.
        Dim sSearch, sSearch2 As String
        Dim iMatch As Integer
        Dim bMatch As Boolean
        Dim iLines As Integer
        Dim sr As New StreamReader(sSourceFile)
        Dim swMatch As New StreamWriter(sMatchFile)
        Dim swNonMatch As New StreamWriter(sNonMatchFile)

        sSearch = sr.ReadLine
        Do Until sSearch Is Nothing
            If sSearch <> "" Then
                ' Only the line is lowered. sListOfMatches entries are used as given, from 1 to
                ' iMatches, so they must already be lower case. Spaces are not removed.
                sSearch2 = sSearch.ToLower
                iLines = iLines + 1
                bMatch = False
                'If match found then write to file and not check further
                For iMatch = 1 To iMatches
                    If sSearch2.IndexOf(sListOfMatches(iMatch)) > -1 Then
                        bMatch = True
                        Exit For
                    End If
                Next iMatch
                If bMatch Then
                    swMatch.WriteLine(sSearch)
                Else
                    swNonMatch.WriteLine(sSearch)
                End If
            End If
            sSearch = sr.ReadLine
        Loop
        sr.Close()
        swMatch.Close()
        swNonMatch.Close()
    End Sub


    ''' <summary>
    ''' iLine counts from 1 and iCol from 0. Returns "" when the line or column does not exist.
    ''' </summary>
    Function s_LineColumn(ByRef sFilename As String, iLine As Integer, iCol As Integer) As String
        'iLine, iCol are the line, col numbers
        Dim sLine As String
        If iCol < 0 Then Return ""
        Dim a_sCol() As String, i As Integer
        Dim sr As New StreamReader(sFilename)
        sLine = sr.ReadLine
        Do Until sLine Is Nothing
            i = i + 1
            If i = iLine Then
                sr.Close()
                a_sCol = sLine.Split(Chr(9))
                If UBound(a_sCol) < iCol Then Return ""
                Return a_sCol(iCol)
            End If
            sLine = sr.ReadLine
        Loop
        sr.Close()
        Return ""
    End Function

    Sub RemoveRowsWithZeroEntriesInColZ(ByRef sSourceFile As String, iCol As Integer, bHeaderLine As Boolean, ByRef sTargetFile As String)
        Dim sLine As String
        Dim a_sCol() As String
        Dim sr As New StreamReader(sSourceFile)
        Dim sw As New StreamWriter(sTargetFile)
        sLine = sr.ReadLine
        If sLine IsNot Nothing AndAlso bHeaderLine Then
            sw.WriteLine(sLine)
            sLine = sr.ReadLine
        End If
        Do Until sLine Is Nothing
            a_sCol = sLine.Split(Chr(9))
            ' Rows too short to have column iCol are kept.
            If UBound(a_sCol) < iCol Then
                sw.WriteLine(sLine)
            Else
                Try
                    ' Val reads the leading number and gives 0 for empty or non-numeric text, so
                    ' such rows are dropped: "0.0" and "abc" are removed, "12abc" is kept.
                    If Val(a_sCol(iCol)) <> 0 Then
                        sw.WriteLine(sLine)
                    End If
                Catch ex As Exception
                    'Error , copy line anyway
                    sw.WriteLine(sLine)
                End Try
            End If
            sLine = sr.ReadLine
        Loop
        sr.Close()
        sw.Close()
        System.Windows.Forms.Application.DoEvents()
    End Sub
    Function s_FilesInFolder(ByRef sFilenameInFolder As String, ByRef sFilenamePattern As String) As String()
        'Returns null from errors
        Dim sFolder As String = s_FolderOfFile(sFilenameInFolder)
        ' Returns Nothing when no folder can be taken from sFilenameInFolder.
        If sFolder = "" Then Return Nothing
        Return Directory.GetFiles(sFolder, sFilenamePattern)
    End Function

    Sub HeaderLineWoSExtendToMatchFirstDataLineIfOneTabShorter_AllFiles(ByRef sFolder As String)
        'Makes sure that teh header file has a blank title end field id it is justy one short, to match the datsa files.
        Dim sFilenameArray() As String
        Dim i As Integer
        sFilenameArray = System.IO.Directory.GetFiles(sFolder, "*.txt")
        For i = 0 To UBound(sFilenameArray)
            Call HeaderLineWoSExtendToMatchFirstDataLineIfOneTabShorter(sFilenameArray(i))
        Next
    End Sub
    Sub HeaderLineWoSExtendToMatchFirstDataLineIfOneTabShorter(ByRef sFilename As String)
        'Makes sure sFilename begins with  a header with 000 then match number of tabs in 1iSt data line
        'By adding blank tab to header line
        Dim sFilenameTemp As String = sFilename & "_temp", bFlag As Boolean = False
        Dim sLine, sLine1 As String, iTabsInLine, iTabsInLine1 As Integer
        Dim sr As New StreamReader(sFilename)
        Dim sw As StreamWriter
        sLine = sr.ReadLine
        If sLine Is Nothing Then GoTo WrapUp
        sLine1 = sr.ReadLine
        If sLine1 Is Nothing Then GoTo WrapUp
        'Ok we have two lines to examine
        iTabsInLine = i_CountMatchingCharsInString(sLine, vbTab)
        iTabsInLine1 = i_CountMatchingCharsInString(sLine1, vbTab)
        ' Only a header with exactly one tab fewer than the first data line is changed: 3 tabs
        ' against 4 gets a fifth column named Blank. Anything else leaves the file untouched.
        If iTabsInLine <> iTabsInLine1 - 1 Then GoTo WrapUp
        'Drop out, nothing todo as no need to change format or there is likely to be an error
        'Make new file
        sw = New StreamWriter(sFilenameTemp)
        sw.WriteLine(sLine & vbTab & "Blank")
        sw.WriteLine(sLine1)
        sLine = sr.ReadLine
        Do Until sLine Is Nothing
            sw.WriteLine(sLine)
            sLine = sr.ReadLine()
        Loop
        sw.Close()
        bFlag = True
WrapUp:
        ' The reader must be closed before the delete. The original is deleted only after the temp
        ' file is complete, so a failure while writing leaves it in place. File.Move does not
        ' overwrite, hence the delete first.
        sr.Close()
        If bFlag Then
            'put new file in place of old file
            File.Delete(sFilename)
            File.Move(sFilenameTemp, sFilename)
        End If

    End Sub
    Sub TransposeFile(ByRef sInFile As String, ByRef sOutFile As String, ByRef frmSearch As Search)
        Dim iLines As Integer = i_CountLinesInFile(sInFile, False)
        System.Windows.Forms.Application.DoEvents()
        'Find number of columns in input file
        Dim sLine As String = s_FirstLineOfFile(sInFile)
        Dim saLine() As String = sLine.Split(vbTab)
        ' The column count comes from the first line. A later line with more tab fields runs past
        ' sMain and throws; a line with fewer fields leaves empty cells.
        Dim iCols As Integer = UBound(saLine)
        'Store original file transposed in Column Vector  main(,
        Dim sMain(iCols, iLines) As String
        Dim iRow As Integer
        Dim iCol As Integer
        Dim iFileCols As Integer
        Dim srInFile As New StreamReader(sInFile)
        sLine = srInFile.ReadLine
        Do Until sLine Is Nothing
            ' iFileCols counts input lines, and each one becomes one output column.
            iFileCols = iFileCols + 1

            saLine = sLine.Split(vbTab)
            For iCol = 0 To UBound(saLine)
                sMain(iCol, iFileCols) = saLine(iCol)
            Next iCol
            sLine = srInFile.ReadLine
        Loop
        srInFile.Close()
        Dim sw As New StreamWriter(sOutFile)
        'Save output file
        For iCol = 0 To iCols
            sw.Write(sMain(iCol, 1))
            For iRow = 2 To iFileCols
                sw.Write(vbTab & sMain(iCol, iRow))
            Next iRow
            sw.WriteLine()
        Next iCol
        sw.Close()
    End Sub
    Sub MergeConsecutiveColumns(ByRef sSourceFile As String, ByVal iFirstCol As Integer, ByVal sSeparator As String, ByRef sSaveFile As String)
        'merges column iFirstCol and iFirstCol +1 together with sSeparator 
        If iFirstCol = 0 Then
            MsgBox("Sorry, cant merge first and second column")
            Exit Sub
        End If
        Dim sLine As String
        Dim saLine() As String
        Dim i As Integer
        Dim sr As New StreamReader(sSourceFile)
        Dim sw As New StreamWriter(sSaveFile)
        sLine = sr.ReadLine
        Do Until sLine Is Nothing
            saLine = sLine.Split(vbTab)
            ' Lines with no column iFirstCol + 1 are left out of the output, not copied unchanged.
            If UBound(saLine) > iFirstCol Then

                sw.Write(saLine(0))
                For i = 1 To iFirstCol
                    sw.Write(vbTab & saLine(i))
                Next i
                ' With iFirstCol 2 and separator "-", the tab-separated fields a b c d become a b
                ' c-d.
                sw.Write(sSeparator & saLine(iFirstCol + 1))
                For i = iFirstCol + 2 To UBound(saLine)
                    sw.Write(vbTab & saLine(i))
                Next i
                sw.WriteLine()
            End If
            sLine = sr.ReadLine
        Loop
        sr.Close()
        sw.Close()
    End Sub

    Sub RemoveLinesWithoutMatchingText(ByRef sSourceFile As String, ByRef sMatchText As String, ByRef sTargetFile As String)
        Dim sLine As String
        Dim sr As New StreamReader(sSourceFile)
        ' Encoding.UTF8 makes this output start with a byte order mark.
        Dim sw As New StreamWriter(sTargetFile, False, Encoding.UTF8)
        sLine = sr.ReadLine
        Do Until sLine Is Nothing
            If sLine.IndexOf(sMatchText) >= 0 Then sw.WriteLine(sLine)
            sLine = sr.ReadLine
        Loop
        sw.Close()
        sr.Close()
    End Sub
    Sub ReadNamePairsFile(ByRef sNameIDListFile As String,
                          ByRef sNameWithoutIDLC() As String,
                          ByRef sNameWithoutID() As String,
                          ByRef sNameWithID() As String,
                          ByRef iNameWithoutIDLCLessPtr() As Integer,
                          ByRef iNameWithoutIDLCMorePtr() As Integer,
                          ByRef iNameCount As Integer,
                          ByRef iMaxPairs As Integer,
                          ByRef swLog As StreamWriter)
        Dim sr As New StreamReader(sNameIDListFile)
        Dim sLine As String = sr.ReadLine
        sr.Close()
        System.Windows.Forms.Application.DoEvents()
        ' The format is chosen by the first line only. A tab after the first character selects the
        ' tab-separated reader; a tab at position 0 counts as no tab. The file is closed before
        ' the chosen reader opens it again.
        If sLine.IndexOf(vbTab) > 0 Then
            Call ReadNamePairsTabSeparatedFile(sNameIDListFile,
                                               sNameWithoutIDLC,
                                               sNameWithoutID,
                                               sNameWithID,
                                               iNameWithoutIDLCLessPtr,
                                               iNameWithoutIDLCMorePtr,
                                               iNameCount,
                                               iMaxPairs,
                                               swLog)
        Else
            Call ReadNamePairsListFile(sNameIDListFile,
                                       sNameWithoutIDLC,
                                       sNameWithoutID,
                                       sNameWithID,
                                       iNameWithoutIDLCLessPtr,
                                       iNameWithoutIDLCMorePtr,
                                       iNameCount,
                                       iMaxPairs,
                                       swLog)
        End If
    End Sub

End Module
