Imports System.IO
Partial Module TextProcessing
    ''' <summary>
    ''' Repeated calls add to the same arrays: they are only created when sTrie is Nothing, and
    ''' iTrieCount carries on from its current value.
    ''' </summary>
    Public Sub ReadTextIntoTriePlusTwoExtraColumns(ByRef sFilename As String, ByVal iMainTextCol As Integer, ByVal iExtraTextCol1 As Integer, ByVal iExtraTextCol2 As Integer, ByRef sTrie() As String, ByRef iTrieLessPtr() As Integer, ByRef iTrieMorePtr() As Integer, ByRef iTrieCount As Integer, ByRef iTrieMax As Integer, ByRef sTrieExtra1() As String, ByRef sTrieExtra2() As String)
        'Read the text in column iMainTextCol into sTrie and the texts in columns iExtraTextCol1 and iExtraTextCol2 into sTrieExtra1 and sTrieExtra2 so that they're associated with position in the trie
        'Lines without all of these columns are skipped
        'Count lines in file sFilename if no trie size is given
        'Set up new trie arrays if this is first call (i.e. if sTrie array is empty)
        'Expand trie arrays if current trie array is insufficient
        'Store in trie next line from file sFilename with iMainTextCol, and also store the two extra columns

        If iTrieMax = 0 Then
            ' A zero iTrieMax means no size was given, so the file's line count sizes the arrays.
            iTrieMax = i_CountLinesInFile(sFilename, False)
            Application.DoEvents()
        End If
        ' An empty file sets iTrieCount to zero and returns before any array is created or read.
        If iTrieMax = 0 Then
            iTrieCount = 0 : Exit Sub
        End If

        Dim sFileLine() As String, iPtr As Integer
        Dim iMaxCol As Integer = Math.Max(iMainTextCol, Math.Max(iExtraTextCol1, iExtraTextCol2))

        If sTrie Is Nothing Then
            ReDim sTrie(iTrieMax), iTrieLessPtr(iTrieMax), iTrieMorePtr(iTrieMax), sTrieExtra1(iTrieMax), sTrieExtra2(iTrieMax)
            iTrieCount = 0
        End If
        Dim oRead As New StreamReader(sFilename)
        Dim sLine As String = oRead.ReadLine
        ' The first line is a header and is discarded.
        If Not sLine Is Nothing Then sLine = oRead.ReadLine
        Do While Not sLine Is Nothing
            ''re-dim trie arrays if necessary
            sFileLine = sLine.Split(CChar(vbTab))
            ' Lines with fewer than iMaxCol + 1 cells are skipped.
            If UBound(sFileLine) >= iMaxCol Then
                ' Capacity doubles before the insert so the new entry always has a slot, for
                ' example 1000 becomes 2000. ReDim Preserve keeps all five arrays the same size.
                If iTrieCount = iTrieMax Then
                    iTrieMax = iTrieMax * 2
                    ReDim Preserve sTrie(iTrieMax), iTrieLessPtr(iTrieMax), iTrieMorePtr(iTrieMax), sTrieExtra1(iTrieMax), sTrieExtra2(iTrieMax)
                End If
                iPtr = i_GetTriePositionForString(sFileLine(iMainTextCol), sTrie, iTrieLessPtr, iTrieMorePtr, iTrieCount, False)
                ' A later line whose main text comes back at the same trie position overwrites
                ' both extra values, so the last such line wins.
                sTrieExtra1(iPtr) = sFileLine(iExtraTextCol1)
                sTrieExtra2(iPtr) = sFileLine(iExtraTextCol2)
            End If
            sLine = oRead.ReadLine
        Loop
        oRead.Close()

    End Sub
    Public Function b_ArrayContainsString(ByRef sArray() As String, ByRef sText As String) As Boolean
        'Return true is the string array includes this element - otherwise return false
        Dim iArray As Integer
        ' Every element from index 0 is compared, so index 0 counts too.
        For iArray = 0 To UBound(sArray)
            If sText = sArray(iArray) Then b_ArrayContainsString = True : Exit Function
        Next
        Return False
    End Function
    Public Sub ConvertTabDelimitedQuotedToStandardTabDelimitedAllFiles(ByRef sFolder As String)
        'For each website in the folder, read and delete all quotation marks around tab et al, save as standard tab delimited format, backup file erasing any previous originals
        Dim sSourceTextFile() As String = Directory.GetFiles(sFolder, "*.txt")
        For iFile As Integer = 0 To UBound(sSourceTextFile)
            ConvertTabDelimitedQuotedToStandardTabDelimited(sSourceTextFile(iFile))
        Next iFile
    End Sub
    Public Sub ConvertTabDelimitedQuotedToStandardTabDelimited(ByRef sFile As String)
        'Read and delete all quotation marks around tab et al, save as standard tab delimited format, backup file erasing any previous originals

        Dim sLine, sBakFile As String, iCharPtr As Integer, bInQuotes As Boolean
        sBakFile = s_ChopFileNameExtension(sFile) & ".bak"
        Try
            ' A backup that cannot be deleted stays in place; File.Move then throws because the
            ' target exists, before the original is touched.
            If File.Exists(sBakFile) Then File.Delete(sBakFile)
        Catch ex As Exception
            'Do nothing to deal with exception for situations such as <input dir><backupfile>.txt - which is open in Excel
        End Try
        ' The source becomes the .bak and is read back from there, so the cleaned output can take
        ' the original name.
        File.Move(sFile, sBakFile)
        Dim oRead As New StreamReader(sBakFile)
        Dim oWrite As New StreamWriter(sFile)
        Try
        sLine = oRead.ReadLine
        Do While Not sLine Is Nothing
            ' Lines without a quotation mark are copied unchanged.
            If sLine.IndexOf("""") >= 0 Then
                ' Quote state resets on each line, so a quoted field cannot run across lines.
                bInQuotes = False
                For iCharPtr = 0 To sLine.Length - 1
                    Select Case sLine.Substring(iCharPtr, 1)
                        Case """"
                            bInQuotes = Not (bInQuotes)
                        Case vbTab
                            ' A tab becomes a single space, so the line length does not change and
                            ' iCharPtr still points at the same characters; this also keeps the
                            ' loop bound valid.
                            If bInQuotes Then sLine = sLine.Substring(0, iCharPtr) & " " & sLine.Substring(iCharPtr + 1)
                    End Select
                Next
                ' Quotes become spaces rather than being removed: "a<tab>b"<tab>c is written as  a
                ' b <tab>c.
                sLine = sLine.Replace("""", " ")
            End If
            oWrite.WriteLine(sLine)
            sLine = oRead.ReadLine
        Loop
        Finally
            oRead.Close() : oWrite.Close()
        End Try
    End Sub
    ''' <summary>
    ''' Returns the number of entries put in a local trie; a negative column gives 0 without opening
    ''' the file.
    ''' </summary>
    Public Function i_DifferentValuesInColumnN(ByRef sSourceFile As String, ByRef iValueCol As Integer, ByVal bSkipHeader As Boolean, Optional ByVal sSplitter As String = "") As Integer
        'Count the different values found along the whole file given by sSourceFile that occur along column iValueCol in a tab delimited file  
        'Assumes that iValueCol is filled without holes
        If iValueCol < 0 Then Return 0

        Dim iUpperLimitOfLines As Integer = i_CountLinesInFile(sSourceFile, False)
        Application.DoEvents()   'Count lines in file    
        Dim sTrieString(iUpperLimitOfLines) As String, iTrieLessPtr(iUpperLimitOfLines), iTrieMorePtr(iUpperLimitOfLines), iTriePtr, iDifferentValues As Integer

        Dim sLine, sSplit() As String, iSplit As Integer
        Dim oRead As New StreamReader(sSourceFile)
        sLine = oRead.ReadLine
        If Not sLine Is Nothing Then
            If bSkipHeader Then sLine = oRead.ReadLine
        End If
        Do While Not sLine Is Nothing
            sSplit = sLine.Split(CChar(vbTab))
            ' Lines without column iValueCol add nothing.
            If UBound(sSplit) >= iValueCol Then
                If sSplitter = "" Then
                    ' iDifferentValues is the trie's entry count, which is what the function
                    ' returns.
                    iTriePtr = i_GetTriePositionForString(sSplit(iValueCol), sTrieString, iTrieLessPtr, iTrieMorePtr, iDifferentValues, False)
                Else : sLine = sSplit(iValueCol)
                    ' Only the first character of sSplitter is used, and each part counts as a
                    ' value of its own.
                    sSplit = sLine.Split(CChar(sSplitter))
                    For iSplit = 0 To UBound(sSplit)
                        If iDifferentValues = iUpperLimitOfLines Then
                            iUpperLimitOfLines = iUpperLimitOfLines * 2
                            ReDim Preserve sTrieString(iUpperLimitOfLines), iTrieLessPtr(iUpperLimitOfLines), iTrieMorePtr(iUpperLimitOfLines)
                        End If
                        iTriePtr = i_GetTriePositionForString(sSplit(iSplit), sTrieString, iTrieLessPtr, iTrieMorePtr, iDifferentValues, False)
                    Next
                End If
            End If
            sLine = oRead.ReadLine
        Loop
        oRead.Close()
        Return iDifferentValues
    End Function
    Public Sub BlankDuplicatesInShortArray(ByRef sArray() As String, ByVal iFirst As Integer, ByVal iLast As Integer)
        'Blank elements in the array between iFirst and iLast that occur more than once
        'Does not affect any other elements, so it assumes that the list here is just what is wanted
        'To store the unique values instead of blanking the repeats first store the original list then sort the original list then call BlankDuplicatesInShortArray 
        'Normally the reference must initialise before calling this procedure: ReDim sArray(List.Count)
        'Then store the original list in the array to dedup: Anything else in the array from element iFirst to iLast is wiped out regardless
        Dim iLine1, iLine2 As Integer
        ' A range of one element, or an inverted range, is left alone.
        If Not iFirst < iLast Then Exit Sub
        ' Each element blanks the first earlier copy of itself, so only the last occurrence keeps
        ' its text: a,b,a becomes "",b,a and a,a,a becomes "","",a. Cost grows with the square of
        ' the range.
        For iLine1 = iFirst + 1 To iLast
            For iLine2 = iFirst To iLine1 - 1
                If sArray(iLine1) = sArray(iLine2) Then sArray(iLine2) = "" : Exit For
            Next
        Next
    End Sub
    ''' <summary>
    ''' The first line is always copied as a header. A data line is kept when column iCol has at
    ''' least (bAtLeastChars) or at most iMinOrMaxLength characters, both inclusive; lines without
    ''' that column are dropped.
    ''' </summary>
    Public Sub CopyLinesOfFileWhenColNHasAtLeastMChars(ByRef sInfile As String, ByVal iCol As Integer, ByVal iMinOrMaxLength As Integer, ByVal bAtLeastChars As Boolean, ByRef sSavefile As String)
        Dim oReader As StreamReader = New StreamReader(sInfile)
        Dim sLine As String, sSplit() As String
        Dim oWriter As New StreamWriter(sSavefile)

        sLine = oReader.ReadLine
        If Not sLine Is Nothing Then oWriter.WriteLine(sLine) : sLine = oReader.ReadLine
        Do While Not sLine Is Nothing
            sSplit = sLine.Split(CChar(vbTab))
            If bAtLeastChars Then
                If UBound(sSplit) >= iCol Then
                    If sSplit(iCol).Length >= iMinOrMaxLength Then oWriter.WriteLine(sLine)
                End If
            Else
                If UBound(sSplit) >= iCol Then
                    If sSplit(iCol).Length <= iMinOrMaxLength Then oWriter.WriteLine(sLine)
                End If
            End If
            sLine = oReader.ReadLine
        Loop
        oReader.Close()
        oWriter.Close()
    End Sub
    Public Sub CountCharsInColNAllfiles(ByRef sAllTextFiles() As String, ByVal iCol As Integer, ByRef sChar As String, ByRef frmSearch As Search)
        'Count the occurrences of sChar in column iCol for all files, saving the frequencies into a Char<sChar>Count.txt file for each file
        For iFile As Integer = 0 To UBound(sAllTextFiles)
            ' sChar becomes part of the output file name, so it must be a character allowed in
            ' file names.
            CountCharsInColN(sAllTextFiles(iFile), iCol, sChar, s_ChopFileNameExtension(sAllTextFiles(iFile)) & "Char" & sChar & "Count.txt", frmSearch)
            Application.DoEvents()
        Next iFile
    End Sub
    Public Sub CountCharsInColN(ByRef sTextFile As String, ByVal iCol As Integer, ByRef sChar As String, ByRef sOutFile As String, ByRef frmSearch As Search)
        'Reads the data from the file where sTextFile points
        'Counts how often each number of sChar characters occurs in column iCol
        'Prints results to file sOutFile in descending order of frequency
        Dim iMaxUrls1 As Integer = 10000
        Dim iCharFromUrl(iMaxUrls1), iFreq(iMaxUrls1), iCharFromUrlTrieLessPtr(iMaxUrls1), iCharFromUrlTriePtrMore(iMaxUrls1), iCharFromUrlUBound As Integer
        Dim oRead As New StreamReader(sTextFile)
        Dim sRow() As String, sText As String = Nothing, iChar As Integer
        Dim sLine As String = oRead.ReadLine
        ' The header cell in column iCol labels the first output column; with no such cell the
        ' label is empty.
        If Not sLine Is Nothing Then
            sRow = sLine.Split(CChar(vbTab))
            If UBound(sRow) >= iCol Then sText = sRow(iCol)
            sLine = oRead.ReadLine
        End If
        Do While Not sLine Is Nothing
            sRow = sLine.Split(CChar(vbTab))
            If UBound(sRow) >= iCol Then
                ' Grows before the trie insert; sorting and output use positions 1 to
                ' iCharFromUrlUBound.
                If iCharFromUrlUBound = iMaxUrls1 Then
                    iMaxUrls1 = iMaxUrls1 * 2
                    ReDim Preserve iCharFromUrl(iMaxUrls1), iFreq(iMaxUrls1), iCharFromUrlTrieLessPtr(iMaxUrls1), iCharFromUrlTriePtrMore(iMaxUrls1)
                End If
                iChar = i_CountMatchingCharsInString(sRow(iCol), sChar)
                iFreq(i_GetTriePositionForInteger(iChar, iCharFromUrl, iCharFromUrlTrieLessPtr, iCharFromUrlTriePtrMore, iCharFromUrlUBound, 0)) += 1
            End If
            sLine = oRead.ReadLine
        Loop
        oRead.Close()

        'Sort the counts in descending order of frequency via an index
        'Print the sorted counts with their frequencies
        Dim iIndex(iCharFromUrlUBound + 1) As Integer, iPtr As Integer
        ' iIndex maps sorted rank to trie position, so the counts are never moved and each value
        ' stays with its frequency.
        For iPtr = 1 To iCharFromUrlUBound
            iIndex(iPtr) = iPtr
        Next
        Sort.QuickSortNumbersDescendingViaIndex(iFreq, iIndex, 1, iCharFromUrlUBound)
        Dim oWrite As New StreamWriter(sOutFile)
        ' With no data lines only the header is written.
        oWrite.WriteLine(sText & vbTab & "Char" & sChar & "Freq")
        For iPtr = 1 To iCharFromUrlUBound
            oWrite.WriteLine(iCharFromUrl(iIndex(iPtr)) & vbTab & iFreq(iIndex(iPtr)))
        Next
        oWrite.Close()

    End Sub
    Public Sub CountLengthOfColNAllfiles(ByRef sAllTextFiles() As String, ByVal iCol As Integer, ByRef frmSearch As Search)
        'Count the lengths of column iCol for all files into CharLen.txt files and merge these when there are several files
        Dim iFile As Integer, sCharLenFile As String
        For iFile = 0 To UBound(sAllTextFiles)
            sCharLenFile = s_ChopFileNameExtension(sAllTextFiles(iFile)) & "CharLen.txt"
            CountLengthOfColN(sAllTextFiles(iFile), iCol, sCharLenFile, frmSearch)
            Application.DoEvents()
        Next iFile
        Dim sMergeExtra As String = Nothing
        ' Merging only happens for two or more input files, and only in the first file's folder.
        ' It picks up every *CharLen.txt there, including ones left from earlier runs.
        If UBound(sAllTextFiles) > 0 Then
            Dim sSeedFolder, sCharLenFreq, sCharLenProp As String
            sSeedFolder = s_PathOfFile(sAllTextFiles(0))
            ' The merged outputs end in "Freq.txt" and "Prop.txt", so the *CharLen.txt scan does
            ' not pick them up later.
            sCharLenFreq = sSeedFolder & "\All CharLen Freq.txt"
            sCharLenProp = sSeedFolder & "\All CharLen Prop.txt"
            Dim sSourceFiles() As String = Directory.GetFiles(sSeedFolder, "*CharLen.txt")
            ' Fewer than two CharLen files leaves nothing to merge.
            If UBound(sSourceFiles) < 1 Then Exit Sub
            MergeTextTabFreqsFile(sSourceFiles, 0, sCharLenFreq, sCharLenProp, sMergeExtra, frmSearch)
        End If
    End Sub
    Public Sub CountLengthOfColN(ByRef sTextFile As String, ByVal iCol As Integer, ByRef sOutFile As String, ByRef frmSearch As Search)
        'Reads the data from the file where sTextFile points
        'Counts how often each text length occurs in column iCol
        'Prints results to file sOutFile in descending order of frequency
        Dim iMaxUrls1 As Integer = 10000
        Dim iCharLenFromUrl(iMaxUrls1), iFreq(iMaxUrls1), iCharLenFromUrlTrieLessPtr(iMaxUrls1), iCharLenFromUrlTriePtrMore(iMaxUrls1), iCharLenFromUrlUBound As Integer
        Dim oRead As New StreamReader(sTextFile)
        Dim sRow() As String, sText As String = Nothing
        Dim sLine As String = oRead.ReadLine
        If Not sLine Is Nothing Then
            sRow = sLine.Split(CChar(vbTab))
            If UBound(sRow) >= iCol Then sText = sRow(iCol)
            sLine = oRead.ReadLine
        End If
        Do While Not sLine Is Nothing
            sRow = sLine.Split(CChar(vbTab))
            If UBound(sRow) >= iCol Then
                If iCharLenFromUrlUBound = iMaxUrls1 Then
                    iMaxUrls1 = iMaxUrls1 * 2
                    ReDim Preserve iCharLenFromUrl(iMaxUrls1), iFreq(iMaxUrls1), iCharLenFromUrlTrieLessPtr(iMaxUrls1), iCharLenFromUrlTriePtrMore(iMaxUrls1)
                End If
                ' The key is the cell's length in characters, so an empty cell counts as length 0.
                iFreq(i_GetTriePositionForInteger(sRow(iCol).Length, iCharLenFromUrl, iCharLenFromUrlTrieLessPtr, iCharLenFromUrlTriePtrMore, iCharLenFromUrlUBound, 0)) += 1
            End If
            sLine = oRead.ReadLine
        Loop
        oRead.Close()

        'Sort the lengths in descending order of frequency via an index
        'Print the sorted lengths with their frequencies
        Dim iIndex(iCharLenFromUrlUBound + 1) As Integer, iPtr As Integer
        ' Sorting goes through iIndex, so each length stays paired with its frequency.
        For iPtr = 1 To iCharLenFromUrlUBound
            iIndex(iPtr) = iPtr
        Next
        Sort.QuickSortNumbersDescendingViaIndex(iFreq, iIndex, 1, iCharLenFromUrlUBound)
        Dim oWrite As New StreamWriter(sOutFile)
        oWrite.WriteLine(sText & vbTab & "CharLenFreq")
        For iPtr = 1 To iCharLenFromUrlUBound
            oWrite.WriteLine(iCharLenFromUrl(iIndex(iPtr)) & vbTab & iFreq(iIndex(iPtr)))
        Next
        oWrite.Close()

    End Sub
    Public Sub AnalyseLetterRepetitionInWords(ByRef sSourceFile As String _
            , ByVal bFirstLineIsHeader As Boolean _
            , ByVal iTextCol As Integer _
            , ByVal iFreqCol As Integer _
            , ByRef sCorrectSpellingFileNameSorted As String _
            , ByRef sSaveFile As String)

        'Find the repeated letters variants of words with most repeated letters an score the whole set
        'Read source words
        'Read correct spelling file
        'For each source word take off the double letters pairs persistently until you find a correct spelling word
        'List the most frequently occurring words in order; for each one group those that match the short version in descending order of length; print out the summary frequency
        Dim iDifferentValues As Integer = i_CountLinesInFile(sSourceFile, False) + 1
        ' iDifferentValues is the line count plus one; below 3 (fewer than two lines) there is
        ' nothing to group.
        If iDifferentValues < 3 Then Exit Sub
        Dim sDifferentValue(iDifferentValues) As String, iDifferentValueLessPtr(iDifferentValues), iDifferentValueMorePtr(iDifferentValues), iFreq(iDifferentValues) As Integer
        Dim iDifferentValue As Integer
        Dim sCorrectSpellingWord() As String = Nothing, iCorrectSpellingSwitchTrieMax As Integer, iCorrectSpellingWordCount As Integer

        ReadTrieOfColumnValueFrequencies(sSourceFile, bFirstLineIsHeader, False, iTextCol, iFreqCol, sDifferentValue, iDifferentValueLessPtr, iDifferentValueMorePtr, iDifferentValue, iDifferentValues, iFreq)
        Dim iPtr As Integer
        Dim iSortDifferentValue(iDifferentValue) As Integer
        ' The sort index is 1-based, matching the trie positions filled above.
        For iPtr = 1 To iDifferentValue : iSortDifferentValue(iPtr) = iPtr : Next

        ''Load array of correct spelling words
        LoadCorrectSpellingWords(sCorrectSpellingFileNameSorted, sCorrectSpellingWord, iCorrectSpellingWordCount, iCorrectSpellingSwitchTrieMax)

        ''For each word find its shortened version
        Dim sShortWord(iDifferentValues) As String
        ' Short forms are stored at the same trie positions that the index refers to.
        FindShortVersionsOfWords(sDifferentValue, 1, iDifferentValue, sCorrectSpellingWord, iCorrectSpellingWordCount, sShortWord)

        ''Sort on this new sort order
        Sort.QuickSortStringsViaIndex(sShortWord, iSortDifferentValue, 1, iDifferentValue)

        ''List words in order, matching the shortened words, in descending order of true length
        SaveRepeatedWordStats(sDifferentValue, sShortWord, iFreq, iSortDifferentValue, 1, iDifferentValue, sSaveFile)

    End Sub
    Public Sub FindShortVersionsOfWords(ByRef sWord() As String, ByVal iFirstWord As Integer, ByVal iLastWord As Integer, ByRef sDictionaryWord() As String, ByVal iDictionaryWordCount As Integer, ByRef sWordShortened() As String)
        'Create the strings to compare
        'Find the shortest versions of the words in the dictionary that match the word concatenation of the word and the dictionary word
        Static sSingleLetters() As String, sDoubleLetters() As String, sTripleLetters() As String
        Static sLetterPairs() As String, sAllLetters() As String
        Static sDoubleLetterRange As String, sLetterPairRange As String
        Dim iLink As Integer, iPair As Integer

        If sLetterPairs Is Nothing Then
            'Set up variables once only
            'Low frequency letters, whose double letters are reduced to one letter
            sLetterPairRange = "a,h,i,j,k,q,u,v,w,x,y,z"
            sLetterPairs = Split(sLetterPairRange, ",")
            sAllLetters = Split(sLetterPairRange, ",")
            For iPair = 0 To UBound(sAllLetters)
                sAllLetters(iPair) = sLetterPairs(iPair) & sLetterPairs(iPair)
            Next
            'Common letters, whose triple letters are reduced to double letters
            sDoubleLetterRange = "l,s,e,o,t,f,p,r,m,c,n,d,g,i,b"
            sSingleLetters = Split(sDoubleLetterRange, ",")
            sDoubleLetters = Split(sDoubleLetterRange, ",")
            For iPair = 0 To UBound(sDoubleLetters)
                sDoubleLetters(iPair) = sSingleLetters(iPair) & sSingleLetters(iPair)
            Next
            sTripleLetters = Split(sDoubleLetterRange, ",")
            For iPair = 0 To UBound(sTripleLetters)
                sTripleLetters(iPair) = sDoubleLetters(iPair) & sSingleLetters(iPair)
            Next
        End If
        For iLink = iFirstWord To iLastWord
            'Shorten the different source values as follows:
            sWordShortened(iLink) = sWord(iLink)
            If sWordShortened(iLink).Length <= 1 Then Continue For

            'First take out all low frequency pairs
            For iPair = 0 To UBound(sAllLetters)
                ' Repeated until no pair is left, because Replace works on non-overlapping
                ' matches: "zzz" becomes "zz" after one pass and "z" after the next. The lists are
                ' lowercase and Replace is case-sensitive, so capital repeats are not reduced
                ' here.
                Do While sWordShortened(iLink).IndexOf(sAllLetters(iPair)) >= 0
                    sWordShortened(iLink) = sWordShortened(iLink).Replace(sAllLetters(iPair), sLetterPairs(iPair))
                Loop
            Next
            'Then reduce all tripled letters to double letters
            For iPair = 0 To UBound(sTripleLetters)
                ' Same repetition for triples: "oooo" becomes "ooo", then "oo". This runs after
                ' the pair pass, so "i", which is in both lists, is already single by now.
                ' Example: "zzzoooom" leaves both passes as "zoom".
                Do While sWordShortened(iLink).IndexOf(sTripleLetters(iPair)) >= 0
                    sWordShortened(iLink) = sWordShortened(iLink).Replace(sTripleLetters(iPair), sDoubleLetters(iPair))
                Loop
            Next
            'Then check whether this new word exists in the array
            iPair = 1
            ' Scans left to right for a letter equal to the one before it and drops one copy per
            ' step without advancing, so a run shrinks one letter at a time with a dictionary
            ' lookup between steps. When the repeat is the final pair, the last letter is cut and
            ' the loop ends with no further lookup, so "berr" becomes "ber".
            Do While iPair < sWordShortened(iLink).Length
                ' Binary search over entries 1 to iDictionaryWordCount, so the dictionary must
                ' already be sorted; a positive result means the word was found.
                If i_FindStringPositionInSortedArray(sWordShortened(iLink), sDictionaryWord, 1, iDictionaryWordCount) > 0 Then Exit Do

                If sWordShortened(iLink).Substring(iPair, 1) = sWordShortened(iLink).Substring(iPair - 1, 1) Then
                    If iPair < sWordShortened(iLink).Length - 1 Then
                        'if word not found then take out a repeated letter
                        sWordShortened(iLink) = sWordShortened(iLink).Substring(0, iPair) & sWordShortened(iLink).Substring(iPair + 1)
                    Else : sWordShortened(iLink) = sWordShortened(iLink).Substring(0, iPair) : Exit Do
                    End If
                Else : iPair += 1
                End If
            Loop
        Next
    End Sub
    Public Sub SaveRepeatedWordStats(ByRef sWord() As String, ByRef sWordShortened() As String, ByRef iWordFreq() As Integer, ByRef iWordShortIndex() As Integer, ByVal iFirstWord As Integer, ByVal iLastWord As Integer, ByRef sSaveFile As String)
        'For each new resulting matching word list all the source values in sWord, in descending order of true length showing frequencies (iWordFreq) of the values
        'This data is sorted but it needs to use the sorted variable as the key for both the sort criteria and the data locked to it, iWordShortIndex

        Dim oWrite As New StreamWriter(sSaveFile)
        oWrite.WriteLine("ShortestWord" & vbTab & "Shortened" & vbTab & "Freq" & vbTab & "AllFreqs" & vbTab & "ShortWordFreqPerc" & vbTab & "WordVariants" & vbTab & "Variants")
        Dim iFirstIdenticalWord As Integer, iWord1 As Integer
        iFirstIdenticalWord = iFirstWord
        ' Entries iFirstWord to iLastWord of iWordShortIndex must be sorted on sWordShortened so
        ' that equal short forms are adjacent.
        For iWord1 = iFirstWord To iLastWord
            ' OrElse stops before reading iWord1 + 1 on the last entry, which would be past the
            ' range. A group ends where the next shortened word differs or the range ends.
            If iWord1 = iLastWord OrElse sWordShortened(iWordShortIndex(iWord1)) <> sWordShortened(iWordShortIndex(iWord1 + 1)) Then
                'Process a group of words in descending order of length (ie it was length descending order in the sort) none if only one word in the group
                If iWord1 > iFirstIdenticalWord Then SaveRepeatedWordStatsLine(sWord, sWordShortened, iWordFreq, iWordShortIndex, iFirstIdenticalWord, iWord1, oWrite)
                iFirstIdenticalWord = iWord1 + 1
            End If
        Next iWord1
        oWrite.Close()
    End Sub
    Public Sub SaveRepeatedWordStatsLine(ByRef sWord() As String, ByRef sWordShortened() As String, ByRef iWordFreq() As Integer, ByRef iWordShortIndex() As Integer, ByVal iFirstIdenticalWord As Integer, ByVal iLastIdenticalWord As Integer, ByRef swOut As StreamWriter)
        'From iFirstIdenticalWord to iLastIdenticalWord the words in the sort table are ordered in descending length order and all match the short string - 
        'collect the variants and save them to file swOut
        Dim iWord2 As Integer
        ' Variants are listed as word:freq joined by "; ", in sorted order from the first entry of
        ' the group.
        Dim sWordVariants As String = sWord(iWordShortIndex(iFirstIdenticalWord)) & ":" & iWordFreq(iWordShortIndex(iFirstIdenticalWord))
        Dim iIdenticalWordWithShortestTrueString As Integer = iFirstIdenticalWord
        Dim iShortFreq As Integer = iWordFreq(iWordShortIndex(iFirstIdenticalWord))
        For iWord2 = iFirstIdenticalWord + 1 To iLastIdenticalWord
            ' Strict less-than keeps the earliest entry when several variants share the shortest
            ' length.
            If sWord(iWordShortIndex(iWord2)).Length < sWord(iWordShortIndex(iIdenticalWordWithShortestTrueString)).Length Then iIdenticalWordWithShortestTrueString = iWord2
            sWordVariants = sWordVariants & "; " & sWord(iWordShortIndex(iWord2)) & ":" & iWordFreq(iWordShortIndex(iWord2))
            iShortFreq += iWordFreq(iWordShortIndex(iWord2))
        Next iWord2
        ' Percentage is the shortest variant's frequency over the group total: "good":30 and
        ' "goood":10 give AllFreqs 40 and 75.000%. A zero group total gives a non-finite result
        ' instead of an exception.
        swOut.WriteLine(sWord(iWordShortIndex(iIdenticalWordWithShortestTrueString)) & vbTab & sWordShortened(iWordShortIndex(iIdenticalWordWithShortestTrueString)) _
            & vbTab & iWordFreq(iWordShortIndex(iIdenticalWordWithShortestTrueString)) & vbTab & iShortFreq _
            & vbTab & Format(iWordFreq(iWordShortIndex(iIdenticalWordWithShortestTrueString)) / iShortFreq, "0.000%") _
            & vbTab & (iLastIdenticalWord - iFirstIdenticalWord + 1) & vbTab & sWordVariants)
    End Sub
    Public Sub LoadCorrectSpellingWords(ByRef sCorrectSpellingFileNameSorted As String, ByRef sCorrectWord() As String, ByRef iCorrectWordCount As Integer, ByRef iCorrectWordMax As Integer)
        'Read a sorted list of correct spelling words into array sCorrectWord
        Dim oRead As IO.StreamReader = Nothing
        Dim sLine As String
        ' A missing file returns at once, leaving the array and the count as they were.
        If Not File.Exists(sCorrectSpellingFileNameSorted) Then Exit Sub
        ' The array is only created when no size is given; passing an existing size reuses the
        ' caller's array.
        If iCorrectWordMax = 0 Then
            iCorrectWordMax = 100000
            ReDim sCorrectWord(iCorrectWordMax)
        End If
        iCorrectWordCount = 0
        Try
            oRead = New StreamReader(sCorrectSpellingFileNameSorted)
            sLine = oRead.ReadLine
            Do While Not sLine Is Nothing
                If iCorrectWordCount = iCorrectWordMax Then
                    iCorrectWordMax = iCorrectWordMax * 2
                    ReDim Preserve sCorrectWord(iCorrectWordMax)
                End If
                iCorrectWordCount += 1
                ' Words are trimmed and stored from index 1. Nothing is sorted here, so the file
                ' must already be in the order the later binary search expects.
                sCorrectWord(iCorrectWordCount) = sLine.Trim
                sLine = oRead.ReadLine
            Loop
            oRead.Close()
        Catch ex As Exception
            ' A read error is shown in a message box; words read before it stay, and
            ' iCorrectWordCount counts them.
            MsgBox("Error reading file " & sCorrectSpellingFileNameSorted & vbCrLf & ex.Message)
        Finally
            If oRead IsNot Nothing Then oRead.Close()
        End Try
    End Sub
    Public Sub ConsolidateFileColumnSetsAllFiles(ByRef sSourceFolder As String)
        'For each website in the folder, read and compile different column sets into tables
        Dim sSourceTextFile() As String = Directory.GetFiles(sSourceFolder, "*.txt")
        For iFile As Integer = 0 To UBound(sSourceTextFile)
            ConsolidateFileColumnSets(sSourceTextFile(iFile))
        Next iFile
    End Sub
    Public Sub ConsolidateFileColumnSets(ByRef sSourceFile As String)

        ''Reads in file <output dir><website>.txt consisting of values like:
        '*_Table	RowUrlPath	RowName	RowNote	ColumnUrlPath	ColumnName	ColumnNote	Type	Template	CellValue	MimeType
        '<tab delimited file name>	<row identifier of location - Cell column 1 in heading sheet/file for dataset >	<row name>	<Notes on row of table>	<column identifier of location>	<column name>	<Notes>	<type of what stored (usually "data")>	<Table length 1, 2 or 3>	<value of data on that row column>   <Mime type of file such as pdf>
        'Finds the contents in <Template> by giving a file <output dir><website>_Table<template number>.txt consisting of:
        '<RowUrlpath>*<RowName>*<RowNote>	<ColumnUrlpath>*<ColumnName>*<ColumnNote>	<Text>
        '<Foreach RowUrlpath/ColumnUrlpath combination provides a line for a table of [RowName]/[ColumnName] containing <Text>
        'Last column is filled with data
        '*_Table	RowUrlPath	RowName	RowNote	ColumnUrlPath	ColumnName	ColumnNote
        'row takes * N separated column sets  culumn takes *Y  as column sets, consolidates on the basis of the contents of cells A and C
        'Last column copied from the value of the last column

        '*_Table	RowUrlPath	RowName	RowNote	Table<number>	Col A	Col B	Col C	Col D
        'Takes the table of columns and makes a matrix with rows of RowName and columns of ColName, with the cells filled by Text

        '*_Table	RowUrlPath	RowName	RowNote	Table<number>	Col A	Col B
        'Makes a table which adds rows and columns

        Dim iLimitOfLines As Integer = i_CountLinesInFile(sSourceFile, False) + 1
        Application.DoEvents()   'Count lines in file
        Dim oReader As New IO.StreamReader(sSourceFile)
        Dim sLine As String = oReader.ReadLine, sSplit() As String
        sSplit = sLine.Split(CChar(vbTab))
        Dim iCol As Integer, iLine As Integer, iValueCols As Integer
        Dim sRowUrlPath(), sTrieForRowUrlPath(), sTextValue(,), sColumnUrlPath() As String
        Dim iTrieLessPtr(), iTriePtrMore() As Integer, iRowUrlPathCount As Integer
        Dim sFirstColTitle As String
        ' The first line lists the column sets. Only its non-empty cells count, numbered from 1
        ' with the gaps closed.
        For iCol = 0 To UBound(sSplit)
            If sSplit(iCol).Length > 0 Then iValueCols += 1
        Next iCol
        ' Room is kept for every line times every column set, since each set can add its own row
        ' key.
        iLimitOfLines = iLimitOfLines * iValueCols
        ReDim sRowUrlPath(iLimitOfLines), sTrieForRowUrlPath(iLimitOfLines), sTextValue(iValueCols, iLimitOfLines), sColumnUrlPath(iValueCols)
        ReDim iTrieLessPtr(iLimitOfLines), iTriePtrMore(iLimitOfLines)

        iValueCols = 0
        For iCol = 0 To UBound(sSplit)
            If sSplit(iCol).Length > 0 Then iValueCols += 1 : sColumnUrlPath(iValueCols) = sSplit(iCol)
        Next iCol

        'Create header line and subsequent lines
        sLine = oReader.ReadLine
        ' Skips lines shorter than two characters or starting with a tab, up to the header line.
        Do While sLine IsNot Nothing AndAlso (sLine.Length < 2 OrElse sLine.IndexOf(vbTab) = 0) : sLine = oReader.ReadLine : Loop
        If sLine Is Nothing Then oReader.Close() : Exit Sub
        sSplit = sLine.Split(CChar(vbTab))
        ' The header's first cell becomes the title of the output's first column.
        sFirstColTitle = sSplit(0)
        Dim iTriePtr As Integer
        sLine = oReader.ReadLine
        Do While Not sLine Is Nothing
            sSplit = sLine.Split(CChar(vbTab))
            For iCol = 1 To iValueCols
                ' Column set k reads its row key from cell 3(k-1) and its value from the next
                ' cell; the third cell of each set is not read. With two sets, keys come from
                ' cells 0 and 3 and values from cells 1 and 4. Every data line needs those cells.
                iLine = (iCol - 1) * 3
                iTriePtr = i_GetTriePositionForString(sSplit(iLine), sTrieForRowUrlPath, iTrieLessPtr, iTriePtrMore, iRowUrlPathCount, False)
                ' Rows are trie positions shared by all column sets; when a position comes back
                ' again, the later value for that set overwrites the earlier one.
                sTextValue(iCol, iTriePtr) = sSplit(iLine + 1)
            Next iCol
            sLine = oReader.ReadLine
        Loop
        oReader.Close()

        Dim oWriter As New IO.StreamWriter(s_ChopFileNameExtension(sSourceFile) & "_Table.txt")
        oWriter.Write(sFirstColTitle)
        For iCol = 1 To iValueCols
            oWriter.Write(vbTab & sColumnUrlPath(iCol))
        Next iCol
        oWriter.WriteLine()
        ' Rows are written in trie position order, 1 to iRowUrlPathCount; cells never filled are
        ' written empty.
        For iLine = 1 To iRowUrlPathCount
            oWriter.Write(sTrieForRowUrlPath(iLine))
            For iCol = 1 To iValueCols
                oWriter.Write(vbTab & sTextValue(iCol, iLine))
            Next iCol
            oWriter.WriteLine()
        Next iLine
        oWriter.Close()
    End Sub
    Public Sub ReadTextFromFileColSeparatingMultiple(ByRef sQueryFile As String, ByRef sSeparator As String, ByVal iQueryCol As Integer, ByRef sQuery() As String, ByRef iQueryRow() As Integer, ByRef iQueryCount As Integer)
        'Read queries to be found from column iQueryCol of a tab delimited file, splitting each cell at sSeparator
        'Each query keeps the number of the line that it came from in iQueryRow

        Dim oReader As IO.StreamReader, sLine As String, sSplit() As String
        Dim sSplitItem() As String, iSplitItem As Integer
        ' Two passes: the first only sizes the arrays, and the second fills them.
        iQueryCount = 0
        oReader = New StreamReader(sQueryFile)
        sLine = oReader.ReadLine
        If Not sLine Is Nothing Then sLine = oReader.ReadLine
        Do While Not sLine Is Nothing
            sSplit = sLine.Split(CChar(vbTab))
            If UBound(sSplit) >= iQueryCol Then
                ' Separators plus one is an upper bound on items per cell. Empty items are skipped
                ' later, so "a;;b" reserves 3 slots and stores 2.
                iQueryCount += i_CountMatchingCharsInString(sSplit(iQueryCol), sSeparator) + 1
            End If
            sLine = oReader.ReadLine
        Loop
        oReader.Close()
        Application.DoEvents()
        ' With nothing found, the arrays are left as they were and iQueryCount stays 0.
        If iQueryCount = 0 Then Exit Sub
        ReDim sQuery(iQueryCount), iQueryRow(iQueryCount)
        iQueryCount = 0
        oReader = New StreamReader(sQueryFile)
        sLine = oReader.ReadLine
        If Not sLine Is Nothing Then sLine = oReader.ReadLine
        Dim iLine As Integer
        Do While Not sLine Is Nothing
            sSplit = sLine.Split(CChar(vbTab))
            ' iLine numbers data lines from 1 after the header and also counts lines that lack the
            ' column, so it follows the file's line order.
            iLine += 1
            If UBound(sSplit) >= iQueryCol Then
                If sSplit(iQueryCol) <> "" Then
                    ' Only the first character of sSeparator splits the cell.
                    sSplitItem = sSplit(iQueryCol).Split(CChar(sSeparator))
                    For iSplitItem = 0 To UBound(sSplitItem)
                        If sSplitItem(iSplitItem) <> "" Then
                            iQueryCount += 1
                            sQuery(iQueryCount) = sSplitItem(iSplitItem)
                            iQueryRow(iQueryCount) = iLine
                        End If
                    Next iSplitItem
                End If
            End If
            sLine = oReader.ReadLine
        Loop
        oReader.Close()
        Application.DoEvents()
    End Sub

End Module
