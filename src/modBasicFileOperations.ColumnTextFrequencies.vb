' Reads tab-separated text files line by line and tallies what they hold: tabs per line, distinct
' texts in a column, counts of one column's texts against another column's groups, and values
' repeated on consecutive lines. Results go to tab-separated output files or a message box.
' Distinct texts are kept in parallel arrays (text, frequency, less-pointer, more-pointer) that
' are filled through the Trie module. Callers pass these arrays and their counts ByRef, and the
' listing routines double the arrays when the count reaches the current maximum.
' CountFrequencyOfTextsInColumnNbyColM lists both columns first, then fills a count grid in a
' second pass, and falls back to a grouped single-pass writer if that fails. Smaller helpers
' filter bytes out of a file, strip accents and stopwords, cut strings at the Nth separator, split
' camel-case words and mark a random subset of an index range.
Imports System.Globalization
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Windows.Forms

Partial Module modBasicFileOperations
#Region "Counting frequency of texts in a column"

    ''' <summary>
    ''' Builds a histogram of tab counts per line and shows it in a message box. Slots 0 to 1000
    ''' hold exact counts, and slot 1001 pools every line with more than 1000 tabs. For example,
    ''' lines with 2, 2 and 5 tabs give the rows "2 2" and "5 1".
    ''' </summary>
    Public Sub CountTabsPerLine(ByRef sInputFile As String)
        Dim iFrequency(1002) As Integer
        Dim iTabs As Integer
        Dim sResults As String
        Dim sLine As String

        Dim objInFile As New System.IO.StreamReader(sInputFile)
        sLine = objInFile.ReadLine
        Do While Not sLine Is Nothing
            iTabs = i_CountMatchingCharsInString(sLine, vbTab)
            If iTabs <= 1000 Then
                iFrequency(iTabs) += 1
            Else : iFrequency(1001) += 1
            End If
            sLine = objInFile.ReadLine
        Loop
        objInFile.Close()

        For iTabs = 0 To 1000
            ' Only tab counts that occurred are listed, in ascending order. sResults starts as
            ' Nothing, which VB concatenation treats as empty, so an empty file shows an empty
            ' box.
            If iFrequency(iTabs) > 0 Then sResults &= iTabs & " " & iFrequency(iTabs) & vbCrLf
        Next
        If iFrequency(1001) > 0 Then sResults &= "> 1000 " & iFrequency(1001) & vbCrLf

        MsgBox(sResults, , "Tabs  Frequency")
    End Sub
    ''' <summary>
    ''' Compares each one-character substring with sChar, so only a single-character sChar can match
    ''' and a longer one gives 0. The function name serves as the accumulator and starts at 0.
    ''' </summary>
    Public Function i_CountMatchingCharsInString(ByRef sText As String, ByRef sChar As String) As Integer
        Dim I As Integer

        With sText
            For I = 1 To .Length
                If .Substring(I - 1, 1) = sChar Then i_CountMatchingCharsInString += 1
            Next I
        End With
    End Function
    Public Function i_CountMatchingStringsInString(ByRef sBigText As String, ByRef sTextToFind As String) As Integer
        Try
            ' Regex.Escape makes the search literal, and matches do not overlap, so "aaaa" with
            ' "aa" gives 2. An empty sTextToFind matches at every position, giving the length plus
            ' one. Any exception, such as a Nothing argument, yields 0.
            Return Regex.Matches(sBigText, Regex.Escape(sTextToFind)).Count
        Catch e As Exception
            Return 0
        End Try
    End Function
    ''' <summary>
    ''' Appends trimmed, non-empty lines to sLines starting at index iLineCount + 1. iLineCount is
    ''' not reset, so several files can accumulate into one array. sLines is never resized and must
    ''' already be large enough.
    ''' </summary>
    Public Sub ReadNonEmptyLinesFromFileAndTrim(ByRef sInFileName As String, ByRef sLines() As String, ByRef iLineCount As Integer)
        Dim sLine As String
        Dim objReader As New System.IO.StreamReader(sInFileName)

        sLine = objReader.ReadLine
        Do While Not sLine Is Nothing
            If sLine <> "" Then
                iLineCount += 1
                sLines(iLineCount) = sLine.Trim
                ' A line made only of whitespace is stored and then withdrawn by stepping the
                ' count back, so the next line overwrites it.
                If sLines(iLineCount) = "" Then iLineCount -= 1
            End If
            sLine = objReader.ReadLine
        Loop
        objReader.Close()
    End Sub
    ''' <summary>
    ''' Copies the file byte by byte and keeps line feeds, carriage returns and bytes 32 to
    ''' ASCIILimit. When bAllowNonUKASCII is set it also keeps 161 and 191 to 255. The routine uses
    ''' legacy file numbers 1 and 2, which must not be open elsewhere.
    ''' </summary>
    Public Sub FilterNonAsciiOutOfFile(ByRef sFileName As String, ByRef sTargetName As String, ByRef bAllowNonUKASCII As Boolean)
        Dim N As Integer
        Dim I As Integer
        Dim iNowLOF As Integer
        Dim iNowToRead As Integer
        Dim iPrevToRead As Integer
        Dim bytFileContent() As Byte
        Dim ASCIILimit As Integer
        Const MaxBytes As Integer = 1000000

        If bAllowNonUKASCII Then 'include letters with diacritics in European languages
            ASCIILimit = 126
        Else 'filter all characters above 126
            ASCIILimit = 126
        End If

        ' The original is moved aside to a .temp name so the filtered output can be written under
        ' the original path.
        Rename(sFileName, sFileName & ".temp") 'rename the original file so you don't overwrite it
        FileOpen(1, sFileName & ".temp", OpenMode.Binary, OpenAccess.Read, OpenShare.Default, -1)
        ' LOF gives the byte length of file 1 and bounds the block loop. An empty file skips the
        ' loop and produces an empty output.
        iNowLOF = LOF(1)
        FileOpen(2, sFileName, OpenMode.Binary, OpenAccess.Write, OpenShare.Default, -1)
        Do While N < iNowLOF
            ' N counts the bytes consumed so far. For a 2,500,000-byte file the blocks are
            ' 1,000,000, then 1,000,000, then 500,000.
            If N + MaxBytes < iNowLOF Then
                iNowToRead = MaxBytes
            Else
                iNowToRead = iNowLOF - N
            End If
            N += iNowToRead
            ' The buffer is reallocated only when the block size changes, which happens on the
            ' first block and on a final short block. FileGet fills as many bytes as the array
            ' holds, continuing from file 1's current position.
            If iNowToRead <> iPrevToRead Then
                ReDim bytFileContent(iNowToRead - 1)
                iPrevToRead = iNowToRead
            End If

            FileGet(1, bytFileContent)

            For I = 0 To iNowToRead - 1
                Select Case bytFileContent(I)
                    Case 10, 13 'Newline characters
                        FilePut(2, bytFileContent(I))
                    Case 32 To ASCIILimit 'all allowed characters
                        FilePut(2, bytFileContent(I))
                    Case Else
                        If bAllowNonUKASCII Then
                            Select Case bytFileContent(I)
                                Case 161
                                    FilePut(2, bytFileContent(I)) 'inverted exclamation mark
                                Case 191 To 255 '191=inverted question mark
                                    FilePut(2, bytFileContent(I)) 'all other allowed characters for UK/US English
                            End Select
                        End If
                End Select
            Next I
        Loop
        FileClose(2, 1)
        ' When source and target are the same path, the filtered data already sits in place, so
        ' only the backup is removed.
        If sFileName = sTargetName Then 'in this case, remove the temp file
            System.IO.File.Delete(sFileName & ".temp")
        Else 'keep the filtered copy as the target and restore the original file
            ' Otherwise the filtered file is copied over the target, and the backup is renamed
            ' back, so sFileName ends up with its original content.
            System.IO.File.Copy(sFileName, sTargetName, True)
            System.IO.File.Delete(sFileName)
            Rename(sFileName & ".temp", sFileName)
        End If
    End Sub
    ''' <summary>
    ''' Decomposes the text to Unicode Form D, where an accented letter becomes a base letter plus
    ''' combining marks, then drops every NonSpacingMark character; for example, "café" becomes
    ''' "cafe". Characters without a decomposition pass through unchanged. Any exception, such as a
    ''' Nothing input, returns the input as it was.
    ''' </summary>
    Public Function s_StripAccentMarks(ByVal sInputString As String) As String
        Try
            Dim sNormalized As String = sInputString.Normalize(System.Text.NormalizationForm.FormD)
            Dim sBuilder As New System.Text.StringBuilder()
            Dim c As Char

            For I As Integer = 0 To sNormalized.Length - 1
                c = sNormalized(I)
                If System.Globalization.CharUnicodeInfo.GetUnicodeCategory(c) <> System.Globalization.UnicodeCategory.NonSpacingMark Then
                    sBuilder.Append(c)
                End If
            Next I

            Return sBuilder.ToString
        Catch e As Exception
            Return sInputString
        End Try
    End Function
    ''' <summary>
    ''' Returns the text before the Nth occurrence of sChar, or the whole string when fewer
    ''' occurrences are counted. "a,b,c" with "," and N = 2 finds commas at 1 and 3 and returns
    ''' "a,b". An occurrence in the last character position ends the search uncounted, so "a,b,"
    ''' with N = 2 returns "a,b,". An N of zero or less returns the whole string.
    ''' </summary>
    Public Function s_ChopStringAtNthChar(ByRef sString As String, sChar As String, ByVal iNthChar As Integer) As String
        Dim iPos As Integer
        Dim iCharPos As Integer

        If sChar Is Nothing OrElse sChar = "" Then Return ""
        iPos = sString.IndexOf(sChar)
        Do While iPos >= 0 AndAlso iPos < sString.Length - 1
            iCharPos += 1
            If iCharPos = iNthChar Then Return sString.Substring(0, iPos)
            iPos = sString.IndexOf(sChar, iPos + 1)
        Loop
        Return sString 'that is n more than the number of instances of Char found.
    End Function
    ''' <summary>
    ''' Collects the distinct non-empty values of zero-based column iCol. Each value goes to the
    ''' Trie routine with an increment of 1, so iTextFreq accumulates occurrences alongside sText.
    ''' iTextCount is reset to 0, but the arrays themselves are not cleared.
    ''' </summary>
    Public Sub ListAndCountTextsInCol(ByRef sFileName As String, ByVal iCol As Integer, _
                    ByRef sText() As String, ByRef iTextFreq() As Integer, ByRef iTextLessPtr() As Integer, ByRef iTextMorePtr() As Integer, _
                    ByRef iTextCount As Integer, ByRef iMaxTexts As Integer, _
                    ByVal bSkipHeaderLine As Boolean)
        Dim sLine As String
        Dim sLines() As String
        Dim objInFile As System.IO.StreamReader

        iTextCount = 0
        objInFile = New System.IO.StreamReader(sFileName)
        'read first line to each file
        sLine = objInFile.ReadLine
        ' The extra read discards the header only when bSkipHeaderLine is set and the file has a
        ' first line.
        If Not sLine Is Nothing And bSkipHeaderLine Then sLine = objInFile.ReadLine
        Do While Not sLine Is Nothing
            If sLine <> "" Then
                sLines = sLine.Split(vbTab)
                ' Rows with too few fields, or with an empty cell in the column, are ignored.
                If UBound(sLines) >= iCol AndAlso sLines(iCol) <> "" Then
                    Trie.i_GetTriePositionForStringAndRecordCount(sLines(iCol), 1, sText, iTextFreq, iTextLessPtr, iTextMorePtr, iTextCount)
                    ' Growth is checked after every insertion, so there is always a free slot for
                    ' the next one. ReDim Preserve doubles all four parallel arrays together and
                    ' keeps existing entries and pointers intact.
                    If iMaxTexts = iTextCount Then
                        iMaxTexts *= 2
                        ReDim Preserve sText(iMaxTexts), iTextFreq(iMaxTexts), iTextLessPtr(iMaxTexts), iTextMorePtr(iMaxTexts)
                    End If
                End If
            End If
            sLine = objInFile.ReadLine
        Loop
        objInFile.Close()
    End Sub
    ''' <summary>
    ''' Lists the distinct non-empty values of zero-based column iCol without counting them. The
    ''' first line is always skipped as a header.
    ''' </summary>
    Public Sub ListTextsInCol(ByRef sFileName As String, ByVal iCol As Integer, ByRef sText() As String, ByRef iTextLessPtr() As Integer, ByRef iTextMorePtr() As Integer, _
                    ByRef iTextCount As Integer, ByRef iMaxTexts As Integer, _
                    Optional ByRef sTruncate As String = "")
        Dim sLine As String
        Dim sLines() As String
        Dim iPos As Integer
        Dim objInFile As System.IO.StreamReader

        iTextCount = 0
        objInFile = New System.IO.StreamReader(sFileName)
        'read first line to each file
        sLine = objInFile.ReadLine
        If Not sLine Is Nothing Then sLine = objInFile.ReadLine 'skip header line
        Do While Not sLine Is Nothing
            If sLine <> "" Then
                sLines = sLine.Split(vbTab)
                If UBound(sLines) >= iCol AndAlso sLines(iCol) <> "" Then
                    If sTruncate <> "" Then
                        iPos = sLines(iCol).IndexOf(sTruncate)
                        ' A cell is cut before the first sTruncate only when the match is past
                        ' position 0, so "ab-cd" with "-" becomes "ab". A cell that begins with
                        ' sTruncate is kept whole.
                        If iPos > 0 Then
                            Try
                                sLines(iCol) = sLines(iCol).Substring(0, iPos)
                            Catch ex As Exception
                                sLines(iCol) = ""
                            End Try
                        End If
                        Trie.i_GetTriePositionForString(sLines(iCol), sText, iTextLessPtr, iTextMorePtr, iTextCount, False)
                    End If
                    If sLines(iCol) <> "" Then Trie.i_GetTriePositionForString(sLines(iCol), sText, iTextLessPtr, iTextMorePtr, iTextCount, False)
                    If iMaxTexts = iTextCount Then
                        iMaxTexts *= 2
                        ReDim Preserve sText(iMaxTexts), iTextLessPtr(iMaxTexts), iTextMorePtr(iMaxTexts)
                    End If
                End If
            End If
            sLine = objInFile.ReadLine
        Loop
        objInFile.Close()
    End Sub
    ''' <summary>
    ''' Copies sSourceFile to sTargetFile and appends a column giving the separator occurrences in
    ''' column iCheckCol plus one, which is the number of pieces the cell would split into. An empty
    ''' cell gives 0. Rows with too few fields are left out of the output.
    ''' </summary>
    Public Sub AddColumnCountingCharsInColN(ByRef sSourceFile As String, ByVal iCheckCol As Integer, ByRef sCountString As String, _
                                                ByVal bCountConsecutiveStringsSeparately As Boolean, ByVal bTrimFirst As Boolean, ByRef sTargetFile As String)
        Dim sLine As String
        Dim sLines() As String
        Dim I, iLen As Integer
        Dim objInFile As System.IO.StreamReader
        Dim objOutFile As System.IO.StreamWriter
        Dim sWhite As String
        Dim iStringLen As Integer

        ' sWhite is the separator doubled and is used below to collapse runs of it.
        sWhite = sCountString & sCountString
        iStringLen = sCountString.Length
        objInFile = New System.IO.StreamReader(sSourceFile)
        objOutFile = New System.IO.StreamWriter(sTargetFile)
        'read first line to each file
        sLine = objInFile.ReadLine
        If Not sLine Is Nothing Then
            ' The header row gets the title "Count-" followed by the separator text.
            objOutFile.WriteLine(sLine & vbTab & "Count-" & sCountString)
            sLine = objInFile.ReadLine
        End If
        Do While Not sLine Is Nothing
            sLines = sLine.Split(vbTab)
            If UBound(sLines) >= iCheckCol Then
                If sLines(iCheckCol) = "" Then
                    objOutFile.WriteLine(sLine & vbTab & 0)
                Else
                    If bTrimFirst Then
                        ' When the cell starts with the separator, both ends are trimmed of
                        ' sCountString's first character, since CChar takes only that character.
                        ' Otherwise a single trailing occurrence is cut off. For example, with a
                        ' space, "  a  b " becomes "a  b".
                        If sLines(iCheckCol).IndexOf(sCountString) = 0 Then
                            sLines(iCheckCol) = sLines(iCheckCol).Trim(CChar(sCountString))
                        Else
                            If sLines(iCheckCol).Length >= iStringLen Then
                                If sLines(iCheckCol).LastIndexOf(sCountString) = sLines(iCheckCol).Length - iStringLen Then
                                    ' A cell that equals the separator becomes empty here, yet it
                                    ' still reports 1, because the empty-cell test ran before
                                    ' trimming.
                                    If sLines(iCheckCol).Length = sCountString.Length Then
                                        sLines(iCheckCol) = ""
                                    Else : sLines(iCheckCol) = sLines(iCheckCol).Substring(0, sLines(iCheckCol).Length - iStringLen)
                                    End If
                                End If
                            End If
                        End If
                    End If
                    If Not bCountConsecutiveStringsSeparately Then
                        I = 0
                        ' Each Replace halves a run, so four spaces become two and then one. The
                        ' loop stops after at most 20 passes.
                        Do While sLines(iCheckCol).IndexOf(sWhite) >= 0 AndAlso I < 20
                            sLines(iCheckCol) = sLines(iCheckCol).Replace(sWhite, sCountString)
                            I += 1
                        Loop
                    End If
                    ' The count written is occurrences plus one, so "a b c" with a space separator
                    ' gives 3.
                    objOutFile.WriteLine(sLine & vbTab & i_CountMatchingStringsInString(sLines(iCheckCol), sCountString) + 1)
                End If
            End If
            sLine = objInFile.ReadLine
        Loop
        objInFile.Close()
        objOutFile.Close()
    End Sub
    ''' <summary>
    ''' Cross-tabulates two one-based columns. Each distinct iCountCol value becomes a row, each
    ''' distinct iCountByCol value (after truncation at sTruncate) becomes a column, and each cell
    ''' counts the data rows holding that pair. Two ListTextsInCol passes fix the row and column
    ''' sets, and a third pass fills the grid. Application.DoEvents lets the UI handle messages
    ''' between passes.
    ''' </summary>
    Public Sub CountFrequencyOfTextsInColumnNbyColM(ByRef sSourceFile As String, ByVal iCountByCol As Integer, ByVal iCountCol As Integer, _
                                   ByRef sTruncate As String, _
                                   ByRef sTargetFile As String)
        'one common example: count the frequency of each word in the comments by day
        Const iMaxTexts As Integer = 1000
        Dim I, J, K As Integer
        Dim sLine As String
        Dim sLines() As String

        ' Column numbers arrive one-based and are made zero-based for indexing the Split fields.
        iCountByCol -= 1
        iCountCol -= 1
        'find the unique set of texts in col iCountCol
        Dim iTextLessPtrByCol(iMaxTexts), iTextMorePtrByCol(iMaxTexts), iTextFreqByCol(iMaxTexts) As Integer
        Dim sTextByCol(iMaxTexts) As String
        Dim iTextCount As Integer
        ListTextsInCol(sSourceFile, iCountCol, sTextByCol, iTextLessPtrByCol, iTextMorePtrByCol, iTextCount, iMaxTexts)
        Application.DoEvents()

        'find the unique set of texts in col iCountByCol
        Dim iBigTextCount As Integer
        Dim iBigMaxTexts As Integer = 1000
        Dim sBigText(iBigMaxTexts) As String
        Dim iBigTextLessPtr(iBigMaxTexts), iBigTextMorePtr(iBigMaxTexts) As Integer
        Dim iBigTextFreq(iBigMaxTexts) As Integer
        ListTextsInCol(sSourceFile, iCountByCol, sBigText, iBigTextLessPtr, iBigTextMorePtr, iBigTextCount, iBigMaxTexts, sTruncate)
        Application.DoEvents()

        Try
            ' The grid is sized from the final counts, and any failure while allocating, reading
            ' or writing sends control to the fallback in the Catch block.
            Dim iPileCount(iTextCount, iBigTextCount) As Integer
            Dim iCountByColPtr As Integer
            Dim iCountColPtr As Integer

            'get the pile count for each pair of text and textbig
            Dim objInFile As New System.IO.StreamReader(sSourceFile)
            sLine = objInFile.ReadLine
            If Not sLine Is Nothing Then sLine = objInFile.ReadLine
            Do While Not sLine Is Nothing
                If sLine <> "" Then
                    sLines = sLine.Split(vbTab)
                    If iCountByCol <= UBound(sLines) AndAlso iCountCol <= UBound(sLines) Then
                        If sTruncate <> "" Then
                            ' This cut also applies when the match is at position 0. In that case
                            ' the group cell becomes empty and the row is skipped, unlike in
                            ' ListTextsInCol, where such a cell stays whole.
                            J = sLines(iCountByCol).IndexOf(sTruncate) 'only looks once for one candidate
                            If J >= 0 Then sLines(iCountByCol) = sLines(iCountByCol).Substring(0, J)
                        End If
                        If sLines(iCountByCol) <> "" AndAlso sLines(iCountCol) <> "" Then
                            ' The positions returned by the two Trie lookups are used directly as
                            ' the grid's row and column indexes.
                            iCountColPtr = Trie.i_GetTriePositionForString(sLines(iCountCol), sTextByCol, iTextLessPtrByCol, iTextMorePtrByCol, iTextCount, False)
                            iCountByColPtr = Trie.i_GetTriePositionForString(sLines(iCountByCol), sBigText, iBigTextLessPtr, iBigTextMorePtr, iBigTextCount, False)
                            iPileCount(iCountColPtr, iCountByColPtr) += 1
                        End If
                    End If
                End If
                sLine = objInFile.ReadLine
            Loop
            objInFile.Close()
            Dim sOutFile As New System.IO.StreamWriter(sTargetFile)
            ' Output layout: a "Text" header followed by the group labels, then one line per text
            ' with its count under each group.
            sOutFile.Write("Text") 'print the header row
            For J = 1 To iBigTextCount
                sOutFile.Write(vbTab & sBigText(J))
            Next
            sOutFile.WriteLine()
            For I = 1 To iTextCount
                sOutFile.Write(sTextByCol(I))
                For J = 1 To iBigTextCount
                    sOutFile.Write(vbTab & iPileCount(I, J))
                Next
                sOutFile.WriteLine()
            Next
            sOutFile.Close()
        Catch ex As Exception 'out of memory error
            'try again with slower lookup process but less memory
            ReDim iTextFreqByCol(UBound(sTextByCol))
            ' The column indexes passed here are already zero-based.
            WriteFrequencyOfTextsInColumnNbyColM(sSourceFile, iCountByCol, iCountCol, sTruncate, _
                                        sTextByCol, iTextLessPtrByCol, iTextMorePtrByCol, iTextFreqByCol, iTextCount, _
                                        sTargetFile)
        End Try
    End Sub
    ''' <summary>
    ''' Writes one row for each run of consecutive lines that share a group value, with one count
    ''' column per known text. A group gives a single row only when the input is ordered by
    ''' iCountByCol; a group that reappears later gets another row. The last group is written after
    ''' the loop.
    ''' </summary>
    Private Sub WriteFrequencyOfTextsInColumnNbyColM(ByRef sSourceFile As String, ByVal iCountByCol As Integer, ByVal iCountCol As Integer, _
                                   ByRef sTruncate As String, _
                                   ByRef sText() As String, ByRef iTextLessPtr() As Integer, ByRef iTextMorePtr() As Integer, ByRef iTextFreq() As Integer, ByRef iTextCount As Integer, _
                                   ByRef sTargetFile As String)
        Dim I, iPos, iMax As Integer
        Dim sOutFile As New System.IO.StreamWriter(sTargetFile)
        Dim objInFile As System.IO.StreamReader
        Dim sLine, sThisGroup As String
        Dim sLines() As String

        iMax = Math.Max(iCountByCol, iCountCol)
        sOutFile.Write("Text") 'print the header row
        For I = 1 To iTextCount
            sOutFile.Write(vbTab & sText(I))
        Next
        sOutFile.WriteLine()

        objInFile = New System.IO.StreamReader(sSourceFile)
        sLine = objInFile.ReadLine
        If Not sLine Is Nothing Then sLine = objInFile.ReadLine 'skip the header line
        Do While Not sLine Is Nothing
            ' Rows need at least iMax + 1 fields so that both columns exist.
            If sLine <> "" AndAlso UBound(sLine.Split(vbTab)) >= iMax Then
                sLines = sLine.Split(vbTab)
                If sTruncate <> "" Then
                    iPos = sLines(iCountByCol).IndexOf(sTruncate) 'only looks once for one candidate
                    If iPos >= 0 Then sLines(iCountByCol) = sLines(iCountByCol).Substring(0, iPos)
                End If
                ' sThisGroup starts as Nothing, which VB compares as equal to "". So the first
                ' group resets the counts without writing a row.
                If sLines(iCountByCol) <> sThisGroup Then
                    If sThisGroup <> "" Then 'ready for a new group; finish off the last group
                        sOutFile.Write(sThisGroup)
                        For I = 1 To iTextCount
                            sOutFile.Write(vbTab & iTextFreq(I))
                        Next
                        sOutFile.WriteLine()
                    End If
                    For I = 1 To iTextCount
                        iTextFreq(I) = 0
                    Next
                    sThisGroup = sLines(iCountByCol)
                End If
                ' Adds 1 to this row's text within the current group.
                Trie.i_GetTriePositionForStringAndRecordCount(sLines(iCountCol), 1, sText, iTextFreq, iTextLessPtr, iTextMorePtr, iTextCount)
            End If
            sLine = objInFile.ReadLine
        Loop
        objInFile.Close()
        'wrap up the last group
        sOutFile.Write(sThisGroup)
        For I = 1 To iTextCount
            sOutFile.Write(vbTab & iTextFreq(I))
        Next
        sOutFile.WriteLine()
        sOutFile.Close()
    End Sub
    ''' <summary>
    ''' For each value of one-based column iSourceCol, counts the lines whose value repeats that of
    ''' the previous qualifying line, so a run of three identical values adds 2. The first line is
    ''' treated as data, not as a header. Values that never repeat consecutively do not appear in
    ''' the output.
    ''' </summary>
    Public Sub CountFrequencyOfTextsInColumnNWhere2ConsecutiveTextsTheSame(ByRef sSourceFile As String, ByVal iSourceCol As Integer, _
                                                ByRef sTargetFile As String)
        Dim I, K As Integer
        Dim iMaxTexts As Integer = 10000
        Dim iTextCount As Integer
        Dim sLine, sPrevious As String
        Dim sLines() As String
        Dim objInFile As System.IO.StreamReader
        Dim objOutFile As System.IO.StreamWriter
        Dim sText(iMaxTexts) As String
        Dim iLessPtr(iMaxTexts) As Integer
        Dim iMorePtr(iMaxTexts) As Integer
        Dim iFrequency(iMaxTexts) As Integer
        'read text file
        iSourceCol -= 1
        objInFile = New System.IO.StreamReader(sSourceFile)
        sLine = objInFile.ReadLine
        Do While Not sLine Is Nothing
            If sLine <> "" Then
                sLines = sLine.Split(vbTab)
                If UBound(sLines) >= iSourceCol Then
                    ' Growth runs before the lookup, while the count equals capacity, so the next
                    ' insertion always has a free slot.
                    If iTextCount = iMaxTexts Then
                        iMaxTexts *= 2
                        ReDim Preserve sText(iMaxTexts), iLessPtr(iMaxTexts), iMorePtr(iMaxTexts), iFrequency(iMaxTexts)
                    End If
                    If sPrevious = sLines(iSourceCol) Then
                        Trie.i_GetTriePositionForStringAndRecordCount(sLines(iSourceCol), 1, sText, iFrequency, iLessPtr, iMorePtr, iTextCount)
                    Else
                        sPrevious = sLines(iSourceCol)
                    End If
                End If
            End If
            sLine = objInFile.ReadLine
        Loop
        objInFile.Close()
        objOutFile = New System.IO.StreamWriter(sTargetFile)
        objOutFile.WriteLine("Text" & vbTab & "Frequency")
        For K = 1 To iTextCount
            objOutFile.WriteLine(sText(K) & vbTab & iFrequency(K))
        Next
        objOutFile.Close()
    End Sub
    ''' <summary>
    ''' Writes the header, then one label-tab-frequency line for each of entries 1 to iLabelCount.
    ''' For a sorted listing, an index array 1..n is reordered by Sort.QuickSortNumbersViaIndex on
    ''' the frequencies, and lines follow that index order. sLabel and iLabelFreq are not moved.
    ''' </summary>
    Public Sub PrintFrequencyTable(ByRef sHeader As String, ByRef sLabel() As String, ByRef iLabelFreq() As Integer, _
                                   ByVal iLabelCount As Integer, ByRef sSaveFile As String, _
                                   Optional ByVal bSortDescending As Boolean = False)
        Dim I As Integer
        Dim sOutFile As New System.IO.StreamWriter(sSaveFile)

        sOutFile.WriteLine(sHeader)

        If bSortDescending AndAlso iLabelCount > 1 Then
            Dim iSort(iLabelCount + 1) As Integer

            'get sort order in iSort
            For I = 1 To iLabelCount
                iSort(I) = I
            Next I
            Sort.QuickSortNumbersViaIndex(iLabelFreq, iSort, 1, iLabelCount)

            'print in descending order
            For I = 1 To iLabelCount
                sOutFile.WriteLine(sLabel(iSort(I)) & vbTab & iLabelFreq(iSort(I)))
            Next I

        Else
            'print in original order
            For I = 1 To iLabelCount
                sOutFile.WriteLine(sLabel(I) & vbTab & iLabelFreq(I))
            Next I
        End If

        sOutFile.Close()
    End Sub
    ''' <summary>
    ''' Marks iLinesToPick distinct random positions in the inclusive range iLabelSetStart to
    ''' iLabelSetEnd as True. Each position 1..size gets a Rnd key, the positions are sorted by key,
    ''' and the first ones are mapped back by adding iLabelSetStart - 1. For example, start 10 and
    ''' end 14 give size 5, and position 3 marks index 12. Entries that are already True stay True.
    ''' </summary>
    Public Sub SetRandomSubsetTrue(ByRef bIndexedTweetSelected() As Boolean, ByVal iLabelSetStart As Integer, ByVal iLabelSetEnd As Integer, _
                                   ByVal iLinesToPick As Integer)
        Dim iLabelSetSize As Integer
        Dim sngRandom() As Single, I As Integer
        Dim iRandomIndex() As Integer

        If iLabelSetStart > iLabelSetEnd Then Exit Sub
        iLabelSetSize = iLabelSetEnd - iLabelSetStart + 1
        ReDim sngRandom(iLabelSetSize + 1) : ReDim iRandomIndex(iLabelSetSize + 1)
        For I = 1 To iLabelSetSize
            sngRandom(I) = Rnd()
            iRandomIndex(I) = I
        Next I
        Call Sort.QuickSortSingleViaIndex(sngRandom, iRandomIndex, 1, iLabelSetSize)
        ' A request larger than the range is capped at the range size, so the whole range gets
        ' marked.
        If iLinesToPick > iLabelSetSize Then iLinesToPick = iLabelSetSize
        'pick those with the first ones up to iLinesToPick
        For I = 1 To iLinesToPick
            bIndexedTweetSelected(iLabelSetStart - 1 + iRandomIndex(I)) = True
        Next I
    End Sub
    Public Sub AddSpaceAtFirstLCaseCapitalSequence(ByRef sWord As String)
        'add a space before the first capital letter that follows a lower case letter: "forWhichever" -> "for Whichever"
        If sWord Is Nothing OrElse sWord.Length < 2 Then Exit Sub
        Dim iMax As Integer
        Dim I As Integer
        Dim bHadLowerCase As Boolean

        'note: strings start at character 0, not 1, in VB.NET;
        iMax = sWord.Length - 1
        For I = 0 To iMax
            ' Characters are examined one at a time. Anything neither lower nor upper case, such
            ' as a digit, falls to the last branch and clears the flag. Only the first qualifying
            ' gap gets a space, so "aBcD" becomes "a BcD".
            If Char.IsLower(CChar(sWord.Substring(I, 1))) Then
                bHadLowerCase = True
            ElseIf bHadLowerCase AndAlso Char.IsUpper(CChar(sWord.Substring(I, 1))) Then
                'add the space before the capital letter. Example: for the original string = forWhichever, I = 3
                If I = 2 AndAlso sWord.Substring(0, 2) = "Mc" OrElse I = 3 AndAlso sWord.Substring(0, 3) = "Mac" Then
                    ' The Mc and Mac exemption applies only at the start, and the scan goes on, so
                    ' "McDonaldSmith" becomes "McDonald Smith".
                    bHadLowerCase = False 'situation: McDonald's, for example
                Else
                    sWord = sWord.Substring(0, I) & " " & sWord.Substring(I)
                    Exit For
                End If
            Else
                bHadLowerCase = False
            End If
        Next I
    End Sub
    ''' <summary>
    ''' The ByVal parameter is the copy that the ByRef routine modifies, so the caller's string is
    ''' left untouched.
    ''' </summary>
    Public Function s_AddSpaceAtFirstLCaseCapitalSequence(ByVal sWord As String) As String
        Call AddSpaceAtFirstLCaseCapitalSequence(sWord)
        Return sWord
    End Function
    ''' <summary>
    ''' Loads stopwords into trie arrays sized from the stopword file's line count, then rewrites
    ''' the input file without them. In tab-separated lines only one-based column iTextCol is
    ''' processed. A line with no tab, or with a tab only at position 0, is processed as a whole.
    ''' Empty lines are dropped.
    ''' </summary>
    Public Sub RemoveStopwordsFromCol(ByRef sInputFile As String, ByVal iTextCol As Integer, ByVal bConvertToLowerCase As Boolean, ByRef sStopwordsFile As String, ByRef sSaveFileName As String)
        Dim iMaxStopWords As Integer
        Dim iStopWordCount As Integer
        Dim sStopWord() As String
        Dim iStopWordLessPtr(), iStopWordMorePtr() As Integer
        Dim I, J As Integer
        Dim sLine As String
        Dim sLines() As String
        Dim bWasTab As Boolean

        ' Capacity is the stopword line count plus one spare slot.
        iMaxStopWords = i_CountLinesInFile(sStopwordsFile, False) + 1
        iTextCol -= 1
        ReDim sStopWord(iMaxStopWords), iStopWordLessPtr(iMaxStopWords), iStopWordMorePtr(iMaxStopWords)

        Call LoadStopWords(sStopwordsFile, bConvertToLowerCase, sStopWord, iStopWordLessPtr, iStopWordMorePtr, iStopWordCount, iMaxStopWords)

        Dim sInFile As New System.IO.StreamReader(sInputFile)
        Dim sOutFile As New System.IO.StreamWriter(sSaveFileName)
        sLine = sInFile.ReadLine
        Do While Not sLine Is Nothing
            If sLine <> "" Then
                If sLine.IndexOf(vbTab) > 0 Then
                    bWasTab = True
                    sLines = sLine.Split(vbTab)
                    ' Fields are rejoined with tabs, so the field count is kept. Rows too short to
                    ' have the column pass through unchanged.
                    If UBound(sLines) >= iTextCol Then sLines(iTextCol) = s_RemoveStopwords(sLines(iTextCol), bConvertToLowerCase, sStopWord, iStopWordCount)
                    sOutFile.Write(sLines(0))
                    For J = 1 To UBound(sLines)
                        sOutFile.Write(vbTab & sLines(J))
                    Next
                    sOutFile.WriteLine()
                Else
                    sOutFile.WriteLine(s_RemoveStopwords(sLine, bConvertToLowerCase, sStopWord, iStopWordCount))
                End If
            End If
            sLine = sInFile.ReadLine
            bWasTab = False
        Loop
        sInFile.Close()
        sOutFile.Close()
    End Sub
    ''' <summary>
    ''' Wraps the text, and every space and listed punctuation mark, in | delimiters so each word
    ''' sits between bars. For example, "the cat." becomes "|the| |cat|.||".
    ''' </summary>
    Private Function s_RemoveStopwords(ByVal sText As String, ByVal bConvertToLowerCase As Boolean, ByRef sStopWord() As String, ByRef iStopWordCount As Integer) As String
        Dim I As Integer

        If sText Is Nothing OrElse sText = "" Then Return ""
        If bConvertToLowerCase Then sText = sText.ToLower
        sText = "|" & sText & "|"
        If sText.IndexOf(" ") >= 0 Then sText = sText.Replace(" ", "| |")
        If sText.IndexOf(",") >= 0 Then sText = sText.Replace(",", "|,|")
        If sText.IndexOf(".") >= 0 Then sText = sText.Replace(".", "|.|")
        If sText.IndexOf(Chr(34)) >= 0 Then sText = sText.Replace(Chr(34), "|" & Chr(34) & "|")
        If sText.IndexOf(":") >= 0 Then sText = sText.Replace(":", "|:|")
        If sText.IndexOf(";") >= 0 Then sText = sText.Replace(";", "|;|")
        If sText.IndexOf("?") >= 0 Then sText = sText.Replace("?", "|?|")
        If sText.IndexOf("!") >= 0 Then sText = sText.Replace("!", "|!|")

        ' Each stopword is removed wherever its exact text occurs, with a case-sensitive Replace.
        ' Whether this can hit part of a longer word depends on whether the stored stopwords
        ' include the bars.
        For I = 1 To iStopWordCount
            If sText.IndexOf(sStopWord(I)) >= 0 Then sText = sText.Replace(sStopWord(I), "")
        Next
        If sText.IndexOf("|") >= 0 Then sText = sText.Replace("|", "")

        ' Four spaces become one, then two passes turn pairs into single spaces, so a run of three
        ' spaces becomes two and then one. Leading and trailing spaces are kept.
        If sText.IndexOf("    ") >= 0 Then sText = sText.Replace("    ", " ")
        If sText.IndexOf("  ") >= 0 Then sText = sText.Replace("  ", " ")
        If sText.IndexOf("  ") >= 0 Then sText = sText.Replace("  ", " ")
        Return sText
    End Function
#End Region
End Module
