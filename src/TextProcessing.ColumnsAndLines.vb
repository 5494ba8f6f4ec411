' Reads, reshapes and rewrites tab-separated text files line by line, and also provides a few
' helpers that build tab-joined strings or arrays of repeated values. Many routines skip the first
' line as a header, split each later non-empty line on tabs and work on one column. The plain
' column readers fill caller-owned arrays from index iCount+1 and double the caller's max variable
' when they grow the arrays, so the count and max passed in must match the arrays. The trie-based
' routines pass parallel string and link arrays to Trie.i_GetTriePositionForString and use the
' position it returns as an index into their own arrays.
Option Strict Off
Option Explicit On

Imports System.IO
Imports VB = Microsoft.VisualBasic

Partial Module TextProcessing
    ''' <summary>
    ''' Counts distinct non-empty entries of a separated list. "NA" entries are blanked so they are
    ''' not counted, and the zero-based array is then handed to
    ''' i_CountUniqueNonEmptyValuesInZeroIndexedArray.
    ''' </summary>
    Function i_CountUniqueNonEmptyValuesInListIgnoringNA( _
    ByRef sList As String, _
    ByRef sSeparator As String) _
    As Integer
        If sList Is Nothing OrElse sList = "" Then
            i_CountUniqueNonEmptyValuesInListIgnoringNA = 0
        ElseIf sList.IndexOf(sSeparator) < 0 Then
            i_CountUniqueNonEmptyValuesInListIgnoringNA = 1
        Else
            Dim i As Integer
            Dim sArray() As String = sList.Split(sSeparator)
            For i = 0 To VB.UBound(sArray)
                If sArray(i) = "NA" Then sArray(i) = ""
            Next i
            i_CountUniqueNonEmptyValuesInListIgnoringNA _
            = i_CountUniqueNonEmptyValuesInZeroIndexedArray(sArray)
        End If
    End Function
    ''' <summary>
    ''' Appends the numeric value of zero-based column iDataCol from every data line after the
    ''' header to fData, starting at index iDataCount+1. Lines that are too short or have an empty
    ''' cell are skipped, and VB.Val reads only a leading number, e.g. "12abc" gives 12 and "abc"
    ''' gives 0.
    ''' </summary>
    Sub ReadColumnDoubleOfFile( _
    ByRef sFilename As String, _
    ByVal iDataCol As Integer, _
    ByRef fData() As Double, _
    ByRef iDataCount As Integer, _
    ByRef iDataMax As Integer)

        Dim sLine As String
        Dim sBufferArray() As String
        ' With a max below 1 the array could not grow by doubling, since 0 * 2 is still 0, so
        ' nothing is read.
        If iDataMax < 1 Then Exit Sub
        Dim InFile As New StreamReader(sFilename)
        ' The Finally block closes the reader even when a line throws during parsing.
        Try
        sLine = InFile.ReadLine
        If Not sLine Is Nothing Then
            sLine = InFile.ReadLine
        End If
        While Not sLine Is Nothing
            If sLine <> "" Then
                sBufferArray = sLine.Split(Chr(9))
                If VB.UBound(sBufferArray) >= iDataCol Then
                    If sBufferArray(iDataCol) <> "" Then
                        ' Growth is checked before the count is incremented. For example, max 4
                        ' and count 4 give max 8 and an array bound of 8 before index 5 is
                        ' written.
                        If iDataMax = iDataCount Then
                            iDataMax = iDataMax * 2
                            ReDim Preserve fData(iDataMax)
                        End If
                        iDataCount = iDataCount + 1
                        fData(iDataCount) = VB.Val(sBufferArray(iDataCol))
                    End If
                End If
            End If
            sLine = InFile.ReadLine()
        End While
        Finally
            InFile.Close()
        End Try
    End Sub
    ''' <summary>
    ''' Copies column iCol as text from each non-empty line after the header into sCol, from index
    ''' iColCount+1. Every non-empty line takes a slot even when its column is missing, in which
    ''' case the slot keeps its old value, or Nothing if it is newly grown. This keeps slot numbers
    ''' in step with data lines.
    ''' </summary>
    Sub ReadColumnOfFile( _
    ByRef sFilename As String, _
    ByRef iCol As Integer, _
    ByRef sCol() As String, _
    ByRef iColCount As Integer, _
    ByRef iColMax As Integer)

        If iColMax < 1 Then Exit Sub

        Dim sLine As String
        Dim sBufferArray() As String

        Dim InFile As New StreamReader(sFilename)
        sLine = InFile.ReadLine
        If Not sLine Is Nothing Then
            sLine = InFile.ReadLine
        End If
        While Not sLine Is Nothing
            If sLine <> "" Then
                ' The count is raised first, so the test is count > max. For example, count 4
                ' becomes 5 with max 4, so max becomes 8 before slot 5 is written.
                iColCount = iColCount + 1
                If iColCount > iColMax Then
                    iColMax = iColMax * 2
                    ReDim Preserve sCol(iColMax)
                End If
                sBufferArray = sLine.Split(Chr(9))
                If VB.UBound(sBufferArray) >= iCol Then
                    sCol(iColCount) = sBufferArray(iCol)
                End If
            End If
            sLine = InFile.ReadLine()
        End While
        InFile.Close()
    End Sub
    ''' <summary>
    ''' Passes each non-empty cell of column iCol to the trie kept in sCol and the two link arrays,
    ''' with iColCount passed by reference as the entry count. Blank lines, short lines and empty
    ''' cells are skipped.
    ''' </summary>
    Sub ReadColumnOfFileIntoTrie( _
    ByRef sFilename As String, _
    ByRef iCol As Integer, _
    ByRef sCol() As String, _
    ByRef iColLessPtr() As Integer, _
    ByRef iColMorePtr() As Integer, _
    ByRef iColCount As Integer, _
    ByRef iColMax As Integer)

        If iColMax < 1 Then Exit Sub

        Dim sLine As String
        Dim sBufferArray() As String

        Dim InFile As New StreamReader(sFilename)
        sLine = InFile.ReadLine
        If Not sLine Is Nothing Then
            sLine = InFile.ReadLine
        End If
        While Not sLine Is Nothing
            If sLine <> "" Then
                sBufferArray = sLine.Split(Chr(9))
                If VB.UBound(sBufferArray) >= iCol Then
                    If sBufferArray(iCol) <> "" Then
                        ' All three parallel arrays are doubled together so they keep the same
                        ' bound that the trie call indexes into.
                        If iColCount = iColMax Then
                            iColMax = iColMax * 2
                            ReDim Preserve sCol(iColMax)
                            ReDim Preserve iColLessPtr(iColMax)
                            ReDim Preserve iColMorePtr(iColMax)
                        End If
                        Trie.i_GetTriePositionForString( _
                        sBufferArray(iCol), _
                        sCol, _
                        iColLessPtr, _
                        iColMorePtr, _
                        iColCount, _
                        False)
                    End If
                End If
            End If
            sLine = InFile.ReadLine()
        End While
        InFile.Close()
    End Sub
    ''' <summary>
    ''' Works like ReadColumnOfFileIntoTrie but also tallies: the position returned for each cell
    ''' indexes iColFreq. After the call, iColFreq(p) is how many cells were given position p.
    ''' </summary>
    Sub ReadColumnOfFileAndCountFreq( _
    ByRef sFilename As String, _
    ByRef iCol As Integer, _
    ByRef sCol() As String, _
    ByRef iColLessPtr() As Integer, _
    ByRef iColMorePtr() As Integer, _
    ByRef iColFreq() As Integer, _
    ByRef iColCount As Integer, _
    ByRef iColMax As Integer)

        If iColMax < 1 Then Exit Sub

        Dim sLine As String
        Dim sBufferArray() As String

        Dim InFile As New StreamReader(sFilename)
        sLine = InFile.ReadLine
        If Not sLine Is Nothing Then
            sLine = InFile.ReadLine
        End If
        While Not sLine Is Nothing
            If sLine <> "" Then
                sBufferArray = sLine.Split(Chr(9))
                If VB.UBound(sBufferArray) >= iCol Then
                    If sBufferArray(iCol) <> "" Then
                        ' iColFreq grows along with the trie arrays, so any position the trie call
                        ' returns within the new bound can be incremented.
                        If iColCount = iColMax Then
                            iColMax = iColMax * 2
                            ReDim Preserve sCol(iColMax)
                            ReDim Preserve iColLessPtr(iColMax)
                            ReDim Preserve iColMorePtr(iColMax)
                            ReDim Preserve iColFreq(iColMax)
                        End If
                        iColFreq(Trie.i_GetTriePositionForString( _
                        sBufferArray(iCol), _
                        sCol, _
                        iColLessPtr, _
                        iColMorePtr, _
                        iColCount, _
                        False)) += 1
                    End If
                End If
            End If
            sLine = InFile.ReadLine()
        End While
        InFile.Close()
    End Sub
    ''' <summary>
    ''' Writes every non-empty line of sFilename to sSaveFile with sExtraText in front. Blank lines
    ''' are dropped, and the first line is treated like any other.
    ''' </summary>
    Sub CopyFileAddTextToLineStarts( _
    ByRef sFilename As String, _
    ByRef sExtraText As String, _
    ByRef sSaveFile As String)

        Dim sLine As String
        Dim InFile As New StreamReader(sFilename)
        Dim OutFile As New StreamWriter(sSaveFile)

        sLine = InFile.ReadLine
        While Not sLine Is Nothing
            If sLine <> "" Then
                OutFile.WriteLine(sExtraText & sLine)
            End If
            sLine = InFile.ReadLine()
        End While
        InFile.Close()
        OutFile.Close()
    End Sub
    ''' <summary>
    ''' Expands each row whose column iDuplicateCol holds several values joined by sSeparator into
    ''' one output row per value, with sAddText before each value and the other columns unchanged.
    ''' iDuplicateCol is declared as a String and is converted to a number at each use under Option
    ''' Strict Off.
    ''' </summary>
    Sub SplitColNIntoRowsBySeparator( _
    ByRef sInputFilename As String, _
    ByVal iDuplicateCol As String, _
    ByRef sSeparator As String, _
    ByRef sAddText As String, _
    ByRef sSaveFile As String)

        Dim sLine As String
        Dim sArray() As String
        Dim sList() As String
        Dim i As Integer
        Dim InFile As New StreamReader(sInputFilename)
        Dim OutFile As New StreamWriter(sSaveFile)

        sLine = InFile.ReadLine
        If Not sLine Is Nothing Then
            'not multi-valued field in header, so write out row unchanged
            OutFile.WriteLine(sLine)
            sLine = InFile.ReadLine
        End If
        While Not sLine Is Nothing
            sArray = sLine.Split(vbTab)
            ' Rows with fewer columns than iDuplicateCol are not written at all.
            If VB.UBound(sArray) >= iDuplicateCol Then
                If sArray(iDuplicateCol).IndexOf(sSeparator) >= 0 Then
                    sList = sArray(iDuplicateCol).Split(sSeparator)
                    For i = 0 To VB.UBound(sList)
                        ' For example, the cell "a;b" with separator ";" and prefix "x" writes two
                        ' otherwise identical rows holding "xa" and "xb".
                        sArray(iDuplicateCol) = sAddText & sList(i)
                        OutFile.WriteLine(s_ConvertArrayToList( _
                        sArray, 0, VB.UBound(sArray), vbTab))
                    Next i
                Else
                    ' Single-valued cells still get the prefix, so every output data row is
                    ' treated the same way.
                    sArray(iDuplicateCol) = sAddText & sArray(iDuplicateCol)
                    OutFile.WriteLine(s_ConvertArrayToList( _
                    sArray, 0, VB.UBound(sArray), vbTab))
                End If
            End If
            sLine = InFile.ReadLine()
        End While
        InFile.Close()
        OutFile.Close()
    End Sub
    ''' <summary>
    ''' For each line containing sBeforePattern, writes the text between its first occurrence and
    ''' the next sAfterPattern, or the rest of the line when sAfterPattern is empty. Returns a
    ''' summary with the number of texts written.
    ''' </summary>
    Function s_ExtractTextFromPatternsInFiles( _
    ByRef sInputFile As String, _
    ByVal sBeforePattern As String, _
    ByVal sAfterPattern As String, _
    ByRef sOutputFile As String) _
    As String
        Dim iBefore, iAfter, iCount As Integer
        Dim sLine As String
        Dim InFile As New StreamReader(sInputFile)
        Dim OutFile As New StreamWriter(sOutputFile)

        sLine = InFile.ReadLine()
        While Not sLine Is Nothing
            If sLine <> "" Then
                iBefore = sLine.IndexOf(sBeforePattern)
                If iBefore >= 0 Then
                    If sAfterPattern <> "" Then
                        ' The search for the end pattern starts just past the start pattern. For
                        ' example, "id=42;" with "id=" and ";" gives iBefore 0, a search from 3,
                        ' iAfter 5, and Substring(3, 2) = "42".
                        iAfter = sLine.IndexOf(sAfterPattern, iBefore + sBeforePattern.Length)
                        ' Lines where the end pattern never follows the start pattern write
                        ' nothing and are not counted.
                        If iAfter > 0 Then
                            OutFile.WriteLine( _
                            sLine.Substring(iBefore + sBeforePattern.Length _
                            , iAfter - iBefore - sBeforePattern.Length))
                            iCount = iCount + 1
                        End If
                    Else
                        OutFile.WriteLine( _
                        sLine.Substring(iBefore + sBeforePattern.Length))
                        iCount = iCount + 1
                    End If
                End If
            End If
            sLine = InFile.ReadLine()
        End While
        InFile.Close()
        OutFile.Close()

        s_ExtractTextFromPatternsInFiles = iCount & " texts found and saved from " & sInputFile
    End Function
    ''' <summary>
    ''' Takes the folder part of sSourceFile, up to its last backslash, and splits every .txt file
    ''' in that folder, so the given file only serves to locate the folder.
    ''' </summary>
    Sub SplitAllFilesInFolderIntoSeparateFilePerLine( _
    ByRef sSourceFile As String)

        Dim sFileList() As String = IO.Directory.GetFiles( _
        sSourceFile.Substring(0, sSourceFile.LastIndexOf("\")), "*.txt")
        Dim sFile As String

        For Each sFile In sFileList
            SplitFileIntoSeparateFilePerLine(sFile)
        Next sFile

    End Sub
    ''' <summary>
    ''' Writes each non-empty line of sSourceFile into its own file. The name is
    ''' s_ChopFileNameExtension of the source path, followed by a running number and ".txt". Blank
    ''' lines do not use up a number.
    ''' </summary>
    Sub SplitFileIntoSeparateFilePerLine( _
    ByRef sSourceFile As String)

        Dim sLine As String
        Dim InFile As New StreamReader(sSourceFile)
        Dim OutFile As StreamWriter
        Dim iLine As Integer

        sLine = InFile.ReadLine
        While Not sLine Is Nothing
            If sLine <> "" Then
                iLine += 1
                OutFile = New StreamWriter(s_ChopFileNameExtension(sSourceFile) _
                & iLine & ".txt")
                OutFile.WriteLine(sLine)
                OutFile.Close()
                ' Lets the application process pending window messages between files during long
                ' runs.
                Application.DoEvents()
            End If
            sLine = InFile.ReadLine
        End While
        InFile.Close()
    End Sub
    ''' <summary>
    ''' Makes two passes over a file whose first column is an ID and whose other columns hold tags.
    ''' The first pass gives each trimmed tag a trie position, with iHeaderDepth as the entry count.
    ''' The second pass counts how often each position occurs per line. The output has an ID column
    ''' plus one count column per tag.
    ''' </summary>
    Function s_MakeVariableNameFromTags( _
    ByRef sSourceFile As String, _
    ByRef sTargetFile As String) _
    As String
        Dim i, j, iCount As Integer
        ' The tag arrays have a fixed bound of 10000, and the trie call indexes into them.
        Dim sTag(10000) As String
        Dim iLoLink(10000) As Integer
        Dim iHiLink(10000) As Integer
        Dim iHeaderDepth As Integer
        Dim sLine As String
        Dim sArray() As String
        Dim InFile As New StreamReader(sSourceFile)

        sLine = InFile.ReadLine()
        If Not sLine Is Nothing Then sLine = InFile.ReadLine()
        While Not sLine Is Nothing
            If sLine <> "" Then
                iCount = iCount + 1
                sArray = sLine.Split(vbTab)
                For i = 1 To VB.UBound(sArray)
                    If sArray(i) <> "" Then
                        Trie.i_GetTriePositionForString( _
                        sArray(i).Trim _
                        , sTag, iLoLink, iHiLink, iHeaderDepth, False)
                    End If
                Next i
            End If
            sLine = InFile.ReadLine()
        End While
        InFile.Close()
        Application.DoEvents()
        ' Both arrays are sized from the first pass's line count, so the second pass over the same
        ' file fits. iCount is then reset so rows are numbered from 1 again.
        Dim sID(iCount + 1) As String
        Dim i_Values(iCount + 1, iHeaderDepth + 1) As Integer
        iCount = 0
        InFile = New StreamReader(sSourceFile)
        sLine = InFile.ReadLine()
        If Not sLine Is Nothing Then sLine = InFile.ReadLine()
        While Not sLine Is Nothing
            If sLine <> "" Then
                iCount = iCount + 1
                sArray = sLine.Split(vbTab)
                ' Column 0 is kept as the row's ID and never sent to the trie.
                sID(iCount) = sArray(0)
                For i = 1 To VB.UBound(sArray)
                    If sArray(i) <> "" Then
                        i_Values(iCount, _
                        Trie.i_GetTriePositionForString( _
                        sArray(i).Trim _
                        , sTag, iLoLink, iHiLink, iHeaderDepth, False)) += 1
                    End If
                Next i
            End If
            sLine = InFile.ReadLine()
        End While
        InFile.Close()

        Dim OutFile As New StreamWriter(sTargetFile)
        OutFile.Write("ID")
        ' Tag names are written from index 1 to iHeaderDepth, the same column range that is read
        ' from i_Values below.
        For j = 1 To iHeaderDepth
            OutFile.Write(vbTab & sTag(j))
        Next j
        OutFile.WriteLine()
        For i = 1 To iCount
            OutFile.Write(sID(i))
            For j = 1 To iHeaderDepth
                OutFile.Write(vbTab & i_Values(i, j))
            Next j
            OutFile.WriteLine()
        Next i
        OutFile.Close()

        s_MakeVariableNameFromTags = iCount & " lines containing " & iHeaderDepth & " different names/tags"
    End Function
    ''' <summary>
    ''' Reads a file whose column headers have the form "A vs. B" and averages each column over the
    ''' data rows. Writes a square table of the names with each average at row A, column B. With
    ''' bMakeSymmetric, cell B,A gets the same value if it is still zero.
    ''' </summary>
    Sub ConvertAvsBColumnsIntoMatrix( _
    ByRef sInfile As String, _
    ByVal bMakeSymmetric As Boolean, _
    ByRef sOutfile As String)

        Dim sLine As String, sArray() As String
        Dim sHeaderArray() As String
        Dim sv1 As String, sv2 As String
        Dim i As Integer, j, DC, iIterations, iNames As Integer
        Dim sVlist() As String, v1 As Integer
        Dim iTotal() As Double
        Dim Avalue() As Integer, Bvalue() As Integer
        Dim fMatrix(,) As Single

        Dim iFileLen As Integer
        iFileLen = i_CountLinesInFile(sInfile, False)
        Application.DoEvents()

        Dim InFile As New StreamReader(sInfile)
        sLine = InFile.ReadLine() : sHeaderArray = sLine.Split(vbTab)
        ' DC is the last column index, and column 0 is never averaged.
        DC = VB.UBound(sHeaderArray) ' no. of data columns
        ReDim iTotal(DC)
        If Not sLine Is Nothing Then sLine = InFile.ReadLine()
        While Not sLine Is Nothing
            If sLine <> "" Then
                iIterations = iIterations + 1
                sArray = sLine.Split(vbTab)
                For i = 1 To DC ' find mean value for each data column
                    ' The mean is the total over the row count, e.g. totals of 7 over 2 rows give
                    ' 3.50.
                    iTotal(i) += Val(sArray(i))
                Next
            End If
            sLine = InFile.ReadLine()
        End While
        InFile.Close()

        ' Each column can add at most two names, so a bound of DC * 2 is enough. Names are stored
        ' from index 1.
        ReDim sVlist(DC * 2), Avalue(DC), Bvalue(DC)
        For i = 1 To DC
            'parse name into its two elements
            v1 = sHeaderArray(i).IndexOf(" vs. ")
            If v1 > 0 Then
                sv1 = sHeaderArray(i).Substring(0, v1)
                sv2 = sHeaderArray(i).Substring(v1 + 5)
                For j = 1 To iNames
                    If sv1 = sVlist(j) Then Avalue(i) = j : Exit For
                Next j
                ' The loop leaves j at iNames + 1 only when it finds no match, and in that case
                ' the name is appended as a new entry.
                If j = iNames + 1 Then iNames += 1 : sVlist(iNames) = sv1 : Avalue(i) = iNames
                For j = 1 To iNames
                    If sv2 = sVlist(j) Then Bvalue(i) = j : Exit For
                Next j
                If j = iNames + 1 Then iNames += 1 : sVlist(iNames) = sv2 : Bvalue(i) = iNames
            End If
        Next i
        ReDim fMatrix(iNames, iNames)
        For i = 1 To DC
            fMatrix(Avalue(i), Bvalue(i)) = (iTotal(i) / iIterations)
            ' The mirror is filled only while it is still zero, so an explicit "B vs. A" column
            ' processed earlier is kept. A later column for the same pair overwrites it.
            If bMakeSymmetric And fMatrix(Bvalue(i), Avalue(i)) = 0 Then
                fMatrix(Bvalue(i), Avalue(i)) = fMatrix(Avalue(i), Bvalue(i))
            End If
        Next
        Dim OutFile As New StreamWriter(sOutfile)
        For j = 1 To iNames
            OutFile.Write(vbTab & sVlist(j))
        Next
        OutFile.WriteLine()
        For i = 1 To iNames
            OutFile.Write(sVlist(i))
            For j = 1 To iNames
                OutFile.Write(vbTab & Format(fMatrix(i, j), "0.00"))
            Next j
            OutFile.WriteLine()
        Next i
        OutFile.Close()
    End Sub
    Sub AnnotateSpecifiedLinesOfFilesWithData( _
    ByRef sInFile As String, _
    ByRef sDummyData As String, _
    ByRef sHeader As String, _
    ByRef sDataLine() As String, _
    ByRef sFileName() As String, _
    ByRef iFileLine() As Integer, _
    ByRef iDataLineCount As Integer, _
    ByRef bUsed() As Boolean, _
    ByRef sOutputFile As String)
        Dim sLine As String
        Dim i, iCount As Integer
        Dim InFile As New StreamReader(sInFile)
        Dim OutFile As New StreamWriter(sOutputFile)

        iCount += 1
        sLine = InFile.ReadLine
        OutFile.WriteLine(sHeader & vbTab & sLine)
        sLine = InFile.ReadLine
        While Not sLine Is Nothing
            ' Blank lines are counted and copied too, so line numbers match the physical lines of
            ' the file.
            iCount += 1
            For i = 1 To iDataLineCount
                If iFileLine(i) = iCount AndAlso sInFile = sFileName(i) Then
                    bUsed(i) = True
                    OutFile.WriteLine(sDataLine(i) & vbTab & sLine)
                    Exit For
                End If
            Next i
            ' The For loop ends with i = iDataLineCount + 1 only when no Exit For happened, which
            ' means no entry matched this line.
            If i = iDataLineCount + 1 Then
                OutFile.WriteLine(sDummyData & vbTab & sLine)
            End If
            sLine = InFile.ReadLine()
        End While
        InFile.Close()
        OutFile.Close()
    End Sub
    ''' <summary>
    ''' Returns the first line containing sSearchText, or Nothing if no line does. An empty search
    ''' text matches the first line, because IndexOf("") returns 0.
    ''' </summary>
    Function s_FindTextInFile( _
    ByRef sFile As String, _
    ByRef sSearchText As String) _
    As String
        Dim sLine As String
        Dim InFile As New StreamReader(sFile)
        sLine = InFile.ReadLine()
        While Not sLine Is Nothing
            If sLine.IndexOf(sSearchText) >= 0 Then
                InFile.Close()
                s_FindTextInFile = sLine
                Exit Function
            End If
            sLine = InFile.ReadLine()
        End While
        InFile.Close()
    End Function
    ''' <summary>
    ''' Appends each source line, with sText added at the end, to sTargetFile. Passing True opens
    ''' the writer in append mode. Returns the number of lines, counting blank ones.
    ''' </summary>
    Function i_AddStringToLineEnds( _
    ByRef sSourceFile As String, _
    ByRef sText As String, _
    ByRef sTargetFile As String) _
    As Integer
        Dim iLines As Integer
        Dim sLine As String
        Dim InFile As New StreamReader(sSourceFile)
        Dim OutFile As New StreamWriter(sTargetFile, True)
        sLine = InFile.ReadLine()
        While Not sLine Is Nothing
            OutFile.WriteLine(sLine & sText)
            iLines += 1
            sLine = InFile.ReadLine()
        End While
        InFile.Close()
        OutFile.Close()
        i_AddStringToLineEnds = iLines
    End Function
    ''' <summary>
    ''' Joins lines by writing a space before each non-empty line on the current output line and
    ''' starting a new output line at each blank line. For example, "a", "b", "", "c" gives " a b"
    ''' and " c". A run of n blank lines gives n line breaks.
    ''' </summary>
    Sub ReplaceConsecutiveLineBreaksWithSingle( _
    ByRef sInFileName As String, _
    ByRef sSaveFile As String)

        Dim sLine As String
        Dim InFile As New StreamReader(sInFileName)
        Dim OutFile As New StreamWriter(sSaveFile)

        sLine = InFile.ReadLine
        While Not sLine Is Nothing
            If sLine = "" Then
                OutFile.WriteLine()
            Else
                OutFile.Write(" ")
            End If
            OutFile.Write(sLine)
            sLine = InFile.ReadLine()
        End While
        InFile.Close()
        OutFile.Close()
    End Sub
    ''' <summary>
    ''' Writes every non-empty tab-separated cell, including column 0, on a line of its own, and
    ''' returns how many were written.
    ''' </summary>
    Function i_WriteOneColPerLine( _
    ByRef sInputFile As String, _
    ByRef sOutputFile As String) _
    As Integer 'count of lines written
        Dim sLine As String, sArray() As String
        Dim i, iLines As Integer
        Dim InFile As New StreamReader(sInputFile)
        Dim OutFile As New StreamWriter(sOutputFile)
        sLine = InFile.ReadLine
        While Not sLine Is Nothing
            If sLine <> "" Then
                sArray = sLine.Split(vbTab)
                For i = 0 To VB.UBound(sArray)
                    If sArray(i) <> "" Then
                        OutFile.WriteLine(sArray(i))
                        iLines = iLines + 1
                    End If
                Next i
            End If
            sLine = InFile.ReadLine
        End While
        OutFile.Close()
        InFile.Close()
        i_WriteOneColPerLine = iLines
    End Function
    ''' <summary>
    ''' Strips spans from "&lt;" to the next "&gt;" out of each line, and drops lines that end up
    ''' empty. For example, "a&lt;b&gt;c" gives iBefore 1, iAfter 3 and the result "ac".
    ''' </summary>
    Sub RemoveMarkupFromTextFile( _
    ByRef sInputFile As String, _
    ByRef sOutputFile As String)

        Dim sLine As String
        Dim iBefore, iAfter As Integer
        Dim InFile As New StreamReader(sInputFile)
        Dim OutFile As New StreamWriter(sOutputFile)

        sLine = InFile.ReadLine
        While Not sLine Is Nothing
            iBefore = sLine.IndexOf("<")
            ' The loop stops when "<" is among the last two characters, so a tag starting there is
            ' kept. A "<" with no later ">" also ends the loop.
            While iBefore >= 0 AndAlso iBefore < sLine.Length - 2
                iAfter = sLine.IndexOf(">", iBefore + 1)
                If iAfter > 0 Then
                    sLine = sLine.Substring(0, iBefore) _
                    & sLine.Substring(iAfter + 1)
                    If iBefore < sLine.Length - 2 Then
                        ' The search resumes at the same index, because the text after the removed
                        ' tag has shifted into that position.
                        iBefore = sLine.IndexOf("<", iBefore)
                    Else
                        iBefore = -1
                    End If
                Else
                    iBefore = -1
                End If
            End While
            If sLine <> "" Then
                OutFile.WriteLine(sLine)
            End If
            sLine = InFile.ReadLine
        End While
        InFile.Close()
        OutFile.Close()
    End Sub
    ''' <summary>
    ''' Gives every cell of a tab-separated file a trie position. Then, for each position from 1 to
    ''' the final entry count, it writes the word, the position found at that row number in each
    ''' column, and the last row number where the word appeared in each column.
    ''' </summary>
    Sub MakeRankListsForOverlappingColumnsOfText( _
    ByRef sInputFile As String, _
    ByRef sOutputFile As String)

        ' The line count plus one bounds the row index used by iWordSorted. The same value is
        ' checked again when rows are written.
        Dim iFileLen As Integer = 1 + i_CountLinesInFile(sInputFile, False)
        Application.DoEvents()

        Dim sLine As String, sArray() As String
        Dim sHeaderLine As String
        Dim sLastArray() As String
        Dim sList(100000) As String
        Dim iLoLink(100000), iHiLink(100000), iStart As Integer
        Dim iPrevCol, iCol, iNext, iMax, iLast As Integer
        Dim InFile As New StreamReader(sInputFile)
        sHeaderLine = InFile.ReadLine
        If sHeaderLine <> "" Then
            sArray = sHeaderLine.Split(vbTab)
            sLine = InFile.ReadLine
        End If
        ' The first dimension is indexed by trie position and sized as rows times column count.
        ' The second dimension is indexed by the header's columns.
        Dim iWordIDRefArray(iFileLen * (VB.UBound(sArray) + 1), VB.UBound(sArray)) As Integer
        Dim iWordSorted(iFileLen, VB.UBound(sArray)) As Integer
        Dim iRow As Integer = 0
        While Not sLine Is Nothing
            If sLine <> "" Then
                sArray = sLine.Split(vbTab)
                iRow = 1 + iRow
                For iCol = 0 To VB.UBound(sArray)
                    iLast = Trie.i_GetTriePositionForString(sArray(iCol), _
                    sList, iLoLink, iHiLink, iStart, False)
                    ' Later rows overwrite earlier ones, so this keeps the last row at which a
                    ' word appeared in the column.
                    iWordIDRefArray(iLast, iCol) = iRow
                    iWordSorted(iRow, iCol) = iLast
                Next iCol
            End If
            sLine = InFile.ReadLine
        End While
        InFile.Close()
        Application.DoEvents()

        iMax = iStart
        Dim OutFile As New StreamWriter(sOutputFile)

        ' Each header name is repeated with two prefixes. For example, the header "A\tB" adds
        ' "Word at Rank A\tWord at Rank B" and then "Word Rank A\tWord Rank B".
        OutFile.WriteLine("ID" _
        & vbTab & "Word" _
        & vbTab & "Word at Rank " & sHeaderLine.Replace(vbTab, vbTab & "Word at Rank ") _
        & vbTab & "Word Rank " & sHeaderLine.Replace(vbTab, vbTab & "Word Rank "))
        sLastArray = sHeaderLine.Split(vbTab)

        For iNext = 1 To iMax
            OutFile.Write(iNext & vbTab & sList(iNext))
            For iPrevCol = 0 To VB.UBound(sLastArray)
                ' Positions past the last row have no row to report, so 0 is written for them.
                If iNext < iFileLen Then
                    OutFile.Write(vbTab & iWordSorted(iNext, iPrevCol))
                Else
                    OutFile.Write(vbTab & 0)
                End If
            Next iPrevCol
            For iPrevCol = 0 To VB.UBound(sLastArray)
                OutFile.Write(vbTab & iWordIDRefArray(iNext, iPrevCol))
            Next iPrevCol
            OutFile.WriteLine()
        Next iNext
        OutFile.Close()
    End Sub
    ''' <summary>
    ''' Joins iDataArray(0) to iDataArray(iLastValue) with tabs, e.g. {3, 5} with 1 gives "3\t5". A
    ''' negative iLastValue returns Nothing.
    ''' </summary>
    Function s_MakeTabbedListOfArrayValues( _
    ByRef iDataArray() As Integer, _
    ByVal iLastValue As Integer) _
    As String
        Dim i As Integer
        If iLastValue >= 0 Then
            s_MakeTabbedListOfArrayValues = iDataArray(0)
            For i = 1 To iLastValue
                s_MakeTabbedListOfArrayValues = s_MakeTabbedListOfArrayValues _
                & vbTab & iDataArray(i)
            Next i
        End If
    End Function
    ''' <summary>
    ''' Joins sDataArray(0) to sDataArray(iLastValue) with tabs. A negative iLastValue returns
    ''' Nothing.
    ''' </summary>
    Function s_MakeTabbedListOfArrayValues( _
    ByRef sDataArray() As String, _
    ByVal iLastValue As Integer) _
    As String
        Dim i As Integer
        If iLastValue >= 0 Then
            s_MakeTabbedListOfArrayValues = sDataArray(0)
            For i = 1 To iLastValue
                s_MakeTabbedListOfArrayValues = s_MakeTabbedListOfArrayValues _
                & vbTab & sDataArray(i)
            Next i
        End If
    End Function
    ''' <summary>
    ''' Returns an array of iUpperBound + 1 copies of sValue, or Nothing when the bound is negative.
    ''' </summary>
    Function s_ArrayWithDuplicateValues( _
    ByRef sValue As String, _
    ByVal iUpperBound As Integer) _
    As String()
        If iUpperBound < 0 Then
            s_ArrayWithDuplicateValues = Nothing
        Else
            Dim sArray(iUpperBound) As String
            Dim i As Integer
            For i = 0 To iUpperBound
                sArray(i) = sValue
            Next i
            s_ArrayWithDuplicateValues = sArray
        End If
    End Function
    ''' <summary>
    ''' Joins iCount copies of sValue, e.g. "x", "," and 3 give "x,x,x". Zero gives "", and a
    ''' negative count gives one copy because the loop does not run.
    ''' </summary>
    Function s_ListOfDuplicateValues( _
    ByRef sValue As String, _
    ByRef sSeparator As String, _
    ByVal iCount As Integer) _
    As String
        If iCount = 0 Then
            s_ListOfDuplicateValues = ""
        Else
            s_ListOfDuplicateValues = sValue
            Dim i As Integer
            For i = 2 To iCount
                s_ListOfDuplicateValues = s_ListOfDuplicateValues & sSeparator & sValue
            Next i
        End If
    End Function
    ''' <summary>
    ''' Joins the elements from iFirstValue to iLastValue with tabs. Only iLastValue is checked, so
    ''' a first index above the last returns just sDataArray(iFirstValue).
    ''' </summary>
    Function s_MakeTabbedListOfArrayValues( _
    ByRef sDataArray() As String, _
    ByVal iFirstValue As Integer, _
    ByVal iLastValue As Integer) _
    As String
        Dim i As Integer
        If iLastValue >= 0 Then
            s_MakeTabbedListOfArrayValues = sDataArray(iFirstValue)
            For i = iFirstValue + 1 To iLastValue
                s_MakeTabbedListOfArrayValues = s_MakeTabbedListOfArrayValues _
                & vbTab & sDataArray(i)
            Next i
        End If
    End Function
End Module
