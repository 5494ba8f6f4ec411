' Filters, splits and extracts columns from tab-separated text files, and keeps a word lookup for
' academic stopwords. The file routines share one pattern: a StreamReader reads the input line by
' line, each line is split on tabs, and whole rows or chosen cells go to one or more
' StreamWriters. The stopword lookup keeps module-level state in three parallel arrays and a
' count. PopulateAcademicStopwords fills them through Trie.i_GetTriePositionForString, and
' b_IsAcademicStopword fills them on first use if that has not yet happened. The folder routines
' get their file list once and then call the single-file helpers for each file.
Option Strict Off
Option Explicit On
Imports System.Text.RegularExpressions
Imports System.Text

Partial Module TextProcessing
    '======================================================================================
    Public bgOnlyIndexWordsContainingASCIICharacters As Boolean = True
    Public bgIgnoreWordsContainingURLs As Boolean = True
    Public bgIgnoreEscapedWords As Boolean = True
    Public bgBasicStemmingNoPlurals As Boolean = False
    Public bgIndexWordsContainingNonUKASCIICharacters As Boolean = True
    Public bgIncludeAtAndHashAtWordStart As Boolean = True
    Public bgIgnoreWordsContainingNumbers As Boolean = True
    Public bgPorterWordStemming As Boolean = False
    Public bgRemovePunctuationFromWords As Boolean = True

    Private Const igQueryTypeNormal As Integer = 0
    Private Const igQueryTypeNonAlphabeticBeforeStart As Integer = 1
    Private Const igQueryTypeNonAlphabeticAfterEnd As Integer = 2
    Private Const igQueryTypeNonAlphabeticBeforeStartAndAfterEnd As Integer = 3

    Private sgRefRatings() As String = {"1*", "2*", "3*", "4*", "1*,", "2*,", "3*,", "4*,", "1*.", "2*.", "3*.", "4*.", "Originality", "Significance", "Rigour", "Rigor", "**2***\n\nThis", "**3***\n\nThis", "**4***\n\nThis", "**2***\n\nThe", "**3***\n\nThe", "**4***\n\nThe", "2*\n\nThe", "3*\n\nThe", "4*\n\nThe", "2*\n\nThis", "3*\n\nThis", "4*\n\nThis"}
    Private igGptReportRef As Integer = 1
    Private igGptReportICLR As Integer = 2
    Private igGptReportF1000 As Integer = 3
    Private igGptReportSciPost As Integer = 4
    Private igGptReportSentiment As Integer = 5
    Private igGptReportIcs As Integer = 6
    Private igLlmChatGPT As Integer = 1
    Private igLlmGemini As Integer = 2
    '======================================================================================

    Private sgAcademicStopwords() As String, igAcademicStopwordsLessPtr() As Integer, igAcademicStopwordsMorePtr() As Integer
    ''' <summary>
    ''' igAcademicStopwordsCount also shows whether the table is loaded: zero means
    ''' sgAcademicStopwords and its two pointer arrays are still empty, and b_IsAcademicStopword
    ''' then builds them before it looks anything up.
    ''' </summary>
    Private igAcademicStopwordsCount As Integer
    ''' <summary>
    ''' Pipe-separated default list, used by PopulateAcademicStopwords when it is given no list;
    ''' editing it only affects tables built afterwards.
    ''' </summary>
    Public sgAcademicStopwordList As String = "of|the|and|in|to|a|with|for|is|this|that|on|by|as|was|are|an|from|were|study|be|it|we|result|which|at|using|can|between|or|has|used|have|analysis|these|also|their|not|method|than|more|however|been|two|high|both|our|but|such|into|other|after|all|one|through|most|while|may|there|had|three|no|only|then|they|how|who|those|some|about|out|without|therefore|here|thus|moreover|many|several|will|four|where|should|being|because|second|did|any|if|so|five|since|despite|would|do|particularly|six|yet|much|what|like|having|upon|hence|namely|show|showed|paper|present|found|when|first|among|could|over|investigated|investigate|each|across|article|herein"
    ''' <summary>
    ''' Expects a word that is already lower case and depluralised, because the lookup compares it
    ''' as given; returns True for stopwords and for most very short tokens.
    ''' </summary>
    Public Function b_IsAcademicStopword(ByRef sDepluralisedWordLC As String) As Boolean

        ' Very short input is decided before the table is touched: "" and one-letter words such as
        ' "x" count as stopwords, except "n" and "p".
        Select Case sDepluralisedWordLC.Length
            Case 0
                Return True
            Case 1
                If sDepluralisedWordLC = "n" OrElse sDepluralisedWordLC = "p" Then Return False Else Return True
        End Select

        ' Lazy load, so callers need not call PopulateAcademicStopwords first; a custom list
        ' loaded earlier is kept because the count is then above zero.
        If igAcademicStopwordsCount = 0 Then Call PopulateAcademicStopwords()

        ' The final True argument is the lookup form of the call, and only a result above zero is
        ' treated as a stopword.
        If Trie.i_GetTriePositionForString(sDepluralisedWordLC, sgAcademicStopwords, igAcademicStopwordsLessPtr, igAcademicStopwordsMorePtr, igAcademicStopwordsCount, True) > 0 Then Return True Else Return False

    End Function
    '======================================================================================
    Public Sub PopulateAcademicStopwords(Optional ByRef sAcademicStopwordList As String = "")

        ' Because the parameter is ByRef, a caller that passes an empty variable gets the default
        ' list written back into it.
        If sAcademicStopwordList = "" Then sAcademicStopwordList = sgAcademicStopwordList

        Dim sList() As String, iPtr As Integer

        sList = sAcademicStopwordList.Split("|")

        ' Each array gets one more slot than there are words (for 130 words, indices 0 to 130), so
        ' positions counted from 1 still fit.
        ReDim sgAcademicStopwords(UBound(sList) + 1), igAcademicStopwordsLessPtr(UBound(sList) + 1), igAcademicStopwordsMorePtr(UBound(sList) + 1)

        ' Resetting the count lets a second call rebuild the table from the new list instead of
        ' appending to the old one.
        igAcademicStopwordsCount = 0

        For iPtr = 0 To UBound(sList)
            ' The False argument is the form used for building; every word of the list is passed
            ' through it in list order.
            Call Trie.i_GetTriePositionForString(sList(iPtr), sgAcademicStopwords, igAcademicStopwordsLessPtr, igAcademicStopwordsMorePtr, igAcademicStopwordsCount, False)
        Next iPtr

    End Sub
    '======================================================================================

    Public Sub CopyFileWhenColFreqHighEnough(ByRef sInFiles() As String, iTextMatchCol As Integer, ByRef sMatchTextLc As String, iValCol As Integer, iMinFreq As Integer, bAlwaysCopyFirstLine As Boolean, ByRef sMatchOutFile As String, Optional bReport As Boolean = True)

        ' Copies rows whose numeric value in iValCol is at least iMinFreq and, if sMatchTextLc is
        ' not empty, whose iTextMatchCol cell contains it, from every input file into one output
        ' file; iPtr counts data rows across all files.
        Dim sLine As String, sData() As String, iFileCount As Integer, iCount As Integer, iPtr As Integer
        Dim srReader As System.IO.StreamReader, swWriter As System.IO.StreamWriter = New System.IO.StreamWriter(sMatchOutFile)

        Application.DoEvents()

        For iFileCount = 0 To UBound(sInFiles)

            srReader = New System.IO.StreamReader(sInFiles(iFileCount))

            sLine = srReader.ReadLine

            If iFileCount = 0 Then
                ' Only the first file's header goes to the output; the headers of later files are
                ' never written.
                If bAlwaysCopyFirstLine = True AndAlso (sLine IsNot Nothing) Then swWriter.WriteLine(sLine)
            End If

            ' With bAlwaysCopyFirstLine, the first line of every file is skipped, so each header
            ' stays out of both the copy and the row count.
            If sLine IsNot Nothing AndAlso bAlwaysCopyFirstLine Then sLine = srReader.ReadLine

            Do While sLine IsNot Nothing
                sData = sLine.Split(vbTab)

                iPtr += 1
                ' Rows too short to have the value column are counted in iPtr but never copied.
                If UBound(sData) >= iValCol Then
                    Try
                        ' Val reads the leading number, so "12abc" gives 12 and text with no
                        ' leading digits gives 0; with iMinFreq 5, a value cell of "7" passes.
                        If Val(sData(iValCol)) >= iMinFreq Then
                            ' Only the cell is lowered, so sMatchTextLc must already be lower case
                            ' to match; an iTextMatchCol past the end of the row throws, and the
                            ' empty Catch skips that row.
                            If sMatchTextLc = "" OrElse sData(iTextMatchCol).ToLower.IndexOf(sMatchTextLc) >= 0 Then
                                swWriter.WriteLine(sLine)
                                iCount += 1
                            End If
                        End If
                    Catch ex As Exception

                    End Try
                End If

                sLine = srReader.ReadLine

            Loop

            srReader.Close()

            ' Lets the form process its messages between files during long runs.
            Application.DoEvents()

        Next iFileCount

        swWriter.Close()

        ' The percentage uses rows seen, not rows written; for example, 25 of 200 gives "12.50%".
        ' When no rows were read, the message is skipped, which also avoids dividing by zero.
        If iPtr > 0 And bReport Then MsgBox(iCount & " copied out of " & iPtr & " lines, which is " & Format(iCount / iPtr, "0.00%"), MsgBoxStyle.OkOnly, "Header ignored for counting, if ignored for processing")

    End Sub
    '======================================================================================

    Public Sub CopyHighestValueByID(ByRef sInFile As String, iIdCol As Integer, iValCol As Integer, bCopyFirstLine As Boolean, ByRef sSortedTopFile As String)

        'used for fast previewing of large files in TopLinesForm - 2018-07-07

        Dim iCount As Integer = modBasicFileOperations.i_CountLinesInFile(sInFile, False)
        ' Keeps, for each distinct ID in iIdCol, the row with the highest value in iValCol, and
        ' writes those rows in descending value order under the first line. The arrays are sized
        ' by the file's line count, which is an upper bound on the number of distinct IDs.
        Dim sId(iCount) As String
        Dim iVal(iCount), iLeft(iCount), iRight(iCount) As Integer, iUBoundIdVals As Integer, sLine(iCount) As String
        Dim srReader As New System.IO.StreamReader(sInFile)
        ' The first line is always read as the header and later written out, whatever
        ' bCopyFirstLine says.
        Dim sFirstLine As String = srReader.ReadLine()
        Dim sData As String
        sData = srReader.ReadLine
        Do While sData IsNot Nothing
            Dim sFields() As String = sData.Split(vbTab)
            If UBound(sFields) >= iValCol Then
                Dim iValThisId As Integer
                iValThisId = Val(sFields(iValCol))
                ' The False form of the trie call returns the slot for this ID and grows
                ' iUBoundIdVals when the ID is new, so iVal and sLine are indexed by that slot.
                Dim iid As Integer = Trie.i_GetTriePositionForString(sFields(iIdCol), sId, iLeft, iRight, iUBoundIdVals, False)
                ' The comparison is strict, so on a tie the earlier row is kept; slots start at 0,
                ' so an ID whose values never rise above 0 keeps no row and is written as an empty
                ' line.
                If iValThisId > iVal(iid) Then
                    iVal(iid) = iValThisId
                    sLine(iid) = sData
                End If
            End If
            sData = srReader.ReadLine
        Loop
        srReader.Close()
        Dim iSortedIndex(iUBoundIdVals) As Integer
        For i = 1 To iUBoundIdVals
            ' The index array holds 1..n so the sort can reorder it by iVal while iVal and sLine
            ' keep their slots.
            iSortedIndex(i) = i       'was giving error reference not set to instance of an object when number of next line replaced i, 2016-01-28
        Next i
        Call Sort.QuickSortNumbersDescendingViaIndex(iVal, iSortedIndex, 1, iUBoundIdVals)
        Dim swWriter As New System.IO.StreamWriter(sSortedTopFile)
        swWriter.WriteLine(sFirstLine)
        For i = 1 To iUBoundIdVals
            ' Rows are written through the sorted index, so the largest value comes first.
            swWriter.WriteLine(sLine(iSortedIndex(i)))
        Next i
        swWriter.Close()

    End Sub
    '======================================================================================

    Public Sub MakeArrayOfIntegers(ByRef sCols As String, ByRef iCols() As Integer)

        ' A Nothing input gives a Nothing array, not an empty one, so callers must check before
        ' using UBound.
        If sCols Is Nothing Then
            iCols = Nothing
            Exit Sub
        End If

        Dim sCols2() As String = sCols.Split(",")
        ReDim iCols(UBound(sCols2))
        For i = 0 To UBound(sCols2)
            ' Val turns each comma-separated item into a number with no range check: "2,5,x" gives
            ' {2,5,0}.
            iCols(i) = Val(sCols2(i))
        Next i

    End Sub
    '======================================================================================

    Public Sub SubtractFromArrayOfIntegers(ByRef iCols() As Integer, iNumber As Integer)

        ' Shifts every entry in place, for example subtracting 1 to turn 1-based column numbers
        ' into 0-based indexes.
        For i = 0 To UBound(iCols)
            iCols(i) -= iNumber
        Next i

    End Sub
    '======================================================================================

    Public Sub CopyFileWhenColMatchesSetOfTexts(ByRef sInFile As String, ByRef sMatchText As String, iMatchCols() As Integer, bAllowPartialMatch As Boolean, bMatchAnyCase As Boolean, bAlwaysCopyFirstLine As Boolean, ByRef sMatchOutFile As String, Optional bReport As Boolean = True)

        ' Copies the non-empty rows in which any column in iMatchCols equals, or with
        ' bAllowPartialMatch contains, any of the pipe-separated texts in sMatchText.
        Dim sLine As String, sData() As String, i As Integer, j As Integer, iCount As Integer, iMatchNoInFile() As Integer, iPtr As Integer
        ' sMatchText is ByRef, so with bMatchAnyCase the caller's string is lowered too.
        If bMatchAnyCase Then sMatchText = sMatchText.ToLower
        Dim sMatchTexts() As String = sMatchText.Split("|")
        Dim iUbound As Integer = UBound(sMatchTexts)

        Dim bMatchesSomething As Boolean

        Dim srReader As System.IO.StreamReader = New System.IO.StreamReader(sInFile), swWriter As System.IO.StreamWriter = New System.IO.StreamWriter(sMatchOutFile)

        sLine = srReader.ReadLine

        ' A copied header is never counted in iPtr and is never tested against the texts.
        If bAlwaysCopyFirstLine AndAlso (sLine IsNot Nothing) Then swWriter.WriteLine(sLine) : sLine = srReader.ReadLine

        Do While sLine IsNot Nothing

            If sLine <> "" Then
                ' With bMatchAnyCase the cells are compared in lower case; the row is written
                ' as read.
                iPtr += 1
                sData = If(bMatchAnyCase, sLine.ToLower, sLine).Split(vbTab)

                bMatchesSomething = False

                For j = 0 To UBound(iMatchCols)
                    ' Columns beyond the end of a short row are skipped rather than failing, so a
                    ' row matches only through columns it actually has.
                    If sData.GetUpperBound(0) < iMatchCols(j) Then Continue For

                    For i = 0 To iUbound
                        If bAllowPartialMatch Then
                            ' IndexOf with an empty string returns 0, so in partial mode an empty
                            ' item, as in "a||b", matches every row that has the column.
                            If sData(iMatchCols(j)).IndexOf(sMatchTexts(i)) >= 0 Then     'this was originally ExactAnyCase match for IssForm with BooleanORSearch, not sure why without 2nd 0 - 2015-09-03
                                bMatchesSomething = True
                                Exit For
                            End If
                        Else
                            If sData(iMatchCols(j)) = sMatchTexts(i) Then
                                bMatchesSomething = True
                                Exit For
                            End If
                        End If
                    Next i

                    ' Leaves the column loop as soon as one column matches, so each row is written
                    ' at most once.
                    If bMatchesSomething Then Exit For 'if applies then no need to test other col
                Next j

                If bMatchesSomething Then
                    swWriter.WriteLine(sLine)
                    iCount += 1

                    Application.DoEvents()
                End If
            End If

            sLine = srReader.ReadLine

        Loop

        srReader.Close()
        swWriter.Close()

        ' Empty lines are skipped before iPtr is incremented, so they count neither as found nor
        ' as seen.
        If iPtr > 0 And bReport Then MsgBox(iCount & " found out of " & iPtr & " lines, which is " & Format(iCount / iPtr, "0.000000%"), MsgBoxStyle.OkOnly, "Header ignored for counting, if ignored for processing")

    End Sub
    '======================================================================================

    Public Sub SplitFileBasedOnColSearch(ByRef sInFile As String, ByRef sMatchText As String, iMatchCol As Integer, bSaveAsUTF8 As Boolean, bCopyHeading As Boolean, bToLower As Boolean, bMatchWholeColumn As Boolean, ByRef sMatchOutFile As String, ByRef sNoMatchOutFile As String, ByRef frmSearch As Search)

        ' Writes every non-empty row to one of two files, depending on whether column iMatchCol
        ' equals or contains the search text, or any of several texts given with "|". When an
        ' output file cannot be created, the user is asked for another name through frmSearch's
        ' save dialog.
        Dim sLine As String, sData() As String, i As Integer, bMultiValuedSearchCriteria As Boolean = False, srReader As System.IO.StreamReader, swWriterMatch As System.IO.StreamWriter, swWriterNoMatch As System.IO.StreamWriter
        Dim sMatchTexts() As String, bMatchThisRecord As Boolean

        ' The ByRef search text is lowered in the caller's variable as well; each row's cell is
        ' lowered separately below.
        If bToLower Then sMatchText = sMatchText.ToLower
        ' A "|" in the search text switches to the multi-value branch; without one, the whole text
        ' is a single term, so "a|b" means two terms and "ab" one.
        If sMatchText.IndexOf("|") >= 0 Then
            sMatchTexts = sMatchText.Split("|")
            bMultiValuedSearchCriteria = True
        End If

        srReader = New System.IO.StreamReader(sInFile)

        If bSaveAsUTF8 Then
            Try
                swWriterMatch = New System.IO.StreamWriter(sMatchOutFile, False, Encoding.UTF8)
            Catch ex As Exception
                MsgBox("Error - cannot create the file below. Please choose a different filename." & vbCrLf & sMatchOutFile & vbCrLf & vbCrLf & ex.Message, MsgBoxStyle.OkOnly, "SplitFileBasedOnColSearch")
                frmSearch.sfdSaveFileDialog.Title = "Enter new filename"
                frmSearch.sfdSaveFileDialog.FileName = sMatchOutFile
                ' Cancelling the dialog leaves the sub without splitting anything.
                If frmSearch.sfdSaveFileDialog.ShowDialog <> Windows.Forms.DialogResult.OK Then Exit Sub
                sMatchOutFile = frmSearch.sfdSaveFileDialog.FileName
                swWriterMatch = New System.IO.StreamWriter(sMatchOutFile, False, Encoding.UTF8)
            End Try

            Try
                swWriterNoMatch = New System.IO.StreamWriter(sNoMatchOutFile, False, Encoding.UTF8)
            Catch ex As Exception
                MsgBox("Error - cannot create the file below. Please choose a different filename." & vbCrLf & sNoMatchOutFile & vbCrLf & vbCrLf & ex.Message, MsgBoxStyle.OkOnly, "SplitFileBasedOnColSearch")
                frmSearch.sfdSaveFileDialog.Title = "Enter new filename"
                frmSearch.sfdSaveFileDialog.FileName = sNoMatchOutFile
                If frmSearch.sfdSaveFileDialog.ShowDialog <> Windows.Forms.DialogResult.OK Then Exit Sub
                sNoMatchOutFile = frmSearch.sfdSaveFileDialog.FileName
                swWriterNoMatch = New System.IO.StreamWriter(sNoMatchOutFile, False, Encoding.UTF8)
            End Try
        Else
            Try
                swWriterMatch = New System.IO.StreamWriter(sMatchOutFile, False)
            Catch ex As Exception
                MsgBox("Error - cannot create the file below. Please choose a different filename." & vbCrLf & sMatchOutFile & vbCrLf & vbCrLf & ex.Message, MsgBoxStyle.OkOnly, "SplitFileBasedOnColSearch")
                frmSearch.sfdSaveFileDialog.Title = "Enter new filename"
                frmSearch.sfdSaveFileDialog.FileName = sMatchOutFile
                If frmSearch.sfdSaveFileDialog.ShowDialog <> Windows.Forms.DialogResult.OK Then Exit Sub
                sMatchOutFile = frmSearch.sfdSaveFileDialog.FileName
                swWriterMatch = New System.IO.StreamWriter(sMatchOutFile, False)
            End Try

            Try
                swWriterNoMatch = New System.IO.StreamWriter(sNoMatchOutFile, False)
            Catch ex As Exception
                MsgBox("Error - cannot create the file below. Please choose a different filename." & vbCrLf & sNoMatchOutFile & vbCrLf & vbCrLf & ex.Message, MsgBoxStyle.OkOnly, "SplitFileBasedOnColSearch")
                frmSearch.sfdSaveFileDialog.Title = "Enter new filename"
                frmSearch.sfdSaveFileDialog.FileName = sNoMatchOutFile
                If frmSearch.sfdSaveFileDialog.ShowDialog <> Windows.Forms.DialogResult.OK Then Exit Sub
                sNoMatchOutFile = frmSearch.sfdSaveFileDialog.FileName
                swWriterNoMatch = New System.IO.StreamWriter(sNoMatchOutFile, False)
            End Try
        End If

        sLine = srReader.ReadLine

        ' With bCopyHeading, the header goes to both output files and is not tested.
        If bCopyHeading AndAlso (sLine IsNot Nothing) Then
            swWriterMatch.WriteLine(sLine)
            swWriterNoMatch.WriteLine(sLine)
            sLine = srReader.ReadLine
        End If

        Do While sLine IsNot Nothing

            If sLine <> "" Then
                sData = sLine.Split(vbTab)

                If sData.GetUpperBound(0) >= iMatchCol Then

                    ' Only the split copy of the cell is lowered, so rows are written exactly as
                    ' read.
                    If bToLower Then sData(iMatchCol) = sData(iMatchCol).ToLower

                    If bMultiValuedSearchCriteria Then
                        bMatchThisRecord = False
                        For i = 0 To UBound(sMatchTexts)
                            If bMatchWholeColumn Then
                                If sData(iMatchCol) = sMatchTexts(i) Then
                                    bMatchThisRecord = True
                                    Exit For
                                End If
                            Else
                                If sData(iMatchCol).IndexOf(sMatchTexts(i)) >= 0 Then
                                    bMatchThisRecord = True
                                    Exit For
                                End If
                            End If
                        Next i
                        If bMatchThisRecord = True Then
                            swWriterMatch.WriteLine(sLine)
                        Else
                            swWriterNoMatch.WriteLine(sLine)
                        End If
                    Else
                        If bMatchWholeColumn Then
                            If sData(iMatchCol) = sMatchText Then
                                swWriterMatch.WriteLine(sLine)
                            Else
                                swWriterNoMatch.WriteLine(sLine)
                            End If
                        Else
                            If sData(iMatchCol).IndexOf(sMatchText) >= 0 Then
                                swWriterMatch.WriteLine(sLine)
                            Else
                                swWriterNoMatch.WriteLine(sLine)
                            End If
                        End If
                    End If
                Else
                    ' Rows too short to have the match column go to the no-match file; empty lines
                    ' go to neither file.
                    swWriterNoMatch.WriteLine(sLine)
                End If

            End If

            sLine = srReader.ReadLine

        Loop

        srReader.Close() : swWriterMatch.Close() : swWriterNoMatch.Close()

    End Sub
    '======================================================================================

    Public Sub ColsToIntegerSub1(ByRef sColList As String, ByRef sSeparator As String, ByRef iColList() As Integer)

        ' Converts a list of 1-based column numbers into 0-based indexes: "1,3" with separator ","
        ' gives {0,2}, and a non-numeric item gives -1.
        Dim sFields() As String = sColList.Split(sSeparator)

        ReDim iColList(UBound(sFields))

        For i As Integer = 0 To UBound(sFields)
            iColList(i) = Val(sFields(i)) - 1
        Next i

    End Sub
    '======================================================================================

    Public Function i_ExtractColsFomFile(ByRef sSourceFile As String, ByRef sColList As String, ByRef sTargetFile As String, Optional bSubtract1FromCols As Boolean = False) As Integer

        'Extract specified col(s) from file

        Dim sData As String, sFields() As String, i As Integer, iWriteCol As Integer, iErrorCount As Integer

        ' Extracts the listed columns, in the order given, from every non-empty line into a
        ' tab-separated target file, and returns how many lines were too short.
        Dim sSubFields() As String = sColList.Split(",")
        Dim iSubCount As Integer = sSubFields.GetUpperBound(0) + 1
        ' Entries are stored from index 1, so iColList(iSubCount) holds the last listed column;
        ' "2,4" gives iColList(1)=2 and iColList(2)=4.
        Dim iColList(iSubCount) As Integer
        For i = 1 To iSubCount
            iColList(i) = Val(sSubFields(i - 1))
            If bSubtract1FromCols Then iColList(i) -= 1
        Next i

        Dim srReader As New System.IO.StreamReader(sSourceFile)
        Dim swWriter As System.IO.StreamWriter

        ' If the target cannot be opened, the message is shown and End stops the whole
        ' application.
        Try
            swWriter = New System.IO.StreamWriter(sTargetFile)
        Catch ex As Exception
            MsgBox(ex.Message)
            srReader.Close()
            End
        End Try

        sData = srReader.ReadLine()

        Do While sData IsNot Nothing
            If sData <> "" Then
                sFields = sData.Split(vbTab)
                ' Only the last listed column is checked against the row length, so the check
                ' covers the other columns only when they are not larger than it.
                If sFields.GetUpperBound(0) >= iColList(iSubCount) Then
                    For i = 1 To (iSubCount - 1)
                        swWriter.Write(sFields(iColList(i)) & vbTab)
                    Next i
                    swWriter.WriteLine(sFields(iColList(iSubCount)))
                Else
                    iErrorCount += 1
                End If
            End If
            sData = srReader.ReadLine()
        Loop

        srReader.Close()
        swWriter.Close()

        Return iErrorCount

    End Function

    ''' <summary>
    ''' Zero-based version of i_ExtractColsFomFile: columns are written in array order, separated by
    ''' tabs, and lines shorter than the last listed column are counted and skipped rather than
    ''' written.
    ''' </summary>
    Public Function i_ExtractColumnsFomFile(ByRef sSourceFile As String, iColList() As Integer, ByRef sTargetFile As String, Optional bSubtract1FromCols As Boolean = False) As Integer

        'Extract specified col(s) from file
        Dim sData As String, sFields() As String, i As Integer, iWriteCol As Integer, iErrorCount As Integer

        Dim srReader As New System.IO.StreamReader(sSourceFile)
        Dim swWriter As New System.IO.StreamWriter(sTargetFile)

        sData = srReader.ReadLine()

        Do While sData IsNot Nothing
            If sData <> "" Then
                sFields = sData.Split(vbTab)
                If sFields.GetUpperBound(0) >= iColList(UBound(iColList)) Then
                    For i = 0 To UBound(iColList) - 1
                        swWriter.Write(sFields(iColList(i)) & vbTab)
                    Next i
                    swWriter.WriteLine(sFields(iColList(UBound(iColList))))
                Else
                    iErrorCount += 1
                End If
            End If
            sData = srReader.ReadLine()
        Loop

        srReader.Close()
        swWriter.Close()

        Return iErrorCount

    End Function
    '======================================================================================

    Public Function i_FindElementInZeroIndexedArrayOrAddIt(ByRef sText As String, ByRef sArray() As String) As Integer
        'Returns the index of sText in a zero-indexed array if found, otherwise adds it at the first empty element; returns -1 if the array is full

        For i As Integer = 0 To UBound(sArray)
            ' A match is checked before the empty test, so an existing entry is found even if it
            ' sits after a gap; new text goes into the first Nothing or "" slot.
            If sText = sArray(i) Then Return i
            ' This assumes entries are filled from the front with no gaps, as this function does,
            ' so the first empty slot marks the end of the used entries.
            If sArray(i) Is Nothing OrElse sArray(i) = "" Then
                sArray(i) = sText
                Return i
            End If
        Next i

        Return -1

    End Function
    '======================================================================================

    Public Function i_LastNonEmpty(ByRef sArray() As String) As Integer
        'returns the index of the last nonempty element in sArray

        For i As Integer = 0 To UBound(sArray)
            ' The first empty slot ends the scan: {"a","b",Nothing} gives 1, an empty first slot
            ' gives -1, and a full array gives UBound.
            If sArray(i) Is Nothing OrElse sArray(i) = "" Then Return i - 1
        Next i

        Return UBound(sArray)

    End Function
    '======================================================================================

    Public Sub ExtractColFomAllFilesInFolder(ByRef sSourceFile As String, iCol As Integer)

        ' Uses the folder of the given file, taken up to the last backslash, so every .txt file in
        ' that folder is processed, not just this file.
        Dim sFilesFromFolder As String = sSourceFile.Substring(0, sSourceFile.LastIndexOf("\"))

        Dim sOneFileFromFolder, sAllFilesFromFolder() As String

        ' GetFiles returns an array captured before any output is written, so the ".colN.txt"
        ' files made in this loop are not processed again in this run.
        sAllFilesFromFolder = System.IO.Directory.GetFiles(sFilesFromFolder, "*.txt") 'path for folder containing files

        For Each sOneFileFromFolder In sAllFilesFromFolder
            ' iCol is passed 1-based because ExtractColFomFile subtracts 1, and lines without that
            ' column are dropped since blank-line output is off.
            Call ExtractColFomFile(sOneFileFromFolder, iCol, modSiteNameExtractionAndSiteADMs.s_ChopFileNameExtension(sOneFileFromFolder) & ".col" & iCol.ToString & ".txt", False)
        Next

    End Sub
    '======================================================================================

    Public Sub SaveFirstNWordsOfEachFileInFolder(sSourceFolder As String, iWords As Integer, sTargetFile As String)

        ' Writes one quoted line per .txt file in the folder, holding that file's first iWords
        ' words; files with fewer words add nothing.
        Dim swOutput As New System.IO.StreamWriter(sTargetFile)

        For Each sFile As String In System.IO.Directory.GetFiles(sSourceFolder, "*.txt")

            Call WriteFirstWordsOfFileAsPhrase(sFile, iWords, swOutput)

        Next

        swOutput.Close()

    End Sub
    '======================================================================================

    Public Sub WriteFirstWordsOfFileAsPhrase(ByRef sFile As String, iWords As Integer, ByRef swOutput As System.IO.StreamWriter)

        ' Reads lines until iWords words are collected, replacing listed punctuation and tabs with
        ' spaces and splitting on spaces.
        Dim srReader As New System.IO.StreamReader(sFile)

        Dim sLine As String = srReader.ReadLine
        Dim sPhrase As String, i As Integer

        Do While sLine IsNot Nothing And i < iWords

            ' The replacement runs only when the character is found after position 0, so a
            ' character that appears only at the start of the line is kept.
            If sLine.IndexOf(Chr(34)) > 0 Then sLine = sLine.Replace(Chr(34), " ")
            If sLine.IndexOf(".") > 0 Then sLine = sLine.Replace(".", " ")
            If sLine.IndexOf(",") > 0 Then sLine = sLine.Replace(",", " ")
            If sLine.IndexOf("(") > 0 Then sLine = sLine.Replace("(", " ")
            If sLine.IndexOf(")") > 0 Then sLine = sLine.Replace(")", " ")
            If sLine.IndexOf(":") > 0 Then sLine = sLine.Replace(":", " ")
            If sLine.IndexOf(";") > 0 Then sLine = sLine.Replace(";", " ")
            If sLine.IndexOf("?") > 0 Then sLine = sLine.Replace("?", " ")
            If sLine.IndexOf("!") > 0 Then sLine = sLine.Replace("!", " ")
            If sLine.IndexOf(vbTab) > 0 Then sLine = sLine.Replace(vbTab, " ")

            Dim sWords() As String = sLine.Split(" ")

            For j As Integer = 0 To UBound(sWords)
                ' A word counts only if lowering and raising it differ, that is, if it has at
                ' least one cased letter: "A1" counts, "123" and "—" do not.
                If sWords(j).Length > 0 AndAlso sWords(j).ToLower <> sWords(j).ToUpper Then
                    If i = 0 Then
                        sPhrase = sWords(j)
                        i = 1
                    Else
                        sPhrase &= " " & sWords(j)
                        i += 1
                        ' Exit Do leaves both loops at once as soon as the count is reached, so no
                        ' further lines are read.
                        If i = iWords Then Exit Do
                    End If
                End If
            Next

            sLine = srReader.ReadLine
        Loop

        srReader.Close()

        ' The phrase is written only when exactly iWords words were gathered, wrapped in double
        ' quotes.
        If i = iWords Then swOutput.WriteLine(Chr(34) & sPhrase & Chr(34))

    End Sub
    '======================================================================================

    Public Sub ExtractColFomFile(ByRef sSourceFile As String, iCol As Integer, ByRef sTargetFile As String, Optional bPrintBlankLines As Boolean = False)

        ' iCol is 1-based on entry; for example, 3 reads the third tab-separated field, index 2.
        iCol -= 1

        Dim sData As String, sFields() As String
        Dim srReader As New System.IO.StreamReader(sSourceFile)
        Dim swWriter As New System.IO.StreamWriter(sTargetFile)

        sData = srReader.ReadLine()

        Do While sData IsNot Nothing
            If sData <> "" Then
                sFields = sData.Split(vbTab)
                ' Rows without the column, like empty lines, produce an empty output line only
                ' when bPrintBlankLines is set, which keeps the output aligned line for line with
                ' the input.
                If UBound(sFields) >= iCol Then
                    swWriter.WriteLine(sFields(iCol))
                Else
                    If bPrintBlankLines Then swWriter.WriteLine()
                End If
            Else
                If bPrintBlankLines Then swWriter.WriteLine()
            End If
            sData = srReader.ReadLine()
        Loop

        srReader.Close()
        swWriter.Close()

    End Sub
    '======================================================================================

End Module
