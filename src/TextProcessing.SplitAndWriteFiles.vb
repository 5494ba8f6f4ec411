' Line-based utilities for tab-separated text files: splitting one file into many by the value in
' a column, blanking, dropping or anonymising a column, filtering rows by value or by a column
' sum, shuffling rows, merging a folder's files into columns, replicating lines with a number
' substituted, and dealing rows into random or consecutive parts. Each routine opens its own
' StreamReader and StreamWriter, reads with ReadLine until Nothing, splits rows on the tab
' character and closes its streams before returning. Row output goes through the WriteArray
' helpers, several of which call b_SafeWriteText so that a character the writer's encoding rejects
' is stripped instead of stopping the run. Distinct values are tracked with
' i_GetTriePositionForString over parallel arrays that are doubled when full, and long loops call
' Application.DoEvents so the form keeps repainting.
Imports System.IO
Imports System.Text.RegularExpressions

Partial Module TextProcessing

    ''' <summary>
    ''' Gives each distinct value in column iColToSplit its own output file, then writes each row
    ''' with enough columns, either whole or as column iColToSave, to the file of each value it
    ''' holds. Before lookup the value may be cut at sTextMatchBefore, reduced to its last four
    ''' characters, lowercased and split on sFieldSeparatorInColumn. Output names come from
    ''' sOutputFile, either with '-value.txt' after its stem or with the value inserted before the
    ''' last occurrence of sLastCharToInsertBefore. sMsg receives the number of files created.
    ''' </summary>
    Public Sub SplitFileBasedOnCol(ByRef sInFile As String, ByVal iColToSplit As Integer, ByRef sTextMatchBefore As String, ByRef sFieldSeparatorInColumn As String, ByVal bConvertToLowerCaseBeforeChecking As Boolean, ByVal bUseScopusQueryDate As Boolean, ByVal iColToSave As Integer, ByVal bSaveFirstLineToEachFile As Boolean, ByRef sLastCharToInsertBefore As String, ByRef sOutputFile As String, ByRef sMsg As String, ByRef frmForm As Search)

        '06.02.15 Change all filenames to lower case before checking
        'Version 3.2
        '8.6.11
        'Uses column iColToSplit as an index. e.g. search for 2011 in a year column, then saves all lines to an output file based on part of the file name and iCol to save 
        Dim iMaxNumberOfTypes As Integer = 1000 'Initial maximum, increased in loop
        Dim sLine, sFirstLine As String
        Dim sNewfile As String
        ' Computed once from the output pattern; -1 when the marker is absent, which makes every
        ' file use the '-value.txt' naming instead.
        Dim iLastCharToInsertBefore As Integer = sOutputFile.LastIndexOf(sLastCharToInsertBefore)

        ' swOut, sResults, iFrequency and iIndex are parallel arrays indexed by the position the
        ' lookup returns; they start with 1001 slots and are doubled together whenever the type
        ' count reaches the current maximum.
        Dim swOut(iMaxNumberOfTypes) As StreamWriter
        Dim sr As New StreamReader(sInFile)
        ' Rows whose split has fewer fields than the larger column are skipped, so neither index
        ' can run past the row; a negative iColToSave leaves the split column as the limit.
        Dim iHighestColToCheck As Integer = Math.Max(iColToSave, iColToSplit)
        Dim iLine As Integer
        Dim sResults(iMaxNumberOfTypes) As String
        Dim iFrequency(iMaxNumberOfTypes) As Integer
        Dim iIndex(iMaxNumberOfTypes) As Integer
        Dim i, iPos As Integer, sMatch As String
        Dim iOldNumberTypes, iNumberTypes As Integer
        Dim bNewEntry As Boolean

        sLine = sr.ReadLine
        ' The header is held back only when bSaveFirstLineToEachFile is set; it is then written
        ' once at the top of each new output file and is not classified as data.
        If bSaveFirstLineToEachFile AndAlso (sLine IsNot Nothing) Then
            If bSaveFirstLineToEachFile Then
                sFirstLine = sLine
            Else
                Dim sDataIn() As String = sLine.Split(CChar(Chr(9)))
                sFirstLine = sDataIn(iColToSave)
            End If
            sLine = sr.ReadLine
        End If
        Dim sDataOut() As String
        Dim sCheck As String
        Dim sUnitedDocs() As String
        Do Until sLine Is Nothing
            ' Blank lines are skipped before counting, so they do not advance the progress counter
            ' or reach any output file.
            If sLine <> "" Then
                sDataOut = sLine.Split(CChar(Chr(9)))
                iLine += 1
                ' Every 1000 data lines the form caption shows the count and DoEvents lets the
                ' window repaint; other UI events can also run at that point.
                If iLine Mod 1000 = 0 Then
                    frmForm.Text = CStr(iLine) & ": " & sInFile
                    System.Windows.Forms.Application.DoEvents()
                End If
                If UBound(sDataOut) >= iHighestColToCheck Then
                    iOldNumberTypes = iNumberTypes
                    If sTextMatchBefore.Length > 0 Then
                        ' With a marker only the text before its first occurrence is classified,
                        ' e.g. '2011 (5)' with marker ' (' gives '2011'.
                        sCheck = s_ChopBeforeFirstString(sDataOut(iColToSplit), sTextMatchBefore).Trim
                    Else
                        sCheck = sDataOut(iColToSplit).Trim
                    End If
                    ' Keeps the last four characters, e.g. 'Jan 2012' becomes '2012'; values of
                    ' four characters or fewer pass unchanged.
                    If bUseScopusQueryDate AndAlso sCheck.Length > 4 Then
                        sCheck = sCheck.Substring(sCheck.Length - 4)
                    End If
                    If bConvertToLowerCaseBeforeChecking Then sCheck = sCheck.ToLower

                    'If we are using a separator within the column then first chop that, taking the first
                    'item before the separator for classification.
                    'e.g. if a year column has 2012 (33),2013 (17), then using commas and scolons
                    'this takes the first of the two as the separator.
                    If sFieldSeparatorInColumn = "" Then
                        sUnitedDocs = sCheck.Split(CChar(vbTab))
                    Else
                        sUnitedDocs = sCheck.Split(CChar(sFieldSeparatorInColumn))
                    End If
                    sUnitedDocs = sCheck.Split(CChar(sFieldSeparatorInColumn))
                    ' A cell can yield several pieces; the row is written once for each piece, so
                    ' one input line can appear in several output files.
                    For i = 0 To UBound(sUnitedDocs)
                        ' The cleaned, trimmed piece is both the lookup key and the text placed
                        ' into the output file name.
                        sCheck = s_StripNonAlphaNumericExceptApostrophes(sUnitedDocs(i)).Trim
                        ' Growth is checked before the lookup so that a type added by it always
                        ' has a slot in all four arrays.
                        If iNumberTypes = iMaxNumberOfTypes Then
                            iMaxNumberOfTypes = iMaxNumberOfTypes * 2
                            ReDim Preserve swOut(iMaxNumberOfTypes)
                            ReDim Preserve sResults(iMaxNumberOfTypes)
                            ReDim Preserve iFrequency(iMaxNumberOfTypes)
                            ReDim Preserve iIndex(iMaxNumberOfTypes)
                        End If
                        iOldNumberTypes = iNumberTypes
                        bNewEntry = False
                        ' The code treats a rise in iNumberTypes, passed by reference, as the sign
                        ' that sCheck was seen for the first time, and then opens a file for it.
                        iPos = i_GetTriePositionForString(sCheck, sResults, iFrequency, iIndex, iNumberTypes, bNewEntry)
                        If iNumberTypes <> iOldNumberTypes Then  'new phrase
                            If sLastCharToInsertBefore = "" OrElse iLastCharToInsertBefore < 0 Then
                                ' The name is the stem from s_ChopFileNameExtension, a hyphen, the
                                ' value and '.txt'.
                                sNewfile = s_ChopFileNameExtension(sOutputFile) & "-" & sCheck & ".txt"
                            Else
                                ' Inserts the value before the last marker, e.g. 'res_.txt' with
                                ' marker '_' and value '2011' gives 'res2011_.txt'.
                                sNewfile = sOutputFile.Substring(0, iLastCharToInsertBefore) & sCheck & sOutputFile.Substring(iLastCharToInsertBefore)
                            End If
                            Try
                                ' The writer goes into slot iNumberTypes while later writes use
                                ' iPos, so the code relies on a new entry's position equalling the
                                ' new count.
                                swOut(iNumberTypes) = New StreamWriter(sNewfile)
                            Catch ex As Exception
                                frmForm.sfdSaveFileDialog.Title = "Choose filename for match " & sCheck
                                frmForm.sfdSaveFileDialog.FileName = sNewfile
                                If frmForm.sfdSaveFileDialog.ShowDialog = DialogResult.OK Then
                                    swOut(iNumberTypes) = New StreamWriter(frmForm.sfdSaveFileDialog.FileName)
                                Else
                                    sr.Close()
                                    For iType As Integer = 1 To iNumberTypes - 1
                                        swOut(iType).Close()
                                    Next
                                    Exit Sub
                                End If
                            End Try
                            If bSaveFirstLineToEachFile Then
                                swOut(iPos).WriteLine(sFirstLine)
                            End If
                        End If 'new file written to
                        ' A negative iColToSave writes the whole original line rather than one
                        ' trimmed column.
                        If iColToSave >= 0 Then
                            swOut(iPos).WriteLine(sDataOut(iColToSave).Trim)
                        Else
                            swOut(iPos).WriteLine(sLine)
                        End If
                    Next
                End If
            End If
            sLine = sr.ReadLine
        Loop
        sr.Close()
        ' Closing runs over slots 1 to iNumberTypes, matching where the new writers were stored;
        ' slot 0 is not used.
        For i = 1 To iNumberTypes
            swOut(i).Close()
        Next
        sMsg = CStr(iNumberTypes) & " splits created"
    End Sub

    ''' <summary>
    ''' Returns the text after the last comma, or the whole text when there is none; e.g. 'a, b, c'
    ''' gives ' c', leading space kept.
    ''' </summary>
    Function s_ChopBeforeLastComma(ByRef sText As String) As String
        Dim i As Integer = sText.LastIndexOf(",")
        Try
            If i >= 0 Then
                Return sText.Substring(i + 1)
            Else
                Return sText
            End If
        Catch ex As Exception
            Return sText
        End Try
    End Function

    ''' <summary>
    ''' Returns the text before the first occurrence of sTextToChopAt, or the whole text when it is
    ''' absent; e.g. '2012 (33)' cut at ' (' gives '2012'. String.IndexOf here compares using the
    ''' current culture.
    ''' </summary>
    Function s_ChopBeforeFirstString(ByRef sTextToBeChopppedOrLeft As String, ByRef sTextToChopAt As String) As String
        Dim i As Integer = sTextToBeChopppedOrLeft.IndexOf(sTextToChopAt)
        Try
            If i >= 0 Then
                Return sTextToBeChopppedOrLeft.Substring(0, i)
            Else
                Return sTextToBeChopppedOrLeft
            End If
        Catch ex As Exception
            Return sTextToBeChopppedOrLeft
        End Try
    End Function

    ''' <summary>
    ''' Substring starts at i + 1, one character after the match begins: with a one-character
    ''' separator 'a;b' gives 'b', while a longer separator leaves its remaining characters at the
    ''' front. Without a match the whole text is returned.
    ''' </summary>
    Public Function s_TextAfterFirstString(ByRef sTextToBeChopppedOrLeft As String, ByRef sTextToChopAt As String) As String
        Dim i As Integer = sTextToBeChopppedOrLeft.IndexOf(sTextToChopAt)
        Try
            If i >= 0 Then
                Return sTextToBeChopppedOrLeft.Substring(i + 1)
            Else
                Return sTextToBeChopppedOrLeft
            End If
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Copies the file with column iCol and one adjoining tab removed from each row; blank lines
    ''' and rows too short to have that column are left out of the output altogether.
    ''' </summary>
    Public Sub DeleteColumn(ByRef sInputFileName As String, ByVal iCol As Integer, ByRef sDeleteFileName As String)
        'To be used for TheBuilder output which sometimes gets unwanted final column
        '15.04.13
        Dim sData() As String
        Dim sr As New StreamReader(sInputFileName)
        Dim sw As New StreamWriter(sDeleteFileName)
        Dim sLine As String
        sLine = sr.ReadLine
        Do Until sLine Is Nothing
            If sLine <> "" Then
                sData = sLine.Split(CChar(vbTab))
                If UBound(sData) < iCol Then

                Else
                    sData(iCol) = ""
                    '18.04.13 changed to use new function as this addes an extra tab 
                    WriteArrayToTabSeparatedFileExceptCol(sData, iCol, sw)
                End If
            End If
            sLine = sr.ReadLine
        Loop
        sr.Close()
        sw.Close()
    End Sub

    ''' <summary>
    ''' Writes sData as one tab-joined line without element iCol; e.g. {a,b,c} with iCol 1 writes
    ''' 'a&lt;tab&gt;c' and with iCol 0 writes 'b&lt;tab&gt;c'. A one-element row is written
    ''' unchanged whatever iCol is.
    ''' </summary>
    Public Sub WriteArrayToTabSeparatedFileExceptCol(ByRef sData() As String, ByVal iCol As Integer, ByRef swOut As StreamWriter)
        '18.04.13 Will remove column iCol and its preceding tab
        Dim i As Integer
        If UBound(sData) = 0 Then
            swOut.WriteLine(sData(0))
        Else
            If iCol > 0 Then
                swOut.Write(sData(0))
                For i = 1 To UBound(sData)
                    If i <> iCol Then swOut.Write(vbTab & sData(i))
                Next
            Else
                swOut.Write(sData(1))
                For i = 2 To UBound(sData)
                    swOut.Write(vbTab & sData(i))
                Next
            End If
            swOut.WriteLine()
        End If
    End Sub

    ''' <summary>
    ''' Copies the file with column iCol emptied but kept, so every later column keeps its position;
    ''' a flagged header is copied unchanged, and blank or short rows are dropped.
    ''' </summary>
    Public Sub BlankAllEntriesInColumn(ByRef sInputFileName As String, ByVal iCol As Integer, ByVal bHeaderRow As Boolean, ByRef sBlankFileName As String)
        '15.04.13
        'Replace contents of all cells in column iCol with blank in version of file.
        Dim sData() As String
        Dim sr As New StreamReader(sInputFileName)
        Dim sw As New StreamWriter(sBlankFileName)
        Dim sLine As String
        sLine = sr.ReadLine
        If sLine IsNot Nothing And bHeaderRow Then
            sw.WriteLine(sLine)
            sLine = sr.ReadLine
        End If
        Do Until sLine Is Nothing
            If sLine <> "" Then
                sData = sLine.Split(CChar(vbTab))
                If UBound(sData) < iCol Then

                Else
                    sData(iCol) = ""
                    WriteArrayToTabSeparatedFile(sData, sw)
                End If
            End If
            sLine = sr.ReadLine
        Loop
        sr.Close()
        sw.Close()
    End Sub

    ''' <summary>
    ''' Replaces each value in column iCol with the number the lookup assigns, so a repeated
    ''' identifier always maps to the same number, then writes a key file of number, tab and the
    ''' entry held in sResults for positions 1 to the distinct count. Blank lines and rows too short
    ''' for iCol are not copied.
    ''' </summary>
    Public Sub AnonymiseIdentifiersInColumn(ByRef sInputFileName As String, ByVal iCol As Integer, ByVal bHeaderRow As Boolean, ByRef sAnonFileName As String, ByRef sKeyFileName As String)
        '25.02.21
        Dim iMaxNumberOfIDs As Integer = 100000
        'Replace unique ids in supplied column with anonymised tags.
        'Write anonymised rows to sAnonFileName and keys to sKeyFileName
        Dim iNumberDifferentIDs, iPos As Integer
        Dim sLine As String
        Dim sDataOut() As String
        Dim sResults(iMaxNumberOfIDs) As String
        Dim iFrequency(iMaxNumberOfIDs) As Integer
        Dim iIndex(iMaxNumberOfIDs) As Integer
        Dim sr As New StreamReader(sInputFileName)
        Dim sw As New StreamWriter(sAnonFileName)
        sLine = sr.ReadLine
        If sLine IsNot Nothing And bHeaderRow Then
            sw.WriteLine(sLine)
            sLine = sr.ReadLine
        End If
        Do Until sLine Is Nothing
            ' Growth is checked once per input line, before that line's single lookup, so the
            ' arrays stay at least one slot ahead of the count.
            If iNumberDifferentIDs = iMaxNumberOfIDs Then
                iMaxNumberOfIDs = iMaxNumberOfIDs * 2
                ReDim Preserve sResults(iMaxNumberOfIDs)
                ReDim Preserve iFrequency(iMaxNumberOfIDs)
                ReDim Preserve iIndex(iMaxNumberOfIDs)
            End If
            If sLine <> "" Then
                sDataOut = sLine.Split(CChar(Chr(9)))
                If UBound(sDataOut) < iCol Then
                    'gap or duplicate row
                Else
                    '19.02.21
                    iPos = i_GetTriePositionForString(sDataOut(iCol), sResults, iFrequency, iIndex, iNumberDifferentIDs, False)
                    ' The number replaces the identifier in place, so the column layout of the row
                    ' stays the same.
                    sDataOut(iCol) = iPos.ToString
                    WriteArrayToTabSeparatedFile(sDataOut, sw)
                End If
            End If
            sLine = sr.ReadLine
        Loop
        sr.Close()
        sw.Close()
        Dim swKey As New StreamWriter(sKeyFileName)
        For iPos = 1 To iNumberDifferentIDs
            swKey.WriteLine(CStr(iPos) & Chr(9) & sResults(iPos))
        Next
        swKey.Close()
    End Sub

    ''' <summary>
    ''' Writes sData as one tab-joined line through b_SafeWriteText; when a field cannot be written
    ''' even after stripping, a bare tab is written instead so the later fields stay in their
    ''' columns.
    ''' </summary>
    Public Sub WriteArrayToTabSeparatedFile(ByRef sData() As String, ByRef swOut As StreamWriter)
        Dim i As Integer
        If UBound(sData) = 0 Then
            b_SafeWriteText(sData(0), swOut)
            swOut.WriteLine()
        Else
            b_SafeWriteText(sData(0), swOut)
            For i = 1 To UBound(sData)
                If Not b_SafeWriteText(CStr(Chr(9)) & sData(i), swOut) Then swOut.Write(CStr(Chr(9)))
            Next
            swOut.WriteLine()
        End If
    End Sub
    ''' <summary>
    ''' Writes elements iFirst to iLast, each preceded by a tab and with no line end, so the caller
    ''' supplies the first field and the line break; e.g. 2 to 3 of {a,b,c,d} writes
    ''' '&lt;tab&gt;c&lt;tab&gt;d'.
    ''' </summary>
    Public Sub WriteArraySectionToTabSeparatedFile(ByRef sData() As String, ByVal iFirst As Integer, ByVal ilast As Integer, ByRef swOut As StreamWriter)
        '02.03.11
        'Writes section of array including iFirst and iLast
        Dim i As Integer
        For i = iFirst To ilast
            If Not b_SafeWriteText(CStr(Chr(9)) & sData(i), swOut) Then swOut.Write(CStr(Chr(9))) 'so that a misspelt char inserted when saving utf8 won't stop the code
        Next
    End Sub
    ''' <summary>
    ''' Writes the columns listed in iCols in that order as one line, giving an empty field for any
    ''' index beyond the row; e.g. iCols {2,0,5} on {a,b,c} writes 'c&lt;tab&gt;a&lt;tab&gt;'. A
    ''' one-field row is written as it is whatever iCols holds.
    ''' </summary>
    Public Sub WriteArrayColsToTabSeparatedFile(ByRef sData() As String, ByRef iCols() As Integer, ByRef swOut As StreamWriter)
        'writes out only columns listed in iCols() from Array sData() to file swOut
        'In version 1.5 this was comparing only to UBound(sData, 2) and not UBound(sData, 1) - ?why
        Dim i As Integer
        If UBound(sData) = 0 Then
            b_SafeWriteText(sData(0), swOut)
            swOut.WriteLine()
        Else
            If iCols(0) <= UBound(sData) Then
                b_SafeWriteText(sData(iCols(0)), swOut)
            End If
            For i = 1 To UBound(iCols)
                If iCols(i) <= UBound(sData) Then
                    If Not b_SafeWriteText(CStr(Chr(9)) & sData(iCols(i)), swOut) Then swOut.Write(CStr(Chr(9))) 'so that a misspelt char inserted when saving utf8 won't stop the code
                Else
                    swOut.Write(CStr(Chr(9)))
                End If
            Next
            swOut.WriteLine()
        End If
    End Sub

    ''' <summary>
    ''' Tries the write at most twice: on EncoderFallbackException every character outside 0 to 127
    ''' is removed and the write retried, while any other exception or a second failure returns
    ''' False. Because sText is ByRef, a variable or array element passed in is left holding the
    ''' stripped text.
    ''' </summary>
    Function b_SafeWriteText(ByRef sText As String, ByRef swOut As StreamWriter) As Boolean
        '02.07.11
        'Deals with Text.EncoderFallbackException: strings which can't be written - e.g from a character which looks like an apostrophe but isn't one and can't be converted to ASCII when saving in ASCII in .net writing. 
        'Added a second pass in 1.5 to replace .net invalid ASCII apostrophes with proper ones
        Dim iPass As Integer
        For iPass = 0 To 1 'We get two passes to deal with random invalid characters
            Try
                swOut.Write(sText)
                Return True
            Catch ex As Text.EncoderFallbackException
                ' Example: 'café' is retried as 'caf'.
                sText = Text.RegularExpressions.Regex.Replace(sText, "[^\u0000-\u007F]", String.Empty)
            Catch ex As Exception
                Return False
            End Try
        Next
        Return False
    End Function

    ''' <summary>
    ''' Removes the character at iPos from sText in place and returns True; a negative or too large
    ''' position returns False and leaves the text alone. E.g. 'abc' with 1 gives 'ac', with 3 gives
    ''' False; an empty string always gives False.
    ''' </summary>
    Function b_RemoveChar(ByRef sText As String, ByVal iPos As Integer) As Boolean
        '07.05.13
        'Remove the character at position ipos and pass back true, unless ipos is out of bounds
        If iPos < 0 Then
            Return False
        Else
            If iPos > sText.Length - 1 Then
                Return False
            Else
                If iPos = 0 Then
                    sText = sText.Substring(1)
                ElseIf iPos = sText.Length - 1 Then
                    sText = sText.Substring(0, sText.Length - 1)
                Else
                    sText = sText.Substring(0, iPos) & sText.Substring(iPos + 1)
                End If
                Return True
            End If
        End If
    End Function

    ''' <summary>
    ''' Writes the row tab-joined straight to the writer, without the encoding fallback, and appends
    ''' sLastCol as an extra final field; a one-element row is written without sLastCol.
    ''' </summary>
    Public Sub WriteArrayToTabSeparatedFileWithExtra(ByRef sData() As String, ByRef sLastCol As String, ByRef swOut As StreamWriter)
        Dim i As Integer
        If UBound(sData) = 0 Then
            swOut.WriteLine(sData(0))
        Else
            swOut.Write(sData(0))
            For i = 1 To UBound(sData)
                swOut.Write(CStr(Chr(9)) & sData(i))
            Next
            swOut.Write(CStr(Chr(9)) & sLastCol)
            swOut.WriteLine()
        End If
    End Sub

    ''' <summary>
    ''' Copies every line whose column iCol, counted from 1, holds a number between iMin and iMax
    ''' inclusive, and reports the count in a message box.
    ''' </summary>
    Public Sub CopyLinesWithColBetweenXandY(ByRef sSourceFile As String, ByVal iCol As Integer, ByVal iMin As Integer, ByVal iMax As Integer, ByRef sTargetFile As String)
        'Copies lines from source file where value in col iCol is between iMin and iMax inclusive.
        iCol -= 1
        Dim sData() As String
        Dim sLine As String
        Dim iNumber, iCount As Integer
        Dim sr As New StreamReader(sSourceFile)
        Dim swOut As New StreamWriter(sTargetFile)

        sLine = sr.ReadLine
        Do Until sLine Is Nothing
            sData = sLine.Split(CChar(Chr(9)))
            If UBound(sData) < iCol Then

            Else
                ' Val reads the leading number and gives 0 for text, so such rows pass whenever 0
                ' is in range; CInt rounds halves to even, e.g. '4.5' becomes 4 and '5.5' becomes
                ' 6.
                iNumber = CInt(Val(sData(iCol)))
                If iNumber <= iMax AndAlso iNumber >= iMin Then
                    iCount += 1
                    swOut.WriteLine(sLine)
                End If
            End If
            sLine = sr.ReadLine
        Loop
        sr.Close()
        swOut.Close()
        MsgBox("Finished! Copied " & iCount & " lines to " & sTargetFile)
    End Sub
    ''' <summary>
    ''' Always copies the first line as a header, then each row whose Val sum over columns
    ''' iFirstColumn to iLastColumn is at least fMinValue; e.g. fields '2', 'x', '3.5' sum to 5.5
    ''' because Val('x') is 0. An empty input still gets an empty first line.
    ''' </summary>
    Public Sub CopyLinesOfFileWhenColumnSumExceedsMinimum(ByRef sSourceFile As String, ByVal iFirstColumn As Integer, ByVal iLastColumn As Integer, ByVal fMinValue As Double, ByRef sSaveFile As String)
        'Assumes headerline and copy to new file lines in sSOurceFile when sum of iFirstColumn..iLastColumn>fMinValue
        Dim i As Integer
        Dim sr As New StreamReader(sSourceFile)
        Dim sw As New StreamWriter(sSaveFile)
        Dim sLine As String
        Dim sData() As String
        Dim fSum As Double
        sLine = sr.ReadLine
        sw.WriteLine(sLine)
        sLine = sr.ReadLine
        Do Until sLine Is Nothing
            sData = sLine.Split(CChar(Chr(9)))
            If UBound(sData) < iLastColumn Then

            Else
                ' Any exception while summing is swallowed and the row is simply left out.
                Try
                    fSum = Val(sData(iFirstColumn))
                    For i = iFirstColumn + 1 To iLastColumn
                        fSum += Val(sData(i))
                    Next
                    If fSum >= fMinValue Then
                        sw.WriteLine(sLine)
                    End If
                Catch ex As Exception

                End Try
            End If
            sLine = sr.ReadLine
        Loop
        sr.Close()
        sw.Close()
    End Sub

    ''' <summary>
    ''' Shuffles rows: all rows are held in memory, each row number 1 to n gets an Rnd key, keys and
    ''' numbers are sorted together and the rows are written in the resulting order. When
    ''' bSkipHeader is set the first line is copied first and is not shuffled.
    ''' </summary>
    Public Sub CopyFileWithLinesInRandomOrder(ByRef sSourceFile As String, ByVal bSkipHeader As Boolean, ByRef sTargetFile As String)
        'Reads all values,saves new ranks and orders these before copying across full rows in this order
        Dim sLine As String
        Dim iNumber, i As Integer
        iNumber = i_CountLinesInFile(sSourceFile, False)
        System.Windows.Forms.Application.DoEvents()
        Dim sr As StreamReader
        Dim sw As StreamWriter
        ' Sized from the pre-count plus spare slots; rows are stored from index 1 upward.
        Dim iIndexNumbers(iNumber + 1) As Integer
        Dim sLines(iNumber + 1) As String
        Dim fRandomNumbers(iNumber + 1) As Single
        ' Randomize with no argument seeds from the system timer, so each run gives a different
        ' order.
        Randomize()
        iNumber = 0
        sr = New StreamReader(sSourceFile)
        sw = New StreamWriter(sTargetFile)
        sLine = sr.ReadLine
        If bSkipHeader And (Not sLine Is Nothing) Then
            sw.WriteLine(sLine)
            sLine = sr.ReadLine
        End If
        Do Until sLine Is Nothing
            iNumber += 1
            sLines(iNumber) = sLine
            sLine = sr.ReadLine
        Loop
        sr.Close()

        For i = 1 To iNumber
            iIndexNumbers(i) = i
            fRandomNumbers(i) = Rnd()
        Next
        ' Keys and row numbers are passed together over 1 to iNumber; the write loop then follows
        ' iIndexNumbers to pick each row.
        QuickSortNumbersWithNumbers(fRandomNumbers, iIndexNumbers, 1, iNumber)
        System.Windows.Forms.Application.DoEvents()
        For i = 1 To iNumber
            sw.WriteLine(sLines(iIndexNumbers(i)))
        Next
        sw.Close()
    End Sub

    ''' <summary>
    ''' Writes each line up to its second tab, i.e. its first two fields, e.g.
    ''' 'a&lt;tab&gt;b&lt;tab&gt;c' gives 'a&lt;tab&gt;b'; a line with one tab is copied whole, and
    ''' blank lines or lines with no tab are dropped.
    ''' </summary>
    Public Sub ExtractFirst2ColsOfText(ByRef sSourceFile As String, ByRef sOutputFile As String)
        Dim sLine As String
        Dim iPos, iLines As Integer
        Dim sr As New StreamReader(sSourceFile)
        Dim sw As New StreamWriter(sOutputFile)
        sLine = sr.ReadLine
        Do Until sLine Is Nothing
            If sLine <> "" Then
                iPos = sLine.IndexOf(vbTab)
                If iPos < 0 Then

                Else
                    ' The search starts just past the first tab, so any second tab found lies at a
                    ' position above 0.
                    iPos = sLine.IndexOf(vbTab, iPos + 1)
                    iLines += 1
                    If iPos > 0 Then
                        sw.WriteLine(sLine.Substring(0, iPos))
                    Else
                        sw.WriteLine(sLine)
                    End If
                End If
            End If
            sLine = sr.ReadLine
        Loop
        sr.Close()
        sw.Close()
    End Sub

    ''' <summary>
    ''' Puts each file of the folder into its own column: a header row of file names without
    ''' extensions, then row k holds line k of every file. The first file in GetFiles order sets the
    ''' number of rows; shorter files give empty fields, and lines of other files beyond that length
    ''' are not written.
    ''' </summary>
    Public Sub ConvertFilesIntoSingleFileOfColumns(ByRef sFolderName As String, ByRef sResultsFile As String)
        'First file read is placed in column 1, each further file in the next column
        'Used to place all scraped calralor queries for a file onto one line.
        'ver 5,1.5
        'for files in one folder which have unequal lines
        Dim sFiles() As String = Directory.GetFiles(sFolderName, "*.*")

        Dim sLine As String
        Dim i As Integer
        Dim iNumberInputFiles As Integer = UBound(sFiles) + 1

        Dim swOut As New StreamWriter(sResultsFile)
        ' All readers stay open together so each output row can take the next line from every
        ' file.
        Dim srIn(iNumberInputFiles) As StreamReader
        srIn(0) = New StreamReader(sFiles(0))
        swOut.Write(s_FileNameOfFileWithoutExtension(sFiles(0)))
        For i = 1 To iNumberInputFiles - 1
            sLine = s_FileNameOfFileWithoutExtension(sFiles(i))
            srIn(i) = New StreamReader(sFiles(i))
            swOut.Write(Chr(9) & sLine)
        Next
        swOut.WriteLine()

        sLine = srIn(0).ReadLine
        Do Until sLine Is Nothing
            swOut.Write(sLine)
            For i = 1 To iNumberInputFiles - 1
                sLine = srIn(i).ReadLine
                ' An exhausted file gives an empty field so the later columns keep their place.
                If sLine Is Nothing Then
                    swOut.Write(vbTab)
                Else
                    swOut.Write(vbTab & sLine)
                End If
            Next
            swOut.WriteLine()
            sLine = srIn(0).ReadLine
        Loop
        swOut.Close()
        For i = 0 To iNumberInputFiles - 1
            srIn(i).Close()
        Next i
    End Sub
    ''' <summary>
    ''' Reads the whole file into memory, then writes it once for each number from iFirst to iLast;
    ''' in each copy the first occurrence of sPatternFind on a line becomes that number followed by
    ''' sPatternReplace. E.g. pattern 'X', replacement '.jpg', line 'img X' and number 3 give 'img
    ''' 3.jpg'.
    ''' </summary>
    Public Sub ReplicateLinesOfFile1toN(ByRef sInputFile As String, ByVal iFirst As Integer, ByVal iLast As Integer, ByVal sPatternFind As String, ByVal sPatternReplace As String, ByRef sOutputFile As String)
        Dim iLines As Integer
        Dim i, iPos, iReplNumber As Integer
        Dim iMaxLines As Integer = 1000
        Dim sLines(iMaxLines) As String
        Dim sNewLine As String
        Dim sr As New StreamReader(sInputFile)
        ' sLines starts with slots 0 to 1000 and is doubled as needed; the Nothing that ends the
        ' read also needs one.
        sLines(iLines) = sr.ReadLine
        Do Until sLines(iLines) Is Nothing
            iLines += 1
            If iLines > iMaxLines Then
                iMaxLines = iMaxLines * 2
                ReDim Preserve sLines(iMaxLines)
            End If
            sLines(iLines) = sr.ReadLine
        Loop
        sr.Close()
        ' Stepped back so 0 to iLines covers the lines read and not the Nothing slot; an empty
        ' file gives -1 and each copy writes nothing.
        iLines -= 1
        Dim sw As New StreamWriter(sOutputFile)
        For iReplNumber = iFirst To iLast
            For i = 0 To iLines
                ' An empty sPatternFind matches at 0, so the number and replacement go at the
                ' start of every line.
                iPos = sLines(i).IndexOf(sPatternFind)
                If iPos < 0 Then
                    sw.WriteLine(sLines(i))
                Else
                    sNewLine = sLines(i).Substring(0, iPos) & CStr(iReplNumber) & sPatternReplace
                    ' The text after the match is appended only when there is some.
                    If sLines(i).Length > iPos + sPatternFind.Length Then
                        sNewLine &= sLines(i).Substring(iPos + sPatternFind.Length)
                    End If
                    sw.WriteLine(sNewLine)
                End If
            Next
        Next
        sw.Close()
    End Sub

    ''' <summary>
    ''' Takes the folder as the text of sSourceFile before its last backslash and splits every .txt
    ''' file there into '&lt;stem&gt;a.txt' and '&lt;stem&gt;b.txt'. The list is fetched before any
    ''' splitting, so the new files made in the loop are not split themselves.
    ''' </summary>
    Public Sub SplitAllFilesInFolderInTwoRandomly(ByRef sSourceFile As String, ByVal bIgnoreHeader As Boolean, ByVal iCopiesToMake As Integer)

        Dim sFiles() As String = Directory.GetFiles(sSourceFile.Substring(0, sSourceFile.LastIndexOf("\")), "*.txt")
        Dim sPrefix As String
        For Each sFile As String In sFiles
            sPrefix = s_ChopFileNameExtension(sFile)
            SplitFileInTwoRandomly(sFile, bIgnoreHeader, iCopiesToMake, sPrefix & "a.txt", sPrefix & "b.txt")
        Next
    End Sub


    ''' <summary>
    ''' With one copy the report goes straight to a message box; with more, each pair gets the copy
    ''' number before '.txt', e.g. 'xa.txt' becomes 'xa2.txt', and only the last pair's report is
    ''' shown.
    ''' </summary>
    Public Sub SplitFileInTwoRandomly(ByRef sSourceFile As String, ByVal bIgnoreHeader As Boolean, ByVal iCopiesToMake As Integer, ByRef sFile1Out As String, ByRef sFile2Out As String)
        Dim iCopies As Integer
        Dim sResult As String
        If iCopiesToMake = 1 Then
            MsgBox(s_SplitFileInTwoRandomly(sSourceFile, bIgnoreHeader, sFile1Out, sFile2Out))
        Else
            For iCopies = 1 To iCopiesToMake
                sResult = s_SplitFileInTwoRandomly(sSourceFile, bIgnoreHeader, s_ChopFileNameExtension(sFile1Out) & CStr(iCopies) & ".txt", s_ChopFileNameExtension(sFile2Out) & CStr(iCopies) & ".txt")
            Next
            MsgBox(CStr(iCopiesToMake) & " pairs of files made, ending with" & vbNewLine & sResult)
        End If
    End Sub
    ''' <summary>
    ''' Builds part names '&lt;stem&gt;_out1.txt' to '&lt;stem&gt;_outN.txt' in slots 1 to N,
    ''' leaving slot 0 empty, as s_SplitFileInNRandomly reads them from 1.
    ''' </summary>
    Public Sub SplitFileInNRandomly(ByRef sSourceFile As String, ByVal bIgnoreHeader As Boolean, ByVal iPartsToMake As Integer)
        'Version 2.4
        'Version 1.3 6.9.12 Splits file into N parts
        Dim iPos As Integer
        Dim sFiles(iPartsToMake) As String
        For iPos = 1 To iPartsToMake
            sFiles(iPos) = s_ChopFileNameExtension(sSourceFile) & "_out" & CStr(iPos) & ".txt"
        Next
        MsgBox(s_SplitFileInNRandomly(sSourceFile, bIgnoreHeader, iPartsToMake, sFiles))
    End Sub

    ''' <summary>
    ''' Deals each non-blank data line into one of iPartsToMake files: numbers 1 to n are put into
    ''' random order by sorting Rnd keys, and the entry for a line's turn picks its part, so part
    ''' sizes differ by at most about one line. Returns the line count per part and the first and
    ''' last output names.
    ''' </summary>
    Public Function s_SplitFileInNRandomly(ByRef sSourceFile As String, ByVal bIgnoreHeader As Boolean, ByVal iPartsToMake As Integer, ByRef sOutFiles() As String) As String
        'Version 2.4
        'Version 1.3 6.9.12 Splits file into N parts - expects iPartsToMake & sOutFiles to be the same shape and bounds.
        Dim sLine, sReport As String
        Dim i, j, iNumberLines As Integer
        iNumberLines = i_CountLinesInFile(sSourceFile, True)
        ' When there is no header line the count is raised by one.
        If bIgnoreHeader = False Then iNumberLines += 1
        Dim fRandomValues(iNumberLines) As Single
        Dim iNewOrder(iNumberLines) As Integer
        Dim sr As StreamReader
        Dim swFiles(iPartsToMake) As StreamWriter
        Dim i_LinesWritten(iPartsToMake) As Integer
        Randomize()
        For i = 1 To iNumberLines
            fRandomValues(i) = Rnd()
            iNewOrder(i) = i
        Next
        QuickSortSingleViaIndex(fRandomValues, iNewOrder, 1, iNumberLines)
        sr = New StreamReader(sSourceFile)
        For i = 1 To iPartsToMake
            swFiles(i) = New StreamWriter(sOutFiles(i))
            System.Windows.Forms.Application.DoEvents()
        Next
        i = 0
        sLine = sr.ReadLine
        If sLine IsNot Nothing Then
            If bIgnoreHeader Then
                sLine = sr.ReadLine
            End If
        End If
        Do Until sLine Is Nothing
            If sLine = "" Then
            Else
                i += 1
                ' Part = floor(entry × N / n) + 1, capped at N; e.g. n 10 and N 3: entry 3 gives
                ' floor(0.9)+1 = 1, entry 4 gives 2, entry 10 gives floor(3)+1 = 4, capped to 3.
                j = CInt(Math.Floor(((iNewOrder(i) * iPartsToMake) / iNumberLines)) + 1)
                If j > iPartsToMake Then j = iPartsToMake
                swFiles(j).WriteLine(sLine)
                i_LinesWritten(j) += 1
            End If
            sLine = sr.ReadLine
        Loop
        sr.Close()
        For i = 1 To iPartsToMake
            swFiles(i).Close()
            System.Windows.Forms.Application.DoEvents()
            sReport &= " " & CStr(i_LinesWritten(i))
        Next
        Return sReport & " lines saved to files " & sOutFiles(1) & " to " & sOutFiles(iPartsToMake)
    End Function

    ''' <summary>
    ''' Splits consecutively rather than at random: lines fill '&lt;stem&gt;_1.txt',
    ''' '&lt;stem&gt;_2.txt' and onward, iLinesPerFile each, and the last part takes whatever
    ''' remains; a used header heads every part.
    ''' </summary>
    Public Sub SplitFileIntoNFiles(ByRef sSourceFile As String, ByVal bUseHeader As Boolean, ByVal iFilesSplit As String)
        'v. 1.0 15.4.14
        'Handles big files - splits file sSourceFile into iFilesSplit parts
        Dim sLine, sHeader As String
        Dim iCount, iNumberLines, iPosition As Integer
        iNumberLines = i_CountLinesInFile(sSourceFile, True)

        Dim sr As New StreamReader(sSourceFile)
        If bUseHeader Then
            iNumberLines -= 1
            sHeader = sr.ReadLine
        End If

        ' iFilesSplit is a String and is converted to a number here and in the comparison below.
        ' The division rounds to nearest, e.g. 10 lines over 3 files gives 3 per file and parts of
        ' 3, 3 and 4, while 11 lines gives 4 per file and parts of 4, 4 and 3.
        Dim iLinesPerFile As Integer = CInt(iNumberLines / iFilesSplit)
        iPosition = 1
        Dim sw As New StreamWriter(s_ChopFileNameExtension(sSourceFile) & "_" & CStr(iPosition) & ".txt")
        If bUseHeader Then sw.WriteLine(sHeader)
        iCount = 0
        sLine = sr.ReadLine
        Do Until sLine Is Nothing
            ' The position check keeps the final part open once reached, so it absorbs every
            ' remaining line whatever iLinesPerFile is.
            If iCount = iLinesPerFile AndAlso iPosition < iFilesSplit Then
                sw.Close()
                iPosition += 1
                System.Windows.Forms.Application.DoEvents()
                iCount = 0
                sw = New StreamWriter(s_ChopFileNameExtension(sSourceFile) & "_" & CStr(iPosition) & ".txt")
                If bUseHeader Then sw.WriteLine(sHeader)
            End If
            sw.WriteLine(sLine)
            iCount += 1
            sLine = sr.ReadLine
        Loop
        sr.Close()
        sw.Close()

    End Sub

End Module
