' Provides text-file utilities. These cover find-and-replace over one file or a whole folder,
' sorting and column rewriting of tab-separated lines, and helpers that strip line breaks, tabs
' and bracketed spans. They also include a date reformatter, a column join of one file against
' several others, and a counter of item pairs that share a user. The file routines read the source
' line by line with a StreamReader and write a separate output with a StreamWriter, so sources are
' never edited in place. Keyed lookups and counting go through the Trie routines, and orderings go
' through the Sort routines, which are called here on parallel arrays with ranges starting at 1.
' The module-level flag bHideMsgBoxes is shared across calls so the user can silence the per-file
' report of FindReplaceTextInFile.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports Microsoft.VisualBasic.ApplicationServices
Imports Microsoft.VisualBasic.Devices
Imports System.IO
Imports Microsoft.VisualBasic.FileIO.FileSystem
Imports System.Math

Partial Module modBasicFileOperations
    ''' <summary>
    ''' Set only when the user answers Yes in FindReplaceTextInFile's report box; nothing here
    ''' clears it, so every later call in the same run stays silent.
    ''' </summary>
    Private bHideMsgBoxes As Boolean

    ''' <summary>
    ''' Reads a word list with one word per line and inserts each trimmed, optionally lowercased,
    ''' word into the caller's trie arrays. All arrays and counts are ByRef, so the caller keeps the
    ''' grown arrays and the new count.
    ''' </summary>
    Private Sub LoadStopWords(ByRef sStopwordsFile As String, ByVal bConvertToLowerCase As Boolean, ByRef sStopWord() As String, ByRef iStopWordLessPtr() As Integer, ByRef iStopWordMorePtr() As Integer, ByRef iStopWordCount As Integer, ByRef iMaxStopWords As Integer)
        Dim StopWordFile As StreamReader = New StreamReader(sStopwordsFile)
        Dim sStopWordLine As String

        sStopWordLine = StopWordFile.ReadLine()
        While sStopWordLine IsNot Nothing
            If sStopWordLine <> "" Then
                sStopWordLine = sStopWordLine.Trim
                If bConvertToLowerCase = True Then sStopWordLine = sStopWordLine.ToLower
                ' Capacity doubles when full. For example, 1000 slots holding 1000 words become
                ' upper bound 2000 before the next insert. iMaxStopWords must start above 0 for
                ' doubling to grow anything.
                If iStopWordCount = iMaxStopWords Then
                    iMaxStopWords = 2 * iMaxStopWords
                    ReDim Preserve sStopWord(iMaxStopWords), iStopWordLessPtr(iMaxStopWords), iStopWordMorePtr(iMaxStopWords)
                End If
                ' Checked again because trimming can empty a line made only of spaces. Each word
                ' is stored with a pipe on both sides, so any lookup against these arrays must
                ' wrap its key the same way.
                If sStopWordLine <> "" Then Trie.i_GetTriePositionForString("|" & sStopWordLine & "|", sStopWord, iStopWordLessPtr, iStopWordMorePtr, iStopWordCount, False)
            End If

            sStopWordLine = StopWordFile.ReadLine()
        End While
        StopWordFile.Close()

    End Sub

    ''' <summary>
    ''' Copies sSourceFile to sSaveFile line by line, replacing every occurrence of sFindText in
    ''' each line. iChanges counts changed lines, not occurrences, so a line with three hits adds 1.
    ''' WriteLine rewrites each line ending with the writer's default newline.
    ''' </summary>
    Public Sub FindReplaceTextInFile(ByRef sSourceFile As String, ByRef sFindText As String, ByRef sReplaceText As String, ByRef sSaveFile As String)
        Dim sLine As String
        Dim iChanges As Integer
        Dim SourceFile As StreamReader
        Dim SaveFile As StreamWriter
        SourceFile = New StreamReader(sSourceFile)
        ' If the output cannot be opened, the reader is closed before rethrowing so the source
        ' file is not left open.
        Try
            SaveFile = New StreamWriter(sSaveFile)
        Catch
            SourceFile.Close()
            Throw
        End Try

        sLine = SourceFile.ReadLine()
        While sLine IsNot Nothing
            If InStr(sLine, sFindText) > 0 Then
                sLine = Replace(sLine, sFindText, sReplaceText)
                iChanges = iChanges + 1
            End If
            SaveFile.WriteLine(sLine)
            sLine = SourceFile.ReadLine()
        End While

        SourceFile.Close()
        SaveFile.Close()
        ' The box offers Yes, No and Cancel; only Yes sets the flag, while No and Cancel both
        ' simply continue.
        If Not bHideMsgBoxes Then
            If MsgBox(Str(iChanges) & " changes [" & sFindText & "] to [" & sReplaceText & "] saved to " & sSaveFile & vbCrLf & "Hide this message in future?", MsgBoxStyle.YesNoCancel) = MsgBoxResult.Yes Then bHideMsgBoxes = True
        End If
    End Sub

    ''' <summary>
    ''' Calls FindReplaceTextInFile for each file directly inside sSourceFolder and writes each
    ''' result to a new name beside it. Directory.GetFiles without a search option does not descend
    ''' into subfolders.
    ''' </summary>
    Public Sub FindReplaceAllTextInAllFiles(ByRef sSourceFolder As String, ByRef sFindText As String, ByRef sReplaceText As String, ByRef sInsertName1 As String)
        'cf. ProduceBrokenLinkFiles - same asFindReplaceTextInFile but replaces text in all files in a directory
        Dim sFiles() As String
        Dim sFileName As String, sSaveFileName As String

        ' The file list is captured before any output is written, so output files created in the
        ' same folder are not processed again during this call.
        sFiles = System.IO.Directory.GetFiles(sSourceFolder)
        For Each sFileName In sFiles
            If sInsertName1 <> "" Then
                sSaveFileName = s_FilenameNewEnding(sFileName, sInsertName1 & ".txt")
            Else
                ' With no replacement text either, "_new" keeps the new name apart from the file read.
                sSaveFileName = s_ChopFileNameExtension(sFileName) & If(sReplaceText = "", "_new", sReplaceText) & System.IO.Path.GetExtension(sFileName)
            End If
            ' Without sInsertName1, sReplaceText "_v2" gives the chopped file name followed by
            ' "_v2" and the original extension.
            FindReplaceTextInFile(sFileName, sFindText, sReplaceText, sSaveFileName)
        Next

    End Sub

    ''' <summary>
    ''' Keeps only lines with at least three tab-separated fields, sorts them by the third field
    ''' through an index array, and writes them in that order. Slot 0 is unused, so the fixed arrays
    ''' hold at most 1,000,000 kept lines.
    ''' </summary>
    Public Sub SortLongFile(ByRef sSourceLongFile As String, ByRef sTargetLongFile As String)
        'Sorts a long file, with the key in the 3rd column, created by merging e.g. "RankingsQueries_*.txt"
        Dim sLine As String, sBits() As String
        Dim i As Integer, j As Integer
        Dim sSaveLine(1000000) As String, sSortKey(1000000) As String, iSortKeyPtr(1000000) As Integer
        Dim SourceLongFile As StreamReader, TargetLongFile As StreamWriter

        SourceLongFile = New StreamReader(sSourceLongFile)
        sLine = SourceLongFile.ReadLine()
        ' Comparing a String with Nothing treats Nothing as an empty string, so an empty line ends
        ' reading just as end of file does.
        While sLine <> Nothing
            sBits = Split(sLine, vbTab)
            If UBound(sBits) >= 2 Then
                i = i + 1
                sSaveLine(i) = sLine
                sSortKey(i) = sBits(2)
                iSortKeyPtr(i) = i
            End If
            sLine = SourceLongFile.ReadLine()
        End While
        SourceLongFile.Close()

        ' Sorting permutes iSortKeyPtr along with the keys, so iSortKeyPtr(j) is the stored line
        ' number of the j-th smallest key.
        Sort.QuickSortStringsViaIndex(sSortKey, iSortKeyPtr, 1, i)

        TargetLongFile = New StreamWriter(sTargetLongFile)
        For j = 1 To i
            TargetLongFile.WriteLine(sSaveLine(iSortKeyPtr(j)))
        Next
        TargetLongFile.Close()

        MsgBox("Saved to " & sTargetLongFile)
    End Sub

    ''' <summary>
    ''' Rewrites each tab line with its third field replaced by sReplaceSearch. Lines with fewer
    ''' than three fields are dropped. Lines with four or more fields keep only the fourth after the
    ''' replacement, so "a", "b", "c", "d", "e" becomes "a", "b", the new text, "d".
    ''' </summary>
    Public Sub MergeQueriesInLongFile(ByRef sSourceLongFile As String, ByRef sReplaceSearch As String, ByRef sTargetLongFile As String)
        'reads in 3-4 column data file merged from RankingsQueries... and replaces search engine name (including count) in col 3 with par 2
        'cf MergeQueryFilesWithDifferentSearchEngines
        Dim sLine As String, sBits() As String
        Dim SourceLongFile As StreamReader, TargetLongFile As StreamWriter
        SourceLongFile = New StreamReader(sSourceLongFile)
        TargetLongFile = New StreamWriter(sTargetLongFile)

        sLine = SourceLongFile.ReadLine()
        ' An empty line ends the loop here as well, because Nothing compares equal to an empty
        ' string.
        While sLine <> Nothing
            sBits = Split(sLine, vbTab)
            If UBound(sBits) = 2 Then
                TargetLongFile.WriteLine(sBits(0) & vbTab & sBits(1) & vbTab & sReplaceSearch)
            End If
            If UBound(sBits) >= 3 Then
                TargetLongFile.WriteLine(sBits(0) & vbTab & sBits(1) & vbTab & sReplaceSearch & vbTab & sBits(3))
            End If
            sLine = SourceLongFile.ReadLine()
        End While

        SourceLongFile.Close()
        TargetLongFile.Close()
    End Sub

    ''' <summary>
    ''' Turns each LF and each CR into its own space, so a CRLF pair becomes two spaces, whereas
    ''' s_StripLfCrTab makes it one. Nothing or empty input returns an empty string.
    ''' </summary>
    Public Function s_StripLfCr(ByVal sText As String) As String
        If sText Is Nothing Or sText = "" Then Return ""
        If sText.IndexOf(vbLf) >= 0 Then sText = sText.Replace(vbLf, " ")
        If sText.IndexOf(vbCr) >= 0 Then sText = sText.Replace(vbCr, " ")
        Return sText
    End Function

    ''' <summary>
    ''' CRLF is replaced before lone LF and CR, so each pair becomes a single sReplaceLfCr. For
    ''' example, "a" CRLF "b" tab "c" with "&lt;br&gt;" gives "a&lt;br&gt;b c".
    ''' </summary>
    Public Function s_StripTabReplaceLfCr(ByVal sText As String, ByRef sReplaceLfCr As String) As String
        If sText Is Nothing Or sText = "" Then Return ""
        If sText.IndexOf(vbCrLf) >= 0 Then sText = sText.Replace(vbCrLf, sReplaceLfCr)
        If sText.IndexOf(vbLf) >= 0 Then sText = sText.Replace(vbLf, sReplaceLfCr)
        If sText.IndexOf(vbCr) >= 0 Then sText = sText.Replace(vbCr, sReplaceLfCr)
        If sText.IndexOf(vbTab) >= 0 Then sText = sText.Replace(vbTab, " ")
        Return sText
    End Function

    ''' <summary>
    ''' Tabs and all line-break forms become single spaces; CRLF is handled first so it yields one
    ''' space, not two.
    ''' </summary>
    Public Function s_StripLfCrTab(ByVal sText As String) As String
        If sText Is Nothing Or sText = "" Then Return ""
        If sText.IndexOf(vbCrLf) >= 0 Then sText = sText.Replace(vbCrLf, " ")
        If sText.IndexOf(vbLf) >= 0 Then sText = sText.Replace(vbLf, " ")
        If sText.IndexOf(vbCr) >= 0 Then sText = sText.Replace(vbCr, " ")
        If sText.IndexOf(vbTab) >= 0 Then sText = sText.Replace(vbTab, " ")
        Return sText
    End Function

    ''' <summary>
    ''' An in-place version of s_StripLfCrTab; unlike the function, it leaves a Nothing argument as
    ''' Nothing.
    ''' </summary>
    Public Sub StripLfCrTab(ByRef sText As String)
        If sText Is Nothing Or sText = "" Then Exit Sub
        If sText.IndexOf(vbCrLf) >= 0 Then sText = sText.Replace(vbCrLf, " ")
        If sText.IndexOf(vbLf) >= 0 Then sText = sText.Replace(vbLf, " ")
        If sText.IndexOf(vbCr) >= 0 Then sText = sText.Replace(vbCr, " ")
        If sText.IndexOf(vbTab) >= 0 Then sText = sText.Replace(vbTab, " ")
    End Sub

    ''' <summary>
    ''' Collects every span between sStartText and the next sEndText and joins them with "|". It
    ''' returns empty if the start text is absent or no end follows the first start. Empty spans
    ''' before the first non-empty one disappear: "[][b]" gives "b".
    ''' </summary>
    Public Function s_ExtractAllTextsInMiddle(ByVal sText As String, ByVal sStartText As String, ByVal sEndText As String) As String
        Dim iPosStart As Integer, iPosEnd As Integer
        iPosStart = sText.IndexOf(sStartText)
        If iPosStart < 0 Then Return ""
        While iPosStart >= 0
            iPosStart = iPosStart + sStartText.Length
            iPosEnd = sText.IndexOf(sEndText, iPosStart)
            If iPosEnd < 0 Then Exit While
            If s_ExtractAllTextsInMiddle = "" Then
                s_ExtractAllTextsInMiddle = sText.Substring(iPosStart, iPosEnd - iPosStart)
            Else
                s_ExtractAllTextsInMiddle = s_ExtractAllTextsInMiddle & "|" & sText.Substring(iPosStart, iPosEnd - iPosStart)
            End If
            ' The next search starts at the end marker itself, so one marker can close a span and
            ' open the next one. With "|" as both markers, "|a|b|" gives "a|b".
            iPosStart = sText.IndexOf(sStartText, iPosEnd)
        End While
    End Function

    ''' <summary>
    ''' Replaces every literal "&lt;tab&gt;" with a tab character. It asks the user first only when
    ''' bAskBeforeReplacing is True and the text contains "&lt;tab&gt;". Nothing is returned
    ''' unchanged.
    ''' </summary>
    Public Function s_ReplaceBracketTabWithTab(ByVal sText As String, ByVal bAskBeforeReplacing As Boolean) As String
        'If bAskBeforeReplacing = true then ask before replacing; otherwise do it automatically
        If sText Is Nothing Then
            Return sText
        Else
            If sText.IndexOf("<tab>") >= 0 Then
                If bAskBeforeReplacing = False OrElse MsgBox("Replace all occurrences of <tab> with a tab character?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                    Return sText.Replace("<tab>", vbTab)
                Else
                    Return sText
                End If
            Else
                Return sText
            End If
        End If

    End Function

    ''' <summary>
    ''' Repeatedly removes the first opening marker through the next closing marker after it. An
    ''' opening marker with no close cuts off the rest of the text. Each pass rescans from the
    ''' start, so nested brackets leave debris: "a[b[c]d]e" becomes "ad]e".
    ''' </summary>
    Public Function s_StripOutBracketedText(ByVal sField As String, ByRef sOpenBracket As String, ByRef sCloseBracket As String) As String
        'strips out all [bracketed text]

        Dim iBracket As Integer, iCloseBracket As Integer

        If sField Is Nothing Then
            Return ""
        ElseIf sField.Length = 0 Then
        Else
            iCloseBracket = -1
            iBracket = sField.IndexOf(sOpenBracket)
            While iBracket >= 0
                ' The search starts after the opening marker, so identical open and close markers
                ' such as "|" still pair up.
                iCloseBracket = sField.IndexOf(sCloseBracket, iBracket + 1)
                If iCloseBracket > 0 Then
                    sField = sField.Substring(0, iBracket) & sField.Substring(iCloseBracket + sCloseBracket.Length)
                Else
                    sField = sField.Substring(0, iBracket)
                End If
                iBracket = sField.IndexOf(sOpenBracket)
            End While
        End If

        Return sField

    End Function

    ''' <summary>
    ''' Splits the text at each opening marker and drops each piece's text up to and including its
    ''' closing marker. It then trims the piece and cuts it just after the first sChopChar, unless
    ''' that is its last character. Non-empty pieces are joined with single spaces. "Smith, J [x]
    ''' Jones, K" with "[", "]" and "," gives "Smith, Jones,".
    ''' </summary>
    Public Function s_StripOutBracketedTextAndChopAtCharBetweenBrackets(ByRef sField As String, ByRef sOpenBracket As String, ByRef sCloseBracket As String, ByRef sChopChar As String) As String

        Dim i As Integer, iLastClosingBracket As Integer, iComma As Integer, sBits() As String, sAns As String = ""

        If sField Is Nothing OrElse sField.Length = 0 Then
            Return ""
        Else
            sBits = sField.Split(sOpenBracket)
            For i = 0 To UBound(sBits)
                iLastClosingBracket = sBits(i).IndexOf(sCloseBracket)
                If iLastClosingBracket > 0 Then sBits(i) = sBits(i).Substring(iLastClosingBracket + sCloseBracket.Length)
                sBits(i) = sBits(i).Trim
                iComma = sBits(i).IndexOf(sChopChar)
                If iComma >= 0 And iComma < sBits(i).Length - 1 Then sBits(i) = sBits(i).Substring(0, iComma + 1)
                If sBits(i) <> "" Then
                    If sAns = "" Then
                        sAns = sBits(i)
                    Else
                        sAns = sAns & " " & sBits(i)
                    End If
                End If
            Next
            Return sAns
        End If
    End Function

    ''' <summary>
    ''' Handles two shapes of input. With five or more space-separated fields, fields 1, 2 and 3 are
    ''' taken as day, month abbreviation and year, and field 4 as time. Otherwise it expects
    ''' year-month-day separated by hyphens, then a space and a time. The month from an abbreviation
    ''' has no leading zero, while the day is kept as written. sMozdehDateAndTime receives
    ''' day/month/year plus the time.
    ''' </summary>
    Public Function s_MakeDateFileName(ByVal sPubDate As String, ByRef sMozdehDateAndTime As String) As String
        'returns YYYY.MM.DD date format for citation analysis & DD/MM/YYYY for Mozdeh format
        Dim sBits() As String, sDay As String, sMonth As String, sYear As String, iHyphen1 As Integer, iHyphen2 As Integer, iSpace3 As Integer

        sBits = sPubDate.Split(" "c)

        If UBound(sBits) >= 4 Then ' more normal format likely
            sYear = sBits(3)
            sDay = sBits(1)
            Select Case sBits(2)
                Case "Jan" : sMonth = "1"
                Case "Feb" : sMonth = "2"
                Case "Mar" : sMonth = "3"
                Case "Apr" : sMonth = "4"
                Case "May" : sMonth = "5"
                Case "Jun" : sMonth = "6"
                Case "Jul" : sMonth = "7"
                Case "Aug" : sMonth = "8"
                Case "Sep" : sMonth = "9"
                Case "Oct" : sMonth = "10"
                Case "Nov" : sMonth = "11"
                Case "Dec" : sMonth = "12"
                Case Else
                    MsgBox("Unrecognised date format" & sPubDate)
                    Return ""
            End Select
        Else : iHyphen1 = sPubDate.IndexOf("-")
            ' iHyphen1 must be above 0, so a year must precede it. iSpace3 stays 0 unless both
            ' hyphens and a later space are found, which is what selects the hyphen branch.
            If iHyphen1 > 0 Then
                iHyphen2 = sPubDate.IndexOf("-", iHyphen1 + 1)
                If iHyphen2 > 0 Then iSpace3 = sPubDate.IndexOf(" ", iHyphen2 + 1)
            End If
            If iSpace3 > 0 Then 'format of YYYY-MM-DD HH-MM-SS (or similar) stored in Google Spreadsheets
                sDay = sPubDate.Substring(iHyphen2 + 1, iSpace3 - iHyphen2 - 1)
                sMonth = sPubDate.Substring(iHyphen1 + 1, iHyphen2 - iHyphen1 - 1)
                sYear = sPubDate.Substring(0, iHyphen1)
                sMozdehDateAndTime = sDay & "/" & sMonth & "/" & sYear & " " & sPubDate.Substring(iSpace3 + 1)
                Return sYear & "." & sMonth & "." & sDay
            Else
                MsgBox("Unrecognised date format" & sPubDate) 'unrecognised date format
                Return ""
            End If
        End If
        ' Reached only in the space-separated branch, where field 4 holds the time.
        sMozdehDateAndTime = sDay & "/" & sMonth & "/" & sYear & " " & sBits(4)

        Return sYear & "." & sMonth & "." & sDay
    End Function

    Public Function i_Bool(ByVal bBool As Boolean) As Integer
        'converts boolean variables to integers - pointless function!
        If bBool = True Then Return 1
        Return 0
    End Function

    ''' <summary>
    ''' Indexes file 1 once on column iCol1, then scans each file 2 and looks up its lowercased
    ''' column iCol2 to find the matching file-1 line. Output is appended in UTF-8 to the file-2
    ''' name with "_merged.txt". Matches are written as the file-1 line, a tab, then the file-2
    ''' line. The return value counts every line written across all files, including padded
    ''' unmatched lines.
    ''' </summary>
    Public Function i_Match2FilesByColsAllFiles(ByRef sSourceFile1 As String, ByRef sSourceFiles2() As String, ByVal iCol1 As Integer, ByVal iCol2 As Integer, ByVal bPrintLine2AndBlankIfNoMatchingLine1 As Boolean, ByVal bPrintLine1AndBlankIfNoMatchingLine2 As Boolean, ByRef frmSearch As Search, Optional ByVal bFilesContainHeaderLines As Boolean = False) As Integer
        'Matches 2 files by cols in all files

        Const FILE1_ID_BLANK = True

        Dim bIgnoreBlankCells As Boolean = True
        Dim sLine As String, sBits() As String, mp As Integer, iFiles2 As Integer, iCountMatchedItems As Integer
        Dim iNumberOfFiles2 As Integer, sFile1Items() As String, sFile1ItemKeysAsSortedArray() As String, iFile1ItemsCaseToKeyPtr() As Integer
        Dim iFile1ItemsKeyToCasePtr() As Integer, iFile1ItemsKeyCount As Integer
        Dim bMatched() As Boolean, sVersion As String, sBlankLine As String, sFile1ID As String, sLine1Blank As String, sMatchingText As String

        iNumberOfFiles2 = UBound(sSourceFiles2) + 1

        sMatchingText = "Reading file 1: " & sSourceFile1
        LookBusyAgain(sMatchingText, frmSearch, 0, iNumberOfFiles2)
        ReadFileAndIndexColumn(sSourceFile1, iCol1, sFile1ItemKeysAsSortedArray, sFile1Items, iFile1ItemsCaseToKeyPtr, iFile1ItemsKeyToCasePtr, iFile1ItemsKeyCount, FILE1_ID_BLANK, False, False, 0, False)
        ' Flags are indexed by file-1 item position and are reset for each file 2, so unmatched
        ' file-1 lines are reported per file 2.
        ReDim bMatched(iFile1ItemsKeyCount + 2)
        sFile1ID = s_FirstLineOfFile(sSourceFile1)
        ' Padding for a missing file-1 side copies the tab count of file-1 item 2. With fewer than
        ' two items it stays Nothing, so only the joining tab is written.
        If iFile1ItemsKeyCount > 1 Then sLine1Blank = s_MakeTextWithSameNumberOfTabs(sFile1Items(2))

        For Each sVersion In sSourceFiles2
            For mp = 1 To iFile1ItemsKeyCount : bMatched(mp) = False : Next

            iFiles2 = iFiles2 + 1
            Dim FileToMatch2 As StreamReader = New StreamReader(sVersion)
            sMatchingText = "Merging with file 2..." & sVersion : LookBusyAgain(sMatchingText, frmSearch, iFiles2, iNumberOfFiles2)
            ' Opened in append mode, so running again adds to an existing merged file rather than
            ' replacing it.
            Dim OverlapFile As StreamWriter = New StreamWriter(s_ChopFileNameExtension(sVersion) & "_merged.txt", True, System.Text.Encoding.UTF8)

            sLine = FileToMatch2.ReadLine()
            ' Padding for a missing file-2 side copies the tab count of file 2's first line.
            sBlankLine = s_MakeTextWithSameNumberOfTabs(sLine)

            ' With header lines, the first line of file 2 is a heading, joined to the first line
            ' of file 1. That item is also marked matched so it is never reported as unmatched.
            If bFilesContainHeaderLines = True Then
                OverlapFile.WriteLine(sFile1ID & vbTab & sLine)
                bMatched(1) = True
                sLine = FileToMatch2.ReadLine()
            End If
            While sLine IsNot Nothing
                sBits = sLine.Split(vbTab)
                ' Lines too short to have column iCol2 are skipped entirely and are not written
                ' even as unmatched.
                If UBound(sBits) >= iCol2 Then
                    ' A blank key never matches; -1 sends it to the unmatched branch.
                    If bIgnoreBlankCells = True And sBits(iCol2) = "" Then
                        mp = -1
                    Else
                        mp = Trie.i_GetTriePositionForString(sBits(iCol2).ToLower, sFile1ItemKeysAsSortedArray, iFile1ItemsCaseToKeyPtr, iFile1ItemsKeyToCasePtr, iFile1ItemsKeyCount, True)
                    End If
                    If mp > 0 Then
                        bMatched(mp) = True
                        OverlapFile.WriteLine(sFile1Items(mp) & vbTab & sLine)
                        iCountMatchedItems = iCountMatchedItems + 1
                    Else
                        If bPrintLine2AndBlankIfNoMatchingLine1 = True Then
                            OverlapFile.WriteLine(sLine1Blank & vbTab & sLine)
                            iCountMatchedItems = iCountMatchedItems + 1
                        End If
                    End If
                End If
                sLine = FileToMatch2.ReadLine()
            End While
            FileToMatch2.Close()

            If bPrintLine1AndBlankIfNoMatchingLine2 = True Then
                For mp = 1 To iFile1ItemsKeyCount
                    If bMatched(mp) = False Then
                        OverlapFile.WriteLine(sFile1Items(mp) & vbTab & sBlankLine)
                        iCountMatchedItems = iCountMatchedItems + 1
                    End If
                Next
            End If

            OverlapFile.Close()
        Next
        Return iCountMatchedItems

    End Function

    ''' <summary>
    ''' Groups consecutive lines by user and counts, for each user's run, every unordered pair of
    ''' items in that run. It then writes the pairs sorted by count, highest first. Column numbers
    ''' are given 1-based. Input must be grouped by user, because a user split over two runs gets no
    ''' pairs across the runs.
    ''' </summary>
    Public Sub MakeCocitationCountFromUsersAndResources(ByRef sSourceFile As String, ByVal iUserCol As Integer, ByVal iCitedCol As Integer, ByVal sSeparator As String, ByRef sSaveFile As String, ByRef frmSearch As Search)
        'Requires 3 columns of data in sSourceFile: UserID, ResourceID_ViewedByUser
        'NB makes most sense to do this before converting back to resource IDs (if using a PLAD data matrix)
        Const iInitialSize = 1000000

        Dim cit1() As String, citColl1(), citColl2() As Integer, iCocitations() As Integer
        Dim iVoteCount As Integer
        Dim iMaxVotes As Integer = iInitialSize
        ReDim cit1(iMaxVotes), citColl1(iMaxVotes), citColl2(iMaxVotes), iCocitations(iMaxVotes)

        Const iMaxUsers = 1000000

        Dim sUserName As String, iCurrentMaxUsers As Integer = iMaxUsers, iCountOfUserLines As Integer
        Dim sCitedByUser() As String

        ' Converts the 1-based column arguments to zero-based field indexes.
        iCitedCol = iCitedCol - 1 : iUserCol = iUserCol - 1
        ReDim sCitedByUser(iCurrentMaxUsers)

        Dim SourceFile As StreamReader = New StreamReader(sSourceFile)
        Dim sLine As String = SourceFile.ReadLine()
        Dim CocitationFile As StreamWriter
        Dim sBits(), sCitText As String, i As Integer, j As Integer, k As Integer, iTriePosition As Integer
        Dim SortedArray() As Integer

        While sLine IsNot Nothing
            sBits = sLine.Split(sSeparator)
            If UBound(sBits) >= iCitedCol Then
                ' Lines with a blank user field are skipped and do not end the current user's run.
                If sBits(iUserCol) <> "" Then
                    If sBits(iUserCol) <> sUserName Then
                        ' A user with n items yields n(n-1)/2 pairs, so 4 items add 6 pair counts.
                        ' A repeated item pairs with itself.
                        For i = 1 To iCountOfUserLines - 1
                            For j = i + 1 To iCountOfUserLines
                                ' Putting the smaller string first gives "a then b" and "b then a"
                                ' the same key, so both orders add to one count.
                                If sCitedByUser(i) < sCitedByUser(j) Then
                                    sCitText = sCitedByUser(i) & vbTab & sCitedByUser(j) 'tab sep more user friendly
                                Else
                                    sCitText = sCitedByUser(j) & vbTab & sCitedByUser(i)
                                End If
                                If iMaxVotes = iVoteCount Then
                                    iMaxVotes = iMaxVotes * 2
                                    ReDim Preserve cit1(iMaxVotes), citColl1(iMaxVotes), citColl2(iMaxVotes), iCocitations(iMaxVotes)
                                End If
                                iTriePosition = 1
                                Trie.i_GetTriePositionForStringAndRecordCount(sCitText, iTriePosition, cit1, iCocitations, citColl1, citColl2, iVoteCount)
                            Next
                        Next
                        ' On the first user change, sUserName is still Nothing and the run is
                        ' empty, so no pairs are added. The form title shows progress, and
                        ' DoEvents keeps the window responsive.
                        frmSearch.Text = iVoteCount & " pairs. Last user: " & sUserName
                        sUserName = sBits(iUserCol) 'set new user name
                        iCountOfUserLines = 0
                        System.Windows.Forms.Application.DoEvents()
                    End If
                    iCountOfUserLines = iCountOfUserLines + 1
                    ' Doubles the per-user buffer when a single run fills it.
                    If iCurrentMaxUsers = iCountOfUserLines Then
                        iCurrentMaxUsers = iCurrentMaxUsers * 2
                        ReDim Preserve sCitedByUser(iCurrentMaxUsers)
                    End If
                    sCitedByUser(iCountOfUserLines) = sBits(iCitedCol)
                End If
            End If
            sLine = SourceFile.ReadLine()
        End While

        ' Pairs are otherwise emitted only on a user change, so this repeats the pairing for the
        ' final user's run after end of file.
        For i = 1 To iCountOfUserLines - 1
            For j = i + 1 To iCountOfUserLines
                If sCitedByUser(i) < sCitedByUser(j) Then
                    sCitText = sCitedByUser(i) & vbTab & sCitedByUser(j) 'tab sep more user friendly
                Else
                    sCitText = sCitedByUser(j) & vbTab & sCitedByUser(i)
                End If
                If iMaxVotes = iVoteCount Then
                    iMaxVotes = iMaxVotes * 2
                    ReDim Preserve cit1(iMaxVotes), citColl1(iMaxVotes), citColl2(iMaxVotes), iCocitations(iMaxVotes)
                End If
                iTriePosition = 1
                Trie.i_GetTriePositionForStringAndRecordCount(sCitText, iTriePosition, cit1, iCocitations, citColl1, citColl2, iVoteCount)
            Next j
        Next i
        SourceFile.Close()

        ' The index array 1..iVoteCount is sorted by count, highest first. Each stored key already
        ' holds a tab between its two items, so output rows line up with the three-column header.
        ReDim SortedArray(iVoteCount + 1) : For k = 1 To iVoteCount : SortedArray(k) = k : Next
        Sort.QuickSortNumbersDescendingViaIndex(iCocitations, SortedArray, 1, iVoteCount)
        CocitationFile = New StreamWriter(sSaveFile)
        CocitationFile.WriteLine("Cited1" & vbTab & "Cited2" & vbTab & "CocitationCount")
        For k = 1 To iVoteCount
            CocitationFile.WriteLine(cit1(SortedArray(k)) & vbTab & iCocitations(SortedArray(k)))
        Next
        CocitationFile.Close()

    End Sub

End Module
