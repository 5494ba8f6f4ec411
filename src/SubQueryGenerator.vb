Module SubQueryGenerator
    'Module which contains routines which choose a term which could be added to or ommited from a query
    'to alter the results returned. Terms which occur in 50% (or less) of the documents are chosen,
    'starting with the terms which occur most frequently.

    Public igMaxQuerySplittingWordSize As Integer = 15
    Public igMinQuerySplittingWordSize As Integer = 2

    Private Const EXPECTED_UNIQUE_WORDS_PER_QUERY_SET As Integer = 10000
    
    ''' <summary>
    ''' Returns False when no vocabulary word qualifies, and then sSubQuery1 and sSubQuery2 keep
    ''' whatever values they had. Words at or below fProportionOfHitsToSplitUpon are tried first,
    ''' then words above it but present in fewer than all pages.
    ''' </summary>
    Public Function b_GenerateTwoSubQueries(ByRef sMainQuery As String, ByVal sTextArray1() As String, ByVal sTextArray2() As String, ByVal iTextArrayCount As Integer, ByVal fProportionOfHitsToSplitUpon As Single, ByVal sRootFileName As String, ByRef bSaveVocabularies As Boolean, ByRef sSubQuery1 As String, ByRef sSubQuery2 As String) As Boolean
        'Pre: (1) sTextArray 1 and 2 together contains the text for the main query to be split upon. The result sets contained in sTextArray1
        '     produced by the main query, Each element of a text array contains the text for one webpage.
        '     (2) sRootFileName is the root filename used for saving the results, this is used as the root file name for the root name
        '     for the folder with the vocabulary in it.
        '     (3) bSaveVocabularies is flag set to true if caller wants the vocabularies saved.
        'Post: (1) If there is a term which occurs in more than fProportionOfHitsToSplitUpon as a proportion of iTextArrayCount webpage 
        '     documents then sSubQuery1 = sMainQuery + a space + that term and sSubQuery2 = sMainQuery + a space + (minus sign) that term.
        '     (2) The function returns a boolean value denoting whether such a term was found or not.
        '     (3) If the flag bSaveVocabularies is true then this sub saves the vocabularies for the two files to files named
        '     "<root file directory for query set>.<main query>.<vocab text array ID>.vcb" Note that these are defined in binary compare mode.

        Static bVocabSaveTried As Boolean

        Dim iText As Integer
        Dim i As Integer

        Dim fThisTermProportion As Single

        If bSaveVocabularies Then
            'Note: the MkDir function in VB6 will return an error if the directory already exists, in which case we ignore it!
            Try
                FileSystem.MkDir(sRootFileName & " vocab")
            Catch e As System.Exception
                ' bVocabSaveTried is Static and is set after the first save attempt. The warning can therefore
                ' appear only once per run, and later MkDir errors, such as the folder already
                ' existing, are ignored.
                If Not bVocabSaveTried Then
                    ' Any answer other than Yes ends the whole program.
                    If MsgBox("Warning! Can't save the vocabularies for query splitting! Do you want to continue anyway?", MsgBoxStyle.YesNoCancel) <> MsgBoxResult.Yes Then
                        End
                    End If
                End If
            End Try

            bVocabSaveTried = True
        End If

        'Note: folder names are specific to each query set (as are general filenames), whilst for query names we are slowly moving
        'to keeping all the query names in the same folder. This is because vocabulary filenames can contain references to the main query
        'appended after the query set ID.!
        Dim sVocabFilePathRoot As String = sRootFileName & " vocab\v" & s_ConvertPunctuationToSpaces(sMainQuery)

        'Open and initialise a vocabulary for each of the queries. (Note: If our vocabularies start getting large we might need to open the file and
        'then we only have to load the vocabularies on each iteration and resave them - this will save memory requirements).
        modDynamicVocabulary.InitialiseVocabulary(sVocabFilePathRoot, EXPECTED_UNIQUE_WORDS_PER_QUERY_SET, -1, 0, True)

        'Parse the text from the two files adding words to the vocabulary, only add each word once per Webpage (using a special reduced function).
        For iText = 1 To iTextArrayCount
            ' Elements 1 to iTextArrayCount of both arrays are read and element 0 is ignored.
            ' Joining the two texts means a word found in either counts once for that page.
            Call AddWordsInTextToVocabOnceEach(sTextArray1(iText) + " " + sTextArray2(iText))
        Next iText

        'Save the vocabularies for the two texts.
        If bSaveVocabularies Then
            modDynamicVocabulary.SaveVocabulary()
        End If

        'Then sort the vocabularied
        'Note: In the below about 2% of the time is spent sorting the vocabulary...
        Dim iSortedIndex() As Integer
        ' Indexes 1 to igVocabTotalWords are used and element 0 is left unused.
        ReDim iSortedIndex(modDynamicVocabulary.igVocabTotalWords)

        For i = 1 To modDynamicVocabulary.igVocabTotalWords
            iSortedIndex(i) = i 'Initialise the index to be one-to-one
        Next i

        'Sort the vocabs (Note SortVocab sorts in the opposite direction, so we reverse the for loop to check for the most common terms first...)
        Call Sort.QuickSortNumbersViaIndex(modDynamicVocabulary.igVocabCount, iSortedIndex, 1, modDynamicVocabulary.igVocabTotalWords)

        'In this current version choose the most common word which one of the main hit set contains but not the other!

        'First check for all words which occur in a number of webpages greater than the minimum proportion above...
        For i = modDynamicVocabulary.igVocabTotalWords To 1 Step -1
            ' Example: with 20 pages and a threshold of 0.5, a word found in 10 pages gives 0.5
            ' and qualifies here.
            fThisTermProportion = modDynamicVocabulary.igVocabCount(iSortedIndex(i)) / iTextArrayCount
            If fThisTermProportion <= fProportionOfHitsToSplitUpon Then
                ' This is a substring test, so a term that appears anywhere inside the query text,
                ' even within a longer word, is skipped.
                If InStr(sMainQuery, modDynamicVocabulary.sgVocab(iSortedIndex(i)), CompareMethod.Text) = 0 Then
                    'If the term is not already in the query then
                    'Set the new subquery 1 to be the main query with the string added...
                    sSubQuery1 = sMainQuery + " " + modDynamicVocabulary.sgVocab(iSortedIndex(i))
                    'Set the new subquery 2 to be the main query with the string term negated...
                    sSubQuery2 = sMainQuery + " -" + modDynamicVocabulary.sgVocab(iSortedIndex(i))
                    Return True
                End If
            End If
        Next i

        'Next look for the first common word, (of all those words which have not already been dealt with) that occurs in both sets.
        For i = 1 To modDynamicVocabulary.igVocabTotalWords
            fThisTermProportion = modDynamicVocabulary.igVocabCount(iSortedIndex(i)) / iTextArrayCount
            ' A proportion of 1 is excluded because every page already has the word, so adding or
            ' negating it cannot split the results.
            If fThisTermProportion > fProportionOfHitsToSplitUpon And fThisTermProportion < 1 Then
                If InStr(sMainQuery, modDynamicVocabulary.sgVocab(iSortedIndex(i)), CompareMethod.Text) = 0 Then
                    'If the term is not already in the query then
                    'Set the new subquery 1 to be the main query with the string added...
                    sSubQuery1 = sMainQuery + " " + modDynamicVocabulary.sgVocab(iSortedIndex(i))
                    'Set the new subquery 2 to be the main query with the string term negated...
                    sSubQuery2 = sMainQuery + " -" + modDynamicVocabulary.sgVocab(iSortedIndex(i))
                    Return True
                End If
            End If
        Next i

        Return False
    End Function

    'This function which takes a text string and adds its words to a special vocabulary such
    'that the count of a words in the vocabulary is the count of the number of documents (webpages)
    'the words occur in, not the total number of hits for the query.
    Private Sub AddWordsInTextToVocabOnceEach(ByVal sText As String)
        ' These arrays are local, so the trie starts empty for each page. A repeated word is
        ' therefore caught only within one page, which makes each vocabulary count equal the
        ' number of pages containing the word.
        Dim iNewTrieNodeIndex(EXPECTED_UNIQUE_WORDS_PER_QUERY_SET) As Integer
        Dim iOldTrieNodeIndex(EXPECTED_UNIQUE_WORDS_PER_QUERY_SET) As Integer
        Dim iLetterIndex(EXPECTED_UNIQUE_WORDS_PER_QUERY_SET) As Integer
        Dim iNewNodeCount As Integer
        Dim sTrieNodeLetter(EXPECTED_UNIQUE_WORDS_PER_QUERY_SET) As String

        Dim wd As Integer ' Counting variable
        Dim lStartSearchAt As Integer
        Dim lStopSearchAt As Integer

        Dim sSplitQuery() As String ' Holds the words ready to be assigned to the vocabulary
        Dim iOldNodeCount As Integer

        'Convert all punctuation to spaces so we can search
        'for words easily and but phrases (words between quotes)
        'into the phrase array...

        sText = s_ConvertPunctuationToSpaces(sText)

        ' Split the query text into an array of strings.
        ' -----------------------------------------------

        sSplitQuery = Split(sText, " ")
        lStartSearchAt = LBound(sSplitQuery)
        lStopSearchAt = UBound(sSplitQuery)

        ' Loop for each word to eventually input into the vocabulary.
        ' ----------------------------------------------------------
        For wd = lStartSearchAt To lStopSearchAt

            ' Split on a single space gives empty entries for leading, trailing or repeated
            ' spaces.
            If sSplitQuery(wd) <> "" Then 'Ignore blank words (they occur when there are more than one space between words).
                'Get rid of plurals and obvious words that are too long or short to have any content in this algorithm
                If sSplitQuery(wd).Length <= igMaxQuerySplittingWordSize AndAlso _
                (sSplitQuery(wd).Length >= igMinQuerySplittingWordSize OrElse ("abcdefghijklmnopqrstuvwxyz".IndexOf(sSplitQuery(wd)) >= 0)) Then

                    If Not modDynamicVocabulary.b_IsStopWord(sSplitQuery(wd)) Then
                        'Make sure the word is not already in the vocabulary (so that we only add it once)
                        iOldNodeCount = iNewNodeCount
                        Trie.i_GetTriePositionForString(sSplitQuery(wd), sTrieNodeLetter, iNewTrieNodeIndex, iOldTrieNodeIndex, iNewNodeCount, False)
                        ' A change in the node count is taken to mean the word had not yet
                        ' appeared in this page.
                        If iOldNodeCount <> iNewNodeCount Then
                            'Only add to the vocabulary if it is a new trie node...
                            modDynamicVocabulary.i_FindWordInVocabularyOrAddIt(sSplitQuery(wd), 1)
                        End If
                    End If
                End If
            End If
        Next wd

    End Sub

    ' ------------------------------------------------------
    ' Replaces the needed punctuation (including quote marks) to spaces.  This is used to prepare the text for searching.
    ' ------------------------------------------------------
    Private Function s_ConvertPunctuationToSpaces(ByRef sString As String) As String
        Dim i As Integer

        Dim D As String
        D = LCase(sString)

        For i = 1 To Len(D) Step 1
            Select Case Mid(D, i, 1)
                Case ",", ".", ":", "@", "!", """", "|", ";", "?", "&", "-", "(", ")", "/", "<", ">"
                    ' Each character is replaced by exactly one space, so the string length and
                    ' the loop position i stay valid.
                    D = Left(D, i - 1) & " " & Mid(D, i + 1)
            End Select
        Next i

        'Remove any double spaces (essential for correct phrase detection!
        If InStr(D, "        ") > 0 Then D = Replace(D, "        ", " ")
        ' Runs are collapsed in passes of 8, 4, 2 and 2. For example, a run of 6 spaces becomes 3,
        ' then 2, then 1.
        If InStr(D, "    ") > 0 Then D = Replace(D, "    ", " ")
        If InStr(D, "  ") > 0 Then D = Replace(D, "  ", " ")
        If InStr(D, "  ") > 0 Then D = Replace(D, "  ", " ")

        s_ConvertPunctuationToSpaces = D

    End Function

End Module
