' Provides utilities for tab-delimited text files: cleaning a DOI column, deleting minus-marked
' words from search text, reading files and text blocks, keeping the first or a random line for
' each distinct column value, counting words, and finding the longest frequent n-grams and the
' records that contain them. Distinct-value tests go through Trie.i_GetTriePositionForString,
' using a string table and two branch arrays owned by the calling method and a next-free counter
' whose change across a call marks a new value; most callers size those arrays from the input's
' line count. The n-gram search runs in a set order: it writes a frequency file for each length,
' filters each shorter table against the next longer one into a NotLonger file, then merges those
' files longest first. Most routines read line by line, split on tabs, skip lines too short for
' the chosen column, and show progress in a Search form while calling DoEvents.
Partial Module modBasicFileOperations

    ''' <summary>
    ''' Deletes from sText, in place, each word or quoted phrase marked by a leading minus. A minus
    ''' counts as a marker only at the very start or right after a space, so a hyphen inside a word
    ''' such as well-known is left alone.
    ''' </summary>
    Public Sub RemoveMinusWordsAndPhrases(ByRef sText As String)
        Dim I As Integer

        I = sText.IndexOf("-")
        If I < 0 Then Return

        ' Handles markers at position 0 one at a time. A minus followed by a space is a lone sign,
        ' so only those two characters go; otherwise the minus and the word or quoted phrase after
        ' it are removed.
        Do While I = 0
            ' Text of just "-" becomes empty here, because the Substring(1, 1) below would fail on
            ' it.
            If sText.Length = 1 Then
                sText = ""
                Return
            End If
            If sText.Substring(1, 1) = " " Then
                sText = sText.Substring(2)
            Else
                sText = sText.Substring(1)
                RemoveNextWordOrPhrase(sText, 0)
            End If
            I = sText.IndexOf("-")
        Loop

        I = sText.IndexOf(" -")
        Do While I >= 0
            sText = sText.Substring(0, I + 1) & sText.Substring(I + 2)
            RemoveNextWordOrPhrase(sText, I + 1)
            I = sText.IndexOf(" -")
        Loop

    End Sub


    ''' <summary>
    ''' Copies a tab-delimited file to sTargetFile and passes the header through unchanged. Only
    ''' lines whose DOI field CleanDoiOld changed are rewritten; lines too short to hold column
    ''' iDoiCol are copied as they are and are left out of lCount.
    ''' </summary>
    Public Function s_DOIColumnClean(ByRef sSourceFile As String, iDoiCol As Integer, bHeaderLine As Boolean, ByRef sTargetFile As String) As String
        Dim swOut As System.IO.StreamWriter
        Dim t As String
        Dim sDoi As String = ""
        Dim asLine() As String
        Dim trOrig As System.IO.StreamReader
        Dim lCount As Integer
        Dim lModified As Integer
        Dim bModified As Boolean
        Dim responseMsgBox As MsgBoxResult
        Dim bChangeOnly As Boolean = True

        trOrig = New System.IO.StreamReader(sSourceFile)
        swOut = New System.IO.StreamWriter(sTargetFile)
        t = trOrig.ReadLine
        If bHeaderLine AndAlso t IsNot Nothing Then
            swOut.WriteLine(t)
            t = trOrig.ReadLine
        End If
        Do While t IsNot Nothing
            asLine = t.Split(CChar(vbTab))
            bModified = False
            If UBound(asLine) >= iDoiCol Then
                lCount += 1
                ' The raw value is kept before cleaning so the message below can show it next to
                ' the cleaned one.
                sDoi = asLine(iDoiCol)
                CleanDoiOld(asLine(iDoiCol), bModified)
            End If
            If bModified Then
                ' Changes are shown only for original values longer than four characters, and
                ' answering No turns the prompt off for the rest of the file.
                If bChangeOnly AndAlso sDoi.Length > 4 Then
                    responseMsgBox = MsgBox("Changed from to" & vbCrLf &
                        "|" & sDoi & "|" & vbCrLf &
                        "|" & asLine(iDoiCol) & "|" & vbCrLf &
                        "Show change again?", MsgBoxStyle.YesNo)
                    If responseMsgBox = MsgBoxResult.No Then bChangeOnly = False
                End If
                ' The changed field exists only in asLine, so the line is rebuilt from its fields
                ' with tab separators instead of writing t.
                swOut.WriteLine(s_ConvertArrayToList(asLine, 0, UBound(asLine), vbTab))
                lModified += 1
            Else
                swOut.WriteLine(t)
            End If
            t = trOrig.ReadLine
        Loop
        trOrig.Close()
        swOut.Close()

        Return "Modified " & vbCrLf & lModified & " out of " & lCount & " lines (all excluding header), saved to " & sTargetFile
    End Function

    ''' <summary>
    ''' Cleans one DOI with CleanDoiOld and discards the change flag; because sDoi is ByRef, the
    ''' caller's variable is changed as well as returned.
    ''' </summary>
    Public Function s_CleanDoi(ByRef sDoi As String) As String
        Dim bModified As Boolean
        CleanDoiOld(sDoi, bModified)
        Return sDoi
    End Function

    Public Sub SaveListAndNumbers(ByRef sLines() As String, iLineCount As Integer, ByRef sSaveFile As String)
        Dim I As Integer

        Dim swOut As New System.IO.StreamWriter(sSaveFile)
        For I = 1 To iLineCount
            swOut.WriteLine(I & vbTab & sLines(I))
        Next I
        swOut.Close()
    End Sub

    ''' <summary>
    ''' Returns the whole file as one string, line breaks included.
    ''' </summary>
    Public Function s_ReadFile(ByRef sFilename As String) As String
        Dim sr As System.IO.StreamReader

        sr = New System.IO.StreamReader(sFilename)
        s_ReadFile = sr.ReadToEnd()
        sr.Close()

    End Function
    ''' <summary>
    ''' Loads at most lLineCount lines into entries 0 to lLineCount - 1 of an array whose upper
    ''' bound is lLineCount, so the last entry stays Nothing; a count of zero returns Nothing
    ''' instead of an array.
    ''' </summary>
    Public Function s_ReadFile(ByRef sFilename As String, bTrim As Boolean, bToLower As Boolean) As String()
        Dim sTable() As String
        Dim lLineCount As Integer
        Dim lLineIndex As Integer
        Dim sr As System.IO.StreamReader

        lLineCount = i_CountLinesInFile(sFilename, False)
        If lLineCount = 0 Then
            Return Nothing
        End If

        ReDim sTable(lLineCount)

        sr = New System.IO.StreamReader(sFilename)
        lLineIndex = 0
        sTable(lLineIndex) = sr.ReadLine
        ' The condition stops the loop after lLineCount lines or at end of file. Trimming and
        ' lower-casing happen only inside the loop, so entry 0 is stored exactly as read.
        Do While sTable(lLineIndex) IsNot Nothing AndAlso lLineIndex < lLineCount - 1
            lLineIndex += 1
            sTable(lLineIndex) = sr.ReadLine
            If bTrim Then sTable(lLineIndex) = sTable(lLineIndex).Trim()
            If bToLower Then sTable(lLineIndex) = sTable(lLineIndex).ToLower()
        Loop
        sr.Close()

        Return sTable
    End Function
    ''' <summary>
    ''' Splits a text file into blocks of lines separated by blank lines and returns them in 1-based
    ''' arrays, together with each block's starting page and its position counted from the start and
    ''' from the end of that page. Lines within a block are joined with a space, or with nothing
    ''' when the text so far ends in a hyphen, which is then removed.
    ''' </summary>
    Public Sub ReadFileInBlocks(ByRef sFilename As String,
                                 ByRef sBlock() As String, ByRef iPageNumber() As Integer,
                                 ByRef iBlockNumberInPage As Integer(), ByRef iBlockNumberFromEndOfPage As Integer(),
                                 ByRef iBlockCount As Integer)
        'for reading blocks of text from citation files
        'assumes not more than one page with no content
        Dim sr As System.IO.StreamReader
        Dim sLine As String
        Dim I As Integer
        Dim l As Integer
        Dim iLocalPageNumber As Integer
        Dim iLinesInPage As Integer

        ' Arrays are sized from the blank-line count plus two, because a block can only be closed
        ' by a blank line. iBlockCount is then reset to 1 to serve as the index of the block being
        ' filled.
        iBlockCount = i_CountEmptyLinesInFile(sFilename) + 2
        ReDim sBlock(iBlockCount)
        ReDim iPageNumber(iBlockCount)
        ReDim iBlockNumberInPage(iBlockCount)
        ReDim iBlockNumberFromEndOfPage(iBlockCount)
        iBlockCount = 1
        l = 1

        sr = New System.IO.StreamReader(sFilename)
        sLine = sr.ReadLine
        Do While sLine IsNot Nothing
            ' A marker line sets the current page from the number after its 12-character prefix
            ' and restarts the in-page counter; it does not close the block being built.
            If sLine.IndexOf("$$$pageE No:") = 0 Then
                iLocalPageNumber = CInt(Val(sLine.Substring(12)))
                l = 1
            ElseIf sLine = "" Then
                If sBlock(iBlockCount) IsNot Nothing AndAlso sBlock(iBlockCount) <> "" Then
                    l += 1
                    iBlockCount += 1
                End If
            Else
                ' An unset entry is Nothing, which compares equal to "" in Visual Basic, so the
                ' first line of a block records its page and in-page number here.
                If sBlock(iBlockCount) = "" Then
                    sBlock(iBlockCount) = sLine
                    iPageNumber(iBlockCount) = iLocalPageNumber
                    iBlockNumberInPage(iBlockCount) = l
                Else
                    ' TrimEnd removes every trailing hyphen before the next line is joined, so
                    ' "inter-" followed by "national" becomes "international".
                    If sBlock(iBlockCount).LastIndexOf("-") = sBlock(iBlockCount).Length - 1 Then
                        sBlock(iBlockCount) = sBlock(iBlockCount).TrimEnd(CChar("-")) & sLine
                    Else
                        sBlock(iBlockCount) &= " " & sLine
                    End If
                End If
            End If
            sLine = sr.ReadLine
        Loop
        sr.Close()

        ' After a trailing blank line the index points at an entry that was never filled, so it is
        ' stepped back to the last real block.
        If iBlockCount > 0 AndAlso sBlock(iBlockCount) Is Nothing Then iBlockCount -= 1

        iLinesInPage = 1
        ' Walks back from the last block, counting blocks per page by comparing each block's page
        ' with the block before it. Example: pages 5, 5 and 6 for blocks 1 to 3 give counts from
        ' the end of page of 2, 1 and 1.
        For I = iBlockCount To 1 Step -1
            iBlockNumberFromEndOfPage(I) = iLinesInPage
            If iPageNumber(I) = iPageNumber(I - 1) Then
                iLinesInPage += 1
            Else
                iLinesInPage = 1
            End If
        Next

    End Sub
    ''' <summary>
    ''' Normalises a DOI in place through a fixed series of steps and sets bModified when any step
    ''' changes the text; an empty input returns unchanged with bModified False.
    ''' </summary>
    Public Sub CleanDoiOld(ByRef sDoi As String, ByRef bModified As Boolean)
        Dim I As Integer

        bModified = False
        If sDoi = "" Then Return
        '    "http://dx.doi.org/"

        I = sDoi.IndexOf("doi.org/")
        ' Everything up to and including the first doi.org/ is dropped, whatever prefix comes
        ' before it.
        If I >= 0 Then
            sDoi = sDoi.Substring(I + 8)
            bModified = True
        End If

        ' All spaces are removed, not just leading and trailing ones.
        If sDoi.IndexOf(" ") >= 0 Then
            sDoi = sDoi.Replace(" ", "")
            bModified = True
        End If

        ' Text shorter than three characters at this point skips the prefix and percent steps.
        If sDoi.Length < 3 Then Return

        ' Example: "DOI: 10.1/x" loses its space to give "DOI:10.1/x"; the case-insensitive doi
        ' prefix and then the colon are stripped, leaving "10.1/x". A bare "doi" becomes empty.
        If sDoi.Substring(0, 3).ToLower = "doi" Then
            If sDoi.Length = 3 Then
                sDoi = ""
                bModified = True
                Return
            End If
            sDoi = sDoi.Substring(3)
            bModified = True
        End If
        If sDoi.IndexOf(":") = 0 Then
            If sDoi.Length = 1 Then
                sDoi = ""
                bModified = True
                Return
            End If
            sDoi = sDoi.Substring(1)
            bModified = True
        End If

        ' Only the encoded parentheses %28 and %29 are decoded; other percent codes stay as they
        ' are.
        If sDoi.IndexOf("%28") >= 0 Then
            sDoi = sDoi.Replace("%28", "(")
            bModified = True
        End If
        If sDoi.IndexOf("%29") >= 0 Then
            sDoi = sDoi.Replace("%29", ")")
            bModified = True
        End If
    End Sub

    ''' <summary>
    ''' Splits a tab-delimited file in two by column iCol. The first line with each distinct value
    ''' goes to sFirstValueFile and each later line with an already seen value goes to
    ''' sSubsequentValueFile; the header goes to both, and lines lacking the column go to neither.
    ''' </summary>
    Public Function s_SplitLinesWithColnValueNew(ByRef sSourceFile As String, iCol As Integer, bHeaderLine As Boolean, ByRef sFirstValueFile As String, ByRef sSubsequentValueFile As String) As String
        Dim trOrig As System.IO.StreamReader
        Dim swNewValue As System.IO.StreamWriter
        Dim swExistingValue As System.IO.StreamWriter
        Dim sLine As String 'One line in the USPTO file
        Dim psfTriePosition As Integer 'Return value from GetTriePositionForString; searching in trie for each value of the field
        Dim asLine() As String
        Dim lLineCount As Integer
        Dim lOutputFileLineCount As Integer
        Dim lDestinationFileLineCount As Integer
        Dim psfNextTriePosition As Integer 'Next free trie position in the search

        ' The trie arrays are sized once from the file's line count plus one and are not grown in
        ' this method.
        lLineCount = i_CountLinesInFile(sSourceFile, False) + 1
        System.Windows.Forms.Application.DoEvents()
        Dim sTrieTable(lLineCount) As String
        Dim iLeftBranch(lLineCount) As Integer
        Dim iRightBranch(lLineCount) As Integer

        trOrig = New System.IO.StreamReader(sSourceFile)
        swNewValue = New System.IO.StreamWriter(sFirstValueFile)
        swExistingValue = New System.IO.StreamWriter(sSubsequentValueFile)
        sLine = trOrig.ReadLine
        If bHeaderLine AndAlso sLine IsNot Nothing Then
            swNewValue.WriteLine(sLine)
            swExistingValue.WriteLine(sLine)
            sLine = trOrig.ReadLine
        End If
        Do While sLine IsNot Nothing
            asLine = sLine.Split(CChar(vbTab))
            If UBound(asLine) >= iCol Then
                ' The next-free position is saved before the lookup; if the call moves it, the
                ' value was just added to the trie, so this line is its first.
                lOutputFileLineCount = psfNextTriePosition
                lDestinationFileLineCount += 1
                psfTriePosition = Trie.i_GetTriePositionForString(asLine(iCol), sTrieTable, iLeftBranch, iRightBranch, psfNextTriePosition, False)
                If lOutputFileLineCount <> psfNextTriePosition Then
                    swNewValue.WriteLine(sLine)
                Else
                    swExistingValue.WriteLine(sLine)
                End If
            End If
            sLine = trOrig.ReadLine
        Loop
        trOrig.Close()
        swNewValue.Close()
        swExistingValue.Close()

        ' psfNextTriePosition counts the distinct values, which equals the number of lines sent to
        ' the first file.
        Return "Copied " & vbCrLf & psfNextTriePosition & " out of " & lDestinationFileLineCount & " lines (all excluding header) to " & sFirstValueFile & " and " & vbCrLf & lDestinationFileLineCount - psfNextTriePosition & " to " & sSubsequentValueFile
    End Function

    ''' <summary>
    ''' Writes to sTargetFile the first line for each distinct value in column iCol, across all
    ''' files in order, so a value already met in an earlier file drops the line in a later file.
    ''' Header lines get no special handling.
    ''' </summary>
    Public Function s_CopyLinesWithColnValueNew(ByRef sSourceFile() As String, iCol As Integer, ByRef sTargetFile As String, ByRef frmSearch As Search) As String
        Dim trOrig As System.IO.StreamReader = Nothing
        Dim swOut As System.IO.StreamWriter
        Dim sLine As String 'One line in the USPTO file
        Dim psfTriePosition As Integer 'Return value from GetTriePositionForString; searching in trie for each value of the field
        Dim asLine() As String
        Dim lLineCount As Integer
        Dim lOutputFileLineCount As Integer
        Dim lDestinationFileLineCount As Integer
        Dim psfNextTriePosition As Integer 'Next free trie position in the search

        ' An array holding fewer than two paths returns at once without opening anything.
        If UBound(sSourceFile) < 1 Then Return "Nothing To Do."

        ' Capacity is estimated as the first file's line count times the number of files, plus
        ' one. The check below doubles all three trie arrays with ReDim Preserve whenever the next
        ' free position reaches that size.
        lLineCount = i_CountLinesInFile(sSourceFile(0), False) * (UBound(sSourceFile) + 1) + 1
        System.Windows.Forms.Application.DoEvents()
        Dim sTrieTable(lLineCount) As String
        Dim iLeftBranch(lLineCount) As Integer
        Dim iRightBranch(lLineCount) As Integer

        swOut = New System.IO.StreamWriter(sTargetFile)
        ' Finally closes the current reader and the writer even when reading throws.
        Try
        For iFile As Integer = 0 To UBound(sSourceFile)
            trOrig = New System.IO.StreamReader(sSourceFile(iFile))
            ' The form title shows which file is being read, for example 2/5.
            frmSearch.Text = (iFile + 1) & "/" & UBound(sSourceFile) + 1
            System.Windows.Forms.Application.DoEvents()
            sLine = trOrig.ReadLine
            Do While sLine IsNot Nothing
                asLine = sLine.Split(CChar(vbTab))
                If UBound(asLine) >= iCol Then
                    If psfNextTriePosition = lLineCount Then
                        lLineCount *= 2
                        ReDim Preserve sTrieTable(lLineCount)
                        ReDim Preserve iLeftBranch(lLineCount)
                        ReDim Preserve iRightBranch(lLineCount)
                    End If
                    lOutputFileLineCount = psfNextTriePosition
                    lDestinationFileLineCount += 1
                    psfTriePosition = Trie.i_GetTriePositionForString(asLine(iCol), sTrieTable, iLeftBranch, iRightBranch, psfNextTriePosition, False)
                    If lOutputFileLineCount <> psfNextTriePosition Then swOut.WriteLine(sLine)
                End If
                sLine = trOrig.ReadLine
            Loop
            trOrig.Close()
            System.Windows.Forms.Application.DoEvents()
        Next iFile
        Finally
            If trOrig IsNot Nothing Then trOrig.Close()
            swOut.Close()
        End Try

        Return "Copied " & psfNextTriePosition & " out of " & lDestinationFileLineCount & " lines to " & sTargetFile
    End Function
    ''' <summary>
    ''' Single-file form of the method above: it keeps the first line for each distinct column
    ''' value, with trie arrays sized once from the line count.
    ''' </summary>
    Public Function s_CopyLinesWithColnValueNew(ByRef sSourceFile As String, iCol As Integer, ByRef sTargetFile As String) As String
        Dim trOrig As System.IO.StreamReader
        Dim swOut As System.IO.StreamWriter
        Dim sLine As String 'One line in the USPTO file
        Dim psfTriePosition As Integer 'Return value from GetTriePositionForString; searching in trie for each value of the field
        Dim asLine() As String
        Dim lLineCount As Integer
        Dim lOutputFileLineCount As Integer
        Dim lDestinationFileLineCount As Integer
        Dim psfNextTriePosition As Integer 'Next free trie position in the search

        lLineCount = i_CountLinesInFile(sSourceFile, False) + 1
        System.Windows.Forms.Application.DoEvents()
        Dim sTrieTable(lLineCount) As String
        Dim iLeftBranch(lLineCount) As Integer
        Dim iRightBranch(lLineCount) As Integer

        trOrig = New System.IO.StreamReader(sSourceFile)
        swOut = New System.IO.StreamWriter(sTargetFile)
        sLine = trOrig.ReadLine
        Do While sLine IsNot Nothing
            asLine = sLine.Split(CChar(vbTab))
            If UBound(asLine) >= iCol Then
                lOutputFileLineCount = psfNextTriePosition
                lDestinationFileLineCount += 1
                psfTriePosition = Trie.i_GetTriePositionForString(asLine(iCol), sTrieTable, iLeftBranch, iRightBranch, psfNextTriePosition, False)
                If lOutputFileLineCount <> psfNextTriePosition Then swOut.WriteLine(sLine)
            End If
            sLine = trOrig.ReadLine
        Loop
        trOrig.Close()
        swOut.Close()

        Return "Copied " & psfNextTriePosition & " out of " & lDestinationFileLineCount & " lines to " & sTargetFile
    End Function
    ''' <summary>
    ''' Picks one line at random for each distinct value of column iCol and writes those lines in
    ''' file order, making two passes over the file with the same trie.
    ''' </summary>
    Public Function s_CopyLinesWithColnValueRandomSelectLine(ByRef sSourceFile As String, iCol As Integer, ByRef sTargetFile As String) As String
        Dim trOrig As System.IO.StreamReader
        Dim swOut As System.IO.StreamWriter
        Dim sLine As String 'One line in the USPTO file
        Dim psfTriePosition As Integer 'Return value from GetTriePositionForString; searching in trie for each value of the field
        Dim asLine() As String
        Dim lLineCount As Integer
        Dim lDestinationFileLineCount As Integer
        Dim psfNextTriePosition As Integer 'Next free trie position in the search

        Dim J As Integer
        Dim lNeededLine() As Integer
        Dim lMasterLinecount() As Integer

        lLineCount = i_CountLinesInFile(sSourceFile, False) + 1
        System.Windows.Forms.Application.DoEvents()
        Dim sTrieTable() As String = New String(lLineCount) {}
        Dim iLeftBranch() As Integer = New Integer(lLineCount) {}
        Dim iRightBranch() As Integer = New Integer(lLineCount) {}
        ReDim lMasterLinecount(lLineCount)
        ReDim lNeededLine(lLineCount)

        trOrig = New System.IO.StreamReader(sSourceFile)
        sLine = trOrig.ReadLine
        Do While sLine IsNot Nothing
            asLine = sLine.Split(CChar(vbTab))
            ' First pass: each value's trie position indexes lMasterLinecount, which ends up
            ' holding the number of lines with that value.
            If UBound(asLine) >= iCol Then
                psfTriePosition = Trie.i_GetTriePositionForString(asLine(iCol), sTrieTable, iLeftBranch, iRightBranch, psfNextTriePosition, False)
                lMasterLinecount(psfTriePosition) += 1
                lDestinationFileLineCount += 1
            End If
            sLine = trOrig.ReadLine
        Loop
        trOrig.Close()

        ' Each value draws a target occurrence by scaling Rnd to its line count and rounding up; a
        ' value seen once always gets 1.
        For J = 1 To psfNextTriePosition
            If lMasterLinecount(J) = 1 Then
                lNeededLine(J) = 1
            Else
                lNeededLine(J) = CInt(Math.Ceiling(Rnd() * lMasterLinecount(J)))
            End If
        Next J

        trOrig = New System.IO.StreamReader(sSourceFile)
        swOut = New System.IO.StreamWriter(sTargetFile)
        sLine = trOrig.ReadLine
        Do While sLine IsNot Nothing
            asLine = sLine.Split(CChar(vbTab))
            If UBound(asLine) >= iCol Then
                ' Second pass: lookups find the values inserted in the first pass, and
                ' lMasterLinecount now counts down the lines still to come. A line is written when
                ' that remainder equals the target; for example, a value on 3 lines with target 2
                ' is skipped at remainder 3 and written at remainder 2, its second line.
                psfTriePosition = Trie.i_GetTriePositionForString(asLine(iCol), sTrieTable, iLeftBranch, iRightBranch, psfNextTriePosition, False)
                If lMasterLinecount(psfTriePosition) = lNeededLine(psfTriePosition) Then swOut.WriteLine(sLine)
                lMasterLinecount(psfTriePosition) -= 1
            End If
            sLine = trOrig.ReadLine
        Loop
        trOrig.Close()
        swOut.Close()

        Return "Copied " & psfNextTriePosition & " out of " & lDestinationFileLineCount & " lines to " & sTargetFile
    End Function

    ''' <summary>
    ''' Deletes from sText the word or quoted phrase starting at iStartPos, together with the
    ''' character that ends it, and keeps the text before iStartPos; when nothing ends it, the text
    ''' is cut at iStartPos.
    ''' </summary>
    Public Sub RemoveNextWordOrPhrase(ByRef sText As String, iStartPos As Integer)
        Dim I As Integer
        Dim bInQuotes As Boolean = False

        ' A start position at the end of the text leaves only the part before it.
        If sText.Length < iStartPos + 1 Then
            If iStartPos = 0 Then
                sText = ""
            Else
                sText = sText.Substring(0, iStartPos)
            End If
        Else
            ' A quote at the start makes spaces part of the phrase; a quote at any later position
            ' ends the removal, whether or not the phrase began with a quote.
            If sText.Substring(iStartPos, 1) = """" Then bInQuotes = True
            For I = iStartPos + 1 To sText.Length - 1
                ' Example: in 'x "big cat" dog' from position 2, the space at 6 lies inside quotes
                ' and the closing quote at 10 ends the cut, leaving 'x  dog' with two spaces.
                Select Case sText.Substring(I, 1)
                    Case " "
                        If Not bInQuotes Then
                            If iStartPos = 0 Then
                                sText = sText.Substring(I + 1)
                            Else
                                sText = sText.Substring(0, iStartPos) & sText.Substring(I + 1)
                            End If
                            Return
                        End If
                    Case """"
                        If iStartPos = 0 Then
                            sText = sText.Substring(I + 1)
                        Else
                            sText = sText.Substring(0, iStartPos) & sText.Substring(I + 1)
                        End If
                        Return
                End Select
            Next
            If iStartPos = 0 Then
                sText = ""
            Else
                sText = sText.Substring(0, iStartPos)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Counts how often each word or phrase returned by ListWordsInLine appears in one column of a
    ''' tab-delimited file, then writes the totals with i_PrintTermFreqTable. Counts sit in
    ''' lTermPhraseFreqTable at each term's trie position, so the term table and the count table
    ''' stay aligned.
    ''' </summary>
    Public Sub CountFreqOfWordsInColN(ByRef sInputFile As String, iColToUse As Integer, bConvertToLowerCase As Boolean,
                                   bFirstLineIsHeader As Boolean,
                                   ByRef sSaveFile As String, ByRef frmSearch As Search)
        Dim srSource As System.IO.StreamReader
        Dim sLine As String
        Dim lTotalLines As Integer

        Dim lMaxStringLength As Integer = 1000
        Dim sWordOrPhrase(lMaxStringLength) As String
        Dim asDataLine() As String

        ' Tables start with one million entries and are doubled together whenever the next free
        ' trie position reaches that size.
        Dim lCurrentTableMaxSize As Integer = 1000000
        Dim lFreqTableLines As Integer
        Dim sTermPhrase(lCurrentTableMaxSize) As String
        Dim lTrieTable0(lCurrentTableMaxSize) As Integer
        Dim lTrieTable1(lCurrentTableMaxSize) As Integer
        Dim lTermPhraseFreqTable(lCurrentTableMaxSize) As Integer

        Dim lPhraseCount As Integer
        Dim lPhraseNumber As Integer
        Dim lRelevantLineCount As Integer

        lTotalLines = i_CountLinesInFile(sInputFile, False)
        srSource = New System.IO.StreamReader(sInputFile)
        sLine = srSource.ReadLine
        If sLine IsNot Nothing AndAlso bFirstLineIsHeader Then
            sLine = srSource.ReadLine
        End If
        Do While sLine IsNot Nothing
            lRelevantLineCount += 1
            ' Progress is shown every 5000 lines as a share of all lines counted in the file,
            ' header included.
            If lRelevantLineCount Mod 5000 = 0 Then
                frmSearch.Text = Format(lRelevantLineCount / lTotalLines, "0.0%") & ": " & lRelevantLineCount & "/" & lTotalLines & " lines. Words:" & lFreqTableLines
                Application.DoEvents()
            End If
            ' Column 0 of a line without tabs is the whole line, so splitting is skipped in that
            ' case; a line too short for the column counts as empty text.
            If iColToUse > 0 OrElse sLine.IndexOf(vbTab) >= 0 Then
                asDataLine = sLine.Split(CChar(vbTab))
                If UBound(asDataLine) >= iColToUse Then
                    sLine = asDataLine(iColToUse)
                Else
                    sLine = ""
                End If
            End If
            If bConvertToLowerCase Then sLine = sLine.ToLower
            ' Underscores are treated as spaces so that joined words are counted as separate
            ' words.
            If sLine.IndexOf("_") >= 0 Then sLine = sLine.Replace("_", " ")
            ListWordsInLine(sLine, sWordOrPhrase, lPhraseCount, lMaxStringLength, 0)

            For lPhraseNumber = 1 To lPhraseCount
                If lFreqTableLines = lCurrentTableMaxSize Then
                    lCurrentTableMaxSize *= 2
                    ReDim Preserve sTermPhrase(lCurrentTableMaxSize)
                    ReDim Preserve lTrieTable0(lCurrentTableMaxSize)
                    ReDim Preserve lTrieTable1(lCurrentTableMaxSize)
                    ReDim Preserve lTermPhraseFreqTable(lCurrentTableMaxSize)
                End If
                ' The returned trie position is the term's slot, so equal terms add to the same
                ' count.
                lTermPhraseFreqTable(Trie.i_GetTriePositionForString(sWordOrPhrase(lPhraseNumber), sTermPhrase,
                                                           lTrieTable0, lTrieTable1, lFreqTableLines, False)) += 1
            Next lPhraseNumber
            lPhraseCount = 0
            sLine = srSource.ReadLine
        Loop
        srSource.Close()

        i_PrintTermFreqTable(sTermPhrase, lTermPhraseFreqTable, lFreqTableLines, 1, sSaveFile)
    End Sub

    ''' <summary>
    ''' Runs the n-gram search over the .txt files directly in sInputFolder; subfolders are not
    ''' searched.
    ''' </summary>
    Public Sub FindLongestNGramsInColNAllFiles(ByRef sInputFolder As String, iColToUse As Integer,
                                            iMinNgramLength As Integer,
                                            iMinNgramFreqToSave As Integer, bConvertToLowerCase As Boolean,
                                            bFirstLineIsHeader As Boolean,
                                            ByRef sSaveFile As String, ByRef frmSearch As Search)
        Dim asInputFiles() As String = IO.Directory.GetFiles(sInputFolder, "*.txt")
        FindLongestNGramsInColNAInFiles(asInputFiles, iColToUse, iMinNgramLength, iMinNgramFreqToSave, bConvertToLowerCase, bFirstLineIsHeader, sSaveFile, frmSearch)
    End Sub
    ''' <summary>
    ''' Accepts several input paths joined by | in sInputFile and passes them on as one list.
    ''' </summary>
    Public Sub FindLongestNGramsInColN(ByRef sInputFile As String, iColToUse As Integer,
                                            iMinNgramLength As Integer,
                                            iMinNgramFreqToSave As Integer, bConvertToLowerCase As Boolean,
                                            bFirstLineIsHeader As Boolean,
                                            ByRef sSaveFile As String, ByRef frmSearch As Search)
        Dim asInputFiles() As String = sInputFile.Split(CChar("|"))
        FindLongestNGramsInColNAInFiles(asInputFiles, iColToUse, iMinNgramLength, iMinNgramFreqToSave, bConvertToLowerCase, bFirstLineIsHeader, sSaveFile, frmSearch)
    End Sub
    ''' <summary>
    ''' Writes one output file whose header is the first input file's first line plus an Ngram
    ''' column, then appends each record from every input file that contains one of the given
    ''' n-grams. The header is taken from the first file even when bFirstLineIsHeader is False.
    ''' </summary>
    Public Sub CopyScopusApiRecordsMatchingNgrams(ByRef sInputFiles() As String, ByRef sNgrams() As String, iColToUse As Integer,
                                        bConvertToLowerCase As Boolean, bFirstLineIsHeader As Boolean,
                                        ByRef sSaveFile As String, ByRef frmSearch As Search)
        Dim swOut As System.IO.StreamWriter
        Dim lFileNumber As Integer
        Dim sHeader As String

        sHeader = s_FirstLineOfFile(sInputFiles(0))
        swOut = New System.IO.StreamWriter(sSaveFile)
        swOut.WriteLine(sHeader & vbTab & "Ngram")
        ' Finally closes the writer if a file fails partway through.
        Try
        For lFileNumber = 0 To UBound(sInputFiles)
            CopyScopusFileMatchingNgrams(sInputFiles(lFileNumber), sNgrams, iColToUse, bConvertToLowerCase, bFirstLineIsHeader, swOut)
            frmSearch.Text = lFileNumber + 1 & "/" & UBound(sInputFiles) + 1 & " " & sInputFiles(lFileNumber)
            Application.DoEvents()
        Next
        Finally
            swOut.Close()
        End Try
    End Sub
    ''' <summary>
    ''' The chosen column of each record is optionally lower-cased, passed through
    ''' PunctuationToColonAndDeleteUnderscore and tested against every n-gram by plain substring
    ''' search. A record matching several n-grams is written once per match with that n-gram last,
    ''' and "cat" would match inside "concatenate".
    ''' </summary>
    Private Sub CopyScopusFileMatchingNgrams(ByRef sInputFile As String, ByRef sNgrams() As String, iColToUse As Integer,
                                        bConvertToLowerCase As Boolean, bFirstLineIsHeader As Boolean,
                                        ByRef swOut As System.IO.StreamWriter)
        Dim srSource As System.IO.StreamReader
        Dim sLine As String
        Dim asLine() As String
        Dim sYValue As String
        Dim I As Integer

        srSource = New System.IO.StreamReader(sInputFile)
        sLine = srSource.ReadLine
        If sLine IsNot Nothing AndAlso bFirstLineIsHeader Then
            sLine = srSource.ReadLine
        End If
        Do While sLine IsNot Nothing
            asLine = sLine.Split(CChar(vbTab))
            If UBound(asLine) >= iColToUse Then
                If bConvertToLowerCase Then
                    sYValue = asLine(iColToUse).ToLower
                Else
                    sYValue = asLine(iColToUse)
                End If
                PunctuationToColonAndDeleteUnderscore(sYValue)
                For I = 0 To UBound(sNgrams)
                    If sYValue.IndexOf(sNgrams(I)) >= 0 Then
                        swOut.WriteLine(sLine & vbTab & sNgrams(I))
                    End If
                Next I
            End If
            sLine = srSource.ReadLine
        Loop
        srSource.Close()
    End Sub
    ''' <summary>
    ''' Finds the longest frequent n-grams. For each length from iMinNgramLength up to 20 it writes
    ''' a frequency file and keeps the shorter n-grams that are not largely covered by a longer one,
    ''' then merges the kept n-grams into one table.
    ''' </summary>
    Public Sub FindLongestNGramsInColNAInFiles(ByRef sInputFiles() As String, iColToUse As Integer,
                                            iMinNgramLength As Integer,
                                            iMinNgramFreqToSave As Integer, bConvertToLowerCase As Boolean,
                                            bFirstLineIsHeader As Boolean,
                                            ByRef sSaveFile As String, ByRef frmSearch As Search)

        Dim iFreqTotal As Integer
        'no Ngram frequency lower than lMinFreqToDefineStopPhrase will be saved
        Dim iMaxNgramLength As Integer = 20
        Dim lMinFreqToDefineStopPhrase As Integer = 10
        Dim fMinFractionToKeep As Double = 0.5
        Dim sNgramFile(1000) As String
        Dim sNotLongerFile(1000) As String
        Dim lLongestNgramCount As Integer
        Dim iNgramLength As Integer
        Dim iNgramNotLongerFileCount As Integer
        Dim swOut As System.IO.StreamWriter

        ' Each length writes its own file, named from sSaveFile plus the length and grams.txt;
        ' sNgramFile is indexed by length.
        For iNgramLength = iMinNgramLength To iMaxNgramLength
            sNgramFile(iNgramLength) = s_ChopFileNameExtension(sSaveFile) & iNgramLength & "grams.txt"
            frmSearch.sbrStatusBar.Text = sNgramFile(iNgramLength)
            Application.DoEvents()
            iFreqTotal = i_CountFreqOfNgramsInColNAllFiles(sInputFiles, iColToUse, iNgramLength,
                                                                bConvertToLowerCase, bFirstLineIsHeader,
                                                                iMinNgramFreqToSave,
                                                                sNgramFile(iNgramLength), frmSearch)
            ' From the second length on, the table for length n - 1 is filtered against the table
            ' for length n into a NotLonger file. The table for the last length reached serves
            ' only as a comparison table.
            If iNgramLength > iMinNgramLength Then
                iNgramNotLongerFileCount += 1
                frmSearch.Text = "Finding qualifying " & iNgramLength - 1 & "grams not matching " & iNgramLength & "grams at " & Format(Now(), "General Date")
                Application.DoEvents()
                sNotLongerFile(iNgramNotLongerFileCount) = s_ChopFileNameExtension(sNgramFile(iNgramLength - 1)) & "NotLonger.txt"
                CopyLinesInFreqTable1NotInFreqTable2(sNgramFile(iNgramLength - 1), sNgramFile(iNgramLength),
                                                     lMinFreqToDefineStopPhrase, fMinFractionToKeep,
                                                     sNotLongerFile(iNgramNotLongerFileCount), frmSearch)
            End If
            ' The loop stops after a length whose frequency total is below 10, once that length
            ' has been compared.
            If iFreqTotal < lMinFreqToDefineStopPhrase Then Exit For
        Next iNgramLength
        swOut = New System.IO.StreamWriter(s_ChopFileNameExtension(sSaveFile) & "LongestNgrams.txt")
        swOut.WriteLine("Ngram" & vbTab & "Freq" & vbTab & "N")
        ' NotLonger file k holds n-grams of length k + iMinNgramLength - 1, so with a minimum of
        ' 2, file 1 holds 2-grams and file 2 holds 3-grams. Counting down from the highest k lists
        ' longer n-grams first, each with its length as the last column.
        For lLongestNgramCount = iNgramNotLongerFileCount To 1 Step -1
            ' CStr(False) gives "False", which CopyFileToTable converts back to a Boolean, so
            ' every line is copied; the NotLonger files have no header.
            CopyFileToTable(sNotLongerFile(lLongestNgramCount), lLongestNgramCount + iMinNgramLength - 1, CStr(False), swOut)
        Next lLongestNgramCount
        swOut.Close()
    End Sub
    ''' <summary>
    ''' Copies every line of sFile to swOut with iFreq added as a final tab-separated column.
    ''' bHeader is text that CBool must be able to read, such as True or False, and a true value
    ''' skips the first line.
    ''' </summary>
    Public Sub CopyFileToTable(ByRef sFile As String, iFreq As Integer, bHeader As String, ByRef swOut As System.IO.StreamWriter)
        Dim srSource As System.IO.StreamReader
        Dim sLine As String

        srSource = New System.IO.StreamReader(sFile)
        sLine = srSource.ReadLine
        If sLine IsNot Nothing AndAlso CBool(bHeader) Then
            sLine = srSource.ReadLine
        End If
        Do While sLine IsNot Nothing
            swOut.WriteLine(sLine & vbTab & iFreq)
            sLine = srSource.ReadLine
        Loop
        srSource.Close()
    End Sub
    ''' <summary>
    ''' Writes to sSaveFile each line of table 1 whose frequency is at least iMinFreqToSave and
    ''' whose term is not found inside any table 2 term with at least fMinFractionToKeep times its
    ''' frequency. Both tables hold the term in column 0 and the frequency in column 1 below a
    ''' header, which is skipped; no header is written.
    ''' </summary>
    Public Sub CopyLinesInFreqTable1NotInFreqTable2(ByRef sTable1File As String, ByRef sTable2File As String,
                                                       iMinFreqToSave As Integer, fMinFractionToKeep As Double,
                                                       ByRef sSaveFile As String, ByRef frmSearch As Search)
        Dim lLineCount As Integer = i_CountLinesInFile(sTable1File, False)
        Dim lLinesScanned As Integer

        'minimum frequency to carry out a frequency test in table 2. This is rounded, so 
        'if the original is 50 and the fraction to keep is 0.4, this will be 20 but it is
        'quite possible that a Ngram with a frequency of 20, or 21, will be ignored. Not a big deal.
        Dim lMinFreqInTable2 As Integer = CInt(iMinFreqToSave * fMinFractionToKeep)
        Dim sTableLine() As String = Nothing
        Dim lTableLineFreq() As Integer = Nothing
        Dim lTableLineCount As Integer

        ' Table 2 is loaded with the smallest threshold any saved line can use, so entries below
        ' it could never cause a drop and are left out.
        ReadFrequencyTable(sTable2File, lMinFreqInTable2, sTableLine, lTableLineFreq, lTableLineCount)

        Dim srSource As System.IO.StreamReader
        Dim sLine As String
        Dim sCVS() As String
        Dim lCurrentFreqTotal As Integer
        Dim lLineFreq As Integer
        Dim lCurrentFreq As Integer
        Dim I As Integer
        Dim bSaveLine As Boolean
        Dim swOut As System.IO.StreamWriter

        srSource = New System.IO.StreamReader(sTable1File)
        swOut = New System.IO.StreamWriter(sSaveFile)
        sLine = srSource.ReadLine
        If sLine IsNot Nothing Then sLine = srSource.ReadLine
        Do While sLine IsNot Nothing
            sCVS = sLine.Split(CChar(vbTab))
            If UBound(sCVS) >= 1 Then
                lLineFreq = CInt(Val(sCVS(1)))
                lLinesScanned += 1
                ' A failure while updating the progress title is ignored so that it cannot stop
                ' the scan.
                Try
                    If lLinesScanned Mod 1000 = 0 Then
                        frmSearch.Text = lLinesScanned & "/" & lLineCount & " " & Format(lLinesScanned / lLineCount, "0.00%")
                        Application.DoEvents()
                    End If
                Catch ex As Exception

                End Try
                If lLineFreq >= iMinFreqToSave Then
                    bSaveLine = True
                    ' CInt rounds halves to even, so a frequency of 45 with fraction 0.5 gives 22.
                    ' Example: a 2-gram with frequency 40 gets 20; a 3-gram containing it with
                    ' frequency 25 drops it, but one with frequency 12 does not.
                    lCurrentFreqTotal = CInt(lLineFreq * fMinFractionToKeep)
                    For I = 1 To lTableLineCount
                        lCurrentFreq = lTableLineFreq(I)
                        ' The test is a plain substring search over every loaded table 2 entry, so
                        ' the work grows with the product of the two table sizes.
                        If lCurrentFreq >= lCurrentFreqTotal AndAlso sTableLine(I).IndexOf(sCVS(0)) >= 0 Then
                            bSaveLine = False
                            Exit For
                        End If
                    Next I
                    If bSaveLine Then swOut.WriteLine(sLine)
                End If
            End If
            sLine = srSource.ReadLine
        Loop
        srSource.Close()
        swOut.Close()
    End Sub

    ''' <summary>
    ''' Loads the term and frequency of each data line whose column 1 value is at least
    ''' iMinFreqToRecord into 1-based arrays sized from the file's line count. The header line and
    ''' lines without a tab are skipped, and iTableCount returns how many entries were kept.
    ''' </summary>
    Public Sub ReadFrequencyTable(ByRef sTableFile As String, iMinFreqToRecord As Integer,
                                  ByRef sTableLine() As String, ByRef iTableLineFreq() As Integer, ByRef iTableCount As Integer)

        Dim lLineCount As Integer = i_CountLinesInFile(sTableFile, False)

        Application.DoEvents()
        ReDim sTableLine(lLineCount)
        ReDim iTableLineFreq(lLineCount)
        iTableCount = 0
        Dim srSource As System.IO.StreamReader
        Dim sLine As String
        Dim sCVS() As String
        Dim lLineFreq As Integer

        srSource = New System.IO.StreamReader(sTableFile)
        sLine = srSource.ReadLine
        If sLine IsNot Nothing Then sLine = srSource.ReadLine
        Do While sLine IsNot Nothing
            sCVS = sLine.Split(CChar(vbTab))
            If UBound(sCVS) >= 1 Then
                ' Val reads only the leading number in the text, so a non-numeric frequency counts
                ' as 0.
                lLineFreq = CInt(Val(sCVS(1)))
                If Val(sCVS(1)) >= iMinFreqToRecord Then
                    iTableCount += 1
                    sTableLine(iTableCount) = sCVS(0)
                    iTableLineFreq(iTableCount) = lLineFreq
                End If
            End If
            sLine = srSource.ReadLine
        Loop
        srSource.Close()
    End Sub

End Module
