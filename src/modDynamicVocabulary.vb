''' <summary>
''' Keeps a growing word vocabulary in module-level parallel arrays (word text, frequency, and left
''' and right link slots) that the shown code indexes from 1, so each distinct word gets a stable
''' integer ID. InitialiseVocabulary must run first: it loads the stop words, sizes the arrays and
''' can reload a vocabulary saved by SaveVocabulary as one text file and two binary link files.
''' Words reach the store through i_FindWordInVocabularyOrAddIt, which grows the arrays and hands
''' the search to the trie routine; the plain-text routines split space-separated text, clean each
''' word with i_WordIsValidToIndex and can record (source ID, word ID) pairs.
''' s_ConvertArrayToStringUsingVocabulary turns an array of word IDs back into text.
''' </summary>
Module modDynamicVocabulary
    ''' <summary>
    ''' Word text by ID, filled from index 1 upward; it is kept parallel with igVocabCount and the
    ''' two link arrays, so every ReDim of one must be repeated for all four.
    ''' </summary>
    Public sgVocab() As String
    ''' <summary>
    ''' Frequency for each word ID, read from and written to the text file beside each word.
    ''' </summary>
    Public igVocabCount() As Integer

    ''' <summary>
    ''' Left and right link slots for each word ID, passed to the trie routine and persisted one
    ''' Integer per word in the .left.dat and .right.dat files.
    ''' </summary>
    Dim igLeftVocabArrayPointer() As Integer
    Dim igRightVocabArrayPointer() As Integer
    ''' <summary>
    ''' Number of words stored, which is also the highest ID in use; the save loop and the load
    ''' loops run from 1 to this value.
    ''' </summary>
    Public igVocabTotalWords As Integer
    ''' <summary>
    ''' Base path without extension; the three vocabulary files add ".txt", ".left.dat" and
    ''' ".right.dat" to it. InitialiseVocabulary sets it, and SaveVocabulary refuses to run while it
    ''' is empty.
    ''' </summary>
    Dim sgVocabSaveFileName As String
    ''' <summary>
    ''' Upper bound used in every ReDim of the four vocabulary arrays; it starts at the expected
    ''' size or 100000 and doubles when space runs out.
    ''' </summary>
    Dim igVocalMaxTotalWords As Integer

    ''' <summary>
    ''' Stop word trie storage with fixed bounds of 50, giving 51 slots; LoadStopWords inserts 42
    ''' words into it.
    ''' </summary>
    Dim sgStopWord(50) As String
    Dim igStopWordLessPtr(50) As Integer
    Dim igstopWordMorePtr(50) As Integer
    ''' <summary>
    ''' Number of stop words stored, which LoadStopWords also uses as its already-loaded test.
    ''' </summary>
    Dim iStopWordCount As Integer

#Region "Word filtering options"

    Public igUseStopWords As Integer
    Public igBasicStemmingNoPlurals As Integer
    Public igNoTripleLetters As Integer
    Public igPorterWordStemming As Integer

    ''' <summary>
    ''' These four flags, like the ASCII-only flag, are read only inside i_WordIsValidToIndex, and
    ''' they take effect only when igOnlyIndexWordsContainingASCIICharacters is on and the word
    ''' contains one of the punctuation marks or digits listed there.
    ''' </summary>
    Public igIgnoreEscapedWords As Integer
    Public igIgnoreWordsContainingNumbers As Integer
    Public igIgnoreWordsContainingURLs As Integer
    Public igOnlyIndexWordsContainingASCIICharacters As Integer
    Public igIndexWordsContainingNonUKASCIICharacters As Integer
    Public igRemovePunctuationFromWords As Integer

#End Region

#Region "Stop word functions"

    ''' <summary>
    ''' Inserts the fixed stop word list into the stop word trie by calling the trie routine once
    ''' per word with False as its last argument; b_IsStopWord later searches the same arrays with
    ''' True.
    ''' </summary>
    Private Sub LoadStopWords()
        ' The nonzero count guard makes repeated calls harmless, since InitialiseVocabulary calls
        ' this every time it runs.
        If iStopWordCount > 0 Then Exit Sub
        i_GetTriePositionForString("the", sgStopWord, igStopWordLessPtr, igstopWordMorePtr, iStopWordCount, False)
        i_GetTriePositionForString("of", sgStopWord, igStopWordLessPtr, igstopWordMorePtr, iStopWordCount, False)
        i_GetTriePositionForString("to", sgStopWord, igStopWordLessPtr, igstopWordMorePtr, iStopWordCount, False)
        i_GetTriePositionForString("and", sgStopWord, igStopWordLessPtr, igstopWordMorePtr, iStopWordCount, False)
        i_GetTriePositionForString("a", sgStopWord, igStopWordLessPtr, igstopWordMorePtr, iStopWordCount, False)
        i_GetTriePositionForString("in", sgStopWord, igStopWordLessPtr, igstopWordMorePtr, iStopWordCount, False)
        i_GetTriePositionForString("that", sgStopWord, igStopWordLessPtr, igstopWordMorePtr, iStopWordCount, False)
        i_GetTriePositionForString("is", sgStopWord, igStopWordLessPtr, igstopWordMorePtr, iStopWordCount, False)
        i_GetTriePositionForString("it", sgStopWord, igStopWordLessPtr, igstopWordMorePtr, iStopWordCount, False)
        i_GetTriePositionForString("for", sgStopWord, igStopWordLessPtr, igstopWordMorePtr, iStopWordCount, False)
        i_GetTriePositionForString("i", sgStopWord, igStopWordLessPtr, igstopWordMorePtr, iStopWordCount, False)
        i_GetTriePositionForString("on", sgStopWord, igStopWordLessPtr, igstopWordMorePtr, iStopWordCount, False)
        i_GetTriePositionForString("with", sgStopWord, igStopWordLessPtr, igstopWordMorePtr, iStopWordCount, False)
        i_GetTriePositionForString("as", sgStopWord, igStopWordLessPtr, igstopWordMorePtr, iStopWordCount, False)
        i_GetTriePositionForString("are", sgStopWord, igStopWordLessPtr, igstopWordMorePtr, iStopWordCount, False)
        i_GetTriePositionForString("be", sgStopWord, igStopWordLessPtr, igstopWordMorePtr, iStopWordCount, False)
        i_GetTriePositionForString("this", sgStopWord, igStopWordLessPtr, igstopWordMorePtr, iStopWordCount, False)
        i_GetTriePositionForString("you", sgStopWord, igStopWordLessPtr, igstopWordMorePtr, iStopWordCount, False)
        i_GetTriePositionForString("by", sgStopWord, igStopWordLessPtr, igstopWordMorePtr, iStopWordCount, False)
        i_GetTriePositionForString("have", sgStopWord, igStopWordLessPtr, igstopWordMorePtr, iStopWordCount, False)
        i_GetTriePositionForString("was", sgStopWord, igStopWordLessPtr, igstopWordMorePtr, iStopWordCount, False)
        i_GetTriePositionForString("not", sgStopWord, igStopWordLessPtr, igstopWordMorePtr, iStopWordCount, False)
        i_GetTriePositionForString("at", sgStopWord, igStopWordLessPtr, igstopWordMorePtr, iStopWordCount, False)
        i_GetTriePositionForString("but", sgStopWord, igStopWordLessPtr, igstopWordMorePtr, iStopWordCount, False)
        i_GetTriePositionForString("from", sgStopWord, igStopWordLessPtr, igstopWordMorePtr, iStopWordCount, False)
        i_GetTriePositionForString("they", sgStopWord, igStopWordLessPtr, igstopWordMorePtr, iStopWordCount, False)
        i_GetTriePositionForString("or", sgStopWord, igStopWordLessPtr, igstopWordMorePtr, iStopWordCount, False)
        i_GetTriePositionForString("we", sgStopWord, igStopWordLessPtr, igstopWordMorePtr, iStopWordCount, False)
        i_GetTriePositionForString("he", sgStopWord, igStopWordLessPtr, igstopWordMorePtr, iStopWordCount, False)
        i_GetTriePositionForString("an", sgStopWord, igStopWordLessPtr, igstopWordMorePtr, iStopWordCount, False)
        i_GetTriePositionForString("about", sgStopWord, igStopWordLessPtr, igstopWordMorePtr, iStopWordCount, False)
        i_GetTriePositionForString("will", sgStopWord, igStopWordLessPtr, igstopWordMorePtr, iStopWordCount, False)
        i_GetTriePositionForString("more", sgStopWord, igStopWordLessPtr, igstopWordMorePtr, iStopWordCount, False)
        i_GetTriePositionForString("their", sgStopWord, igStopWordLessPtr, igstopWordMorePtr, iStopWordCount, False)
        i_GetTriePositionForString("all", sgStopWord, igStopWordLessPtr, igstopWordMorePtr, iStopWordCount, False)
        i_GetTriePositionForString("if", sgStopWord, igStopWordLessPtr, igstopWordMorePtr, iStopWordCount, False)
        i_GetTriePositionForString("his", sgStopWord, igStopWordLessPtr, igstopWordMorePtr, iStopWordCount, False)
        i_GetTriePositionForString("has", sgStopWord, igStopWordLessPtr, igstopWordMorePtr, iStopWordCount, False)
        i_GetTriePositionForString("what", sgStopWord, igStopWordLessPtr, igstopWordMorePtr, iStopWordCount, False)
        i_GetTriePositionForString("my", sgStopWord, igStopWordLessPtr, igstopWordMorePtr, iStopWordCount, False)
        i_GetTriePositionForString("com", sgStopWord, igStopWordLessPtr, igstopWordMorePtr, iStopWordCount, False)
        i_GetTriePositionForString("www", sgStopWord, igStopWordLessPtr, igstopWordMorePtr, iStopWordCount, False)

    End Sub
    ''' <summary>
    ''' Reports a stop word when the trie routine returns a position above zero. It does not load
    ''' the list itself, so InitialiseVocabulary must have run first, or the search runs over empty
    ''' arrays.
    ''' </summary>
    Public Function b_IsStopWord(ByVal sWord As String) As Boolean
        If i_GetTriePositionForString(sWord, sgStopWord, igStopWordLessPtr, igstopWordMorePtr, iStopWordCount, True) > 0 Then Return True
        Return False
    End Function

#End Region

    ''' <summary>
    ''' Sizes the four vocabulary arrays, clears the word count and, when file use is on and
    ''' "&lt;path&gt;.txt" exists, reloads words and counts from that file and then the link slots
    ''' from the two .dat files. The base path is stored for SaveVocabulary and
    ''' CopyLastSavedVocabularyToNewLocation.
    ''' </summary>
    Public Sub InitialiseVocabulary(ByRef sFileNameAndPath As String, Optional ByRef iExpectedVocabularySize As Integer = 0, Optional ByRef iIgnoreExistingVocabulary As Integer = 0, Optional ByRef iIgnoreIfVocabularyAlreadyLoaded As Integer = 0, Optional bUseFilesToSaveAndOrLoadVocab As Boolean = True)
        Dim sLine As String
        Dim iTab As Integer
        Dim iCount As Integer
        ' The comparison gives True (-1), and And with the Integer flag yields the flag itself, so
        ' the early exit happens only when the arrays already have a size and the flag is nonzero.
        If igVocalMaxTotalWords > 0 And iIgnoreIfVocabularyAlreadyLoaded Then Exit Sub
        LoadStopWords()
        ' Only a message is shown here; the method keeps going and still stores the empty base
        ' path.
        If sFileNameAndPath = "" And bUseFilesToSaveAndOrLoadVocab Then
            MsgBox("System error! A filename must be given in InitialiseVocabulary.")
        End If
        ' Sizing always starts again from this value, so calling the method a second time discards
        ' any words already held in memory.
        If iExpectedVocabularySize > 0 Then
            igVocalMaxTotalWords = iExpectedVocabularySize
        Else
            igVocalMaxTotalWords = 100000
        End If
        ReDim sgVocab(igVocalMaxTotalWords)
        ReDim igLeftVocabArrayPointer(igVocalMaxTotalWords)
        ReDim igRightVocabArrayPointer(igVocalMaxTotalWords)
        ReDim igVocabCount(igVocalMaxTotalWords)
        igVocabTotalWords = 0
        ' Reload happens only when the text file exists; the .dat files are opened on the
        ' assumption that they were saved alongside it, with one Integer per word in the same
        ' order.
        If bUseFilesToSaveAndOrLoadVocab And System.IO.File.Exists(sFileNameAndPath & ".txt") And Not iIgnoreExistingVocabulary Then
            FileOpen(1, sFileNameAndPath & ".txt", OpenMode.Input)
            Do Until EOF(1)
                sLine = LineInput(1)
                iTab = InStr(sLine, vbTab)
                If iTab > 0 Then
                    ' Doubles capacity when the next word would pass the upper bound; for example,
                    ' 100000 saved words fill the arrays exactly, and the 100001st line raises the
                    ' bound to 200000 first.
                    If igVocabTotalWords = igVocalMaxTotalWords Then
                        igVocalMaxTotalWords = igVocalMaxTotalWords * 2
                        ReDim Preserve sgVocab(igVocalMaxTotalWords)
                        ReDim Preserve igLeftVocabArrayPointer(igVocalMaxTotalWords)
                        ReDim Preserve igRightVocabArrayPointer(igVocalMaxTotalWords)
                        ReDim Preserve igVocabCount(igVocalMaxTotalWords)
                    End If
                    igVocabTotalWords = igVocabTotalWords + 1
                    sgVocab(igVocabTotalWords) = Left(sLine, iTab - 1)
                    ' The text after the first tab is read with Val, so a missing or non-numeric
                    ' count becomes 0. Lines without a tab are skipped and take no ID, so the IDs
                    ' of the text file must match the order of the .dat files.
                    igVocabCount(igVocabTotalWords) = Val(Mid(sLine, iTab + 1))
                End If
            Loop
            FileClose(1)
            ' Link slots are read in the same order the words were numbered, one Integer per word,
            ' mirroring the FilePut loop in SaveVocabulary.
            FileOpen(1, sFileNameAndPath & ".left.dat", OpenMode.Binary)
            For iCount = 1 To igVocabTotalWords
                FileGet(1, igLeftVocabArrayPointer(iCount))
            Next iCount
            FileClose(1)
            FileOpen(1, sFileNameAndPath & ".right.dat", OpenMode.Binary)
            For iCount = 1 To igVocabTotalWords
                FileGet(1, igRightVocabArrayPointer(iCount))
            Next iCount
            FileClose(1)
        End If
        ' The path is recorded even when nothing was loaded, so a later save writes to this
        ' location.
        sgVocabSaveFileName = sFileNameAndPath
    End Sub
    Public Sub LoadStartingVocabularyIfExists(ByRef sFileName As String)
        Dim iDummyWordCount As Integer
        Dim sWordString As String
        Dim iWordCount As Integer
        On Error Resume Next
        Exit Sub
        ' I dont think this was used, and was causing problems:
        If System.IO.File.Exists(sFileName) Then
            FileOpen(1, sFileName, OpenMode.Input)
            Do Until EOF(1)
                sWordString = LineInput(1)
                iWordCount = InStr(sWordString, vbTab)
                If iWordCount > 0 Then sWordString = Left(sWordString, iWordCount - 1)
                If sWordString <> "" Then
                    iDummyWordCount = i_FindWordInVocabularyOrAddIt(sWordString, 1)
                End If
            Loop
            FileClose(1)
        End If
    End Sub
    ''' <summary>
    ''' Returns the word's ID and passes iWordCount on to the trie routine together with the four
    ''' vocabulary arrays and the word total, which that routine receives by reference. Capacity is
    ''' checked first, so the routine always has at least one spare slot for a new word.
    ''' </summary>
    Function i_FindWordInVocabularyOrAddIt(ByRef sWord As String, ByRef iWordCount As Integer) As Integer
        On Error GoTo ProcError
        ' The check keeps two slots of margin; for example, with a bound of 100000, reaching 99999
        ' words raises the bound to 200000 before the lookup runs.
        If igVocabTotalWords >= igVocalMaxTotalWords - 1 Then
            igVocalMaxTotalWords = igVocalMaxTotalWords * 2
            ReDim Preserve sgVocab(igVocalMaxTotalWords)
            ReDim Preserve igLeftVocabArrayPointer(igVocalMaxTotalWords)
            ReDim Preserve igRightVocabArrayPointer(igVocalMaxTotalWords)
            ReDim Preserve igVocabCount(igVocalMaxTotalWords)
        End If
        Return i_GetTriePositionForStringAndRecordCount(sWord, iWordCount, sgVocab, igVocabCount, igLeftVocabArrayPointer, igRightVocabArrayPointer, igVocabTotalWords)
        Exit Function
ProcError:
        ' Any error, typically a failed ReDim, shows the message and then End stops the whole
        ' program instead of returning an ID.
        MsgBox("System error in i_FindWordInVocabularyOrAddIt! Probably not enough memory." & vbCrLf & Err.Description)
        End
    End Function
    ''' <summary>
    ''' Writes the whole vocabulary to three parallel files: "word&lt;tab&gt;count" lines in .txt
    ''' and one binary Integer per word in .left.dat and .right.dat. Existing files are first moved
    ''' to .bak names, after any older backups are deleted, so one earlier copy is kept.
    ''' </summary>
    Sub SaveVocabulary()
        Dim iFilePtr As Integer
        Dim iLeftArrayFilePtr As Integer
        Dim iCount As Integer
        Dim iRightArrayFilePtr As Integer

        On Error GoTo ProcError
        If sgVocabSaveFileName = "" Then
            MsgBox("Error! Vocabulary save file name not set!")
            Exit Sub
        End If
        If System.IO.File.Exists(sgVocabSaveFileName & ".bak") Then
            Kill(sgVocabSaveFileName & ".bak")
        End If
        If System.IO.File.Exists(sgVocabSaveFileName & ".left.dat.bak") Then
            Kill(sgVocabSaveFileName & ".left.dat.bak")
        End If
        If System.IO.File.Exists(sgVocabSaveFileName & ".right.dat.bak") Then
            Kill(sgVocabSaveFileName & ".right.dat.bak")
        End If
        If System.IO.File.Exists(sgVocabSaveFileName) Then
            Rename(sgVocabSaveFileName, sgVocabSaveFileName & ".bak")
        End If
        If System.IO.File.Exists(sgVocabSaveFileName & ".left.dat") Then
            Rename(sgVocabSaveFileName & ".left.dat", sgVocabSaveFileName & ".left.dat.bak")
        End If
        If System.IO.File.Exists(sgVocabSaveFileName & ".right.dat") Then
            Rename(sgVocabSaveFileName & ".right.dat", sgVocabSaveFileName & ".right.dat.bak")
        End If
        ' False for the append argument means the .txt file is overwritten; the .dat files are
        ' opened in Binary mode after their old copies were renamed, so they start empty.
        Dim outputFile As New System.IO.StreamWriter(sgVocabSaveFileName & ".txt", False)
        iLeftArrayFilePtr = FreeFile()
        FileOpen(iLeftArrayFilePtr, sgVocabSaveFileName & ".left.dat", OpenMode.Binary)
        iRightArrayFilePtr = FreeFile()
        FileOpen(iRightArrayFilePtr, sgVocabSaveFileName & ".right.dat", OpenMode.Binary)
        ' All three files are written in ID order in one loop, which keeps line N of the text file
        ' and record N of each .dat file describing the same word for InitialiseVocabulary.
        For iCount = 1 To igVocabTotalWords
            outputFile.WriteLine(sgVocab(iCount) & vbTab & Format(igVocabCount(iCount), ""))
            FilePut(iLeftArrayFilePtr, igLeftVocabArrayPointer(iCount))
            FilePut(iRightArrayFilePtr, igRightVocabArrayPointer(iCount))
        Next iCount
        FileClose(iLeftArrayFilePtr, iRightArrayFilePtr)
        outputFile.Close()
        Exit Sub
ProcError:
        MsgBox("Error with vocabulary!" & vbCrLf & Err.Description)
        ' Resume Next continues with the statement after the failing one, so an error shows a
        ' message and the remaining steps still run.
        Resume Next
    End Sub
    ''' <summary>
    ''' Copies the three files found on disk under the last base path to a new base path. It copies
    ''' what was last saved, so SaveVocabulary must run first if the copy should include words added
    ''' since then.
    ''' </summary>
    Sub CopyLastSavedVocabularyToNewLocation(ByRef sNewFileNameAndPath As String)
        On Error GoTo ProcError
        For Each sEnding As String In {".txt", ".left.dat", ".right.dat"}
            FileCopy(sgVocabSaveFileName & sEnding, sNewFileNameAndPath & sEnding)
        Next
        Exit Sub
ProcError:
        MsgBox("System error trying to copy vocabulary to " & sNewFileNameAndPath & "." & vbCrLf & Err.Description)
    End Sub

    ''' <summary>
    ''' Adds every space-separated word, lowercased, to the vocabulary with the given frequency and
    ''' records nothing else. Unlike the indexing version, it applies no filtering or stemming.
    ''' </summary>
    Public Sub AddPlainTextWordListToVocabulary(ByRef sPlainTextWordList As String, ByRef iWordFrequencyToRecordInVocabulary As Integer)
        Dim iPtr As Integer
        Dim iNextLine As Integer
        Dim sWord As String
        iPtr = 1
        ' The search starts one character after the word start; for "cat dog" the first space is
        ' found at 4, giving "cat", and the next search from 6 finds none, so the loop ends.
        iNextLine = InStr(iPtr + 1, sPlainTextWordList, " ")
        Do Until iNextLine <= 0
            sWord = LCase(Mid(sPlainTextWordList, iPtr, iNextLine - iPtr))
            Call i_FindWordInVocabularyOrAddIt(sWord, iWordFrequencyToRecordInVocabulary)
            iPtr = iNextLine + 1
            iNextLine = InStr(iPtr + 1, sPlainTextWordList, " ")
        Loop
        ' The text after the last space, such as "dog" in the trace above, is added here; a text
        ' with no spaces is added whole.
        If Len(sPlainTextWordList) > 0 Then
            sWord = LCase(Mid(sPlainTextWordList, iPtr))
            Call i_FindWordInVocabularyOrAddIt(sWord, iWordFrequencyToRecordInVocabulary)
        End If
    End Sub
    ''' <summary>
    ''' Cleans each space-separated word with i_WordIsValidToIndex, stores accepted words in the
    ''' vocabulary, and appends one (iSourceID, word ID) pair per accepted word to the caller's
    ''' parallel arrays. iArrayItemCount and iArrayMaxItems are updated in place, so the caller
    ''' keeps them between calls.
    ''' </summary>
    Public Sub AddPlainTextWordListToVocabularyAndBuildIndex(ByRef sPlainTextWordList As String, ByRef iSourceID As Integer, ByRef iArraySourceID() As Integer, ByRef iArrayWordID() As Integer, ByRef iArrayItemCount As Integer, ByRef iArrayMaxItems As Integer, ByRef iWordFrequencyToRecordInVocabulary As Integer)
        Dim iPtr As Integer
        Dim iNextLine As Integer
        Dim iWordID As Integer
        Dim sWord As String
        ' A single leading space is skipped; for a text of just " ", iPtr stays at 1, the search
        ' finds nothing, and the lone space becomes the last word.
        If InStr(sPlainTextWordList, " ") = 1 Then
            If Len(sPlainTextWordList) = 1 Then
                iPtr = 1
            Else
                iPtr = 2
            End If
        Else
            iPtr = 1
        End If
        iNextLine = InStr(iPtr + 1, sPlainTextWordList, " ")
        Do Until iNextLine <= 0
            sWord = LCase(Mid(sPlainTextWordList, iPtr, iNextLine - iPtr))
            ' The filter may rewrite sWord through ByRef, so the stored vocabulary form is the
            ' cleaned one, such as "cat" for "cats" when plural stemming is on.
            If i_WordIsValidToIndex(sWord) Then
                iWordID = i_FindWordInVocabularyOrAddIt(sWord, iWordFrequencyToRecordInVocabulary)
                ' Add into arrays
                iArrayItemCount = iArrayItemCount + 1
                ' Growth doubles the caller's bound, so iArrayMaxItems must be positive
                ' beforehand, since doubling 0 gives no room for the new pair.
                If iArrayItemCount > iArrayMaxItems Then
                    iArrayMaxItems = iArrayMaxItems * 2
                    ReDim Preserve iArraySourceID(iArrayMaxItems)
                    ReDim Preserve iArrayWordID(iArrayMaxItems)
                End If
                iArraySourceID(iArrayItemCount) = iSourceID
                iArrayWordID(iArrayItemCount) = iWordID
            End If
            iPtr = iNextLine + 1
            iNextLine = InStr(iPtr + 1, sPlainTextWordList, " ")
        Loop
        ' Add last word (if any)
        If Len(sPlainTextWordList) > 0 Then
            ' The final word goes through the same filter and array growth as the words inside the
            ' loop.
            sWord = LCase(Mid(sPlainTextWordList, iPtr))
            If i_WordIsValidToIndex(sWord) Then
                iWordID = i_FindWordInVocabularyOrAddIt(sWord, iWordFrequencyToRecordInVocabulary)
                iArrayItemCount = iArrayItemCount + 1
                If iArrayItemCount > iArrayMaxItems Then
                    iArrayMaxItems = iArrayMaxItems * 2
                    ReDim Preserve iArraySourceID(iArrayMaxItems)
                    ReDim Preserve iArrayWordID(iArrayMaxItems)
                End If
                iArraySourceID(iArrayItemCount) = iSourceID
                iArrayWordID(iArrayItemCount) = iWordID
            End If
        End If
    End Sub

#Region "Word filtering"

    ''' <summary>
    ''' Strips a trailing "s" from words longer than two characters unless they end in "is", "us",
    ''' "ss" or "as"; a trailing "'s" is removed whole. For example "cats" becomes "cat", "dog's"
    ''' becomes "dog", and "bus", "class" and "has" stay the same.
    ''' </summary>
    Public Sub RemovePlurals(ByRef sWord As String)
        If Right(sWord, 1) = "s" Then
            If Len(sWord) > 2 Then
                If Right(sWord, 2) <> "is" Then
                    If Right(sWord, 2) <> "us" Then
                        If Right(sWord, 2) <> "ss" Then
                            If Right(sWord, 2) <> "as" Then
                                If Right(sWord, 2) = "'s" Then
                                    sWord = Left(sWord, Len(sWord) - 2)
                                Else
                                    sWord = Left(sWord, Len(sWord) - 1)
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Empties the word when any character repeats three times in a row, for example "aaah" or
    ''' "zzz", so the caller's emptiness check then rejects it. Words of two letters or fewer are
    ''' left alone.
    ''' </summary>
    Private Sub BanTripleLetterWords(ByRef sWord As String)
        Dim iWordLen As Integer
        Dim iLetterCount As Integer
        Dim iCount As Integer
        Dim sPrevLetter As String
        iWordLen = Len(sWord)
        If iWordLen < 3 Then Exit Sub
        sPrevLetter = Left(sWord, 1)
        iLetterCount = 1
        For iCount = 2 To iWordLen
            If Mid(sWord, iCount, 1) = sPrevLetter Then
                iLetterCount = iLetterCount + 1
                If iLetterCount > 2 Then
                    sWord = ""
                    Exit For
                End If
            Else
                iLetterCount = 1
                sPrevLetter = Mid(sWord, iCount, 1)
            End If
        Next iCount
    End Sub

    ''' <summary>
    ''' Returns True (-1) or False (0) through an Integer return type and rewrites sWord in place
    ''' with its cleaned form. Plural removal and stemming run last and apply to every word that
    ''' reaches them; the word is accepted when something is left afterwards.
    ''' </summary>
    Private Function i_WordIsValidToIndex(ByRef sWord As String) As Integer
        Dim iCount As Integer
        Dim sChar As String
        Dim bInWord As Boolean
        bInWord = False
        ' The character scan and every cleaning step that depends on bInWord run only when this
        ' flag is on; otherwise the word goes straight to the stemming steps.
        If igOnlyIndexWordsContainingASCIICharacters Then
            For iCount = 1 To Len(sWord)
                sChar = Mid(sWord, iCount, 1)
                Select Case sChar
                    ' The listed punctuation marks and digits set bInWord, which enables the
                    ' cleaning block below; plain a to z letters pass without setting it, and any
                    ' character that matches no case rejects the word.
                    Case "'", """", "&", ";", ":", ",", ".", "#", "-", "(", ")", """, """, "?", "0" To "9"
                        bInWord = True
                    Case "a" To "z"
                    Case "a" To "a"
                        If Not igIndexWordsContainingNonUKASCIICharacters Then
                            Return False
                        End If
                    Case "¿" To "ÿ"
                        If Not igIndexWordsContainingNonUKASCIICharacters Then
                            Return False
                        End If
                        If sChar = "÷" Then Return False
                        If sChar = "×" Then Return False
                    Case "¡"
                        If Not igIndexWordsContainingNonUKASCIICharacters Then
                            Return False
                        End If
                    Case Else
                        Return False
                End Select
            Next iCount
        End If
        ' A word made only of plain letters never sets bInWord, so it skips URL, entity, number
        ' and punctuation handling entirely.
        If bInWord Then
            If igIgnoreWordsContainingURLs Then
                If InStr(sWord, "://") > 0 Then Return False
            End If
            ' With escaped words ignored, any "&", "#" or ";" rejects the word; otherwise only a
            ' leading one does, and entities are decoded below.
            If igIgnoreEscapedWords Then
                If InStr(sWord, "&") > 0 Then Return False
                If InStr(sWord, "#") > 0 Then Return False
                If InStr(sWord, ";") > 0 Then Return False
            Else
                If Left(sWord, 1) = "&" Then Return False
                If Left(sWord, 1) = "#" Then Return False
                If Left(sWord, 1) = ";" Then Return False
                ' Entities are decoded only when both & and ; occur. Apostrophe-like ones become '
                ' and dash-like ones become -. &lt;, &nbsp;, &mdash; and &#160; cut the word at
                ' that point and keep only the text before it.
                If InStr(sWord, "&") > 0 Then
                    If InStr(sWord, ";") > 0 Then
                        If InStr(sWord, "&amp;") > 0 Then
                            sWord = Replace(sWord, "&amp;", "&")
                        End If
                        If InStr(sWord, "&quot;") > 0 Then
                            sWord = Replace(sWord, "&quot;", "'")
                        End If
                        If InStr(sWord, "&rsquo;") > 0 Then
                            sWord = Replace(sWord, "&rsquo;", "'")
                        End If
                        If InStr(sWord, "&rdquo;") > 0 Then
                            sWord = Replace(sWord, "&rdquo;", "'")
                        End If
                        If InStr(sWord, "&apos;") > 0 Then
                            sWord = Replace(sWord, "&apos;", "'")
                        End If
                        If InStr(sWord, "&#39;") > 0 Then
                            sWord = Replace(sWord, "&#39;", "'")
                        End If
                        If InStr(sWord, "&#45;") > 0 Then
                            sWord = Replace(sWord, "&#45;", "-")
                        End If
                        If InStr(sWord, "&#039;") > 0 Then
                            sWord = Replace(sWord, "&#039;", "'")
                        End If
                        If InStr(sWord, "&#146;") > 0 Then
                            sWord = Replace(sWord, "&#146;", "'")
                        End If
                        If InStr(sWord, "&#8211;") > 0 Then
                            sWord = Replace(sWord, "&#8211;", "-")
                        End If
                        If InStr(sWord, "&#8212;") > 0 Then
                            sWord = Replace(sWord, "&#8212;", "-")
                        End If
                        If InStr(sWord, "&#8217;") > 0 Then
                            sWord = Replace(sWord, "&#8217;", "'")
                        End If
                        If InStr(sWord, "&#8220;") > 0 Then
                            sWord = Replace(sWord, "&#8220;", """")
                        End If
                        If InStr(sWord, "&#8221;") > 0 Then
                            sWord = Replace(sWord, "&#8221;", """")
                        End If
                        If InStr(sWord, "&#8230;") > 0 Then
                            sWord = Replace(sWord, "&#8230;", "")
                        End If
                        If InStr(sWord, "&lt;") > 0 Then
                            sWord = Left(sWord, InStr(sWord, "&lt;") - 1)
                        End If
                        If InStr(sWord, "&nbsp;") > 0 Then
                            sWord = Left(sWord, InStr(sWord, "&nbsp;") - 1)
                        End If
                        If InStr(sWord, "&mdash;") > 0 Then
                            sWord = Left(sWord, InStr(sWord, "&mdash;") - 1)
                        End If
                        If InStr(sWord, "&#160;") > 0 Then
                            sWord = Left(sWord, InStr(sWord, "&#160;") - 1)
                        End If
                        ' Keeps only the text after the last "&gt;"; for example "a&gt;b" becomes
                        ' "b".
                        If InStr(sWord, "&gt;") > 0 Then
                            sWord = Mid(sWord, InStrRev(sWord, "&gt;") + 4)
                        End If
                    End If
                End If
            End If
            ' With the numbers flag on, any digit rejects the word; with it off, only a leading
            ' digit does, so "4x4" is rejected but "x4" is not.
            If igIgnoreWordsContainingNumbers Then
                If InStr(sWord, "0") Then Return False
                If InStr(sWord, "1") Then Return False
                If InStr(sWord, "2") Then Return False
                If InStr(sWord, "3") Then Return False
                If InStr(sWord, "4") Then Return False
                If InStr(sWord, "5") Then Return False
                If InStr(sWord, "6") Then Return False
                If InStr(sWord, "7") Then Return False
                If InStr(sWord, "8") Then Return False
                If InStr(sWord, "9") Then Return False
            Else
                ' Sorting here uses ordinary string comparison, so the "0" To "9" range matches a
                ' first character from 0 through 9.
                Select Case Left(sWord, 1)
                    Case "0" To "9"
                        Return False
                End Select
            End If
            ' A word emptied by the entity cuts above, for example "&lt;b" with escaped words not
            ' ignored, is rejected here.
            If sWord <> "" Then
                Select Case Left(sWord, 1)
                    ' See if first letter of word is a punctuation mark
                    Case """", "'", "-"
                        ' Ignore this character
                        sWord = Mid(sWord, 2)
                        ' At most three leading quote, apostrophe or dash characters are stripped;
                        ' for example "'-word" becomes "word". Stripping stops and the word is
                        ' rejected as soon as it becomes empty.
                        If sWord = "" Then Return False
                        Select Case Left(sWord, 1)
                            Case """", "'", "-"
                                ' Ignore this character
                                sWord = Mid(sWord, 2)
                                If sWord = "" Then Return False
                                Select Case Left(sWord, 1)
                                    Case """", "'", "-"
                                        ' Ignore this character
                                        sWord = Mid(sWord, 2)
                                        If sWord = "" Then Return False
                                End Select
                        End Select
                End Select
                ' If there are any closing brackets just remove anything in title to the right (gets rid of anonymising text in brackets)
                If InStr(sWord, ")") > 0 Then
                    ' Cuts at the first ")"; for example "name)x" becomes "name".
                    sWord = Left(sWord, InStr(sWord, ")") - 1)
                End If
                ' Delete anything after two dashes
                If InStr(sWord, "--") > 0 Then
                    ' Cuts at the first double dash; for example "well--then" becomes "well".
                    sWord = Left(sWord, InStr(sWord, "--") - 1)
                End If
                ' Remove text enclosed by bracket
                If InStr(sWord, "(") > 0 Then
                    If InStr(sWord, "linktocomments") > 0 Then Return False
                    ' Keeps the text after the last "(", and a word containing "linktocomments" is
                    ' rejected outright. For example "(see" becomes "see".
                    sWord = Mid(sWord, InStrRev(sWord, "(") + 1)
                End If
                ' Remove text before colon
                If InStr(sWord, ":") > 0 Then
                    ' Keeps the text after the last colon; for example "re:topic" becomes "topic".
                    ' The steps run in order, so "(see:this" first becomes "see:this" and then
                    ' "this".
                    sWord = Mid(sWord, InStrRev(sWord, ":") + 1)
                End If
                If sWord = "" Then Return False
            Else
                Return False
            End If
            ' Up to three trailing marks from the list are trimmed, for example "end.'" becomes
            ' "end". Any comma, full stop, double quote, semicolon or question mark left inside
            ' the word, or an inverted question or exclamation mark, rejects it.
            If igRemovePunctuationFromWords Then
                Select Case Right(sWord, 1)
                    Case ".", ",", ";", ":", "-", "'", """"
                        sWord = Left(sWord, Len(sWord) - 1)
                        If sWord = "" Then Return False
                        Select Case Right(sWord, 1)
                            Case ".", ",", ";", ":", "-", "'", """"
                                sWord = Left(sWord, Len(sWord) - 1)
                                If sWord = "" Then Return False
                                Select Case Right(sWord, 1)
                                    Case ".", ",", ";", ":", "-", "'", """"
                                        sWord = Left(sWord, Len(sWord) - 1)
                                        If sWord = "" Then Return False
                                End Select
                        End Select
                End Select
                If InStr(sWord, ",") > 0 Then Return False
                If InStr(sWord, ".") > 0 Then Return False
                If InStr(sWord, """") > 0 Then Return False
                If InStr(sWord, ";") > 0 Then Return False
                If InStr(sWord, "?") > 0 Then Return False
                If InStr(sWord, "¿") > 0 Then Return False
                If InStr(sWord, "¡") > 0 Then Return False
            End If
        End If
        ' Stemming runs whether or not the cleaning block ran, so it applies to plain-letter words
        ' too.
        If igBasicStemmingNoPlurals Then
            RemovePlurals(sWord)
        End If
        If igPorterWordStemming Then
            PorterAlgorithm(sWord)
        End If
        ' Plural removal keeps at least two characters, so an empty result here comes from the
        ' cleaning steps or the Porter routine.
        If sWord = "" Then
            Return False
        Else
            Return True
        End If
    End Function
#End Region

    ''' <summary>
    ''' Joins the vocabulary words for iWordID(iFirstWord) through iWordID(iLastWord) with single
    ''' spaces. iFirstWord is passed ByVal, so moving the start for a highlight does not change the
    ''' caller's value. When the range is empty, no assignment is made and the function returns
    ''' Nothing.
    ''' </summary>
    Public Function s_ConvertArrayToStringUsingVocabulary(ByRef iWordID() As Integer, ByVal iFirstWord As Integer, ByRef iLastWord As Integer, Optional ByRef iMaxWords As Integer = 0, Optional ByRef iWordIDToHighlight As Integer = 0, Optional ByRef iWordIDToIgnore As Integer = 0) As String
        ' OJO: Highlighted text doesn't work when ignore word is included
        Dim iCount As Integer
        Dim iLastWordToPush As Integer
        ' Moves the start to eight positions before the first occurrence of the highlighted ID, if
        ' that lies after the given start; for example, with a start of 1 and a match at 20,
        ' output begins at 12.
        If iWordIDToHighlight > 0 Then
            For iCount = iFirstWord To iLastWord
                If iWordIDToHighlight = iWordID(iCount) Then
                    If iCount - 8 > iFirstWord Then iFirstWord = iCount - 8
                    Exit For
                End If
            Next iCount
        End If
        ' The first word is handled apart from the loop so that words after it can be added with a
        ' leading space; an ignored first word is left out.
        If iWordIDToIgnore > 0 Then
            If iLastWord >= iFirstWord AndAlso iWordID(iFirstWord) <> iWordIDToIgnore Then
                s_ConvertArrayToStringUsingVocabulary = sgVocab(iWordID(iFirstWord))
            End If
        Else
            If iLastWord >= iFirstWord Then
                s_ConvertArrayToStringUsingVocabulary = sgVocab(iWordID(iFirstWord))
            End If
        End If
        iLastWordToPush = iLastWord
        ' The cap applies when the span is longer than iMaxWords, and it keeps iMaxWords plus one
        ' words; for example, 1 to 20 with a maximum of 5 becomes 1 to 6.
        If iMaxWords > 0 Then
            If iLastWord - iFirstWord > iMaxWords Then
                iLastWordToPush = iMaxWords + iFirstWord
            End If
        End If
        ' Words after the first that carry the ignored ID are dropped, and every other word is
        ' appended after a single space.
        If iWordIDToIgnore > 0 Then
            For iCount = iFirstWord + 1 To iLastWordToPush
                If iWordID(iCount) <> iWordIDToIgnore Then
                    s_ConvertArrayToStringUsingVocabulary = s_ConvertArrayToStringUsingVocabulary & " " & sgVocab(iWordID(iCount))
                End If
            Next iCount
        Else
            For iCount = iFirstWord + 1 To iLastWordToPush
                s_ConvertArrayToStringUsingVocabulary = s_ConvertArrayToStringUsingVocabulary & " " & sgVocab(iWordID(iCount))
            Next iCount
        End If
    End Function
End Module
