' Filters, splits and merges tab-delimited text files by the values in chosen columns, and orders
' lists of file names by a date. Every routine indexes a key column into parallel arrays (sort,
' node, count) through i_GetTriePositionForString or ReadFileAndIndexColumn. A call with True as
' the last argument is treated as a lookup, where a positive result means a hit. A call with False
' is treated as an insert, and a key counts as new when the array size grows. Each line-processing
' routine skips lines that have too few columns for the column it checks. The de-duplicating
' merges write lines as they read them, while the max-value merge and the wide match merge hold
' everything in memory and write at the end.
Option Strict Off
Option Explicit On

Imports Microsoft.VisualBasic.FileIO
Imports System.IO
Imports System.Security.Cryptography
Imports System.Math
Imports System.Windows.Forms

Partial Module TextProcessing

   ''' <summary>
   ''' Indexes column iCol2 of the second file once, then streams the first file. Each line gets an
   ''' exact lookup first, then (unless bExactMatchNeeded) a substring scan against every indexed
   ''' value.
   ''' </summary>
   Sub CopyFile1WhenColsContainFile2(ByRef sSourceFile1 As String, ByRef sSourceFile2 As String, ByVal iCol1 As Integer, ByVal iCol2 As Integer, ByVal bCopyFirstLine As Boolean, ByVal bExactMatchNeeded As Boolean, ByRef sResultsFile As String, ByRef sNoResultsFile As String)
      'Processes a tabbed delimited file being imported,
      'saving each line whose iCol1 matches (or, unless an exact match is needed, contains) an entry in iCol2 of sSourceFile2 to the output file

      Dim iFileCount As Integer

      Dim sLine As String
      Dim sEntries() As String
      Dim sSortArray() As String
      Dim sCleanArray() As String
      Dim iNodeArray() As Integer
      Dim iCountArray() As Integer
      Dim iCleanArraySize As Integer
      Dim iPosition As Integer

      ' The scan below reads sSortArray from slot 1, so the indexed values sit in slots 1 to
      ' iCleanArraySize.
      ReadFileAndIndexColumn(sSourceFile2, iCol2, sSortArray, sCleanArray, iNodeArray, iCountArray, iCleanArraySize, False, False, False, 0, False)

      Dim ioFiles1 As StreamReader = New StreamReader(sSourceFile1)
      Dim ioFilesOut As StreamWriter = New StreamWriter(sResultsFile)
      Dim ioFileNoOut As StreamWriter
      ' The no-results writer exists only when a name is given, and every later write and the
      ' close test the same condition.
      If Not sNoResultsFile = "" Then
         ioFileNoOut = New StreamWriter(sNoResultsFile)
      End If
      sLine = ioFiles1.ReadLine
      ' Only a non-empty first line can be copied as a header; an empty first line falls through
      ' to the loop as data.
      If Not sLine = "" Then
         If bCopyFirstLine = True Then
            ioFilesOut.WriteLine(sLine)
            sLine = ioFiles1.ReadLine
         End If
      End If
      While Not sLine Is Nothing
         sEntries = sLine.Split(ControlChars.Tab)
         ' A line with fewer than iCol1+1 columns is written to neither output, even when a
         ' no-results file is open.
         If UBound(sEntries) >= iCol1 Then
            ' A positive position means the whole column equals one of the indexed values.
            iPosition = i_GetTriePositionForString(sEntries(iCol1), sSortArray, iNodeArray, iCountArray, iCleanArraySize, True)
            If iPosition > 0 Then
               ioFilesOut.WriteLine(sLine)
            Else
               If bExactMatchNeeded Then
                  If Not sNoResultsFile = "" Then
                     ioFileNoOut.WriteLine(sLine)
                  End If
               Else
                  ' Tests each indexed value as a substring of the column, and the first hit
                  ' writes the line. For example, indexed "cat" matches the column "concatenate".
                  ' An empty indexed value would match every line, because IndexOf of an empty
                  ' string returns 0.
                  For iFileCount = 1 To iCleanArraySize
                     If sEntries(iCol1).IndexOf(sSortArray(iFileCount)) >= 0 Then
                        ioFilesOut.WriteLine(sLine)
                        Exit For
                     End If
                  Next iFileCount
                  ' The counter ends at iCleanArraySize+1 only when the loop finishes without Exit
                  ' For, which marks a miss. With nothing indexed the loop never runs and the
                  ' counter is 1, so every line is a miss.
                  If iFileCount = iCleanArraySize + 1 Then
                     If Not sNoResultsFile = "" Then
                        ioFileNoOut.WriteLine(sLine)
                     End If
                  End If
               End If
            End If
         End If

         sLine = ioFiles1.ReadLine
      End While
      ioFiles1.Close()
      ioFilesOut.Close()
      If Not sNoResultsFile = "" Then
         ioFileNoOut.Close()
      End If
   End Sub

   ''' <summary>
   ''' Writes the header to both outputs, then routes each line by whether its iCol1 value, or any
   ''' separated part of it, is found in column iCol2 of the second file.
   ''' </summary>
   Sub SplitFileWhenColsMatch(ByRef sFileToSplit As String, ByRef sSourceFile2 As String, ByVal iCol1 As Integer, ByVal iCol2 As Integer, ByRef sFile1Separator As String, _
         ByVal bTrimColumnsBeforeChecking As Boolean, bIgnoreBlankColumns As Boolean, ByRef sMatchFile As String, ByRef sNoMatchFile As String)
      'General sub to split a whole file into two files, one whose lines match
      'the other whose lines don't match
      'NB File ranges and filtering are ignored

      Dim sLine As String
      Dim sEntries() As String
      Dim sSortArray() As String
      Dim sCleanArray() As String
      Dim iNodeArray() As Integer
      Dim iCountArray() As Integer
      Dim iCleanArraySize As Integer
      Dim i, iPos, j As Integer
      Dim bMultiFields As Boolean = False

      ' The same trim flag is passed when indexing column iCol2 as is used when trimming the
      ' values checked below.
      ReadFileAndIndexColumn(sSourceFile2, iCol2, sSortArray, sCleanArray, iNodeArray, iCountArray, iCleanArraySize, False, bTrimColumnsBeforeChecking, False, 0, False)

      Dim ioFileToSplit As StreamReader = New StreamReader(sFileToSplit)
      Dim ioMatchFile As StreamWriter = New StreamWriter(sMatchFile)
      Dim ioNoMatchFile As StreamWriter = New StreamWriter(sNoMatchFile)

      sLine = ioFileToSplit.ReadLine
      ' A non-empty separator switches on multi-valued checking of column iCol1.
      If Not sFile1Separator = "" Then bMultiFields = True
      ' A non-empty first line is treated as a header and goes to both files. An empty first line
      ' is handled as data.
      If Not sLine = "" Then
         ioMatchFile.WriteLine(sLine)
         ioNoMatchFile.WriteLine(sLine)
         sLine = ioFileToSplit.ReadLine
      End If

      Do Until sLine Is Nothing
         sEntries = sLine.Split(ControlChars.Tab)
         ' Reset for each line, so a line whose values are all skipped as blank ends up in the
         ' no-match file.
         iPos = 0

         If UBound(sEntries) >= iCol1 Then
            ' The column is split only when the separator actually occurs in it, and the split
            ' uses the first character of sFile1Separator. Otherwise the whole column is looked
            ' up.
            If bMultiFields = True AndAlso sEntries(iCol1).IndexOf(sFile1Separator) >= 0 Then
               ' sCleanArray is reused as scratch space here. The lookups read only sSortArray and
               ' the node and count arrays, so overwriting it leaves the index intact.
               sCleanArray = sEntries(iCol1).Split(CType(sFile1Separator, Char))
               For j = 0 To UBound(sCleanArray)
                  If bTrimColumnsBeforeChecking Then
                     sCleanArray(j) = sCleanArray(j).Trim()
                  End If
                  ' With bIgnoreBlankColumns set, blank parts are skipped. For example, "a;;b"
                  ' split on ";" checks only "a" and "b"; without the flag the empty middle part
                  ' is looked up too.
                  If Not bIgnoreBlankColumns Or sCleanArray(j) <> "" Then
                     iPos = i_GetTriePositionForString(sCleanArray(j), sSortArray, iNodeArray, iCountArray, iCleanArraySize, True)
                     ' The first part found decides the match, and the remaining parts are not
                     ' checked.
                     If iPos > 0 Then Exit For
                  End If
               Next j
            Else
               If bTrimColumnsBeforeChecking Then
                  sEntries(iCol1) = sEntries(iCol1).Trim()
               End If
               If Not bIgnoreBlankColumns Or sEntries(iCol1) <> "" Then
                  iPos = i_GetTriePositionForString(sEntries(iCol1), sSortArray, iNodeArray, iCountArray, iCleanArraySize, True)
               End If
            End If
            ' Only lines with at least iCol1+1 columns get here, so shorter lines appear in
            ' neither output.
            If iPos > 0 Then
               ioMatchFile.WriteLine(sLine)
            Else
               ioNoMatchFile.WriteLine(sLine)
            End If
         End If
         sLine = ioFileToSplit.ReadLine
      Loop
      ioFileToSplit.Close()
      ioMatchFile.Close()
      ioNoMatchFile.Close()
   End Sub

   ''' <summary>
   ''' Has no header handling and no no-match output, so the first line is copied only if its own
   ''' column value is in the index.
   ''' </summary>
   Sub CopyFileWhenColsMatch(ByRef sSourceFile1 As String, ByRef sSourceFile2 As String, ByVal iCol1 As Integer, ByVal iCol2 As Integer, ByRef sResultsFile As String)
      'Processes a tabbed delimited file being imported,
      'saving each line whose iCol1 exactly matches iCol2 of sSourceFile2 to the output file

      Dim sLine As String
      Dim sEntries() As String
      Dim sSortArray() As String
      Dim sCleanArray() As String
      Dim iNodeArray() As Integer
      Dim iCountArray() As Integer
      Dim iCleanArraySize As Integer
      Dim iPosition As Integer

      ReadFileAndIndexColumn(sSourceFile2, iCol2, sSortArray, sCleanArray, iNodeArray, iCountArray, iCleanArraySize, False, False, False, 0, False)

      Dim ioFiles1 As StreamReader = New StreamReader(sSourceFile1)
      Dim ioFilesOut As StreamWriter = New StreamWriter(sResultsFile)

      sLine = ioFiles1.ReadLine
      While Not sLine Is Nothing
         sEntries = sLine.Split(ControlChars.Tab)
         If UBound(sEntries) >= iCol1 Then
            iPosition = i_GetTriePositionForString(sEntries(iCol1), sSortArray, iNodeArray, iCountArray, iCleanArraySize, True)
            If iPosition > 0 Then ioFilesOut.WriteLine(sLine)
         End If
         sLine = ioFiles1.ReadLine
      End While
      ioFiles1.Close()
      ioFilesOut.Close()
   End Sub

   ''' <summary>
   ''' Cancel, or a column reply that isn't a number from 1 up, returns iCheckCol as -1 without
   ''' asking the rest.
   ''' </summary>
   Public Sub SetSplitFileBasedOnColNOptions(ByRef sFilename As String, ByRef iCheckCol As Integer, ByRef sMatchText As String, ByRef bSaveAsUTF8 As Boolean, _
         ByRef bCopyHeader As Boolean, ByRef bToLower As Boolean, ByRef bMatchWholeColumn As Boolean)
      '6.5.07

      iCheckCol = CInt(Val(InputBox("Column to check" & vbCrLf & s_ColumnHeaders(sFilename, 0, 13, 150), , "1")))
      ' Val reads only the leading number of the reply, so "3 cols" gives 3.
      If iCheckCol < 1 Then iCheckCol = -1 : Exit Sub
      ' The default reply is a single space. The reply is stored as typed, and nothing here splits
      ' it on |.
      sMatchText = InputBox("Text to match all or part of column " & iCheckCol & vbCrLf & "Can include multiple queries, separated by |", , " ")
      bMatchWholeColumn = False
      If MsgBox("Only match the whole column rather than part?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
         bMatchWholeColumn = True
      End If
      ' Converted to a zero-based index only after the match prompt has shown the number as typed;
      ' for example, 3 becomes 2.
      iCheckCol = iCheckCol - 1
      ' Each flag is set to False before its question, so any answer other than Yes leaves it
      ' False.
      bSaveAsUTF8 = False
      If MsgBox("Save as UTF8?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
         bSaveAsUTF8 = True
      End If

      bCopyHeader = False
      If MsgBox("Copy first line (headings) to both files?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
         bCopyHeader = True
      End If
      bToLower = False
      If MsgBox("Convert to lower case before comparing text?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
         bToLower = True
      End If

   End Sub

   ''' <summary>
   ''' Reads files 0 to UBound(sInputFile) and keeps, for each distinct iColMain value, the line
   ''' with the largest Val of iColSecond. Everything is held in memory until the end.
   ''' </summary>
   Public Sub MergeTextFilesExceptColumnDuplicateSaveMaxM(ByRef sInputFile() As String, ByVal iColMain As Integer, ByVal iColSecond As Integer, sSaveFile As String, ByRef frmForm As Search)
      'Reads a list of text files and saves all lines except lines with duplicates in column iCol
      'If col iColMain matches an already recorded value, the iColSecond values of the two records compared, and the lower is rejected
      'Assumes that each file contains a header, and saves just one header

      Dim iFileCount, i, iCurrentPointer, iTriePosition As Integer
      Dim sLine As String
      Dim sEntries() As String
      Dim ioFileOut As StreamWriter
      Dim ioFileIn As StreamReader
      ' The parallel arrays start at 500001 elements and are doubled together when full.
      Dim iMaxArraySize As Integer = 500000
      ' iCol is the larger of the two columns, so the column-count check guarantees both exist.
      Dim iCol As Integer = iColMain
      If iColSecond > iColMain Then iCol = iColSecond
      Dim sSortArray(iMaxArraySize) As String
      Dim sLineArray(iMaxArraySize) As String
      Dim iNodeArray(iMaxArraySize) As Integer
      Dim iCountArray(iMaxArraySize) As Integer
      Dim iArraySize As Integer
      Dim sngSortArray(iMaxArraySize) As Double
      Dim sngMainVal As Double

      For iFileCount = 0 To UBound(sInputFile)
         ioFileIn = New StreamReader(sInputFile(iFileCount))
         frmForm.Text = "Adding file " & sInputFile(iFileCount)
         Application.DoEvents()
         sLine = ioFileIn.ReadLine
         Do Until sLine Is Nothing
            If Not sLine = "" Then
               sEntries = sLine.Split(ControlChars.Tab)
               If UBound(sEntries) >= iCol Then
                  ' Output reads slots 1 to iArraySize, so a new key takes slot iArraySize+1.
                  ' Doubling when the two are equal keeps that slot in bounds; for example, 500000
                  ' grows to 1000000.
                  If iArraySize = iMaxArraySize Then
                     iMaxArraySize = iMaxArraySize * 2
                     ReDim Preserve sSortArray(iMaxArraySize)
                     ReDim Preserve sLineArray(iMaxArraySize)
                     ReDim Preserve iNodeArray(iMaxArraySize)
                     ReDim Preserve iCountArray(iMaxArraySize)
                     ReDim Preserve sngSortArray(iMaxArraySize)
                  End If
                  ' The size is saved before the call, so growth afterwards shows the key was new.
                  iCurrentPointer = iArraySize
                  Try
                     ' Val returns 0 for text such as a heading. A heading row is simply another
                     ' key, and repeated identical headings keep the first, since 0 is not greater
                     ' than 0.
                     sngMainVal = Val(sEntries(iColSecond))
                  Catch ex As Exception

                  End Try
                  iTriePosition = i_GetTriePositionForString(sEntries(iColMain), sSortArray, iNodeArray, iCountArray, iArraySize, False)
                  ' A new key always stores its line. An existing key is replaced only by a
                  ' strictly larger value, so for values 5, 7 and 7 the line with the first 7 is
                  ' kept.
                  If iCurrentPointer < iArraySize OrElse sngMainVal > sngSortArray(iTriePosition) Then
                     sLineArray(iTriePosition) = sLine
                     sngSortArray(iTriePosition) = sngMainVal
                  End If
               End If
            End If
            sLine = ioFileIn.ReadLine
         Loop
         ioFileIn.Close()
      Next iFileCount

      ' Written only after every input is read, in slot order from 1. Slot 0 is never written.
      ioFileOut = New StreamWriter(sSaveFile, False)
      For i = 1 To iArraySize
         ioFileOut.WriteLine(sLineArray(i))
      Next i
      ioFileOut.Close()
   End Sub

   ''' <summary>
   ''' Files are read from index 1 to iFileCount, so element 0 of sInputFile is not used. The first
   ''' line for each pair of column values is written as soon as it is read.
   ''' </summary>
   Public Sub MergeTextFilesExceptTwoColumnsBothDuplicate(ByRef sInputFile() As String, ByVal iFileCount As Integer, ByVal iCol1 As Integer, ByVal iCol2 As Integer, ByVal sSaveFile As String, ByRef frmForm As Search)
      'Reads a list of text files and saves all lines except lines with duplicate cols iCol1 and iCol2
      'Assumes that each file contains a header, and saves just one header

      Dim iFileNumber, iTriePosition, iSortCycles As Integer
      Dim sLine As String
      Dim sEntries() As String
      Dim ioFile As StreamWriter
      Dim srFile As StreamReader
      Dim iMaxArraySize As Integer = 500000
      Dim iCol As Integer
      ' iCol is the larger column, so the check below guarantees both columns exist.
      If iCol1 > iCol2 Then
         iCol = iCol1
      Else
         iCol = iCol2
      End If
      Dim sSortArray(iMaxArraySize) As String
      Dim iNodeArray(iMaxArraySize) As Integer
      Dim iCountArray(iMaxArraySize) As Integer
      Dim iArraySize As Integer

      ioFile = New StreamWriter(sSaveFile, False)
      For iFileNumber = 1 To iFileCount
         frmForm.Text = "Adding file " & sInputFile(iFileNumber)
         Application.DoEvents()
         srFile = New StreamReader(sInputFile(iFileNumber))
         sLine = srFile.ReadLine
         Do Until sLine Is Nothing
            If Not sLine = "" Then
               sEntries = sLine.Split(ControlChars.Tab)
               If UBound(sEntries) >= iCol Then

                  If iArraySize = iMaxArraySize Then
                     iMaxArraySize = iMaxArraySize * 2
                     ReDim Preserve sSortArray(iMaxArraySize)
                     ReDim Preserve iNodeArray(iMaxArraySize)
                     ReDim Preserve iCountArray(iMaxArraySize)
                  End If
                  iSortCycles = iArraySize
                  ' Fields come from splitting on tabs and so hold no tabs, which makes the joined
                  ' key unambiguous: ("ab","c") gives "ab<tab>c" and ("a","bc") gives "a<tab>bc".
                  iTriePosition = i_GetTriePositionForString(sEntries(iCol1) & ControlChars.Tab & sEntries(iCol2), sSortArray, iNodeArray, iCountArray, iArraySize, False)
                  ' A later file's header is dropped only if its two heading values equal those
                  ' already seen. A header with different values is kept as data.
                  If iSortCycles < iArraySize Then ioFile.WriteLine(sLine) 'output the first, reject subsequent occurences
               End If
            End If
            sLine = srFile.ReadLine
         Loop
         srFile.Close()
      Next iFileNumber

      ioFile.Close()
   End Sub

   ''' <summary>
   ''' Works the same way as the two-column version, with a key joined from three columns. Files are
   ''' read from index 1 to iFileCount.
   ''' </summary>
   Public Sub MergeTextFilesExceptThreeColumnsAllDuplicate(ByRef sInputFile() As String, ByVal iFileCount As Integer, ByVal iCol1 As Integer, ByVal iCol2 As Integer, ByVal iCol3 As Integer, ByVal sSaveFile As String, ByRef frmSearch As Search)
      'Reads a list of text files and saves all lines except lines with duplicate cols iCol1, iCol2 and iCol3
      'Assumes that each file contains a header, and saves just one header

      Dim iFileNumber, iTriePosition, iSortCycles As Integer
      Dim sLine As String
      Dim sEntries() As String
      Dim ioFile As StreamWriter
      Dim srFile As StreamReader
      Dim iMaxArraySize As Integer = 500000
      Dim iCol As Integer
      If iCol1 > iCol2 Then
         iCol = iCol1
      Else
         iCol = iCol2
      End If
      ' iCol becomes the largest of the three columns, so one check covers them all.
      If iCol3 > iCol Then iCol = iCol3
      Dim sSortArray(iMaxArraySize) As String
      Dim iNodeArray(iMaxArraySize) As Integer
      Dim iCountArray(iMaxArraySize) As Integer
      Dim iArraySize As Integer

      ioFile = New StreamWriter(sSaveFile, False)
      For iFileNumber = 1 To iFileCount
         frmSearch.Text = "Adding file " & sInputFile(iFileNumber)
         Application.DoEvents()
         srFile = New StreamReader(sInputFile(iFileNumber))
         sLine = srFile.ReadLine
         Do Until sLine Is Nothing
            If Not sLine = "" Then
               sEntries = sLine.Split(ControlChars.Tab)
               If UBound(sEntries) >= iCol Then
                  If iArraySize = iMaxArraySize Then
                     iMaxArraySize = iMaxArraySize * 2
                     ReDim Preserve sSortArray(iMaxArraySize)
                     ReDim Preserve iNodeArray(iMaxArraySize)
                     ReDim Preserve iCountArray(iMaxArraySize)
                  End If
                  iSortCycles = iArraySize
                  ' Tab joins keep the three fields distinct, since no field can contain a tab.
                  iTriePosition = i_GetTriePositionForString(sEntries(iCol1) & ControlChars.Tab & sEntries(iCol2) & ControlChars.Tab & sEntries(iCol3), sSortArray, iNodeArray, iCountArray, iArraySize, False)
                  If iSortCycles < iArraySize Then ioFile.WriteLine(sLine) 'output the first, reject subsequent occurences
               End If
            End If
            sLine = srFile.ReadLine
         Loop
         srFile.Close()
      Next iFileNumber

      ioFile.Close()
   End Sub

   ''' <summary>
   ''' Reads files iFirstFile to iLastFile inclusive, keyed on the zero-based column iColMinus1, and
   ''' writes each line whose key has not been seen before.
   ''' </summary>
   Public Sub MergeTextFilesExceptColumnDuplicate(ByRef sInputFile() As String, ByVal iFirstFile As Integer, ByVal iLastFile As Integer, ByVal iColMinus1 As Integer, ByVal sSaveFile As String, ByRef frmForm As Search)
      'Reads a list of text files and saves all lines except lines with duplicates in column iCol
      'Assumes that each file contains a header, and saves just one header

      Dim iFileCount, i, iCurrentPointer, iTriePosition As Integer
      Dim sLine As String
      Dim sEntries() As String
      Dim ioFileOut As StreamWriter
      Dim ioFileIn As StreamReader
      Dim iMaxArraySize As Integer = 500000
      Dim sSortArray(iMaxArraySize) As String
      Dim iNodeArray(iMaxArraySize) As Integer
      Dim iCountArray(iMaxArraySize) As Integer
      Dim iArraySize As Integer

      ioFileOut = New StreamWriter(sSaveFile, False)
      For iFileCount = iFirstFile To iLastFile
         frmForm.Text = "Adding file " & sInputFile(iFileCount)
         Application.DoEvents()
         ioFileIn = New StreamReader(sInputFile(iFileCount))
         sLine = ioFileIn.ReadLine
         Do Until sLine Is Nothing
            If Not sLine = "" Then
               sEntries = sLine.Split(ControlChars.Tab)
               If UBound(sEntries) >= iColMinus1 Then
                  If iArraySize = iMaxArraySize Then
                     iMaxArraySize = iMaxArraySize * 2
                     ReDim Preserve sSortArray(iMaxArraySize)
                     ReDim Preserve iNodeArray(iMaxArraySize)
                     ReDim Preserve iCountArray(iMaxArraySize)
                  End If
                  iCurrentPointer = iArraySize
                  iTriePosition = i_GetTriePositionForString(sEntries(iColMinus1), sSortArray, iNodeArray, iCountArray, iArraySize, False)
                  ' The index is shared across all files, so a key first seen in an earlier file
                  ' suppresses it in every later one.
                  If iCurrentPointer < iArraySize Then ioFileOut.WriteLine(sLine) 'output the first, not the subsequent occurrences
               End If
            End If
            sLine = ioFileIn.ReadLine
         Loop
         ioFileIn.Close()
      Next iFileCount

      ioFileOut.Close()
   End Sub

   ''' <summary>
   ''' Both files share one index, so a line in the second file whose key already appeared in the
   ''' first is dropped.
   ''' </summary>
   Sub Merge2TextFilesExceptWhenColumnDuplicate(ByRef sFile1 As String, ByRef sFile2 As String, ByVal iCheckCol As Integer, ByVal bSkipSecondHeader As Boolean, ByVal sSaveFile As String)
      'Reads a list of text files and saves all lines except lines with duplicates in column iCol
      'Assumes that each file contains a header, and saves just one header

      Dim i, iCurrentPointer, iTriePosition As Integer
      Dim sLine As String
      Dim sEntries() As String
      Dim ioFileOut As StreamWriter
      Dim ioFileIn As StreamReader
      Dim iMaxArraySize As Integer = 500000
      Dim sSortArray(iMaxArraySize) As String
      Dim iNodeArray(iMaxArraySize) As Integer
      Dim iCountArray(iMaxArraySize) As Integer
      Dim iArraySize As Integer

      ioFileOut = New StreamWriter(sSaveFile, False)
      ioFileIn = New StreamReader(sFile1)
      sLine = ioFileIn.ReadLine
      Do Until sLine Is Nothing
         If Not sLine = "" Then
            sEntries = sLine.Split(ControlChars.Tab)
            If UBound(sEntries) >= iCheckCol Then
               If iArraySize = iMaxArraySize Then
                  iMaxArraySize = iMaxArraySize * 2
                  ReDim Preserve sSortArray(iMaxArraySize)
                  ReDim Preserve iNodeArray(iMaxArraySize)
                  ReDim Preserve iCountArray(iMaxArraySize)
               End If
               iCurrentPointer = iArraySize
               iTriePosition = i_GetTriePositionForString(sEntries(iCheckCol), sSortArray, iNodeArray, iCountArray, iArraySize, False)
               If iCurrentPointer < iArraySize Then ioFileOut.WriteLine(sLine) 'output the first, not the subsequent occurrences
            End If
         End If
         sLine = ioFileIn.ReadLine
      Loop
      ioFileIn.Close()
      Application.DoEvents()

      ioFileIn = New StreamReader(sFile2)
      sLine = ioFileIn.ReadLine
      ' The check stops an empty second file from being read past its end. When bSkipSecondHeader
      ' is set, the second header is dropped outright; otherwise it is kept only if its key value
      ' is new.
      If Not sLine Is Nothing Then
         If bSkipSecondHeader = True Then
            sLine = ioFileIn.ReadLine
         End If
      End If
      Do Until sLine Is Nothing
         If Not sLine = "" Then
            sEntries = sLine.Split(ControlChars.Tab)
            If UBound(sEntries) >= iCheckCol Then
               If iArraySize = iMaxArraySize Then
                  iMaxArraySize = iMaxArraySize * 2
                  ReDim Preserve sSortArray(iMaxArraySize)
                  ReDim Preserve iNodeArray(iMaxArraySize)
                  ReDim Preserve iCountArray(iMaxArraySize)
               End If
               iCurrentPointer = iArraySize
               iTriePosition = i_GetTriePositionForString(sEntries(iCheckCol), sSortArray, iNodeArray, iCountArray, iArraySize, False)
               If iCurrentPointer < iArraySize Then ioFileOut.WriteLine(sLine) 'output the first, not the subsequent occurrences
            End If
         End If
         sLine = ioFileIn.ReadLine
      Loop
      ioFileIn.Close()

      ioFileOut.Close()
   End Sub

   ''' <summary>
   ''' Builds one wide row per distinct iMatchCol value: the key, then each file's line for that key
   ''' side by side.
   ''' </summary>
   Sub MergeTextFileMatchColSaveAllCols(ByRef sFiles() As String, ByVal iMatchCol As Integer, ByRef sSaveFile As String)
      'Note that duplicates are saved to the last file, so that the final properties of a record will come from the last file, and earlier properties be lost 
      'Merges lines in files where col iMatchCol contains the same text

      If UBound(sFiles) < 1 Then Exit Sub
      Dim sHeaders(UBound(sFiles)) As String
      Dim iLineCount As Integer = i_CountLinesInLongestFile(sFiles)
      ' Capacity is (lines counted in the longest file + 1) times the file count, e.g. 99 lines and
      ' 3 files give 300 slots, room for every line of every file being a distinct key.
      Dim iPossibleLines As Integer = (iLineCount + 1) * (UBound(sFiles) + 1)
      Dim sSortArray(iPossibleLines) As String
      Dim sSaveArray(UBound(sFiles), iPossibleLines) As String
      Dim iNodeArray(iPossibleLines) As Integer
      Dim iCountArray(iPossibleLines) As Integer
      Dim iLineCount2, iFileCount, iTriePosition As Integer
      Dim sLine As String
      Dim sEntries() As String
      Dim ioFileIn As StreamReader
      Dim iArraySize As Integer
      Dim iCols() As String
      Dim sDuplicateList As String
      Dim iCol As Integer
      Dim ioFileOut As StreamWriter

      For iFileCount = 0 To UBound(sFiles)
         ioFileIn = New StreamReader(sFiles(iFileCount))
         ' Each file's first line is kept as its header and is never indexed.
         sHeaders(iFileCount) = ioFileIn.ReadLine
         sLine = ioFileIn.ReadLine
         Do Until sLine Is Nothing
            sEntries = sLine.Split(ControlChars.Tab)
            If UBound(sEntries) >= iMatchCol Then
               ' Each file has its own row in sSaveArray, so lines from different files with the
               ' same key sit side by side. Within one file, a later line with the same key
               ' overwrites the earlier one.
               sSaveArray(iFileCount, i_GetTriePositionForString(sEntries(iMatchCol), sSortArray, iNodeArray, iCountArray, iArraySize, False)) = sLine
            End If
            sLine = ioFileIn.ReadLine
         Loop
         ioFileIn.Close()
      Next iFileCount

      ' The filler for missing lines is built from file 0's header columns, each blanked, so its
      ' width follows file 0.
      iCols = sHeaders(0).Split(ControlChars.Tab)
      For iCol = 0 To UBound(iCols)
         iCols(iCol) = ""
      Next iCol
      sDuplicateList = s_MakeTabbedListOfArrayValues(iCols, UBound(iCols))

      ioFileOut = New StreamWriter(sSaveFile)
      ' Writes two header rows: "File" followed by each file's name, then "Match" followed by each
      ' file's header.
      ioFileOut.Write("File")
      For iFileCount = 0 To UBound(sFiles)
         ioFileOut.Write(ControlChars.Tab & s_ListOfDuplicateValues(s_FileNameOfFileWithoutExtension(sFiles(iFileCount)), ControlChars.Tab, UBound(iCols) + 1))
      Next iFileCount
      ioFileOut.WriteLine()
      ioFileOut.Write("Match")
      For iFileCount = 0 To UBound(sFiles)
         ioFileOut.Write(ControlChars.Tab & sHeaders(iFileCount))
      Next iFileCount
      ioFileOut.WriteLine()
      ' For example, with two files of three columns each, a row has the key plus six columns.
      For iLineCount = 1 To iArraySize
         ioFileOut.Write(sSortArray(iLineCount))
         For iFileCount = 0 To UBound(sFiles)
            ' An empty slot means that file had no line for this key, so the blank filler keeps
            ' the columns aligned.
            If sSaveArray(iFileCount, iLineCount) = "" Then
               ioFileOut.Write(ControlChars.Tab & sDuplicateList)
            Else
               ioFileOut.Write(ControlChars.Tab & sSaveArray(iFileCount, iLineCount))
            End If
         Next iFileCount
         ioFileOut.WriteLine()
      Next iLineCount
      ioFileOut.Close()
   End Sub

   Sub MergeTextFileMatchColSaveAllCols(ByRef sFolder As String, ByVal iMatchCol As Integer, ByRef sSaveFile As String)
      ' Only *.txt files directly in the folder are read. GetFiles does not guarantee an order, so
      ' the order of the file columns follows whatever it returns.
      Dim sFiles() As String = Directory.GetFiles(sFolder, "*.txt")
      MergeTextFileMatchColSaveAllCols(sFiles, iMatchCol, sSaveFile)
   End Sub

   ''' <summary>
   ''' iIndex must already have room for UBound(sFiles)+1 entries. It is filled with 0, 1, 2 and so
   ''' on before any sorting.
   ''' </summary>
   Public Sub SortFilenamesContainingDates(ByRef sFiles() As String, ByRef iIndex() As Integer)
      'Sorts multiple query log files so that their extract dates are in order
      'The extract date is assumed to be the last files extracted before the string "nodup.txt"

      Dim dQDHash() As Double
      Dim iCount As Integer

      For iCount = 0 To UBound(sFiles)
         iIndex(iCount) = iCount
      Next
      ' With fewer than two files, the identity order is returned unchanged.
      If UBound(sFiles) < 1 Then Exit Sub

      ReDim dQDHash(UBound(sFiles))
      For iCount = 0 To UBound(sFiles)
         dQDHash(iCount) = f_DateHashOfQueryDimFilename(sFiles(iCount))
      Next iCount
      ' Passes the hashes with the index array to QuickSortDoubleViaIndex over the full range.
      QuickSortDoubleViaIndex(dQDHash, iIndex, 0, UBound(sFiles))
   End Sub

   ''' <summary>
   ''' Orders the files by File.GetLastWriteTime, their last-modified time.
   ''' </summary>
   Public Sub SortFilenamesByCreationDate(ByRef sFiles() As String, ByRef iIndex() As Integer)
      'Sorts multiple query log files so that their extract dates are in order

      Dim iCreateDate() As Date
      Dim iCount As Integer

      For iCount = 0 To UBound(sFiles)
         iIndex(iCount) = iCount
      Next
      ' With fewer than two files, iIndex keeps its identity order.
      If UBound(sFiles) < 1 Then Exit Sub

      ReDim iCreateDate(UBound(sFiles))
      For iCount = 0 To UBound(sFiles)
         iCreateDate(iCount) = File.GetLastWriteTime(sFiles(iCount))
      Next iCount
      QuickSortDateViaIndex(iCreateDate, iIndex, 0, UBound(sFiles))
   End Sub

   Private Function f_DateHashOfQueryDimFilename(ByRef sFilename As String) As Double
      'Extracts an integer 'hash' of the year, month and day from a statistics file name
      'The extract date is assumed to be the last files extracted before the string "nodup.txt"

      Dim iPosition, iNodup As Integer
      Dim sEntries() As String

      ' The marker "queryDim " is 9 characters long, which is why 9 is added below. The capital
      ' form is tried only when the lower-case form is absent.
      iPosition = sFilename.IndexOf("queryDim ")
      If iPosition < 0 Then
         iPosition = sFilename.IndexOf("QueryDim ")
      End If
      ' The check needs a position above 0, so a name that starts with the marker gets 0.
      If iPosition > 0 Then
         iPosition = iPosition + 9
         ' The search for "Nodup" is case-sensitive and begins after the marker.
         iNodup = sFilename.IndexOf("Nodup", iPosition)
         If iNodup > 0 Then
            sEntries = sFilename.Substring(iPosition, iNodup - iPosition).Split(CChar(" "))
            ' The text between the marker and Nodup must split into exactly three parts. A
            ' trailing space, as in "15 03 2007 ", adds an empty fourth part and the result is 0.
            If UBound(sEntries) = 2 Then
               Try
                  ' Parts "15", "03" and "2007" give 2007 + 0.03 + 0.00015 = 2007.03015. This
                  ' orders by the third part, then the second, then the first, as long as the
                  ' second stays below 100 and the first below 1000.
                  f_DateHashOfQueryDimFilename = Val(sEntries(2)) + Val(sEntries(1)) / 100 + Val(sEntries(0)) / 100000
               Catch ex As Exception
                  f_DateHashOfQueryDimFilename = 0
               End Try
               Exit Function
            End If
         End If
      End If
      ' Every name without the expected pattern gets the same value, 0.
      f_DateHashOfQueryDimFilename = 0
   End Function

   Public Function s_StripQueryDimFilenames(ByRef sFilename As String) As String
      'Extracts the key part of a statistics file name
      'The extract date is assumed to be the last files extracted before the string "nodup.txt"

      Dim iPosition, iNodup As Integer

      iPosition = sFilename.IndexOf("queryDim ")
      If iPosition < 0 Then
         iPosition = sFilename.IndexOf("QueryDim ")
      End If
      If iPosition > 0 Then
         iPosition = iPosition + 9
         iNodup = sFilename.IndexOf("Nodup", iPosition)
         If iNodup > 0 Then
            ' Returns the raw text between the marker and Nodup, spaces included.
            Return sFilename.Substring(iPosition, iNodup - iPosition)
         End If
      End If
      ' Names without the pattern fall back to s_ChopFileNameExtension applied to
      ' s_FileNameOfFile.
      Return s_ChopFileNameExtension(s_FileNameOfFile(sFilename))
   End Function

End Module
