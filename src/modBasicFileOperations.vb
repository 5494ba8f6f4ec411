Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Collections.Generic
Imports System.Linq
Imports System.Text
Imports System.Web


Partial Module modBasicFileOperations

    Public dgProcessingStart As Date

#Region "StopIfFileDoesNotExist"

    ''' <summary>
    ''' End terminates the whole program at once, so callers only get control back when the name is
    ''' non-empty and the file exists.
    ''' </summary>
    Public Sub StopIfFileDoesNotExist(ByRef sFileName As String)

        If sFileName = "" Then
            MsgBox("A file name should have been selected! The program will now close.")
            End
        End If

        If Not File.Exists(sFileName) Then
            MsgBox("File not found! The program will now close. " & sFileName)
            End
        End If

    End Sub

#End Region

#Region "StopIfNoFileNameEntered"

    Public Sub StopIfNoFileNameEntered(ByRef sFileName As String)

        If sFileName = "" Then
            MsgBox("A file name should have been selected! The program will now close.")
            End
        End If

    End Sub

#End Region

    ''' <summary>
    ''' Moves the original file, so it no longer exists under its own name afterwards. ".bak" is
    ''' tried first, then "1.bak" to "10000.bak". If all of those names are taken, nothing is moved,
    ''' and sBackupFilename holds the last name tried.
    ''' </summary>
    Public Sub BackupMoveFileToNextFreeFilename(ByRef sOriginalFile As String, ByRef sBackupFilename As String)

        '4.7.2013 expect that there may be a backup needed when changes are made like removal of rows

        sBackupFilename = s_ChopFileNameExtension(sOriginalFile) & ".bak"
        If Not File.Exists(sBackupFilename) Then
            File.Move(sOriginalFile, sBackupFilename)
        Else
            For i = 1 To 10000
                sBackupFilename = s_ChopFileNameExtension(sOriginalFile) & i & ".bak"
                If Not File.Exists(sBackupFilename) Then
                    File.Move(sOriginalFile, sBackupFilename)
                    Exit For
                End If
            Next i
        End If

    End Sub

#Region "Save to file return filename"

    Public Sub SaveTextToNextFreeNumberedFilename(ByRef sText As String, _
                                    ByRef sInitialFilename As String)

        'Saves file.htm as file1.htm when file.htm exists
        'Saves file1.htm as file1.htm when file1.htm does not exist

        Dim sChoppedFN As String = s_ChopFileNameExtension(sInitialFilename)
        Dim sExtension As String = s_FileNameExtension(sInitialFilename)
        Dim sNewFilename As String

        ' Numbering always starts at 1, so the initial name itself is never written. If all
        ' 1000000 names exist, nothing is saved.
        For i = 1 To 1000000
            sNewFilename = sChoppedFN & i & "." & sExtension
            If Not File.Exists(sNewFilename) Then
                SaveTextToFile(sText, sNewFilename, False)
                Exit For
            End If
        Next i

    End Sub

    Public Sub SaveTextToNextFreeNumberedFilename(ByRef sText As String, _
                                    ByRef sInitialFilename As String, _
                                    ByRef sNumberedFilenameUsed As String)

        'Saves file.htm as file1.htm when file.htm exists
        'Saves file1.htm as file1.htm when file1.htm does not exist

        Dim sChoppedFN As String = s_ChopFileNameExtension(sInitialFilename)
        Dim sExtension As String = s_FileNameExtension(sInitialFilename)

        For i = 1 To 1000000
            ' On return, this holds the name that was written. If every name was taken, it holds
            ' the last name tried.
            sNumberedFilenameUsed = sChoppedFN & i & "." & sExtension
            If Not File.Exists(sNumberedFilenameUsed) Then
                SaveTextToFile(sText, sNumberedFilenameUsed, False)
                Exit For
            End If
        Next i

    End Sub

    Public Sub SaveTextToNextFreeNumberedFilenameWithHeader(ByRef sHeader As String, _
                                    ByRef sText As String, _
                                    ByRef sInitialFilename As String, _
                                    ByRef sNumberedFilenameUsed As String)

        'Saves file.htm as file1.htm when file.htm exists
        'Saves file1.htm as file1.htm when file1.htm does not exist

        Dim sChoppedFN As String = s_ChopFileNameExtension(sInitialFilename)
        Dim sExtension As String = s_FileNameExtension(sInitialFilename)

        For i = 1 To 1000000
            sNumberedFilenameUsed = sChoppedFN & i & "." & sExtension
            If Not File.Exists(sNumberedFilenameUsed) Then
                ' The header is followed by a line break, and the text is written exactly as it
                ' is. The writer uses the StreamWriter default UTF-8 encoding.
                Dim sw As New StreamWriter(sNumberedFilenameUsed)
                sw.WriteLine(sHeader)
                sw.Write(sText)
                sw.Close()
                Exit For
            End If
        Next i

    End Sub

#End Region

    '4.8.2013 Take directory as the substring of a file search leading to the last "\"
    Public Sub GetListOfFilesMatchingSearch(ByRef sSearch As String, _
                                            ByRef sFileList() As String, _
                                            ByRef iFileListCount As Integer)

        'Get list of files in directory matching the search

        Dim sFileTemp As String
        ' Dir returns bare file names, so the part of the search up to and including the last "\"
        ' is put back in front of each name. With no "\" this part is empty.
        Dim sDirectory As String = sSearch.Substring(0, sSearch.LastIndexOf("\") + 1)

        'Look for all files to count
        iFileListCount = i_CountFilesMatchingSearch(sSearch)

        'Reserve enough space in the return array, index 0 is not used
        If iFileListCount > 0 Then
            ' The array has count + 1 slots; slot 0 stays empty and the files fill slots 1 to
            ' count.
            ReDim sFileList(iFileListCount)

            'Load the file names and count number of files to load
            iFileListCount = 0
            ' Dir keeps one shared search state, and calling it with a pattern restarts the scan
            ' after the counting pass.
            sFileTemp = Dir(sSearch, FileAttribute.Normal)
            Do Until sFileTemp = ""
                If sFileTemp <> "." And sFileTemp <> ".." Then
                    iFileListCount += 1
                    sFileList(iFileListCount) = sDirectory & sFileTemp
                    sFileTemp = Dir()
                End If
            Loop
        End If

    End Sub

    'FastCSVRowFiltering filters files more quickly http://stackoverflow.com/questions/16465568/effective-streamreader-for-online-file
    Private Function i_CountFilesMatchingSearch(ByRef sSearch As String) As Integer

        Dim sFileTemp As String
        Dim iCount As Integer

        'Look for all files to count
        sFileTemp = Dir(sSearch, FileAttribute.Normal)
        Do Until sFileTemp = ""
            If sFileTemp <> "." And sFileTemp <> ".." Then
                iCount += 1
            End If
            sFileTemp = Dir()
        Loop

        Return iCount

    End Function

    Public Function i_CountLinesInFile(ByRef sFileName As String, Optional ByVal bIgnoreEmptyLines As Boolean = False) As Integer

        'Return a count of the number of lines in the file.

        Dim iLineCount As Integer = 0
        Dim sr As StreamReader
        Dim sLine As String
        If Not File.Exists(sFileName) Then
            Return 0
        Else
            Try
                sr = New StreamReader(sFileName)
                Do
                    sLine = sr.ReadLine
                    ' Nothing compares equal to "", so when empty lines are ignored the
                    ' end-of-file read is not counted.
                    If Not bIgnoreEmptyLines OrElse sLine <> "" Then
                        iLineCount += 1
                    End If
                Loop Until sLine Is Nothing
                ' When empty lines are counted, the final Nothing read was counted too, so one is
                ' taken off.
                If Not bIgnoreEmptyLines Then iLineCount -= 1
                sr.Close()
            Catch Exc As Exception
                ' On failure the partial count is still returned after the messages.
                MsgBox("Can't [open/count lines in/close] file at line " & iLineCount & vbCrLf & sFileName & vbCrLf & Exc.Message)
                MsgBox("Last line loaded was:" & vbCrLf & sLine)
            End Try
            ' Lets pending window messages run so the form stays responsive between file scans.
            System.Windows.Forms.Application.DoEvents()
            Return iLineCount
        End If

    End Function

    Public Function i_CountLinesInLongestFile(ByRef sFileNames() As String) As Integer

        'Return the line count of the longest of the files.

        Dim iMostLines As Integer = 0
        For Each sFileName As String In sFileNames
            iMostLines = Math.Max(iMostLines, i_CountLinesInFile(sFileName, False))
        Next
        Return iMostLines

    End Function

    Public Function i_CountColumnsInFile(ByRef sFileName As String, _
                                Optional ByVal bFirstLineOnly As Boolean = False, _
                                Optional ByVal bIgnoreEmptyLines As Boolean = False) As Integer

        'Return a count of the maximum number of columns in the file.

        Dim iCharCount, iMaxCharCount As Integer
        Dim sr As StreamReader
        Dim sLine As String
        If Not File.Exists(sFileName) Then
            Return 0
        Else
            Try
                sr = New StreamReader(sFileName)
                Do
                    sLine = sr.ReadLine
                    If sLine IsNot Nothing AndAlso (Not bIgnoreEmptyLines OrElse sLine <> "") Then
                        iCharCount = i_CountMatchingCharsInString(sLine, vbTab)
                        If iCharCount > iMaxCharCount Then
                            iMaxCharCount = iCharCount
                        End If
                        If bFirstLineOnly Then
                            Exit Do
                        End If
                    End If
                Loop Until sLine Is Nothing
                sr.Close()
            Catch Exc As Exception
                MsgBox("Can't [open/count lines in/close] file " & vbCrLf & sFileName & vbCrLf & Exc.Message)
            End Try
            System.Windows.Forms.Application.DoEvents()
            ' Columns are tabs plus one. A line "a<tab>b<tab>c" gives 3, and a file without tabs
            ' gives 1. A missing file gives 0.
            Return iMaxCharCount + 1
        End If

    End Function

    Public Function i_CountEmptyLinesInFile(ByRef sFileName As String) As Integer

        'Return a count of the number of empty lines in the file.

        Dim iLineCount As Integer = 0
        Dim sr As StreamReader
        Dim sLine As String
        If Not File.Exists(sFileName) Then
            Return 0
        Else
            Try
                sr = New StreamReader(sFileName)
                Do
                    sLine = sr.ReadLine
                    ' The end-of-file Nothing is excluded explicitly because Nothing would
                    ' otherwise compare equal to "".
                    If sLine IsNot Nothing AndAlso sLine = "" Then
                        iLineCount += 1
                    End If
                Loop Until sLine Is Nothing
                sr.Close()
            Catch Exc As Exception
                MsgBox("Can't [open/count empty lines in/close] file at line " & iLineCount & vbCrLf & sFileName & vbCrLf & Exc.Message)
                MsgBox("Last line loaded was:" & vbCrLf & sLine)
            End Try
            System.Windows.Forms.Application.DoEvents()
            Return iLineCount
        End If

    End Function

    '29.1.2012 entered to support g_SiteAHREFMeasureWebSiteJournals
    Public Function s_ExtractJournalNameFromLine(ByVal sLine As String, _
                                                 ByRef sJournalKeyWord As String, _
                                                 ByVal iJournalStartPosInLine As Integer) As String

        'Look either side of sJournalKeyWord for a noun phrase containing a capital letter;
        'do not use a sentence fragment

        Dim sSentence As String
        Dim sSentenceBeforeWord As String
        Dim sSentenceAfterWord As String
        Dim sJournalNameAfter As String
        Dim sJournalNameBefore As String
        Dim sWords() As String
        Dim bIsOK As Boolean = False
        Dim sFindKeyWord As String = s_CapilaliseFirstNonWhitespace(sJournalKeyWord)

        ' Tags are stripped first so that the start position and every later search refer to the
        ' visible text, not to the raw HTML.
        RemoveTagsFromHTMLSegmentAndUpdatePositionFastSB(sLine, iJournalStartPosInLine)
        'TRY TO MATCH AFTER REMOVING HTML TAGS
        Dim iFindPos1 As Integer = sLine.IndexOf(sFindKeyWord, iJournalStartPosInLine)
        ' bIsOK is set only when the capitalised keyword sits exactly at the start position, with
        ' or without its trailing whitespace; only then is the keyword put back into the returned
        ' name.
        If iFindPos1 = iJournalStartPosInLine Then bIsOK = True
        If Not bIsOK Then
            Dim iFindPos2 As Integer = sLine.IndexOf(sFindKeyWord.TrimEnd, iJournalStartPosInLine)
            If iFindPos2 = iJournalStartPosInLine Then bIsOK = True
        End If

        '8.9.2011 There may not be a full stop after Journal of X name
        '26.1.2012 Change approach and cut the sentence before and after the Journal name
        Dim iFindPos3 As Integer = sLine.IndexOf(".", iJournalStartPosInLine)
        Dim iFindPos4 As Integer = sLine.IndexOf("</p>", iJournalStartPosInLine)

        'Get sLine before end of paragraph
        If iFindPos3 > 0 AndAlso iFindPos4 > 0 Then
            ' The sentence ends at whichever comes first after the start position: a full stop or
            ' "</p>".
            sSentence = sLine.Substring(0, Math.Min(iFindPos3, iFindPos4))
        ElseIf iFindPos3 > 0 Then
            sSentence = sLine.Substring(0, iFindPos3)
        ElseIf iFindPos4 > 0 Then
            sSentence = sLine.Substring(0, iFindPos4)
        Else
            sSentence = sLine
        End If

        Dim iToBeFound As Integer = sSentence.LastIndexOf(".", iJournalStartPosInLine)
        Dim iToBeFound2 As Integer = sSentence.LastIndexOf(">", iJournalStartPosInLine)

        'If we have a full stop and a right tag mark then take whichever is further back in the sLine 
        If iToBeFound > 0 AndAlso iToBeFound2 > 0 Then
            ' The sentence starts after the last "." or ">" at or before the start position, and
            ' the position is rebased to match. For example, in "Hello. Journal of X" with the
            ' start at 7, the cut is after index 5, so the start becomes 1 in " Journal of X".
            sSentence = sSentence.Substring(Math.Max(iToBeFound, iToBeFound2) + 1)
            iJournalStartPosInLine -= (Math.Max(iToBeFound, iToBeFound2) + 1)
        ElseIf iToBeFound > 0 Then
            sSentence = sSentence.Substring(iToBeFound + 1)
            iJournalStartPosInLine -= (iToBeFound + 1)
        ElseIf iToBeFound2 > 0 Then
            sSentence = sSentence.Substring(iToBeFound2 + 1)
            iJournalStartPosInLine -= (iToBeFound2 + 1)
        End If

        ' Returns "" unless at least 7 characters follow the start position, the sentence is at
        ' least 10 characters long and the position was not pushed below zero by the rebasing.
        If iJournalStartPosInLine > sSentence.Length - 7 OrElse sSentence.Length < 10 OrElse iJournalStartPosInLine < 0 Then Return ""

        'Look for the Journal name between keyword and anything up to following full stop
        Dim iPosSentenceEnd As Integer = sSentence.IndexOf(" ", iJournalStartPosInLine + 7)
        If iPosSentenceEnd > 0 Then
            sJournalNameAfter = sSentence.Substring(iPosSentenceEnd + 1).Replace(",", "").Trim
        End If
        If sJournalNameAfter <> "" Then
            sWords = s_ConvertWhiteSpaceToSpace(sJournalNameAfter).Split(" ")
            sSentenceAfterWord = s_ExtractNounPhrase(sWords)
        End If

        'Look for the Journal name between start of sSentence and keyword
        If iJournalStartPosInLine >= 0 Then sJournalNameBefore = sSentence.Substring(0, iJournalStartPosInLine).Replace(",", "").Trim
        If sJournalNameBefore <> "" Then
            sWords = s_ConvertWhiteSpaceToSpace(sJournalNameBefore).Split(" ")
            sSentenceBeforeWord = s_ExtractNounPhraseFromEnd(sWords)
        End If

        sFindKeyWord = sFindKeyWord.Trim

        ' These two phrases sit in front of a name without being part of it, so they are
        ' discarded.
        If sSentenceBeforeWord = "Writing in the" Then sSentenceBeforeWord = ""
        If sSentenceBeforeWord = "Reporting in the" Then sSentenceBeforeWord = ""

        ' Unset parts are Nothing, which compares equal to "" here, so a side that was never
        ' assigned counts as empty.
        If sSentenceBeforeWord = "" Then
            If sSentenceAfterWord = "" Then
                Return ""
            ElseIf bIsOK Then
                Return sFindKeyWord & " " & sSentenceAfterWord
            Else
                Return sSentenceAfterWord
            End If
        Else
            If sSentenceAfterWord = "" Then
                If bIsOK Then
                    Return sSentenceBeforeWord & " " & sFindKeyWord
                Else
                    Return sSentenceBeforeWord
                End If
            Else
                If bIsOK Then
                    Return sSentenceBeforeWord & " " & sFindKeyWord & " " & sSentenceAfterWord
                ElseIf sSentenceAfterWord.Length >= sSentenceBeforeWord.Length Then
                    If sSentenceAfterWord.IndexOf("Dr ") >= 0 Then
                        Return sSentenceBeforeWord
                    ElseIf sSentenceAfterWord.IndexOf("Prof ") >= 0 Then
                        Return sSentenceBeforeWord
                    ElseIf sSentenceAfterWord.IndexOf("Professor ") >= 0 Then
                        Return sSentenceBeforeWord
                    ElseIf sSentenceAfterWord.IndexOf("University ") >= 0 Then
                        Return sSentenceBeforeWord
                    Else
                        Return sSentenceAfterWord
                    End If
                Else
                    If sSentenceBeforeWord.IndexOf("Dr ") >= 0 Then
                        Return sSentenceAfterWord
                    ElseIf sSentenceBeforeWord.IndexOf("Prof ") >= 0 Then
                        Return sSentenceAfterWord
                    ElseIf sSentenceBeforeWord.IndexOf("Professor ") >= 0 Then
                        Return sSentenceAfterWord
                    ElseIf sSentenceBeforeWord.IndexOf("University ") >= 0 Then
                        Return sSentenceAfterWord
                    Else
                        Return sSentenceBeforeWord
                    End If
                End If
            End If
        End If

    End Function

    ''' <summary>
    ''' Strips HTML tags in place without adding spaces, so "a&lt;/b&gt;b" becomes "ab".
    ''' iPosOutsideTags is moved to the same character in the stripped text. If it pointed inside a
    ''' tag it becomes 0. Example: "&lt;b&gt;Journal" with position 3 becomes "Journal" with
    ''' position 0.
    ''' </summary>
    Public Sub RemoveTagsFromHTMLSegmentAndUpdatePositionFastSB(ByRef sHTML As String, ByRef iPosOutsideTags As Integer)
        'Removes tags from HTML until none are left
        '29.1.2012 new tests added at start to avoid millions of forum messages on web sites with many anchor links
        'This version removes < to end>, replacing subsegments between > and < with a space.

        'Corrections made by disabling lines (1) (this approach added too many spaces) and (2)
        'Also disable "sHTML.Length - 1" to include the full sHTML. 1.2.2012

        If sHTML.Length < 3 Then Exit Sub '1

        Dim iIn As Integer = sHTML.IndexOf("<")
        Dim iOut As Integer = sHTML.IndexOf(">")
        If iIn < 0 AndAlso iOut < 0 Then Exit Sub
        Dim iPrevOutsidePosition As Integer = iPosOutsideTags

        '(1) to avoid starting with space if sHTML begins with tags followed by words
        If iOut >= 0 And iOut < iIn Then
            If iPrevOutsidePosition > iOut Then
                iPosOutsideTags -= (iOut + 1)
            Else
                iPosOutsideTags = 0
            End If
        Else
            ' A "<" with no ">" anywhere truncates the text at that "<". A position past it is
            ' reset to 0.
            If iIn >= 0 AndAlso iOut < 0 Then
                sHTML = sHTML.Substring(0, iIn)
                If iPrevOutsidePosition > iIn Then iPosOutsideTags = 0
                Exit Sub
            End If
            ' Setting this to -1 makes the loop below start copying from index 0.
            iOut = -1
        End If

        Dim sb As New StringBuilder(sHTML.Length) '2
        Do
            iIn = sHTML.IndexOf("<", iOut + 1)

            '(2) stop copying out sub string when <p> or other full tag is encountered, 
            ' but carry on to remove the end tags, hence remove ability to exit from here and following code
            If iIn >= 0 Then
                If iIn > iOut + 1 Then
                    sb.Append(sHTML.Substring(iOut + 1, iIn - iOut - 1))
                End If
                iOut = sHTML.IndexOf(">", iIn)
                ' An unclosed "<" after earlier tags ends the loop, so the text from that "<"
                ' onwards is lost.
                If iOut > 0 Then
                    'iPosOutsideTags unchanged if before tag element
                    If iPrevOutsidePosition > iIn AndAlso iPrevOutsidePosition < iOut Then
                        iPosOutsideTags = 0
                    ElseIf iPrevOutsidePosition > iOut Then
                        ' A tag wholly before the position shortens the position by the tag
                        ' length, including both brackets.
                        iPosOutsideTags -= (iOut - iIn + 1)
                    End If
                Else
                    Exit Do
                End If
            Else
                'End of file cleanup
                If iOut < sHTML.Length Then sb.Append(sHTML.Substring(iOut + 1))
                Exit Do
            End If
        Loop

        ' Any position that ends up outside the stripped text is reset to 0.
        If iPosOutsideTags > sb.Length OrElse iPosOutsideTags < 0 Then iPosOutsideTags = 0
        sHTML = sb.ToString()

    End Sub

    ''' <summary>
    ''' Same stripping as the version above, except a space is added before each copied run of text,
    ''' so "a&lt;/b&gt;b" becomes " a b".
    ''' </summary>
    Public Sub RemoveTagsFromHTMLSegmentAndUpdatePositionFastSB_ReplaceInternalTagsWithSpacesFails(ByRef sHTML As String, ByRef iPosOutsideTags As Integer)
        'Removes tags from HTML until none are left
        '29.1.2012 new tests added at start to avoid millions of forum messages on web sites with many anchor links
        'This version removes < to end>, replacing subsegments between > and < with a space.

        'Corrections made by disabling lines (1) (this approach added too many spaces) and (2)
        'Also disable "sHTML.Length - 1" to include the full sHTML. 1.2.2012

        If sHTML.Length < 3 Then Exit Sub '1

        Dim iIn As Integer = sHTML.IndexOf("<")
        Dim iOut As Integer = sHTML.IndexOf(">")
        If iIn < 0 AndAlso iOut < 0 Then Exit Sub
        Dim iPrevOutsidePosition As Integer = iPosOutsideTags

        '(1) to avoid starting with space if sHTML begins with tags followed by words
        If iOut >= 0 And iOut < iIn Then
            If iPrevOutsidePosition > iOut Then
                iPosOutsideTags -= (iOut + 1)
            Else
                iPosOutsideTags = 0
            End If
        Else
            If iIn >= 0 AndAlso iOut < 0 Then
                sHTML = sHTML.Substring(0, iIn)
                If iPrevOutsidePosition > iIn Then iPosOutsideTags = 0
                Exit Sub
            End If
            iOut = -1
        End If

        Dim sb As New StringBuilder(sHTML.Length) '2
        Do
            iIn = sHTML.IndexOf("<", iOut + 1)

            '(2) stop copying out sub string when <p> or other full tag is encountered, 
            ' but carry on to remove the end tags, hence remove ability to exit from here and following code
            If iIn >= 0 Then
                If iIn > iOut + 1 Then
                    sb.Append(" ")
                    sb.Append(sHTML.Substring(iOut + 1, iIn - iOut - 1))
                End If
                iOut = sHTML.IndexOf(">", iIn)
                If iOut > 0 Then
                    'iPosOutsideTags unchanged if before tag element
                    If iPrevOutsidePosition > iIn AndAlso iPrevOutsidePosition < iOut Then
                        iPosOutsideTags = 0
                    ElseIf iPrevOutsidePosition > iOut Then
                        If iIn > iOut + 1 Then
                            iPosOutsideTags -= (iOut - iIn)
                        Else
                            iPosOutsideTags -= (iOut - iIn + 1)
                        End If
                    End If
                Else
                    Exit Do
                End If
            Else
                'End of file cleanup
                If iOut < sHTML.Length Then sb.Append(sHTML.Substring(iOut + 1))
                Exit Do
            End If
        Loop

        If iPosOutsideTags > sb.Length OrElse iPosOutsideTags < 0 Then iPosOutsideTags = 0
        sHTML = sb.ToString()

    End Sub

    ''' <summary>
    ''' Removes one tag at a time from a StringBuilder. Any tag starting before iPos shortens iPos
    ''' by its length, with 0 as the floor.
    ''' </summary>
    Public Sub RemoveTagsFromHTMLSegmentAndUpdatePositionSBUntested(ByRef sHTML As String, ByRef iPos As Integer)
        'Removes tags from HTML until none are left

        If sHTML.Length < 3 Then Exit Sub

        Dim iIn, iOut, iPrevLength As Integer
        Dim sb As New StringBuilder(sHTML)
        iIn = sb.ToString().IndexOf("<")

        Do While iIn >= 0
            iOut = sb.ToString().IndexOf(">", iIn)
            If iOut < iIn Then Exit Do
            If iPos > iIn Then iPos -= (iOut - iIn + 1)
            If iPos < 0 Then iPos = 0

            iPrevLength = sb.Length

            If iIn = 0 Then
                If iOut = sb.ToString().Length - 1 Then
                    sHTML = ""
                    iPos = 0
                    Exit Sub
                Else
                    sb.Remove(0, iOut + 1)
                End If
            Else
                If iOut = sb.ToString().Length - 1 Then
                    sb.Length = iIn
                    sHTML = sb.ToString()
                    Exit Sub
                Else
                    sb.Remove(iIn, iOut - iIn + 1)
                End If
            End If

            'Clean up when last sub-chunk is removed, or just return file if nothing was cut out
            If sb.Length < 3 OrElse sb.Length >= iPrevLength Then
                sHTML = sb.ToString()
                Exit Sub
            End If

            'Just start scanning at current iIn location
            iIn = sb.ToString().IndexOf("<", iIn)
        Loop

        sHTML = sb.ToString()

    End Sub

    ''' <summary>
    ''' Same one-tag-at-a-time removal on plain strings. It stops when fewer than 3 characters
    ''' remain or when a "&lt;" has no closing "&gt;", keeping the removals done so far.
    ''' </summary>
    Public Sub RemoveTagsFromHTMLSegmentAndUpdatePositionSlow(ByRef sHTML As String, ByRef iPos As Integer)
        'Removes tags from HTML until none are left

        Dim iIn, iOut, iPrevLength As Integer
        iIn = sHTML.IndexOf("<")

        Do While iIn >= 0
            iOut = sHTML.IndexOf(">", iIn)
            If iOut < iIn Then Exit Sub
            If iPos > iIn Then iPos -= (iOut - iIn + 1)
            If iPos < 0 Then iPos = 0

            iPrevLength = sHTML.Length

            If iIn = 0 Then
                If iOut = sHTML.Length - 1 Then
                    sHTML = ""
                    iPos = 0
                    Exit Sub
                Else
                    sHTML = sHTML.Substring(iOut + 1)
                End If
            Else
                If iOut = sHTML.Length - 1 Then
                    sHTML = sHTML.Substring(0, iIn)
                    Exit Sub
                Else
                    sHTML = sHTML.Substring(0, iIn) & sHTML.Substring(iOut + 1)
                End If
            End If

            'Clean up when last sub-chunk is removed, or just return file if nothing was cut out
            If sHTML.Length < 3 OrElse sHTML.Length >= iPrevLength Then Exit Sub

            'Just start scanning at current iIn location
            iIn = sHTML.IndexOf("<", iIn)
        Loop

    End Sub

End Module
