' Turns plain-text and tab-separated files into JSON-ready text, builds sentiment fine-tuning
' files, correlates a numeric column with text length, and strips repeated headers and footers
' from text converted from PDFs. Every JSON-oriented routine passes its text through
' EscapeLineForJson before writing. The folder-level subs loop over matching files, report
' progress through LookBusyDoingArray and hand each file to a per-file sub. The header cleaners
' work the same way: they fill an index array, sort it so that equal lines or blocks sit next to
' each other, and pass each long enough run to a removal helper.
Imports System.IO
Imports System.Text
Partial Module TextProcessing

    Public Sub ConvertTextsToJsonl(ByRef sFolder As String, ByRef sFileNameEndingPattern As String, ByRef sTargetFile As String, ByRef frmSearch As Search)
        ' An empty target gets a default name inside the folder, built from the folder's own name
        ' plus " Jsonl.txt". Because the parameter is ByRef, the caller also receives this name.
        If sTargetFile = "" Then
            sTargetFile = sFolder & "\" & s_FolderFinalOfDirectory(sFolder) & " Jsonl.txt"
        End If
        Dim swOutput As New StreamWriter(sTargetFile)
        Try

        Dim sFiles() As String = Directory.GetFiles(sFolder, sFileNameEndingPattern)
        For iFile As Integer = 0 To UBound(sFiles)
            LookBusyDoingArray(iFile, sFiles, frmSearch)
            ' The output file may itself match the pattern (for example *.txt), so it is skipped
            ' rather than read back in as input.
            If sFiles(iFile) <> sTargetFile Then
                ConvertTextToJsonl(sFiles(iFile), swOutput)
            End If
        Next iFile

        Finally
            swOutput.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Backslashes are doubled first, so that later replacements are not escaped again. Literal
    ''' "\n" pairs are then restored: a source "a\nb" becomes "a\\nb" and then "a\nb" again, so it
    ''' stays a JSON newline escape. Tabs become "\t", and double quotes become single quotes rather
    ''' than being escaped.
    ''' </summary>
    Public Sub EscapeLineForJson(ByRef sLine As String)
        If sLine.IndexOf("\") >= 0 Then
            sLine = sLine.Replace("\", "\\")
        End If
        If sLine.IndexOf("\\n") >= 0 Then
            sLine = sLine.Replace("\\n", "\n")
        End If

        If sLine.IndexOf(vbTab) >= 0 Then
            sLine = sLine.Replace(vbTab, "\t")
        End If
        If sLine.IndexOf(ChrW(34)) >= 0 Then
            sLine = sLine.Replace(ChrW(34), "'")
        End If
    End Sub

    Public Sub ReadIdTextPosNegWriteJson(ByRef sTsvFile As String, ByRef sSystem As String, ByRef sPrompt As String, ByRef sJsonSaveFile As String, ByRef sFineTuneSaveFile As String)
        'for positive/negative sentiment classification
        Dim srIn As New StreamReader(sTsvFile, System.Text.Encoding.UTF8)
        Dim swOut As New StreamWriter(sJsonSaveFile, False, System.Text.Encoding.UTF8)
        Dim swOutFT As New StreamWriter(sFineTuneSaveFile, False, System.Text.Encoding.UTF8)
        Try
        Dim sInline As String
        ' The first line is the header; if it exists, it is read past so that only data rows reach
        ' the loop.
        sInline = srIn.ReadLine
        If sInline Is Nothing = False Then
            sInline = srIn.ReadLine 'jump header line
        End If
        Dim sParts() As String
        Dim sSentimentPrompt As String

        Do Until sInline Is Nothing

            sParts = sInline.Split(vbTab) 'id text pos neg
            ' Rows need at least four columns (id, text, positive score, negative score); shorter
            ' rows are dropped without notice.
            If UBound(sParts) >= 3 Then
                EscapeLineForJson(sParts(1))
                sSentimentPrompt = s_SentimentPrompt(sParts(2), sParts(3))
                ' Each row produces two outputs: a tab-separated line of id, escaped text and
                ' sentiment label, and one chat-format JSON line. In the JSON line the label is
                ' the assistant's answer to sPrompt followed by the text.
                swOut.WriteLine(sParts(0) & vbTab & sParts(1) & vbTab & sSentimentPrompt)
                swOutFT.WriteLine("{""messages"": [{""role"": ""system"", ""content"": """ & sSystem & """}, {""role"": ""user"", ""content"": """ & sPrompt & sParts(1) & """}, {""role"": ""assistant"", ""content"": """ & sSentimentPrompt & """}]}")
            End If
            sInline = srIn.ReadLine
        Loop
        Finally
            srIn.Close()
            swOut.Close()
            swOutFT.Close()
        End Try
    End Sub
    ''' <summary>
    ''' The string scores are compared with integer cases, so "4" matches Case 4. Scores outside 1
    ''' to 5 add nothing to the label. For example, pos "4" and neg "2" give "strong positive
    ''' sentiment; weak negative sentiment".
    ''' </summary>
    Public Function s_SentimentPrompt(ByRef sPos As String, ByRef sNeg As String) As String
        Dim sPosPrompt, sNegPrompt, sPrompt As String
        sPosPrompt = ""
        Select Case sPos
            Case 5
                sPosPrompt = "very strong positive sentiment; "
            Case 4
                sPosPrompt = "strong positive sentiment; "
            Case 3
                sPosPrompt = "moderate positive sentiment; "
            Case 2
                sPosPrompt = "weak positive sentiment; "
            Case 1
                sPosPrompt = "no positive sentiment; "
            Case Else
                'nothing to do, return empty string
        End Select
        sNegPrompt = ""
        Select Case sNeg
            Case 5
                sNegPrompt = "very strong negative sentiment"
            Case 4
                sNegPrompt = "strong negative sentiment"
            Case 3
                sNegPrompt = "moderate negative sentiment"
            Case 2
                sNegPrompt = "weak negative sentiment"
            Case 1
                sNegPrompt = "no negative sentiment"
            Case Else
                'nothing to do, return empty string
        End Select
        sPrompt = sPosPrompt & sNegPrompt

        Return sPrompt
    End Function

    Public Function io_StringListToIntegerList(ByRef sStringList As String, Optional ByRef sSeparator As String = ",", Optional ByVal iAddNumber As Integer = 0) As Integer()
        ' A null or empty list returns Nothing rather than an empty array, so callers must check
        ' before indexing.
        If sStringList Is Nothing OrElse sStringList = "" Then
            Return Nothing
        End If
        Dim sParts() As String = sStringList.Split(sSeparator)
        Dim iNumbers(UBound(sParts)) As Integer
        For iPart As Integer = 0 To UBound(sParts)
            ' Val turns a non-numeric part into 0. iAddNumber shifts every value: "1,3" with -1
            ' gives {0, 2}, which changes 1-based column numbers into 0-based ones.
            iNumbers(iPart) = Val(sParts(iPart)) + iAddNumber
        Next iPart
        Return iNumbers
    End Function


    Public Sub CorrelateColNwithLengthMbyColP(ByRef sSourceFile As String, iNumberCol As Integer, iTextCol As Integer, bLogLength As Boolean, iByTextCol As Integer, ByRef sSaveFile As String)
        'read float text for each line

        Dim bNumbersAsDoubles As Boolean = False
        Dim iLines As Integer = i_CountLinesInFile(sSourceFile, False)
        ' MsgBox only informs the user; the sub then exits without writing a file.
        If iLines < 2 Then MsgBox("No data in " & sSourceFile) : Exit Sub
        Dim dblNumbers(iLines) As Double
        Dim sTextStrings(iLines) As String
        Dim sByTexts(iLines) As String
        Dim iByTextCodes(iLines) As Integer
        Dim iByTextTrieLeft(iLines) As Integer
        Dim iByTextTrieRight(iLines) As Integer
        Dim iByTextsCount As Integer
        Dim iReadCount As Integer
        ' This fills 1-based arrays: numbers, texts and a group code per row, taken from
        ' iByTextCol, plus the distinct group texts sByTexts(1..iByTextsCount).
        Stats.ReadFloatTextTextTrie(sSourceFile, iNumberCol, iTextCol, iByTextCol, bNumbersAsDoubles, sByTexts, iByTextTrieLeft, iByTextTrieRight, iByTextsCount, dblNumbers, sTextStrings, iByTextCodes, iReadCount)
        Dim iLengths(iReadCount) As Double
        For iRead As Integer = 1 To iReadCount
            If bLogLength Then
                ' With bLogLength the natural log of the character count is used, so a
                ' 100-character text contributes about 4.605.
                iLengths(iRead) = Math.Log(sTextStrings(iRead).Length)
            Else
                iLengths(iRead) = sTextStrings(iRead).Length
            End If

        Next iRead
        Dim dblMeanNumberPerText(iByTextsCount) As Double
        Dim dblMeanLengthPerText(iByTextsCount) As Double
        Dim dblPearson(iByTextsCount) As Double
        Dim dblSpearman(iByTextsCount) As Double
        Dim iSampleSize(iByTextsCount) As Integer
        ' This returns, for each group code, the sample size, both means, and the Pearson and
        ' Spearman correlations between the number and the length.
        Stats.CorrelateDataByInteger(dblNumbers, iLengths, iByTextCodes, iReadCount, iByTextsCount, iSampleSize, dblMeanNumberPerText, dblMeanLengthPerText, dblPearson, dblSpearman)
        ' The message is only a notice; the file is overwritten afterwards in any case.
        If File.Exists(sSaveFile) Then MsgBox("About to overwrite " & sSaveFile)
        Dim swSave As New StreamWriter(sSaveFile)
        swSave.WriteLine("Text" & vbTab & "SampleSize" & vbTab & "mean1" & vbTab & "mean2" & vbTab & "Pearson" & vbTab & "Spearman")
        For iStringCode As Integer = 1 To iByTextsCount
            swSave.WriteLine(sByTexts(iStringCode) & vbTab & iSampleSize(iStringCode) & vbTab & Format(dblMeanNumberPerText(iStringCode), "0.0000") & vbTab & Format(dblMeanLengthPerText(iStringCode), "0.0000") & vbTab & Format(dblPearson(iStringCode), "0.0000") & vbTab & Format(dblSpearman(iStringCode), "0.0000"))
        Next
        swSave.Close()
    End Sub

    ''' <summary>
    ''' bLogLength is a String but is tested as a Boolean, so it must hold something convertible
    ''' such as "True" or "False". It is also written verbatim into the result line.
    ''' </summary>
    Public Sub CorrelateColNwithLengthM(ByRef sInFile As String, iNumberCol As Integer, iTextCol As Integer, bLogLength As String, ByRef sSaveFile As String)
        Dim iRows As Integer
        iRows = i_CountLinesInFile(sInFile, False)
        ' Fewer than three lines (a header plus at least two rows) ends the sub silently.
        If iRows < 3 Then Exit Sub
        Dim dblNumbers(iRows) As Double
        Dim dblLengths(iRows) As Double
        Dim iValidRows As Integer
        ' Taking the larger of the two column indexes ensures that both columns exist before a row
        ' is accepted.
        Dim iColToRead As Integer = Math.Max(iTextCol, iNumberCol)
        Dim srIn As New StreamReader(sInFile)
        Dim sInLine As String
        sInLine = srIn.ReadLine()
        If sInLine Is Nothing = False Then
            'headers
            sInLine = srIn.ReadLine()
        End If
        Dim sParts() As String
        Do Until sInLine Is Nothing
            sParts = sInLine.Split(vbTab)
            If UBound(sParts) >= iColToRead Then
                ' The counter is raised before storing, so the data occupy indexes 1..iValidRows,
                ' matching the 1-based start passed to f_PearsonCorrelation.
                iValidRows = iValidRows + 1
                dblNumbers(iValidRows) = Val(sParts(iNumberCol))
                If bLogLength Then
                    dblLengths(iValidRows) = Math.Log(sParts(iTextCol).Length)
                Else
                    dblLengths(iValidRows) = sParts(iTextCol).Length
                End If

            End If

            sInLine = srIn.ReadLine()
        Loop
        srIn.Close()

        Dim dblSpearmanCoeff As Double = Stats.f_SpearmanCorrelation(dblNumbers, dblLengths, iValidRows)
        Dim dblPearsonCoeff As Double = Stats.f_PearsonCorrelation(dblNumbers, 1, iValidRows, dblLengths, 1, iValidRows)
        ' The file is opened in append mode, so each call adds one summary line per input file.
        Dim sw As New StreamWriter(sSaveFile, True)
        sw.WriteLine(sInFile & vbTab & "Samplesize:" & vbTab & iValidRows & vbTab & "LogLength:" & vbTab & bLogLength & vbTab & "Pearson" & vbTab & Format(dblPearsonCoeff, "0.000000") & vbTab & "Spearman" & vbTab & Format(dblSpearmanCoeff, "0.000000"))
        sw.Close()
    End Sub


    Public Sub ConvertColsToJsonCompatibleText(ByRef sTsvFile As String, iIDCol As Integer, ByRef sColsToConvert As String, ByRef sSaveFile As String)
        'reads a .tsv file, and converts all text in the columns listed in sColsToConvert to json-compatible text
        'also concatenates multiple strings by "\n"

        Dim iTextCols() As Integer = io_StringListToIntegerList(sColsToConvert, ",", -1)
        Dim iCol As Integer
        Dim srIn As New StreamReader(sTsvFile, System.Text.Encoding.UTF8)
        Dim swOut As New StreamWriter(sSaveFile, False, System.Text.Encoding.UTF8)
        Dim sInline As String
        sInline = srIn.ReadLine
        Dim sParts() As String
        Do Until sInline Is Nothing
            sParts = sInline.Split(vbTab)
            ' Text columns come in 1-based and are shifted to 0-based by the -1 above, while
            ' iIDCol is used as given. Rows lacking the ID column or the highest text column are
            ' skipped.
            If UBound(sParts) >= iIDCol AndAlso UBound(sParts) >= iTextCols.Max() Then
                swOut.Write(sParts(iIDCol) & vbTab)
                For iCol = 0 To UBound(iTextCols)
                    EscapeLineForJson(sParts(iTextCols(iCol)))
                    ' Columns are joined with the two-character sequence "\n" rather than a real
                    ' newline, so each input row stays one output line.
                    If iCol < UBound(iTextCols) Then
                        swOut.Write(sParts(iTextCols(iCol)) & "\n")
                    Else
                        swOut.WriteLine(sParts(iTextCols(iCol)))
                    End If
                Next iCol

            End If
            sInline = srIn.ReadLine
        Loop
        srIn.Close()
        swOut.Close()
    End Sub

    Public Sub ConvertColToJsonCompatibleText(ByRef sTsvFile As String, iCol As Integer, ByRef sSaveFile As String)
        'reads a .tsv file, and converts the text in column iCol to json-compatible text

        Dim srIn As New StreamReader(sTsvFile, System.Text.Encoding.UTF8)
        Dim swOut As New StreamWriter(sSaveFile, False, System.Text.Encoding.UTF8)
        Dim sInline As String
        sInline = srIn.ReadLine
        Dim sParts() As String
        Do Until sInline Is Nothing

            sParts = sInline.Split(vbTab)
            If UBound(sParts) >= iCol Then
                EscapeLineForJson(sParts(iCol))
                ' All columns are written back unchanged except iCol; rows too short to contain
                ' iCol are dropped.
                WriteArrayToTabSeparatedFile(sParts, swOut)

            End If

            sInline = srIn.ReadLine
        Loop
        srIn.Close()
        swOut.Close()
    End Sub
    ''' <summary>
    ''' Each file becomes exactly one output line: its name without extension, a tab, then its
    ''' non-empty lines escaped and joined by literal "\n".
    ''' </summary>
    Private Sub ConvertTextToJsonl(ByRef sFile As String, ByRef swOut As StreamWriter)
        Dim srIn As New StreamReader(sFile)
        Dim sLine As String
        sLine = srIn.ReadLine
        ' Held as a String but used as a Boolean. Answering No stops further warnings for this
        ' file only.
        Dim bAskOnceForEmptyLine As String = True
        Dim lstrJson As New StringBuilder(20000)
        lstrJson.Append(s_FileNameOfFileWithoutExtension(sFile))
        lstrJson.Append(vbTab)
        Do Until sLine Is Nothing
            If sLine <> "" Then
                If bAskOnceForEmptyLine Then

                    ' A line longer than 100 characters with no space and no "://" is flagged,
                    ' since it is likely to be run-together text rather than a URL.
                    If sLine.Length > 100 AndAlso
                    sLine.IndexOf(" ") < 0 AndAlso sLine.IndexOf("://") < 0 Then
                        If MsgBox("no spaces in line:" & vbCrLf &
                                  sLine & vbCrLf & "Warn again?", MsgBoxStyle.YesNo, sFile) = MsgBoxResult.No Then
                            bAskOnceForEmptyLine = False
                        End If
                    End If
                End If
                EscapeLineForJson(sLine)
                lstrJson.Append(sLine)
                lstrJson.Append("\n")

            End If

            sLine = srIn.ReadLine
        Loop
        srIn.Close()
        If lstrJson.Length >= 2 Then
            ' This removes the "\n" appended after the last line. A file with no non-empty lines
            ' keeps just "name<tab>".
            If lstrJson(lstrJson.Length - 2) = "\" AndAlso
            lstrJson(lstrJson.Length - 1) = "n" Then
                lstrJson.Length -= 2
            End If
        End If
        swOut.WriteLine(lstrJson.ToString)
    End Sub
    Public Sub CleanFitzConvertedPdfTextFilesFromHeaders(ByRef sFolder As String, iMinSimilarLinesToCheck As Integer, iMinIdenticalLinesToRemove As Integer, ByRef frmSearch As Search)
        'delete the header and footer of fitz-converted PDFs that have .text as ending
        Dim sFiles() As String = Directory.GetFiles(sFolder, "*.text")
        Dim sCleanedFile As String
        For iFile As Integer = 0 To UBound(sFiles)
            ' Output goes to a separate file with the "_clean.txt" ending, so the .text source is
            ' kept.
            sCleanedFile = s_FilenameNewEnding(sFiles(iFile), "_clean.txt")
            LookBusyDoingArray(iFile, sFiles, frmSearch)
            CleanFitzConvertedPdfTextFileFromHeaders(sFiles(iFile), iMinSimilarLinesToCheck, iMinIdenticalLinesToRemove, sCleanedFile)
        Next
    End Sub
    Public Sub CleanConvertedPdfTextFilesFromHeaders(ByRef sFolder As String, iMinIdenticalLines As Integer, iMinLineLength As Integer, ByRef frmSearch As Search)
        Dim sFiles() As String = Directory.GetFiles(sFolder, "*.txt")
        Dim sTempFile As String
        For iFile As Integer = 0 To UBound(sFiles)
            ' Each file is first moved to a free backup name returned in sTempFile, then cleaned
            ' from that backup back to the original path.
            BackupMoveFileToNextFreeFilename(sFiles(iFile), sTempFile)
            LookBusyDoingArray(iFile, sFiles, frmSearch)
            CleanConvertedPdfTextFileFromHeaders(sTempFile, iMinIdenticalLines, iMinLineLength, sFiles(iFile))
        Next
    End Sub
    Public Function i_LastNonEmptyLineInArray(ByRef sArray() As String) As Integer
        Dim i As Integer
        For i = UBound(sArray) To 0 Step -1
            If sArray(i) Is Nothing = False AndAlso
                sArray(i) <> "" Then
                Return i
            End If
        Next i
        ' Returns -1 when every entry is Nothing or empty, or when the array has no entries.
        Return -1
    End Function
    Public Sub SaveIndexedArrayToFile(ByRef sBlock() As String, ByRef iSortIndex() As Integer, iFirst As Integer, iLast As String, ByRef sSortedFile As String)
        Dim sw As New StreamWriter(sSortedFile)
        ' Writes an empty first line, then each position from iFirst to iLast with its block in
        ' sorted order, with line breaks and tabs removed. iLast is a String converted with CInt.
        sw.WriteLine()
        For i As Integer = iFirst To CInt(iLast)
            sw.WriteLine(i & vbTab & s_StripLfCrTab(sBlock(iSortIndex(i))))
        Next
        sw.Close()
    End Sub
    Public Sub CleanFitzConvertedPdfTextFileFromHeaders(ByRef sFromFile As String, iMinSimilarLinesToCheck As Integer, iMinIdenticalLinesToRemove As Integer, ByRef sToFile As String)
        Dim sBlock() As String 'lines and header/footer data are all separated by vbTab there
        Dim iBlockOrder(), iBlockNumberInPage(), iBlockNumberFromEndOfPage() As Integer
        Dim iBlockCount As Integer
        ReadFileInBlocks(sFromFile, sBlock, iBlockOrder, iBlockNumberInPage, iBlockNumberFromEndOfPage, iBlockCount)
        'sort by header/footer pairs
        Dim iSortIndex(iBlockCount) As Integer
        Dim iBlockIndex As Integer
        ' Position 0 is included and, since the sorts below cover only 1..iBlockCount, it stays in
        ' place as the predecessor of the first sorted block.
        For iBlockIndex = 0 To iBlockCount
            iSortIndex(iBlockIndex) = iBlockIndex
        Next iBlockIndex
        ' Sorting by position within the page groups together blocks that sit at the same place on
        ' different pages, where running headers repeat.
        QuickSortStringsWithNumbersViaIndex(sBlock, iBlockNumberInPage, iSortIndex, 1, iBlockCount)
        ' 1000000 acts as no length limit on this first pass.
        CleanFitzFilter(sBlock, iSortIndex, iBlockNumberInPage, iBlockNumberFromEndOfPage, iMinSimilarLinesToCheck, iMinIdenticalLinesToRemove, 1000000, iBlockCount, sToFile)

        Dim iStrLengths(iBlockCount) As Integer
        For iBlockIndex = 1 To iBlockCount
            iSortIndex(iBlockIndex) = iBlockIndex
            iStrLengths(iBlockIndex) = sBlock(iBlockIndex).Length
        Next iBlockIndex
        ' The second pass re-sorts by text length and accepts only runs whose last block is
        ' shorter than 7 characters, aiming at short items such as bare page numbers.
        QuickSortNumbersWithStringsViaIndex(iStrLengths, sBlock, iSortIndex, 1, iBlockCount)
        CleanFitzFilter(sBlock, iSortIndex, iBlockNumberInPage, iBlockNumberFromEndOfPage, iMinSimilarLinesToCheck, iMinIdenticalLinesToRemove, 7, iBlockCount, sToFile)

        SaveArrayAsFile(sBlock, 0, iBlockCount, True, True, sToFile)
    End Sub
    Private Sub CleanFitzFilter(ByRef sBlock() As String, ByRef iSortIndex() As Integer, ByRef iBlockNumberInPage() As Integer, ByRef iBlockNumberFromEndOfPage() As Integer, iMinSimilarLinesToCheck As Integer, iMinIdenticalLinesToRemove As Integer, iMaxLength As Integer, iBlockCount As Integer, ByRef sToFile As String)
        Dim iPageFromStartAtStart, iPageFromEndAtStart, iBlockIndex As Integer
        For iBlockIndex = 1 To iBlockCount
            ' A run is a stretch of sorted positions with the same in-page number. iBlockIndex - 1
            ' - start counts the run minus one: a run at positions 5..8 ends when 9 differs,
            ' giving 3.
            If iBlockNumberInPage(iSortIndex(iBlockIndex)) <> iBlockNumberInPage(iSortIndex(iBlockIndex - 1)) Then
                'different pagenumber
                If iBlockIndex - 1 - iPageFromStartAtStart >= iMinSimilarLinesToCheck AndAlso
                sBlock(iSortIndex(iBlockIndex - 1)).Length < iMaxLength Then
                    'remove between iPageFromStartAtStart and iBlockIndex-1
                    RemoveSimilarBlocksIfNecessary(sBlock, iSortIndex, iPageFromStartAtStart, iBlockIndex - 1, iBlockNumberInPage(iSortIndex(iBlockIndex - 1)), "start", iMinIdenticalLinesToRemove, sToFile)
                End If
                iPageFromStartAtStart = iBlockIndex
            End If
        Next iBlockIndex
        ' After the loop iBlockIndex equals iBlockCount + 1, so iBlockIndex - 1 addresses the last
        ' sorted position for the final run.
        If iBlockCount - iPageFromStartAtStart >= iMinSimilarLinesToCheck AndAlso
                sBlock(iSortIndex(iBlockIndex - 1)).Length < iMaxLength Then
            RemoveSimilarBlocksIfNecessary(sBlock, iSortIndex, iPageFromStartAtStart, iBlockCount, iBlockNumberInPage(iSortIndex(iBlockCount)), "start", iMinIdenticalLinesToRemove, sToFile)
        End If

        For iBlockIndex = 1 To iBlockCount
            ' Same run scan as above, but keyed on the block's position counted from the end of
            ' its page, using the current sort order. Removal is tagged "END" instead of "start".
            If iBlockNumberFromEndOfPage(iSortIndex(iBlockIndex)) <> iBlockNumberFromEndOfPage(iSortIndex(iBlockIndex - 1)) Then
                'different pagenumber
                If iBlockIndex - 1 - iPageFromEndAtStart >= iMinSimilarLinesToCheck AndAlso
                sBlock(iSortIndex(iBlockIndex - 1)).Length < iMaxLength Then
                    'remove between iPageFromEndAtStart and iBlockIndex-1
                    RemoveSimilarBlocksIfNecessary(sBlock, iSortIndex, iPageFromEndAtStart, iBlockIndex - 1, iBlockNumberFromEndOfPage(iSortIndex(iBlockIndex - 1)), "END", iMinIdenticalLinesToRemove, sToFile)
                End If
                iPageFromEndAtStart = iBlockIndex
            End If
        Next iBlockIndex
        If iBlockCount - iPageFromEndAtStart >= iMinSimilarLinesToCheck AndAlso
                sBlock(iSortIndex(iBlockIndex - 1)).Length < iMaxLength Then
            RemoveSimilarBlocksIfNecessary(sBlock, iSortIndex, iPageFromEndAtStart, iBlockCount, iBlockNumberFromEndOfPage(iSortIndex(iBlockCount)), "END", iMinIdenticalLinesToRemove, sToFile)
        End If
    End Sub
    Public Function b_SimilarHeaderOrFooter(ByRef sBlock1 As String, sBlock2 As String) As Boolean
        If sBlock1 = sBlock2 Then Return True
        Try
            ' Val reads a leading number, so "12 Chapter" gives 12. Values too large for CInt
            ' throw and are caught, and the checks that follow still apply.
            Dim iPageNumber1 As Integer = CInt(Val(sBlock1))
            Dim iPageNumber2 As Integer = CInt(Val(sBlock2))
            ' Page numbers that are both positive and less than 3 apart count as the same header:
            ' "12 Chapter" and "13 Intro" match.
            If iPageNumber1 > 0 AndAlso
            iPageNumber2 > 0 AndAlso
            Math.Abs(iPageNumber1 - iPageNumber2) < 3 Then
                Return True
            End If
        Catch ex As Exception
        End Try
        'OCR errors may differ between header/footer of same document, but with little length differences
        If sBlock1.Length > 10 AndAlso
            Math.Abs(sBlock1.Length - sBlock2.Length) < 2 Then
            If sBlock1 = sBlock2 Then
                Return True
            End If
        End If
        Return False
    End Function

    Public Sub CleanConvertedPdfTextFileFromHeaders(ByRef sFromFile As String, iMinIdenticalLines As Integer, iMinLineLength As Integer, ByRef sToFile As String)
        'remove lines of at least iMinLineLength characters recurring at least iMinIdenticalLines times in the same text
        Dim sAllLines() As String = s_ReadFile(sFromFile, True, False)
        Dim iLastNonEmptyLine As Integer = i_LastNonEmptyLineInArray(sAllLines)
        ' With no non-empty line, or only the first one, there is nothing to compare, and the file
        ' is copied unchanged.
        If iLastNonEmptyLine < 1 Then File.Copy(sFromFile, sToFile) : Exit Sub
        ' Only lines up to the last non-empty one are sorted, so trailing blank lines cannot form
        ' a run and are not saved.
        Dim iSortIndex(iLastNonEmptyLine) As Integer
        Dim i, iBlockStart As Integer
        For i = 0 To iLastNonEmptyLine
            iSortIndex(i) = i
        Next i
        QuickSortStringsViaIndex(sAllLines, iSortIndex, 0, iLastNonEmptyLine)
        For i = 1 To iLastNonEmptyLine
            ' A change between neighbours in sorted order closes a run [iBlockStart, i) with an
            ' exclusive end. Sorted A,A,A,B with a minimum of 3 closes at i = 3 and passes (0, 3).
            If sAllLines(iSortIndex(i)) <> sAllLines(iSortIndex(i - 1)) Then
                'end of block
                If sAllLines(iSortIndex(iBlockStart)).Length >= iMinLineLength Then
                    If i - iBlockStart >= iMinIdenticalLines Then
                        RemoveDuplicateLinesIfNecessary(sAllLines, iSortIndex, iBlockStart, i, sToFile)
                    End If
                End If
                iBlockStart = i
            End If
        Next i
        If sAllLines(iSortIndex(iBlockStart)).Length >= iMinLineLength AndAlso
            iLastNonEmptyLine - iBlockStart + 1 >= iMinIdenticalLines Then
            ' The final run has no successor, so iLastNonEmptyLine + 1 serves as its exclusive
            ' end.
            RemoveDuplicateLinesIfNecessary(sAllLines, iSortIndex, iBlockStart, iLastNonEmptyLine + 1, sToFile)
        End If
        SaveArrayAsFile(sAllLines, 0, iLastNonEmptyLine, False, False, sToFile)
    End Sub
    Public Function b_StringsIdenticalApartFromNumberAtEnd(ByRef sStr1 As String, ByRef sStr2 As String) As Boolean
        Dim i1NumberPosition As Integer = sStr1.LastIndexOf(" ")
        If i1NumberPosition <= 0 Then Return False
        Dim i2NumberPosition As Integer = sStr2.LastIndexOf(" ")
        If i2NumberPosition <= 0 Then Return False
        ' Equal last-space positions together with equal prefixes mean that only the trailing
        ' parts may differ.
        If i1NumberPosition <> i2NumberPosition Then Return False
        If sStr1.Substring(0, i1NumberPosition) <> sStr2.Substring(0, i2NumberPosition) Then Return False
        Try
            ' Val accepts a leading number, so "12a" counts as 12, but a suffix that reads as 0 is
            ' accepted only when it is exactly "0". "Report 12" and "Report 13" match; "Report x"
            ' does not.
            Dim i1Number As Integer = CInt(Val(sStr1.Substring(i1NumberPosition + 1)))
            Dim i2Number As Integer = CInt(Val(sStr2.Substring(i2NumberPosition + 1)))
            If i1Number = 0 AndAlso
        sStr1.Substring(i1NumberPosition + 1) <> "0" Then Return False
            If i2Number = 0 AndAlso
        sStr2.Substring(i2NumberPosition + 1) <> "0" Then Return False
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function
    Public Function b_StringsIdenticalApartFromNumberAtStart(ByRef sStr1 As String, ByRef sStr2 As String) As Boolean
        Dim i1NumberPosition As Integer = sStr1.IndexOf(" ")
        ' A space at index 0 or as the last character leaves no number before it or no text after
        ' it, so the pair is rejected.
        If i1NumberPosition <= 0 OrElse
            i1NumberPosition >= sStr1.Length - 1 Then Return False
        Dim i2NumberPosition As Integer = sStr2.IndexOf(" ")
        If i2NumberPosition <= 0 OrElse
            i2NumberPosition >= sStr2.Length - 1 Then Return False
        ' The text after the first space must be identical. "12 Introduction" and "14
        ' Introduction" match when both prefixes read as numbers.
        If sStr1.Substring(i1NumberPosition + 1) <> sStr2.Substring(i2NumberPosition + 1) Then Return False
        Try
            Dim i1Number As Integer = CInt(Val(sStr1.Substring(0, i1NumberPosition)))
            Dim i2Number As Integer = CInt(Val(sStr2.Substring(0, i2NumberPosition)))
            If i1Number = 0 AndAlso
        sStr1.Substring(0, i1NumberPosition) <> "0" Then Return False
            If i2Number = 0 AndAlso
        sStr2.Substring(0, i2NumberPosition) <> "0" Then Return False
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function
    Public Function b_StringsIdenticalApartFromNumberAtStartOrEnd(ByRef sStr1 As String, ByRef sStr2 As String) As Boolean
        ' The check for a number at the start runs first; the check for one at the end is tried
        ' only when it fails.
        If b_StringsIdenticalApartFromNumberAtStart(sStr1, sStr2) Then Return True
        If b_StringsIdenticalApartFromNumberAtEnd(sStr1, sStr2) Then Return True
        Return False
    End Function


End Module
