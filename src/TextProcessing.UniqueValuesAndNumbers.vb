' Helpers for tab-separated text files and strings: counting distinct values in one column through
' a trie, find-or-add routines on arrays that grow by doubling, reading the first integer in text
' given as digits, English words or Roman numerals, copying or removing delimited text, writing
' pairwise Spearman correlations for files, and rewriting APA references line by line. Each
' file-reading procedure opens and closes its own reader and writer, so no state is shared between
' calls. CorrelateSetOfColumnsInFile_headers and CorrelateSetOfColumnsInFile write to a writer
' supplied by the caller, and their pair loops must stay in the same order so that the heading row
' lines up with each file's row.
Option Strict Off
Option Explicit On

Imports System.IO

Partial Module TextProcessing
    '-----------------------------------------------------------------------------------------------------------
    Function i_UniqueValuesInColumn(ByRef sFile As String, ByVal iCol As Integer, ByVal bIgnoreHeader As Boolean) As Integer
        'iCol is the zero-based column index
        Dim iBlock As Integer = 1000
        ' The three parallel arrays hold slots 0 to iBlock and are passed to the trie call. That
        ' call is the only code here that can change iValuesAdded, so the count returned is
        ' whatever it leaves there.
        Dim sValue(iBlock) As String
        Dim iChars(iBlock) As Integer
        Dim iTrieIndex(iBlock) As Integer
        Dim iValuesAdded As Integer
        Dim srIn As New StreamReader(sFile)
        Dim sLine As String = srIn.ReadLine
        If sLine IsNot Nothing Then
            ' With bIgnoreHeader set, the first line is dropped; an empty file leaves sLine as
            ' Nothing and the function returns 0.
            If bIgnoreHeader Then sLine = srIn.ReadLine
        End If
        While sLine IsNot Nothing
            Dim saText() As String = sLine.Split(vbTab)
            ' Lines with too few tab fields are skipped. A blank line still splits into one empty
            ' field, so for iCol 0 an empty string is passed to the trie.
            If UBound(saText) >= iCol Then
                ' Capacity doubles before the call once the count reaches iBlock: at 1000 values
                ' the arrays grow from 1001 to 2001 slots, keeping the earlier entries.
                If iValuesAdded = iBlock Then
                    iBlock *= 2
                    ReDim Preserve sValue(iBlock), iChars(iBlock), iTrieIndex(iBlock)
                End If
                Trie.i_GetTriePositionForString(saText(iCol), sValue, iChars, iTrieIndex, iValuesAdded, False)
            End If
            sLine = srIn.ReadLine
        End While
        srIn.Close()
        Return iValuesAdded
    End Function
    ''' <summary>
    ''' Uses the same scan as i_UniqueValuesInColumn, except that each field is shortened at its end
    ''' before it is counted.
    ''' </summary>
    Function i_UniqueValuesInColumnChoppingEnd(ByRef sFile As String, ByVal iCol As Integer, ByVal iCharsToChop As Integer, ByVal bIgnoreHeader As Boolean) As Integer
        'iCol is the zero-based column index
        Dim iBlock As Integer = 1000
        Dim sValue(iBlock) As String
        Dim iChars(iBlock) As Integer
        Dim iTrieIndex(iBlock) As Integer
        Dim iValuesAdded As Integer
        Dim srIn As New StreamReader(sFile)
        Dim sLine As String = srIn.ReadLine
        If sLine IsNot Nothing Then
            If bIgnoreHeader Then sLine = srIn.ReadLine
        End If
        While sLine IsNot Nothing
            Dim saText() As String = sLine.Split(vbTab)
            If UBound(saText) >= iCol Then
                If iValuesAdded = iBlock Then
                    iBlock *= 2
                    ReDim Preserve sValue(iBlock), iChars(iBlock), iTrieIndex(iBlock)
                End If
                ' Only fields longer than iCharsToChop are cut. With iCharsToChop 1, "ab;" becomes
                ' "ab", while "a" is left whole rather than emptied.
                If saText(iCol).Length > iCharsToChop Then _
                    saText(iCol) = saText(iCol).Substring(0, saText(iCol).Length - iCharsToChop)
                Trie.i_GetTriePositionForString(saText(iCol), sValue, iChars, iTrieIndex, iValuesAdded, False)
            End If
            sLine = srIn.ReadLine
        End While
        srIn.Close()
        Return iValuesAdded
    End Function
    '-----------------------------------------------------------------------------------------------------------
    Function i_ArrayFindOrAddElement(ByRef sText As String, ByRef sArray As String()) As Integer
        ' An empty search text returns -1 and is never stored, because an empty slot is what marks
        ' free space.
        If sText = "" Then Return -1
        Dim i As Integer
        ' Returns the first slot that matches or is empty, filling an empty one. A Nothing slot
        ' compares equal to "" in Visual Basic, so a freshly dimensioned array counts as all free.
        For i = 0 To UBound(sArray)
            If sText = sArray(i) Then
                Return i
            ElseIf sArray(i) = "" Then
                sArray(i) = sText
                Return i
            End If
        Next i
        ' When no slot is free, the array is doubled and the text goes in the first new slot. With
        ' UBound 4, the text lands at 5 and UBound becomes 8.
        i = UBound(sArray) + 1
        ReDim Preserve sArray(UBound(sArray) * 2)
        sArray(i) = sText
        Return i
    End Function
    ''' <summary>
    ''' Fill an Integer array with a negative value such as -1 before using
    ''' i_ArrayFindOrAddNonNegativeElement, since that routine treats negative slots as free.
    ''' </summary>
    Sub ArrayInitialValuesSet(ByRef iArray() As Integer, ByVal iInitialValue As Integer)
        For i As Integer = 0 To UBound(iArray)
            iArray(i) = iInitialValue
        Next i
    End Sub
    Function i_ArrayFindOrAddNonNegativeElement(ByRef iInteger As Integer, ByRef iArray() As Integer) As Integer
        ' Negative values return -1, because negatives are reserved to mark free slots.
        If iInteger < 0 Then Return -1
        Dim i As Integer
        For i = 0 To UBound(iArray)
            If iInteger = iArray(i) Then
                Return i
            ElseIf iArray(i) < 0 Then
                iArray(i) = iInteger
                Return i
            End If
        Next i
        i = UBound(iArray) + 1
        ReDim Preserve iArray(UBound(iArray) * 2)
        iArray(i) = iInteger
        ' ReDim Preserve fills new slots with 0, which would read as stored zeros. The slots after
        ' the new entry are therefore set to -1. With UBound 3, the value goes to 4 and slots 5
        ' and 6 become -1.
        For i2 As Integer = i + 1 To UBound(iArray)
            iArray(i2) = -1
        Next i2
        Return i
    End Function
    ''' <summary>
    ''' iLastArrayEntry is advanced when a value is added, so the caller's count follows. Example:
    ''' with entries 0 to 4 and a new value, 5 is returned and becomes the count.
    ''' </summary>
    Function i_ArrayFindOrAddInteger(ByRef iInteger As Integer, ByRef iArray() As Integer, ByRef iLastArrayEntry As Integer) As Integer
        ' Only entries 0 to iLastArrayEntry are searched, so slots beyond the count may hold
        ' anything. Starting with iLastArrayEntry at -1 makes the first value land at index 0.
        For i As Integer = 0 To iLastArrayEntry
            If iInteger = iArray(i) Then Return i
        Next i
        ' The array doubles only when every slot is in use. With UBound 4 and iLastArrayEntry 4,
        ' the new UBound is 8.
        If UBound(iArray) = iLastArrayEntry Then ReDim Preserve iArray(UBound(iArray) * 2)
        iLastArrayEntry += 1
        iArray(iLastArrayEntry) = iInteger
        Return iLastArrayEntry
    End Function
    Function i_ArrayFindOrAddString(ByRef sText As String, ByRef sArray() As String, ByRef iLastArrayEntry As Integer) As Integer
        'This version assumes sText is known to be non-blank
        For i As Integer = 0 To iLastArrayEntry
            If sText = sArray(i) Then Return i
        Next i
        ' The growth and count update match i_ArrayFindOrAddInteger. Because no slot is tested for
        ' being empty, a blank text would simply be stored like any other.
        If UBound(sArray) = iLastArrayEntry Then ReDim Preserve sArray(UBound(sArray) * 2)
        iLastArrayEntry += 1
        sArray(iLastArrayEntry) = sText
        Return iLastArrayEntry
    End Function
    Function s_UniqueFieldsInList(ByRef sList As String, ByRef sSeparator As String, ByVal iCharsAtEndToDelete As Integer) As String()
        'Takes a string with fields separated by some separator (usually ";" or ",") and
        ' writes all the unique fields to an output array, stripping off trailing characters
        ' if necessary (iCharsAtEndToDelete) 
        If sList Is Nothing OrElse sList = "" Then Return Nothing
        Dim sReturn() As String = sList.Split(sSeparator)
        ' Trimming is applied before de-duplication. With 2 characters to delete, "ab" becomes "",
        ' "abc" becomes "a" and "a" stays "a", so "abc" and "a" then count as the same field.
        If iCharsAtEndToDelete > 0 Then
            For i As Integer = 0 To UBound(sReturn)
                Select Case sReturn(i).Length
                    Case Is = iCharsAtEndToDelete
                        sReturn(i) = ""
                    Case Is > iCharsAtEndToDelete
                        sReturn(i) = sReturn(i).Substring(0, sReturn(i).Length - iCharsAtEndToDelete)
                End Select
            Next i
        End If
        ' A list with no separator returns its single field without further work.
        If UBound(sReturn) < 1 Then Return sReturn

        'sReturn is guaranteed to have at least 2 values
        Dim iTrueValues(UBound(sReturn)) As String 'Hold the final output
        iTrueValues(0) = sReturn(0)
        Dim i2 As Integer = 0 'position in iTrueValues
        Dim bUnique As Boolean 'Is the current value an entirely new addition?
        ' i2 is the last filled index of the output. Each field is compared with the kept ones and
        ' appended only if new, so first-seen order is kept: "a;b;a;c" gives "a", "b", "c".
        For i As Integer = 1 To UBound(sReturn)
            bUnique = True
            For i3 As Integer = 0 To i2 'Compare with all entries found so far
                If sReturn(i) = iTrueValues(i3) Then
                    bUnique = False
                    Exit For
                End If
            Next i3
            If bUnique Then
                i2 += 1
                iTrueValues(i2) = sReturn(i)
            End If
        Next i
        ' The array is shrunk to the kept count, so its length equals the number of unique fields.
        If UBound(iTrueValues) > i2 Then ReDim Preserve iTrueValues(i2)
        Return iTrueValues
    End Function
    '-----------------------------------------------------------------------------------------------------------
    Function i_FirstIntegerInTextElse0(ByRef sTextLc As String, ByVal iStartPos As Integer) As Integer
        'Returns the first integer found, searching from iStartPos, else returns 0
        If iStartPos >= sTextLc.Length Then Return 0
        ' Skips spaces, carriage returns, line feeds and tabs. If only these remain up to the end
        ' of the text, the result is 0.
        While 1 = 1 'Want to check the valid integer at the end whether reach end of string or not
            If iStartPos > sTextLc.Length - 1 Then Return 0
            Select Case sTextLc.Substring(iStartPos, 1)
                Case Is = " " : iStartPos += 1
                Case Is = vbCr : iStartPos += 1
                Case Is = vbLf : iStartPos += 1
                Case Is = vbTab : iStartPos += 1
                Case Else : Exit While
            End Select
        End While
        'sTextLc.Substring(iStartPos, 1) contains a valid integer, character or other tell-tale
        Dim i As Integer = iStartPos
        Dim bNumbers As Boolean = False : Dim bChars As Boolean = False
        ' Collects the run of digits and the letters a to z that starts at the first non-space
        ' character. The text is expected in lower case, as i_IntegerInWords only knows lower-case
        ' spellings.
        While 1 = 1
            If i > sTextLc.Length - 1 Then Exit While
            Select Case sTextLc.Substring(i, 1)
                Case "0" To "9" : bNumbers = True
                Case "a" To "z" : bChars = True
                Case Else : Exit While
            End Select
            i += 1
        End While
        Dim sInteger As String
        ' A run that is empty, because the first non-space character is punctuation, gives 0.
        If iStartPos = i Then Return 0
        sInteger = sTextLc.Substring(iStartPos, i - iStartPos)
        ' Digits alone are read with Val, letters alone are looked up as a word, and a mix gives
        ' 0. For example, "  42, x" gives 42, " xiv." gives 14 and "12abc" gives 0.
        If bNumbers And Not bChars Then
            Return Val(sInteger)
        ElseIf bChars And Not bNumbers Then
            Return i_IntegerInWords(sInteger)
        Else
            Return 0
        End If
    End Function
    Function i_IntegerInWords(ByRef sIntegerLc As String) As Integer
        'Returns the corresponding integer if the string passed is lower case and represents an integer in
        ' words within the range defined (currently integers 1-20), else returns 0 (non-integer)
        Select Case sIntegerLc
            ' Each value is listed both as an English word and as a lower-case Roman numeral.
            ' Single letters such as "i", "v" and "x" therefore parse as 1, 5 and 10.
            Case Is = "one" : Return 1
            Case Is = "i" : Return 1
            Case Is = "two" : Return 2
            Case Is = "ii" : Return 2
            Case Is = "three" : Return 3
            Case Is = "iii" : Return 3
            Case Is = "four" : Return 4
            Case Is = "iv" : Return 4
            Case Is = "five" : Return 5
            Case Is = "v" : Return 5
            Case Is = "six" : Return 6
            Case Is = "vi" : Return 6
            Case Is = "seven" : Return 7
            Case Is = "vii" : Return 7
            Case Is = "eight" : Return 8
            Case Is = "viii" : Return 8
            Case Is = "nine" : Return 9
            Case Is = "ix" : Return 9
            Case Is = "ten" : Return 10
            Case Is = "x" : Return 10
            Case Is = "eleven" : Return 11
            Case Is = "xi" : Return 11
            Case Is = "twelve" : Return 12
            Case Is = "xii" : Return 12
            Case Is = "thirteen" : Return 13
            Case Is = "xiii" : Return 13
            Case Is = "fourteen" : Return 14
            Case Is = "xiv" : Return 14
            Case Is = "fifteen" : Return 15
            Case Is = "xv" : Return 15
            Case Is = "sixteen" : Return 16
            Case Is = "xvi" : Return 16
            Case Is = "seventeen" : Return 17
            Case Is = "xvii" : Return 17
            Case Is = "eighteen" : Return 18
            Case Is = "xviii" : Return 18
            Case Is = "nineteen" : Return 19
            Case Is = "xix" : Return 19
            Case Is = "twenty" : Return 20
            Case Is = "xx" : Return 20
            Case Else : Return 0
        End Select
    End Function
    '-----------------------------------------------------------------------------------------------------------
    '-----------------------------------------------------------------------------------------------------------
    Public Sub Read4IntegersFromFile(ByRef sInFile As String, _
           ByVal iUoACol As Integer, ByVal iScoreCol As Integer, ByVal iCovidCol As Integer, ByVal iYearCol As Integer, _
           ByRef iUoA() As Integer, ByRef iScore() As Integer, ByRef iCovid() As Integer, ByRef iYear() As Integer, _
           ByRef iLinesCount As Integer)
        'This version assumes 4 columns with integers numbers in in any order
        Dim srIn As New StreamReader(sInFile)
        ' This is the highest column index used. A line needs at least that many tab fields plus
        ' one to be read.
        Dim iColsRequired As Integer = System.Math.Max(System.Math.Max(iUoACol, iScoreCol), System.Math.Max(iYearCol, iCovidCol))
        Dim sLine As String = srIn.ReadLine
        ' The first line is always treated as a header and skipped.
        If sLine IsNot Nothing Then sLine = srIn.ReadLine
        While sLine IsNot Nothing
            Dim saInts() As String = sLine.Split(vbTab)
            If UBound(saInts) >= iColsRequired Then
                Try
                    ' The count rises before storing, so with iLinesCount 0 on entry the first row
                    ' goes to index 1 and index 0 is left untouched. The arrays are never resized
                    ' here, so the caller must size them for every row.
                    iLinesCount += 1
                    ' Val turns a non-numeric field into 0 instead of failing, so such rows are
                    ' kept with zeros.
                    iUoA(iLinesCount) = CInt(Val(saInts(iUoACol)))
                    iScore(iLinesCount) = CInt(Val(saInts(iScoreCol)))
                    iCovid(iLinesCount) = CInt(Val(saInts(iCovidCol)))
                    iYear(iLinesCount) = CInt(Val(saInts(iYearCol)))
                Catch ex As Exception
                    ' On any exception the row is uncounted. Values already written for it stay in
                    ' that slot until the next row overwrites them.
                    iLinesCount -= 1
                End Try
            End If
            sLine = srIn.ReadLine
        End While
        srIn.Close()
    End Sub
    Public Sub CopyTextBetweenStartAndEndStrings(ByRef sInFile As String, _
           ByRef sFirstText As String, ByRef sLastText As String, _
           ByRef sSaveFile As String, ByRef frmSearch As Search)
        'Copies text between sFirstText and sLastText strings from sInFile to sSaveFile
        'Multiple instances of text between sFirstText and sLastText in sInFile are copied
        Dim srIn As New StreamReader(sInFile)
        Dim swOut As New StreamWriter(sSaveFile)
        Dim sLine As String = srIn.ReadLine
        Dim iFirstPos As Integer
        Dim iLastPos As Integer
        Dim iLinesRead As Integer
        While sLine IsNot Nothing
            ' Matches are looked for within each line only, never across line breaks.
            iFirstPos = sLine.IndexOf(sFirstText) 'The loc of the first letter in the first instance of sFirstText
            iLinesRead += 1
            ' LookBusyAgain is called once per 100 lines read.
            If iLinesRead Mod 100 = 0 Then LookBusyAgain(iLinesRead, frmSearch, 0, 0)
            While iFirstPos >= 0
                ' sLastText is searched from the start of sFirstText. Each written piece includes
                ' sFirstText but not sLastText. In "x [a] y [b]" with "[" and "]", the lines
                ' written are "[a" and "[b".
                iLastPos = sLine.IndexOf(sLastText, iFirstPos) 'The loc of the first letter in the first instance of sLastText
                If iLastPos < 0 Then Exit While
                swOut.WriteLine(sLine.Substring(iFirstPos, iLastPos - iFirstPos))
                ' Searching resumes just past the start of the end marker, so several pairs on one
                ' line are all copied.
                iFirstPos = sLine.IndexOf(sFirstText, iLastPos + 1)
            End While
            sLine = srIn.ReadLine
        End While
        srIn.Close()
        swOut.Close()
    End Sub
    Public Sub CleanTextStartToEnd(ByRef sText As String, ByRef sStart As String, ByRef sEnd As String)
        'Remove all text between the passed strings e.g. all text between <> or between [] etc)
        Dim iStart As Integer = sText.IndexOf(sStart)
        Dim iEnd As Integer
        ' Each pass deletes from sStart through the end of sEnd, then searches again from the
        ' start of the changed text. An sStart with no following sEnd stops the work and leaves
        ' the rest as is.
        While iStart >= 0
            ' sEnd is searched after sStart, so one character can act as both markers: "a|b|c"
            ' with "|" and "|" becomes "ac".
            iEnd = sText.IndexOf(sEnd, iStart + sStart.Length)
            If iEnd < 0 Then Exit Sub
            ' The first two branches give the same result as the general concatenation for a
            ' removed part at the start or end. For "a<b>c<d>" the passes give "ac<d>" and then
            ' "ac".
            If iStart = 0 Then
                If iEnd + sEnd.Length = sText.Length Then
                    sText = ""
                Else
                    sText = sText.Substring(iEnd + sEnd.Length)
                End If
            ElseIf iEnd + sEnd.Length = sText.Length Then
                sText = sText.Substring(0, iStart)
            Else
                sText = sText.Substring(0, iStart) & sText.Substring(iEnd + sEnd.Length)
            End If
            iStart = sText.IndexOf(sStart)
        End While
    End Sub
    '-----------------------------------------------------------------------------------------------------------
    Sub CorrelateSetOfColumnsInFile_headers(ByRef sFileName As String, ByRef iColumnsToCorrelate() As Integer, _
           ByRef swOut As StreamWriter)
        ' The first line of the file gives the column names, indexed by the values in
        ' iColumnsToCorrelate.
        Dim saHeadings() As String = s_FirstLineOfFileAsArray(sFileName, vbTab)
        Application.DoEvents()
        swOut.Write("File")
        ' Writes one heading per pair with the earlier column first, in the same order as
        ' CorrelateSetOfColumnsInFile. Three columns give the pairs 0-1, 0-2 and 1-2.
        For iColOut As Integer = 0 To UBound(iColumnsToCorrelate)
            For iColIn As Integer = iColOut + 1 To UBound(iColumnsToCorrelate)
                swOut.Write(vbTab & saHeadings(iColumnsToCorrelate(iColOut)) & " - " & saHeadings(iColumnsToCorrelate(iColIn)))
            Next iColIn
        Next iColOut
        ' The final heading covers the line count that CorrelateSetOfColumnsInFile writes at the
        ' end of each row.
        swOut.WriteLine(vbTab & "Articles")
    End Sub
    Sub CorrelateSetOfColumnsInFile(ByRef sFileName As String, ByRef iColumnsToCorrelate() As Integer, _
           ByVal bCompleteRowsOnly As Boolean, ByVal bBlanksAreZero As Boolean, ByRef swOut As StreamWriter)
        ' Each call writes one row: the file name, one correlation per column pair, then the
        ' number of lines read.
        swOut.Write(sFileName)
        Dim iLines As Integer
        Dim iMaxRows As Integer = 100000
        ' Room for up to 100001 rows per column; the reader is given iMaxRows as its limit.
        Dim dCol(iMaxRows, UBound(iColumnsToCorrelate)) As Double
        Stats.ReadColumnsOfFileDouble(sFileName, iColumnsToCorrelate, iMaxRows, dCol, iLines, _
            bCompleteRowsOnly, bBlanksAreZero, Double.NaN)
        For iCol1 As Integer = 0 To UBound(iColumnsToCorrelate)
            For iCol2 As Integer = iCol1 + 1 To UBound(iColumnsToCorrelate)
                ' The pair loops match the heading loops, so each value falls under its own
                ' heading. Results are written with six decimals.
                Dim dCor As Double = Stats.f_SpearmanCorrelationDoubleExtractCol(dCol, iCol1, dCol, iCol2, iLines, Double.NaN)
                swOut.Write(vbTab & Format(dCor, "0.000000"))
            Next iCol2
        Next iCol1
        swOut.WriteLine(vbTab & iLines)
    End Sub
    '-----------------------------------------------------------------------------------------------------------
    Sub ApaToOtherFormat(ByRef sApaTextFile As String, ByRef sOtherTextFile As String, ByRef sConvertTo As String)
        Dim srIn As New StreamReader(sApaTextFile)
        Dim swOut As New StreamWriter(sOtherTextFile)
        Dim sLine As String = srIn.ReadLine
        While sLine IsNot Nothing
            If sLine <> "" Then
                ' Blank lines are skipped. An unrecognised sConvertTo matches no case, so nothing
                ' is written for any line.
                Select Case sConvertTo
                    Case Is = "Emerald" : ApaToEmeraldRef(sLine) : swOut.WriteLine(sLine)
                    Case Is = "Oxhums" : ApaToOxhumsRef(sLine) : swOut.WriteLine(sLine)
                    Case Is = "EPDLI" : ApaToEpdliRef(sLine) : swOut.WriteLine(sLine)
                End Select
            End If
            sLine = srIn.ReadLine
        End While
        srIn.Close() : swOut.Close()
    End Sub
    '-----------------------------------------------------------------------------------------------------------
    Sub ApaToEpdliAuthorList(ByRef sReference As String)
        'Converts author list from apa format (with "&" before final author smallest initials
        ' followed by full stop and comma) to EPDLI authors (last names followed by largest 
        ' initials separated by ; and no comma before the smallest initials)
        'First get the part of the reference before the bracket (which should be the authors list)
        Dim iBracket As Integer = sReference.IndexOf("(")
        ' Without a "(" the reference is left unchanged, since the author list is taken to end at
        ' the first bracket.
        If iBracket < 0 Then Exit Sub
        Dim iFind As Integer = sReference.IndexOf(" & ")
        ' Removing two characters from the " & " position keeps one space. "Smith, J., & Jones, K.
        ' (2001)" becomes "Smith, J., Jones, K. (2001)".
        If iFind > 0 AndAlso iFind < iBracket Then sReference = sReference.Substring(0, iFind) & sReference.Substring(iFind + 2)
        iFind = sReference.IndexOf(".,") 'First location where smallest initials have a full stop followed by a comma
        While iFind > 0 AndAlso iFind < iBracket
            ' Replace changes every ".," in the whole string, including any after the bracket, so
            ' the example becomes "Smith, J.; Jones, K. (2001)". The next search then finds none
            ' and the loop ends.
            sReference = sReference.Replace(".,", ".;")
            Try
                iFind = sReference.IndexOf(".,", iFind + 1)
            Catch ex As Exception
                Exit Sub
            End Try
        End While
    End Sub

End Module
