' Counts how often word n-grams occur, either in one tab-separated column of text files or in
' single texts passed in by callers, and writes the result as a frequency table or as libSVM-style
' id:count lines. Text first goes through PunctuationToColonAndDeleteUnderscore, which turns
' sentence breaks into ":". It is then split at ":" into segments, and ListWordsInLine splits each
' segment into words, so no n-gram ever spans a segment. Each n-gram is looked up in a trie held
' in the parallel arrays sTerm, iTermLessPtr, iTermMorePtr and iTermFreq plus iTermCount. The
' caller owns these and passes them by reference, so counts carry over between files or texts and
' the arrays can be doubled in place. File counting adds one per occurrence and ends in
' i_PrintTermFreqTable, while the per-text routines first list trie positions through
' NgramsReadTextIntoFrequencyArrayAndListIds and then either count each distinct n-gram once per
' text or write id:count pairs.
Option Strict Off
Option Explicit On

Partial Module modBasicFileOperations
    ''' <summary>
    ''' Counts n-grams in the chosen column over every *.txt file found directly in sInputFolder and
    ''' writes one combined table to sSaveFile; GetFiles without a search option does not look in
    ''' subfolders.
    ''' </summary>
    Public Sub CountFreqOfNgramsInColNFolder(ByRef sInputFolder As String, ByVal iColToUse As Integer, ByVal iNgramLength As Integer, ByVal bConvertToLowerCase As Boolean, ByVal bFirstLineIsHeader As Boolean, ByVal iMinNgramFreqToSave As Integer, ByRef sSaveFile As String, ByRef frmSearch As Search)
        Dim sInputFiles() As String = System.IO.Directory.GetFiles(sInputFolder, "*.txt")
        ' UBound of an empty array is -1, so a folder without .txt files returns here and no
        ' output file is created.
        If UBound(sInputFiles) < 0 Then Return
        i_CountFreqOfNgramsInColNAllFiles(sInputFiles, iColToUse, iNgramLength, bConvertToLowerCase, bFirstLineIsHeader, iMinNgramFreqToSave, sSaveFile, frmSearch)
    End Sub

    ''' <summary>
    ''' One set of trie arrays is shared by all files, so a term met in several files gets a single
    ''' row whose count is the sum over those files; returns the greatest frequency reported by
    ''' i_PrintTermFreqTable, or 0 when nothing was counted.
    ''' </summary>
    Private Function i_CountFreqOfNgramsInColNAllFiles(ByRef sInputFiles() As String, ByVal iColToUse As Integer, ByVal iNgramLength As Integer, ByVal bConvertToLowerCase As Boolean, ByVal bFirstLineIsHeader As Boolean, ByVal iMinNgramFreqToSave As Integer, ByRef sSaveFile As String, ByRef frmSearch As Search) As Integer
        '25.04.2019: created from CountFreqOfNgramsInColN by converting the first parameter to array
        Dim iMaxWordsInPhrase As Integer = 1000
        ' Initial capacity of 1,000,001 slots (0 to 1000000);
        ' NgramsReadIntoFrequencyArrayAndCleanCols doubles the four arrays when the term count
        ' reaches this value and updates it through ByRef.
        Dim iMaxTermsTotal As Integer = 1000000
        Dim sTerm(iMaxTermsTotal) As String
        Dim iTermLessPtr(iMaxTermsTotal) As Integer
        Dim iTermMorePtr(iMaxTermsTotal) As Integer
        Dim iTermFreq(iMaxTermsTotal) As Integer
        Dim iTermCount, iTextFile As Integer

        For iTextFile = 0 To UBound(sInputFiles)
            ' Progress appears in the form caption as "2/5: " followed by the path; DoEvents lets
            ' the window repaint during the long loop.
            frmSearch.Text = (iTextFile + 1) & "/" & (UBound(sInputFiles) + 1) & ": " & sInputFiles(iTextFile)
            System.Windows.Forms.Application.DoEvents()
            NgramsReadIntoFrequencyArrayAndCleanCols(sInputFiles(iTextFile), iColToUse, iNgramLength, bConvertToLowerCase, bFirstLineIsHeader, iMaxWordsInPhrase, sTerm, iTermLessPtr, iTermMorePtr, iTermFreq, iTermCount, iMaxTermsTotal)
        Next iTextFile
        ' Rows with a total frequency below iMinNgramFreqToSave are left out of the file, but they
        ' still took part in the counting.
        Return i_PrintTermFreqTable(sTerm, iTermFreq, iTermCount, iMinNgramFreqToSave, sSaveFile)

    End Function

    ''' <summary>
    ''' Single-file variant with its own fresh arrays; the minimum of 1 passed to the printer leaves
    ''' out only terms whose count is 0.
    ''' </summary>
    Public Sub CountFreqOfNgramsInColN(ByRef sInputFile As String, ByVal iColToUse As Integer, ByVal iNgramLength As Integer, ByVal bConvertToLowerCase As Boolean, ByVal bFirstLineIsHeader As Boolean, ByRef sSaveFile As String, ByRef frmSearch As Search)
        '31.08.2018: Removed unused code
        Dim iMaxWordsInPhrase As Integer = 1000
        Dim iMaxTermsTotal As Integer = 1000000
        Dim sTerm(iMaxTermsTotal) As String
        Dim iTermLessPtr(iMaxTermsTotal) As Integer
        Dim iTermMorePtr(iMaxTermsTotal) As Integer
        Dim iTermFreq(iMaxTermsTotal) As Integer
        Dim iTermCount As Integer

        NgramsReadIntoFrequencyArrayAndCleanCols(sInputFile, iColToUse, iNgramLength, bConvertToLowerCase, bFirstLineIsHeader, iMaxWordsInPhrase, sTerm, iTermLessPtr, iTermMorePtr, iTermFreq, iTermCount, iMaxTermsTotal)
        i_PrintTermFreqTable(sTerm, iTermFreq, iTermCount, 1, sSaveFile)

    End Sub

    ''' <summary>
    ''' Underscores become spaces first, so "a_-_b" turns into "a - b" and then into "a:b"; a hyphen
    ''' without spaces around it stays and is kept inside words by ListWordsInLine. The IndexOf
    ''' tests only skip Replace when the character is absent and do not change the result; sText is
    ''' changed in place.
    ''' </summary>
    Public Sub PunctuationToColonAndDeleteUnderscore(ByRef sText As String)
        '30.01.2019: separated from NgramsReadTextIntoFrequencyArrayAndListIds()
        'otherwise any change needs to be inserted into two places.
        If Not sText.IndexOf("_") < 0 Then sText = sText.Replace("_", " ")
        If Not sText.IndexOf(".") < 0 Then sText = sText.Replace(".", ":")
        If Not sText.IndexOf(";") < 0 Then sText = sText.Replace(";", ":")
        If Not sText.IndexOf(" - ") < 0 Then sText = sText.Replace(" - ", ":")
    End Sub

    ''' <summary>
    ''' Reads one file line by line and adds one to the frequency of every n-gram of exactly
    ''' iNgramLength words in the chosen column. The trie arrays, iTermCount and iMaxTerms belong to
    ''' the caller and keep their contents between calls, which is how the folder variant sums over
    ''' files; iMaxWords may also be raised in place by ListWordsInLine.
    ''' </summary>
    Public Sub NgramsReadIntoFrequencyArrayAndCleanCols(ByRef sInputFile As String, ByVal iColToUse As Integer, ByVal iNgramLength As Integer, ByVal bConvertToLowerCase As Boolean, ByVal bFirstLineIsHeader As Boolean, ByRef iMaxWords As Integer, ByRef sTerm() As String, ByRef iTermLessPtr() As Integer, ByRef iTermMorePtr() As Integer, ByRef iTermFreq() As Integer, ByRef iTermCount As Integer, ByRef iMaxTerms As Integer)
        '05.02.2019: added arguments iTermLessPtr, iTermMorePtr
        '04.02.2019: separated crucial n-gram reading part from Ngrams...AndCleanCols
        '31.08.2018: added optional cleaning of columns containing WoS or Scopus data
        Dim sLine As String
        Dim sColsInLine() As String
        Dim iWordCountInLine As Integer
        Dim iNgramStart As Integer
        Dim sNgram As String
        ' Words are stored from index 1 upward; slot 0 stays unused.
        Dim sWordsInLine(iMaxWords) As String
        Dim i, iTerm, iFirstLine As Integer

        Dim sr1 As New System.IO.StreamReader(sInputFile)
        '---------------------------------------------------------------
        sLine = sr1.ReadLine()
        ' The header is skipped only when the file has a first line; a file holding only a header
        ' leaves sLine as Nothing, so the loop never runs.
        If sLine Is Nothing = False Then
            If bFirstLineIsHeader = True Then sLine = sr1.ReadLine()
        End If

        Do While Not sLine Is Nothing
            iFirstLine = iFirstLine + 1
            '----------------------------------------------------------- 
            If iColToUse > 0 OrElse sLine.IndexOf(vbTab) >= 0 Then
                sColsInLine = sLine.Split(CChar(ControlChars.Tab))
                If UBound(sColsInLine) >= iColToUse Then
                    sLine = sColsInLine(iColToUse)
                Else
                    sLine = ""
                End If
            End If
            ' Only column 11 gets the two WoSandScopus routines applied to its text in place,
            ' before lowercasing and punctuation conversion.
            If iColToUse = 11 Then
                WoSandScopus.RemoveStandardHeadingsFromAbstract(sLine)
                WoSandScopus.RemoveAbstractCopyrightStatement(sLine)
            End If
            '----------------------------------------------------------- 
            If bConvertToLowerCase = True Then sLine = sLine.ToLower()

            PunctuationToColonAndDeleteUnderscore(sLine)

            '-------------------------------------------------------------------------
            '09.10.2014: Bug discovered with Tijuana.VOSviewer.txt.ngram2.txt.ngram3
            '            where in 8 places terms were successfully built (in d8.slit by t2s) 
            '            but not listed in d8.slit.sorted.tabfreqs
            '            because these terms had been cleaned and lost the ":"
            sColsInLine = sLine.Split(CChar(":"))
            ' Each ":"-separated segment is handled on its own; an empty segment yields no words
            ' and so no n-grams.
            For i = 0 To UBound(sColsInLine)
                ListWordsInLine(sColsInLine(i), sWordsInLine, iWordCountInLine, iMaxWords, 0)
                '================================================================================================
                'TERMS
                '================================================================================================
                For iNgramStart = iNgramLength To iWordCountInLine
                    ' Cases 1 to 10 spell out the same single-space join that Case Else builds
                    ' with a loop.
                    Select Case iNgramLength
                        Case 1
                            sNgram = sWordsInLine(iNgramStart)
                        Case 2
                            sNgram = sWordsInLine(iNgramStart - 1) & " " & sWordsInLine(iNgramStart)
                        Case 3
                            sNgram = sWordsInLine(iNgramStart - 2) & " " & sWordsInLine(iNgramStart - 1) & " " & sWordsInLine(iNgramStart)
                        Case 4
                            sNgram = sWordsInLine(iNgramStart - 3) & " " & sWordsInLine(iNgramStart - 2) & " " & sWordsInLine(iNgramStart - 1) & " " & sWordsInLine(iNgramStart)
                        Case 5
                            sNgram = sWordsInLine(iNgramStart - 4) & " " & sWordsInLine(iNgramStart - 3) & " " & sWordsInLine(iNgramStart - 2) & " " & sWordsInLine(iNgramStart - 1) & " " & sWordsInLine(iNgramStart)
                        Case 6
                            sNgram = sWordsInLine(iNgramStart - 5) & " " & sWordsInLine(iNgramStart - 4) & " " & sWordsInLine(iNgramStart - 3) & " " & sWordsInLine(iNgramStart - 2) & " " & sWordsInLine(iNgramStart - 1) & " " & sWordsInLine(iNgramStart)
                        Case 7
                            sNgram = sWordsInLine(iNgramStart - 6) & " " & sWordsInLine(iNgramStart - 5) & " " & sWordsInLine(iNgramStart - 4) & " " & sWordsInLine(iNgramStart - 3) & " " & sWordsInLine(iNgramStart - 2) & " " & sWordsInLine(iNgramStart - 1) & " " & sWordsInLine(iNgramStart)
                        Case 8
                            sNgram = sWordsInLine(iNgramStart - 7) & " " & sWordsInLine(iNgramStart - 6) & " " & sWordsInLine(iNgramStart - 5) & " " & sWordsInLine(iNgramStart - 4) & " " & sWordsInLine(iNgramStart - 3) & " " & sWordsInLine(iNgramStart - 2) & " " & sWordsInLine(iNgramStart - 1) & " " & sWordsInLine(iNgramStart)
                        Case 9
                            sNgram = sWordsInLine(iNgramStart - 8) & " " & sWordsInLine(iNgramStart - 7) & " " & sWordsInLine(iNgramStart - 6) & " " & sWordsInLine(iNgramStart - 5) & " " & sWordsInLine(iNgramStart - 4) & " " & sWordsInLine(iNgramStart - 3) & " " & sWordsInLine(iNgramStart - 2) & " " & sWordsInLine(iNgramStart - 1) & " " & sWordsInLine(iNgramStart)
                        Case 10
                            sNgram = sWordsInLine(iNgramStart - 9) & " " & sWordsInLine(iNgramStart - 8) & " " & sWordsInLine(iNgramStart - 7) & " " & sWordsInLine(iNgramStart - 6) & " " & sWordsInLine(iNgramStart - 5) & " " & sWordsInLine(iNgramStart - 4) & " " & sWordsInLine(iNgramStart - 3) & " " & sWordsInLine(iNgramStart - 2) & " " & sWordsInLine(iNgramStart - 1) & " " & sWordsInLine(iNgramStart)
                        Case Else
                            ' For lengths above 10 the n-gram starts at word iNgramStart -
                            ' iNgramLength + 1 and appends the following words; for length 12 and
                            ' iNgramStart 12 that is words 1 to 12.
                            sNgram = sWordsInLine(iNgramStart - iNgramLength + 1)
                            For iTerm = 2 To iNgramLength
                                sNgram = sNgram & " " & sWordsInLine(iNgramStart - iNgramLength + iTerm)
                            Next iTerm
                    End Select

                    ' Doubling happens before the lookup, so there is always a free slot above
                    ' iTermCount; ReDim Preserve keeps the existing terms and pointers, and
                    ' because the arrays and iMaxTerms are ByRef the caller gets the larger
                    ' arrays.
                    If iTermCount = iMaxTerms Then
                        iMaxTerms = 2 * iMaxTerms
                        ReDim Preserve sTerm(iMaxTerms), iTermLessPtr(iMaxTerms), iTermMorePtr(iMaxTerms), iTermFreq(iMaxTerms)
                    End If

                    ' The trie position returned for sNgram indexes iTermFreq, so every occurrence
                    ' adds one, including repeats within the same line.
                    iTermFreq(Trie.i_GetTriePositionForString(sNgram, sTerm, iTermLessPtr, iTermMorePtr, iTermCount, False)) += 1

                Next iNgramStart
                ' ListWordsInLine appends after the current count, so this reset keeps the next
                ' segment's words from being joined onto this one's.
                iWordCountInLine = 0
            Next i
            '================================================================================================
            sLine = sr1.ReadLine()

        Loop
        sr1.Close()
        '================================================================================================
    End Sub

    ''' <summary>
    ''' Copies the header names for the requested column indexes position by position: header
    ''' "id&lt;tab&gt;title&lt;tab&gt;abstract" with indexes {2,0} gives {"abstract","id"}.
    ''' sClassAndOtherColsNames needs at least as many slots as iClassAndOtherCols, and each index
    ''' must lie within the header; a file without a first line leaves the names untouched.
    ''' </summary>
    Public Sub ColumnNamesFromFile(ByRef sSourceFile As String, ByRef iClassAndOtherCols() As Integer, ByRef sClassAndOtherColsNames() As String)
        Dim sColNames() As String
        Dim sHeader As String = s_FirstLineOfFile(sSourceFile)
        If sHeader Is Nothing Then Return
        sColNames = sHeader.Split(CChar(Chr(9)))
        For i = 0 To UBound(iClassAndOtherCols)
            sClassAndOtherColsNames(i) = sColNames(iClassAndOtherCols(i))
        Next i
    End Sub

    ''' <summary>
    ''' Builds every n-gram of length 1 to iNgramLengthMax from one text and appends the trie
    ''' position of each, duplicates included, to iNewNgramIds. iTermFreq is only enlarged along
    ''' with the other arrays, not incremented, so counting is left to the callers. sText is ByRef
    ''' and comes back lowercased if requested and with its punctuation converted.
    ''' </summary>
    Public Sub NgramsReadTextIntoFrequencyArrayAndListIds(ByRef sText As String, ByVal iNgramLengthMax As Integer, ByVal bConvertToLowerCase As Boolean, ByRef sTextToIndexUnchanged As String, ByRef sTerm() As String, _
                                      ByRef iTermLessPtr() As Integer, ByRef iTermMorePtr() As Integer, ByRef iTermCount As Integer, ByRef iTermFreq() As Integer, ByRef iTermsMax As Integer, _
                                      ByRef iNewNgramIds() As Integer, ByRef iNewNgramIdsCount As Integer, ByRef iNewNgramIdsMax As Integer)
        '---------------------------------------------------------------------------------------
        'N-gram reading module, modified to handle one single text supplied as input
        '---------------------------------------------------------------------------------------
        Dim iMaxWordsInText As Integer = 1500
        ' Initial word capacity only; ListWordsInLine doubles the buffer when a segment has more
        ' words.
        Dim sWordsInText(iMaxWordsInText) As String
        Dim sNgram As String
        Dim iNgramStart, iNgramLength, iWordCount, iTerm As Integer
        If bConvertToLowerCase = True Then sText = sText.ToLower()
        PunctuationToColonAndDeleteUnderscore(sText)
        '-------------------------------------------------------------------------
        'split text into lines
        Dim sLinesInText() As String = sText.Split(CChar(":"))
        For i = 0 To UBound(sLinesInText)
            ListWordsInLine(sLinesInText(i), sWordsInText, iWordCount, iMaxWordsInText, 0)
            '================================================================================================
            'TERMS
            '================================================================================================
            For iNgramLength = 1 To iNgramLengthMax
                For iNgramStart = iNgramLength To iWordCount
                    Select Case iNgramLength
                        Case 1
                            sNgram = sWordsInText(iNgramStart)
                        Case 2
                            sNgram = sWordsInText(iNgramStart - 1) & " " & sWordsInText(iNgramStart)
                        Case 3
                            sNgram = sWordsInText(iNgramStart - 2) & " " & sWordsInText(iNgramStart - 1) & " " & sWordsInText(iNgramStart)
                        Case 4
                            sNgram = sWordsInText(iNgramStart - 3) & " " & sWordsInText(iNgramStart - 2) & " " & sWordsInText(iNgramStart - 1) & " " & sWordsInText(iNgramStart)
                        Case 5
                            sNgram = sWordsInText(iNgramStart - 4) & " " & sWordsInText(iNgramStart - 3) & " " & sWordsInText(iNgramStart - 2) & " " & sWordsInText(iNgramStart - 1) & " " & sWordsInText(iNgramStart)
                        Case 6
                            sNgram = sWordsInText(iNgramStart - 5) & " " & sWordsInText(iNgramStart - 4) & " " & sWordsInText(iNgramStart - 3) & " " & sWordsInText(iNgramStart - 2) & " " & sWordsInText(iNgramStart - 1) & " " & sWordsInText(iNgramStart)
                        Case 7
                            sNgram = sWordsInText(iNgramStart - 6) & " " & sWordsInText(iNgramStart - 5) & " " & sWordsInText(iNgramStart - 4) & " " & sWordsInText(iNgramStart - 3) & " " & sWordsInText(iNgramStart - 2) & " " & sWordsInText(iNgramStart - 1) & " " & sWordsInText(iNgramStart)
                        Case 8
                            sNgram = sWordsInText(iNgramStart - 7) & " " & sWordsInText(iNgramStart - 6) & " " & sWordsInText(iNgramStart - 5) & " " & sWordsInText(iNgramStart - 4) & " " & sWordsInText(iNgramStart - 3) & " " & sWordsInText(iNgramStart - 2) & " " & sWordsInText(iNgramStart - 1) & " " & sWordsInText(iNgramStart)
                        Case 9
                            sNgram = sWordsInText(iNgramStart - 8) & " " & sWordsInText(iNgramStart - 7) & " " & sWordsInText(iNgramStart - 6) & " " & sWordsInText(iNgramStart - 5) & " " & sWordsInText(iNgramStart - 4) & " " & sWordsInText(iNgramStart - 3) & " " & sWordsInText(iNgramStart - 2) & " " & sWordsInText(iNgramStart - 1) & " " & sWordsInText(iNgramStart)
                        Case 10
                            sNgram = sWordsInText(iNgramStart - 9) & " " & sWordsInText(iNgramStart - 8) & " " & sWordsInText(iNgramStart - 7) & " " & sWordsInText(iNgramStart - 6) & " " & sWordsInText(iNgramStart - 5) & " " & sWordsInText(iNgramStart - 4) & " " & sWordsInText(iNgramStart - 3) & " " & sWordsInText(iNgramStart - 2) & " " & sWordsInText(iNgramStart - 1) & " " & sWordsInText(iNgramStart)
                        Case Else
                            sNgram = sWordsInText(iNgramStart - iNgramLength + 1)
                            For iTerm = 2 To iNgramLength
                                sNgram = sNgram & " " & sWordsInText(iNgramStart - iNgramLength + iTerm)
                            Next iTerm
                    End Select
                    '04.02.2019+17.01.2019: created iNewNgramIds for listing searched ngram ids
                    '                       because libSVM output is based on iNgramUseID
                    If iTermCount = iTermsMax Then
                        iTermsMax = 2 * iTermsMax
                        ReDim Preserve sTerm(iTermsMax), iTermLessPtr(iTermsMax), iTermMorePtr(iTermsMax), iTermFreq(iTermsMax)
                    End If
                    ' The id list grows the same way as the term arrays, and the caller's
                    ' iNewNgramIdsMax is updated through ByRef.
                    If iNewNgramIdsCount = iNewNgramIdsMax Then
                        iNewNgramIdsMax = 2 * iNewNgramIdsMax
                        ReDim Preserve iNewNgramIds(iNewNgramIdsMax)
                    End If
                    ' Incrementing before storing puts the ids at 1 to iNewNgramIdsCount, the
                    ' 1-based range both callers sort.
                    iNewNgramIdsCount += 1
                    iNewNgramIds(iNewNgramIdsCount) = Trie.i_GetTriePositionForString(sNgram, sTerm, iTermLessPtr, iTermMorePtr, iTermCount, False)

                Next iNgramStart
            Next iNgramLength
            ' Reset so the next segment's words start at index 1 instead of being appended.
            iWordCount = 0
        Next i
        '17.01.2019: if index text was supplied, add it to new ngram ids
        'added code from save as libSVM
        If sTextToIndexUnchanged <> "" Then
            If iTermCount = iTermsMax Then
                iTermsMax = 2 * iTermsMax
                ReDim Preserve sTerm(iTermsMax), iTermLessPtr(iTermsMax), iTermMorePtr(iTermsMax), iTermFreq(iTermsMax)
            End If
            If iNewNgramIdsCount = iNewNgramIdsMax Then
                iNewNgramIdsMax = 2 * iNewNgramIdsMax
                ReDim Preserve iNewNgramIds(iNewNgramIdsMax)
            End If
            iNewNgramIdsCount += 1
            iNewNgramIds(iNewNgramIdsCount) = Trie.i_GetTriePositionForString(sTextToIndexUnchanged, sTerm, iTermLessPtr, iTermMorePtr, iTermCount, False)
        End If

    End Sub

    ''' <summary>
    ''' Adds one to iTermFreq per distinct n-gram per text, so over many texts a term's frequency is
    ''' the number of texts containing it, not its total number of occurrences: ids {7,3,7} sort to
    ''' {3,7,7} and add one each to terms 3 and 7.
    ''' </summary>
    Public Sub NgramsReadTextIntoFrequencyArrayAndRecordCounts(ByRef sText As String, ByVal iNgramLengthMax As Integer, ByVal bConvertToLowerCase As Boolean, ByRef sTextToIndexUnchanged As String, ByRef sTerm() As String, _
                                      ByRef iTermLessPtr() As Integer, ByRef iTermMorePtr() As Integer, ByRef iTermFreq() As Integer, ByRef iTermCount As Integer, ByRef iTermsMax As Integer)
        '17.01.2019: finally separated from modMapEquations.NgramsReadTextIntoEncodingAndSaveLibsvm()
        Dim iMaxTermsInText As Integer = 5000
        ' Starting capacity of the id list; it is passed as the ByRef maximum, so
        ' NgramsReadTextIntoFrequencyArrayAndListIds may enlarge it.
        Dim iNewNgramIds(iMaxTermsInText) As Integer
        Dim iNewNgramIdsCount As Integer

        NgramsReadTextIntoFrequencyArrayAndListIds(sText, iNgramLengthMax, bConvertToLowerCase, sTextToIndexUnchanged, sTerm, iTermLessPtr, iTermMorePtr, iTermCount, iTermFreq, iTermsMax, iNewNgramIds, iNewNgramIdsCount, iMaxTermsInText)
        ' With no n-grams and no index text nothing changes; this also keeps iNewNgramIds(1) from
        ' being read as if it were an id.
        If iNewNgramIdsCount = 0 Then Return

        Dim i As Integer

        '-------------------------------------------------------------------------
        'count frequency of each ngramid
        Sort.QuickSortIntegers(iNewNgramIds, 1, iNewNgramIdsCount)
        ' After sorting, the first id always counts, and the loop adds one only where an id
        ' differs from its predecessor, that is, at the start of each run.
        iTermFreq(iNewNgramIds(1)) += 1
        For i = 2 To iNewNgramIdsCount
            If iNewNgramIds(i) = iNewNgramIds(i - 1) Then
            Else
                iTermFreq(iNewNgramIds(i)) += 1
            End If
        Next i
    End Sub

    ''' <summary>
    ''' Writes one libSVM-style line for the text: " id:count" pairs, where count is how often the
    ''' term occurs in this text and id is the term's iNgramUseID plus iAddToIDs. Terms whose
    ''' iNgramUseID is 0 or less are left out, and iTermFreq is not changed here.
    ''' </summary>
    Public Sub NgramsReadTextIntoFrequencyArrayAndSaveLibsvm(ByRef sText As String, ByVal iNgramLengthMax As Integer, ByVal bConvertToLowerCase As Boolean, ByRef sTextToIndexUnchanged As String, ByRef sTerm() As String, _
                                      ByRef iTermLessPtr() As Integer, ByRef iTermMorePtr() As Integer, ByRef iTermFreq() As Integer, ByRef iTermCount As Integer, ByRef iTermsMax As Integer, _
                                       ByRef iNgramUseID() As Integer, ByVal iAddToIDs As Integer, ByRef swOut As System.IO.StreamWriter)
        '09.01.2019: removed unused code
        Dim iMaxTermsInText As Integer = 5000 '13.12.2018: 2000 -> 5000
        Dim iNewNgramIds(iMaxTermsInText) As Integer
        Dim iNewNgramIdsCountIncludingDuplicates As Integer

        NgramsReadTextIntoFrequencyArrayAndListIds(sText, iNgramLengthMax, bConvertToLowerCase, sTextToIndexUnchanged, sTerm, iTermLessPtr, iTermMorePtr, iTermCount, iTermFreq, iTermsMax, iNewNgramIds, iNewNgramIdsCountIncludingDuplicates, iMaxTermsInText)
        ' Returning before WriteLine means a text with no n-grams and no index text ends no line
        ' in swOut.
        If iNewNgramIdsCountIncludingDuplicates = 0 Then Return

        ' The array must start out all zeros, because SortNumbersAscendingAndCountFrequency writes
        ' counts only at the last slot of each run.
        Dim iNewNgramIdFreq(iNewNgramIdsCountIncludingDuplicates) As Integer
        SortNumbersAscendingAndCountFrequency(iNewNgramIds, iNewNgramIdsCountIncludingDuplicates, iNewNgramIdFreq)
        ' Only the last slot of each run holds a nonzero count, so each term is written once, in
        ' ascending trie-position order: ids {9,4,9} sort to {4,9,9} with counts {1,0,2} and give
        ' pairs for 4 with count 1 and for 9 with count 2.
        For i = 1 To iNewNgramIdsCountIncludingDuplicates
            'this has been added to cope with libLINEAR's new behaviour (31.10.2019)
            If iNewNgramIdFreq(i) > 0 AndAlso iNgramUseID(iNewNgramIds(i)) > 0 Then swOut.Write(" " & iNgramUseID(iNewNgramIds(i)) + iAddToIDs & ":" & iNewNgramIdFreq(i))
        Next i
        swOut.WriteLine()

    End Sub

    ''' <summary>
    ''' Sorts iNumber(1 to iNumberCount) ascending and stores the length of each run of equal values
    ''' at that run's last position, leaving the other positions as they were: {5,2,5} becomes
    ''' {2,5,5} with freq(1)=1, freq(3)=2 and freq(2) untouched. A count of 1 skips the sort.
    ''' </summary>
    Public Sub SortNumbersAscendingAndCountFrequency(ByRef iNumber() As Integer, ByVal iNumberCount As Integer, ByRef iNumberFreq() As Integer)
        If iNumberCount < 1 Then Exit Sub
        Dim iSameAsPrev As Integer
        If iNumberCount = 1 Then
            iNumberFreq(1) = 1
        Else
            Sort.QuickSortIntegers(iNumber, 1, iNumberCount)
            For i = 1 To iNumberCount - 1
                ' A change between i and i+1 closes the run ending at i, and iSameAsPrev holds how
                ' many earlier members it had.
                If iNumber(i) <> iNumber(i + 1) Then
                    iNumberFreq(i) = iSameAsPrev + 1
                    iSameAsPrev = 0
                Else
                    iSameAsPrev = iSameAsPrev + 1
                End If
            Next i
            ' The final run never meets a change inside the loop, so it is closed here.
            iNumberFreq(iNumberCount) = iSameAsPrev + 1
        End If
    End Sub

    ''' <summary>
    ''' It writes a "Term", "Freq" header and then the terms in descending frequency. If there are
    ''' no terms, the file holds the header alone and it returns 0.
    ''' </summary>
    Public Function i_PrintTermFreqTable(ByRef sTerm() As String, ByVal iTermFreq() As Integer, ByVal iTermCount As Integer, ByVal iMinTermFreqToSave As Integer, ByRef sSaveFile As String) As Integer
        '21.11.2017: now returns the greatest frequency found
        'print two tab separated values (terms and freq) if term has freq of at least iMinTermFreqToSave
        Dim sw As New System.IO.StreamWriter(sSaveFile)
        sw.WriteLine("Term" & Chr(9) & "Freq")
        If iTermCount < 1 Then sw.Close() : Return 0
        ' Sorting an index array leaves sTerm and iTermFreq in place while giving the rows in
        ' descending frequency; terms are taken from slots 1 to iTermCount.
        Dim iTermFreqSortIndex(iTermCount) As Integer
        For i = 1 To iTermCount
            iTermFreqSortIndex(i) = i
        Next i
        Sort.QuickSortNumbersDescendingViaIndex(iTermFreq, iTermFreqSortIndex, 1, iTermCount)
        For i = 1 To iTermCount
            ' The threshold is checked row by row, and the loop still visits every term.
            If iTermFreq(iTermFreqSortIndex(i)) >= iMinTermFreqToSave Then sw.WriteLine(sTerm(iTermFreqSortIndex(i)) & Chr(9) & iTermFreq(iTermFreqSortIndex(i)))
        Next i
        sw.Close()
        ' After the descending sort, index 1 points at the largest frequency, which is returned
        ' even if it is below the threshold.
        Return iTermFreq(iTermFreqSortIndex(1))
    End Function

    ''' <summary>
    ''' Appends the words of sLine to sWord after the current iWordCount, so callers reset the count
    ''' between lines. A word is a run of ASCII letters and hyphens that may hold apostrophes, ended
    ''' by space, double quote, ), ], !, comma, colon, semicolon, period or ?; any digit inside
    ''' discards it. UnAccent runs first and changes the caller's string.
    ''' </summary>
    Public Sub ListWordsInLine(ByRef sLine As String, ByRef sWord() As String, ByRef iWordCount As Integer, ByRef iMaxWords As Integer, ByVal bIncludeBadWords As Integer)
        '07.03.2016: added iMaxWords as argument
        '29.10.2014: below chopping of endig apostrophe, invalid words (Aa-zZ, 'AA, AA') were included;
        '            now no longer!
        '---------------------------------------------------------------------------------------
        '       INFORMATION RETURNED
        '               iWordCount              Number of words in line
        '               sWord                   List of words in line
        '---------------------------------------------------------------------------------------
        Dim i, iFirstChar As Integer
        iFirstChar = -1
        UnAccent(sLine)
        For i = 0 To sLine.Length - 1
            Select Case sLine.Substring(i, 1)
                Case "a" To "z", "A" To "Z", "-" 'letters and words potentially including hyphen
                    ' A letter or hyphen starts a word only when none is in progress and the
                    ' previous character is not a digit, period or letter, so letters right after
                    ' a digit, as in "3d", never start a word partway.
                    If iFirstChar < 0 Then
                        If i = 0 Then
                            iFirstChar = i
                        Else
                            Select Case sLine.Substring(i - 1, 1)
                                Case "0" To "9", ".", "a" To "z", "A" To "Z"
                                ' After an apostrophe a word may start unless a digit comes before
                                ' that apostrophe, so "1990's" yields no "s", while "'twas" at the
                                ' start of a line yields "twas".
                                Case "'" 'a word may start after an apostrophe
                                    If i = 1 Then
                                        iFirstChar = i
                                    Else
                                        Select Case sLine.Substring(i - 2, 1)
                                            Case "0" To "9" 'apostrophe preceded by digit: no word starts here
                                            Case Else
                                                iFirstChar = i
                                        End Select
                                    End If
                                Case Else
                                    iFirstChar = i
                            End Select
                        End If
                    End If

                ' Apostrophes neither start nor end a word, so "don't" stays one word;
                ' ChopEndingApostropheFromWord later removes a trailing one.
                Case "'", "’" 'prime or apostrophe

                Case "0" To "9" 'number
                    ' A digit cancels the word in progress, so "abc1 x" yields only "x".
                    iFirstChar = -1
                ' A terminator saves the text from iFirstChar up to, but not including, position
                ' i.
                Case " ", Chr(34), ")", "]", "!", ",", ":", ";", ".", "?"
                    If iFirstChar >= 0 Then
                        iWordCount += 1
                        ' The size is checked after incrementing, so index iWordCount always fits;
                        ' doubling also raises the caller's iMaxWords.
                        If iWordCount >= iMaxWords Then
                            iMaxWords *= 2
                            ReDim Preserve sWord(iMaxWords)
                        End If
                        sWord(iWordCount) = sLine.Substring(iFirstChar, i - iFirstChar)
                        iFirstChar = -1
                        ChopEndingApostropheFromWord(sWord(iWordCount))
                    End If
                ' Any other character, such as "/" or "(", ends the word. With bIncludeBadWords 0
                ' that word is dropped, so "and/or" yields only "or", because the "o" after "/"
                ' starts a fresh word.
                Case Else
                    If bIncludeBadWords <> 0 Then
                        If iFirstChar >= 0 Then
                            iWordCount += 1
                            If iWordCount >= iMaxWords Then
                                iMaxWords *= 2
                                ReDim Preserve sWord(iMaxWords)
                            End If
                            sWord(iWordCount) = sLine.Substring(iFirstChar, i - iFirstChar)
                            ChopEndingApostropheFromWord(sWord(iWordCount))
                        End If
                    End If
                    iFirstChar = -1
            End Select
        Next i
        ' A word that runs to the end of the line is saved here without needing a terminator.
        If iFirstChar >= 0 Then
            iWordCount += 1
            If iWordCount >= iMaxWords Then
                iMaxWords *= 2
                ReDim Preserve sWord(iMaxWords)
            End If
            sWord(iWordCount) = sLine.Substring(iFirstChar)
            ChopEndingApostropheFromWord(sWord(iWordCount))
        End If
    End Sub

End Module
