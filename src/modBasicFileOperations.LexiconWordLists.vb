' Breaks a line of text into words or word n-grams, registers each in a term trie held in
' caller-owned parallel arrays (sTerm plus the less/more pointer arrays), and appends the
' resulting term ids to a 1-based occurrence list. Each line is first passed through UnAccent,
' then scanned character by character to find word boundaries; each word is cleaned by
' ListWordsInWordAgainstLexicon_TidyWord before i_GetTriePositionForString returns its id. The
' n-gram path buffers cleaned words in a sentence array and hands them to
' ListNgramsInTextAgainstLexicon_FromSentenceArray at certain closing punctuation and at the end
' of the line. The caller owns every array and its count and max value, and these methods double
' arrays in place, so each max must match its array's upper bound. Smaller helpers strip
' apostrophes, map Greek letters to names and remove sub/superscript tags.
Partial Module modBasicFileOperations

    ''' <summary>
    ''' Ids are stored in text order from index 1 upward, one per kept word, and sLine is changed in
    ''' place by UnAccent. A nonzero bIncludeBadWords also keeps words ended by unlisted characters.
    ''' Example with bIncludeBadWords = 0, "cat's and/or dogs.": "cat's" ends at the space and is
    ''' tidied to "cat"; "and" ends at "/" and is dropped; "or" starts after "/" and ends at the
    ''' space; "dogs" ends at the period. That gives three ids.
    ''' </summary>
    Public Sub ListWordsInTextAgainstLexicon(ByRef sLine As String, ByVal bIncludeBadWords As Integer, ByVal bRemovePluralsFromAllWords As Boolean, ByVal bRemoveAcademicStopwords As Boolean, ByRef sTerm As String(), ByRef iTermLessPtr() As Integer, ByRef iTermMorePtr() As Integer, ByRef iTermCount As Integer, ByRef iTermMax As Integer, ByRef iTermIdList() As Integer, ByRef iTermIdCount As Integer, ByRef iTermIdMax As Integer)
        Dim iLetterNow As Integer
        Dim iWordStart As Integer = -1
        Dim sOneChar As String
        Dim sWord As String
        Dim bIsLetter As Boolean
        Dim sOnePriorChar As String
        Dim bNotLetterThen As Boolean
        Dim sTwoPriorChars As String
        Dim bNotLetterNotNumberThen As Boolean
        Dim iTermId As Integer
        ' Accented Latin letters are mapped to plain ones first so that they fall into the a–z and
        ' A–Z ranges below. Any other non-ASCII letter stays outside those ranges and acts as an
        ' unlisted separator.
        UnAccent(sLine)
        For iLetterNow = 0 To sLine.Length - 1
            sOneChar = sLine.Substring(iLetterNow, 1)
            ' The hyphen counts as a letter so hyphenated compounds stay one word; TidyWord later
            ' trims hyphens only from the ends.
            bIsLetter = (sOneChar >= "a" AndAlso sOneChar <= "z") OrElse
                (sOneChar >= "A" AndAlso sOneChar <= "Z") OrElse
                sOneChar = "-"
            If bIsLetter Then
                ' The start checks are made only when no word is in progress, so letters inside a
                ' word never re-test their neighbours.
                If iWordStart < 0 Then
                    If iLetterNow = 0 Then
                        iWordStart = iLetterNow
                    Else
                        sOnePriorChar = sLine.Substring(iLetterNow - 1, 1)
                        ' A word may start only after a character that is not a digit, period or
                        ' letter. Letters straight after a digit ("3rd") or a period (".net")
                        ' therefore start nothing, and because each later letter sees a letter
                        ' before it, the whole run is skipped until a separator.
                        bNotLetterThen = (
                            (sOnePriorChar < "0" OrElse sOnePriorChar > "9") AndAlso
                            sOnePriorChar <> "." AndAlso
                            (sOnePriorChar < "a" OrElse sOnePriorChar > "z") AndAlso
                            (sOnePriorChar < "A" OrElse sOnePriorChar > "Z")
                            )
                        If bNotLetterThen Then
                            ' After an apostrophe the word starts, except when a digit comes
                            ' before the apostrophe. For example, the "s" of "1990's" is skipped,
                            ' while "'tis" or " 'quoted" starts at the letter.
                            If sOnePriorChar = "'" Then
                                If iLetterNow = 1 Then
                                    iWordStart = iLetterNow
                                Else
                                    sTwoPriorChars = sLine.Substring(iLetterNow - 2, 1)
                                    If sTwoPriorChars >= "0" AndAlso sTwoPriorChars <= "9" Then
                                        'don't set word_start; will catch this with endings in the number as part of the next letters
                                    Else
                                        iWordStart = iLetterNow
                                    End If
                                End If
                            Else
                                iWordStart = iLetterNow
                            End If
                        End If
                    End If
                End If
            ElseIf sOneChar = "'" OrElse sOneChar = "’" Then
                'can get apostrophized terms which we want to keep with the built word
                'but they will be ended by a space or period and will get a term id there
                'don't need to set to -1
            ElseIf (sOneChar >= "0" AndAlso sOneChar <= "9") Then
                ' A digit discards any word in progress without recording it. For example, "abc1
                ' def" yields only "def".
                iWordStart = -1
            Else
                'bIsLetter is false
                bNotLetterNotNumberThen = Not (
                    sOneChar <> " " AndAlso
                    sOneChar <> """" AndAlso sOneChar <> ")" AndAlso sOneChar <> "]" AndAlso sOneChar <> "!" AndAlso sOneChar <> "," AndAlso sOneChar <> ":" AndAlso sOneChar <> ";" AndAlso sOneChar <> "."
                    ) OrElse sOneChar = "?"
                ' A space, double quote, ")", "]", "!", comma, colon, semicolon, period or "?"
                ' closes the current word and records it.
                If bNotLetterNotNumberThen Then
                    If iWordStart >= 0 Then
                        ' Reserves at least one slot past iTermCount before the trie call, so
                        ' there is room if the word becomes a new term.
                        If iTermCount >= iTermMax Then
                            iTermMax = iTermMax * 2
                            ReDim Preserve sTerm(iTermMax)
                            ReDim Preserve iTermLessPtr(iTermMax)
                            ReDim Preserve iTermMorePtr(iTermMax)
                        End If
                        sWord = sLine.Substring(iWordStart, iLetterNow - iWordStart)
                        ' The start is cleared before tidying so the next qualifying letter can
                        ' begin a fresh word.
                        iWordStart = -1
                        ListWordsInWordAgainstLexicon_TidyWord(sWord, bRemovePluralsFromAllWords, bRemoveAcademicStopwords)
                        If sWord <> "" Then
                            iTermId = i_GetTriePositionForString(sWord, sTerm, iTermLessPtr, iTermMorePtr, iTermCount, False)
                            'change here: need to maintain list of ALL terms that occur
                            iTermIdCount = iTermIdCount + 1
                            ' The count is incremented before the store, so ids fill
                            ' 1..iTermIdCount and index 0 stays unused. Doubling once the count
                            ' reaches the max keeps the index within the ReDim bound, since ReDim
                            ' x(n) gives indexes 0..n.
                            If iTermIdCount >= iTermIdMax Then
                                iTermIdMax = iTermIdMax * 2
                                ReDim Preserve iTermIdList(iTermIdMax)
                            End If
                            iTermIdList(iTermIdCount) = iTermId
                        End If
                    End If
                Else
                    ' Any other character, such as "/", "(", "&" or an unmapped non-ASCII letter,
                    ' ends the word too, but the word is kept only when bIncludeBadWords is
                    ' nonzero.
                    If bIncludeBadWords Then
                        If iWordStart >= 0 Then
                            If iTermCount >= iTermMax Then
                                iTermMax = iTermMax * 2
                                ReDim Preserve sTerm(iTermMax)
                                ReDim Preserve iTermLessPtr(iTermMax)
                                ReDim Preserve iTermMorePtr(iTermMax)
                            End If
                            sWord = sLine.Substring(iWordStart, iLetterNow - iWordStart)
                            ListWordsInWordAgainstLexicon_TidyWord(sWord, bRemovePluralsFromAllWords, bRemoveAcademicStopwords)
                            If sWord <> "" Then
                                iTermId = i_GetTriePositionForString(sWord, sTerm, iTermLessPtr, iTermMorePtr, iTermCount, False)
                                'change here: need to maintain list of ALL terms that occur
                                iTermIdCount = iTermIdCount + 1
                                If iTermIdCount >= iTermIdMax Then
                                    iTermIdMax = iTermIdMax * 2
                                    ReDim Preserve iTermIdList(iTermIdMax)
                                End If
                                iTermIdList(iTermIdCount) = iTermId
                            End If
                        End If
                    End If
                    ' Cleared in both outcomes, so a word ended by an unlisted character is never
                    ' carried past it.
                    iWordStart = -1
                End If
            End If
        Next iLetterNow
        'and tidy up
        If iWordStart >= 0 Then
            If iTermCount >= iTermMax Then
                iTermMax = iTermMax * 2
                ReDim Preserve sTerm(iTermMax)
                ReDim Preserve iTermLessPtr(iTermMax)
                ReDim Preserve iTermMorePtr(iTermMax)
            End If
            sWord = sLine.Substring(iWordStart)
            ListWordsInWordAgainstLexicon_TidyWord(sWord, bRemovePluralsFromAllWords, bRemoveAcademicStopwords)
            If sWord <> "" Then
                iTermId = i_GetTriePositionForString(sWord, sTerm, iTermLessPtr, iTermMorePtr, iTermCount, False)
                'change here: need to maintain list of ALL terms that occur
                iTermIdCount = iTermIdCount + 1
                If iTermIdCount >= iTermIdMax Then
                    iTermIdMax = iTermIdMax * 2
                    ReDim Preserve iTermIdList(iTermIdMax)
                End If
                iTermIdList(iTermIdCount) = iTermId
            End If
        End If
    End Sub

    ''' <summary>
    ''' Uses the same scan as ListWordsInTextAgainstLexicon, but cleaned words are buffered per
    ''' sentence and turned into iNgramLength-word terms joined by "_". No n-gram spans a flush
    ''' point, and only n-gram ids, not single words, are appended to iTermIdList.
    ''' </summary>
    Public Sub ListNgramsInTextAgainstLexicon(ByRef sLine As String, ByVal bIncludeBadWords As Integer, ByVal bRemovePluralsFromAllWords As Boolean, ByVal bRemoveAcademicStopwords As Boolean, ByVal iNgramLength As Integer, ByRef sTerm() As String, ByRef iTermLessPtr() As Integer, ByRef iTermMorePtr() As Integer, ByRef iTermCount As Integer, ByRef iTermMax As Integer, ByRef iTermIdList() As Integer, ByRef iTermIdCount As Integer, ByRef iTermIdMax As Integer)
        Dim iLetterNow As Integer
        Dim iWordStart As Integer = -1
        Dim sOneChar As String
        Dim sWord As String
        Dim bIsLetter As Boolean
        Dim sOnePriorChar As String
        Dim bNotLetterThen As Boolean
        Dim sTwoPriorChars As String
        Dim bNotLetterNotNumberThen As Boolean
        Dim sSentenceList() As String
        Dim iArraySize As Integer
        Dim iSentenceCount As Integer = 0
        ' This size is a first estimate of the word count; words split by punctuation without
        ' spaces can exceed it. For example, "a,b,c" gives size 2, and the third word triggers the
        ' doubling below.
        iArraySize = i_CountMatchingCharsInString(sLine, " ") + 2
        ' Words are stored from index 1, and index 0 is never used, matching the 1-based reads in
        ' the n-gram helper.
        ReDim sSentenceList(iArraySize)
        UnAccent(sLine)
        For iLetterNow = 0 To sLine.Length - 1
            sOneChar = sLine.Substring(iLetterNow, 1)
            bIsLetter = (sOneChar >= "a" AndAlso sOneChar <= "z") OrElse
                (sOneChar >= "A" AndAlso sOneChar <= "Z") OrElse
                sOneChar = "-"
            If bIsLetter Then
                If iWordStart < 0 Then
                    If iLetterNow = 0 Then
                        iWordStart = iLetterNow
                    Else
                        sOnePriorChar = sLine.Substring(iLetterNow - 1, 1)
                        bNotLetterThen = (
                            (sOnePriorChar < "0" OrElse sOnePriorChar > "9") AndAlso
                            sOnePriorChar <> "." AndAlso
                            (sOnePriorChar < "a" OrElse sOnePriorChar > "z") AndAlso
                            (sOnePriorChar < "A" OrElse sOnePriorChar > "Z")
                            )
                        If bNotLetterThen Then
                            If sOnePriorChar = "'" Then
                                If iLetterNow = 1 Then
                                    iWordStart = iLetterNow
                                Else
                                    sTwoPriorChars = sLine.Substring(iLetterNow - 2, 1)
                                    If sTwoPriorChars >= "0" AndAlso sTwoPriorChars <= "9" Then
                                        'don't set word_start; will catch this with endings in the number as part of the next letters
                                    Else
                                        iWordStart = iLetterNow
                                    End If
                                End If
                            Else
                                iWordStart = iLetterNow
                            End If
                        End If
                    End If
                End If
            ElseIf sOneChar = "'" OrElse sOneChar = "’" Then
                'can get apostrophized terms which we want to keep with the built word
                'but they will be ended by a space or period and will get a term id there
                'don't need to set to -1
            ElseIf (sOneChar >= "0" AndAlso sOneChar <= "9") Then
                iWordStart = -1
            Else
                'bIsLetter is false
                bNotLetterNotNumberThen = Not (
                    sOneChar <> " " AndAlso
                    sOneChar <> "," AndAlso sOneChar <> ":" AndAlso sOneChar <> ";" AndAlso sOneChar <> "."
                    ) OrElse sOneChar = "?"
                ' A space, comma, colon, semicolon, period or "?" only closes the word and appends
                ' it, so n-grams run across commas and full stops.
                If bNotLetterNotNumberThen Then
                    If iWordStart >= 0 Then
                        sWord = sLine.Substring(iWordStart, iLetterNow - iWordStart)
                        iWordStart = -1
                        ListWordsInWordAgainstLexicon_TidyWord(sWord, bRemovePluralsFromAllWords, bRemoveAcademicStopwords)
                        If sWord <> "" Then
                            iSentenceCount = iSentenceCount + 1
                            ' The count is raised before the store, so doubling when it reaches
                            ' iArraySize keeps index iSentenceCount within the array's upper
                            ' bound.
                            If iSentenceCount = iArraySize Then
                                iArraySize = iArraySize * 2
                                ReDim Preserve sSentenceList(iArraySize)
                            End If
                            sSentenceList(iSentenceCount) = sWord
                        End If
                    End If
                Else
                    ' Period, colon, semicolon and "?" are already caught above, so only a double
                    ' quote, ")", "]" or "!" reach this test as terminators; they close the word
                    ' and also flush the sentence.
                    bNotLetterNotNumberThen = Not (
                        sOneChar <> """" AndAlso sOneChar <> ")" AndAlso sOneChar <> "]" AndAlso sOneChar <> "!" AndAlso sOneChar <> ":" AndAlso sOneChar <> ";" AndAlso sOneChar <> "."
                        ) OrElse sOneChar = "?"
                    If bNotLetterNotNumberThen Then
                        ' The flush happens only when a word is in progress. In "cat )", the space
                        ' has already closed "cat", so the ")" neither closes a word nor flushes.
                        If iWordStart >= 0 Then
                            sWord = sLine.Substring(iWordStart, iLetterNow - iWordStart)
                            iWordStart = -1
                            ListWordsInWordAgainstLexicon_TidyWord(sWord, bRemovePluralsFromAllWords, bRemoveAcademicStopwords)
                            If sWord <> "" Then
                                iSentenceCount = iSentenceCount + 1
                                If iSentenceCount = iArraySize Then
                                    iArraySize = iArraySize * 2
                                    ReDim Preserve sSentenceList(iArraySize)
                                End If
                                sSentenceList(iSentenceCount) = sWord
                            End If
                            ' After the n-grams are built the count is reset, so the next sentence
                            ' overwrites the buffer from index 1; old entries above the count are
                            ' ignored.
                            ListNgramsInTextAgainstLexicon_FromSentenceArray(sSentenceList, iSentenceCount, iNgramLength, sTerm, iTermLessPtr, iTermMorePtr, iTermCount, iTermMax, iTermIdList, iTermIdCount, iTermIdMax)
                            iSentenceCount = 0
                        End If
                    Else
                        ' An unlisted character keeps the word only when bIncludeBadWords is
                        ' nonzero, and it never flushes the sentence.
                        If bIncludeBadWords Then
                            If iWordStart >= 0 Then
                                sWord = sLine.Substring(iWordStart, iLetterNow - iWordStart)
                                ListWordsInWordAgainstLexicon_TidyWord(sWord, bRemovePluralsFromAllWords, bRemoveAcademicStopwords)
                                If sWord <> "" Then
                                    iSentenceCount = iSentenceCount + 1
                                    If iSentenceCount = iArraySize Then
                                        iArraySize = iArraySize * 2
                                        ReDim Preserve sSentenceList(iArraySize)
                                    End If
                                    sSentenceList(iSentenceCount) = sWord
                                End If
                            End If
                        End If
                        iWordStart = -1
                    End If
                End If
            End If
        Next iLetterNow
        'and tidy up
        If iWordStart >= 0 Then
            sWord = sLine.Substring(iWordStart)
            ListWordsInWordAgainstLexicon_TidyWord(sWord, bRemovePluralsFromAllWords, bRemoveAcademicStopwords)
            If sWord <> "" Then
                iSentenceCount = iSentenceCount + 1
                If iSentenceCount = iArraySize Then
                    iArraySize = iArraySize * 2
                    ReDim Preserve sSentenceList(iArraySize)
                End If
                sSentenceList(iSentenceCount) = sWord
            End If
        End If
        ' Flushes whatever sentence remains. An empty or short buffer produces nothing, because
        ' the helper returns when there are fewer words than the n-gram length.
        ListNgramsInTextAgainstLexicon_FromSentenceArray(sSentenceList, iSentenceCount, iNgramLength, sTerm, iTermLessPtr, iTermMorePtr, iTermCount, iTermMax, iTermIdList, iTermIdCount, iTermIdMax)
    End Sub

    ''' <summary>
    ''' Reads words 1..iWordCount and builds each run of iNgramLength consecutive words ending at
    ''' iWordNow, giving iWordCount - iNgramLength + 1 terms. Each term is joined with "_", looked
    ''' up in the trie, and its id is appended exactly as in ListWordsInTextAgainstLexicon. Example
    ''' with n = 3 and words big, red, dog, ran: "big_red_dog" then "red_dog_ran".
    ''' </summary>
    Private Sub ListNgramsInTextAgainstLexicon_FromSentenceArray(ByRef sWordList() As String, ByVal iWordCount As Integer, ByVal iNgramLength As Integer, ByRef sTerm() As String, ByRef iTermLessPtr() As Integer, ByRef iTermMorePtr() As Integer, ByRef iTermCount As Integer, ByRef iTermMax As Integer, ByRef iTermIdList() As Integer, ByRef iTermIdCount As Integer, ByRef iTermIdMax As Integer)

        Dim iWordNow As Integer
        Dim iTermId As Integer
        Dim iNextInIteration As Integer
        Dim sTermNgram As String

        ' A sentence shorter than the n-gram, such as two words with n = 3, adds nothing to the
        ' trie or the id list.
        If iWordCount < iNgramLength Then Exit Sub

        Select Case iNgramLength
            Case 2
                ' Each n-gram adds at most one trie term, and there are at most iWordCount
                ' n-grams. So the arrays double until the current count plus that bound
                ' no longer exceeds iTermMax.
                Do While iTermCount + iWordCount > iTermMax
                    iTermMax = iTermMax * 2
                    ReDim Preserve sTerm(iTermMax)
                    ReDim Preserve iTermLessPtr(iTermMax)
                    ReDim Preserve iTermMorePtr(iTermMax)
                Loop
                ' iWordNow is the index of the n-gram's last word, so starting at iNgramLength
                ' makes the earliest word read index 1.
                For iWordNow = iNgramLength To iWordCount
                    sTermNgram = sWordList(iWordNow - 1) &
                        "_" &
                        sWordList(iWordNow)
                    iTermId = i_GetTriePositionForString(sTermNgram, sTerm, iTermLessPtr, iTermMorePtr, iTermCount, False)
                    iTermIdCount = iTermIdCount + 1
                    If iTermIdCount >= iTermIdMax Then
                        iTermIdMax = iTermIdMax * 2
                        ReDim Preserve iTermIdList(iTermIdMax)
                    End If
                    iTermIdList(iTermIdCount) = iTermId
                Next iWordNow

            Case 3
                Do While iTermCount + iWordCount > iTermMax
                    iTermMax = iTermMax * 2
                    ReDim Preserve sTerm(iTermMax)
                    ReDim Preserve iTermLessPtr(iTermMax)
                    ReDim Preserve iTermMorePtr(iTermMax)
                Loop
                ' For trigrams the window is iWordNow-2..iWordNow; the first pass uses words 1, 2
                ' and 3.
                For iWordNow = iNgramLength To iWordCount
                    sTermNgram = sWordList(iWordNow - 2) &
                        "_" &
                        sWordList(iWordNow - 1) &
                        "_" &
                        sWordList(iWordNow)
                    iTermId = i_GetTriePositionForString(sTermNgram, sTerm, iTermLessPtr, iTermMorePtr, iTermCount, False)
                    iTermIdCount = iTermIdCount + 1
                    If iTermIdCount >= iTermIdMax Then
                        iTermIdMax = iTermIdMax * 2
                        ReDim Preserve iTermIdList(iTermIdMax)
                    End If
                    iTermIdList(iTermIdCount) = iTermId
                Next iWordNow

            Case 4
                Do While iTermCount + iWordCount > iTermMax
                    iTermMax = iTermMax * 2
                    ReDim Preserve sTerm(iTermMax)
                    ReDim Preserve iTermLessPtr(iTermMax)
                    ReDim Preserve iTermMorePtr(iTermMax)
                Loop
                ' For four-grams the window is iWordNow-3..iWordNow; the first pass uses words 1
                ' to 4.
                For iWordNow = iNgramLength To iWordCount
                    sTermNgram = sWordList(iWordNow - 3) &
                        "_" &
                        sWordList(iWordNow - 2) &
                        "_" &
                        sWordList(iWordNow - 1) &
                        "_" &
                        sWordList(iWordNow)
                    iTermId = i_GetTriePositionForString(sTermNgram, sTerm, iTermLessPtr, iTermMorePtr, iTermCount, False)
                    iTermIdCount = iTermIdCount + 1
                    If iTermIdCount >= iTermIdMax Then
                        iTermIdMax = iTermIdMax * 2
                        ReDim Preserve iTermIdList(iTermIdMax)
                    End If
                    iTermIdList(iTermIdCount) = iTermId
                Next iWordNow

            Case Else
                Do While iTermCount + iWordCount > iTermMax
                    iTermMax = iTermMax * 2
                    ReDim Preserve sTerm(iTermMax)
                    ReDim Preserve iTermLessPtr(iTermMax)
                    ReDim Preserve iTermMorePtr(iTermMax)
                Loop

                ' Lengths above four first join the last four words, then prepend the earlier ones
                ' in the inner loop.
                For iWordNow = iNgramLength To iWordCount
                    sTermNgram = sWordList(iWordNow - 3) &
                        "_" &
                        sWordList(iWordNow - 2) &
                        "_" &
                        sWordList(iWordNow - 1) &
                        "_" &
                        sWordList(iWordNow)
                    ' Offsets 4 to n-1 are prepended one at a time, nearest first. With n = 5 and
                    ' iWordNow = 5, words 2–5 are joined, then word 1 is added in front, giving
                    ' "w1_w2_w3_w4_w5".
                    For iNextInIteration = 4 To iNgramLength - 1
                        sTermNgram = sWordList(iWordNow - iNextInIteration) &
                            "_" &
                            sTermNgram
                    Next iNextInIteration
                    iTermId = i_GetTriePositionForString(sTermNgram, sTerm, iTermLessPtr, iTermMorePtr, iTermCount, False)
                    iTermIdCount = iTermIdCount + 1
                    If iTermIdCount >= iTermIdMax Then
                        iTermIdMax = iTermIdMax * 2
                        ReDim Preserve iTermIdList(iTermIdMax)
                    End If
                    iTermIdList(iTermIdCount) = iTermId
                Next iWordNow

        End Select

    End Sub

    ''' <summary>
    ''' Cleans a raw word in place, and an empty result tells the callers to skip it. Apostrophes go
    ''' first, so "dogs'" becomes "dogs" before the plural step. Leading and trailing hyphens are
    ''' then trimmed, and RemovePlurals runs only when the option is set and an "s" is present. The
    ''' stopword test sees the final form.
    ''' </summary>
    Public Sub ListWordsInWordAgainstLexicon_TidyWord(ByRef sTerm As String, ByVal bRemovePluralsFromAllWords As Boolean, ByVal bRemoveAcademicStopwords As Boolean)
        ChopEndingApostropheFromWordAgressive(sTerm)
        ' For example, "-word-" becomes "word" while "well-known" is unchanged. A token made only
        ' of hyphens becomes empty and is dropped by the callers.
        If sTerm.IndexOf("-") >= 0 Then
            sTerm = sTerm.Trim("-"c)
        End If
        If bRemovePluralsFromAllWords AndAlso sTerm.IndexOf("s") >= 0 Then
            RemovePlurals(sTerm)
        End If
        If bRemoveAcademicStopwords AndAlso b_IsAcademicStopword(sTerm) Then
            sTerm = ""
        End If
    End Sub

    ''' <summary>
    ''' Removes one trailing straight apostrophe unless an "s" comes before it: "rock'" becomes
    ''' "rock", while "dogs'" is kept. The length check guarantees the two-character substring
    ''' exists.
    ''' </summary>
    Public Sub ChopEndingApostropheFromWord(ByRef sTerm As String)
        If sTerm.Length > 1 AndAlso sTerm.Substring(sTerm.Length - 1, 1) = "'" AndAlso sTerm.Substring(sTerm.Length - 2, 2) <> "s'" Then
            sTerm = sTerm.Substring(0, sTerm.Length - 1)
        End If
    End Sub

    ''' <summary>
    ''' Removes at most one trailing straight apostrophe, then one trailing curly one, then a
    ''' trailing "'s", then a trailing "’s", each step applied to the result of the last. "James's"
    ''' becomes "James" and "dogs'" becomes "dogs". The length guards leave a lone "'" or a bare
    ''' "'s" as they are.
    ''' </summary>
    Public Sub ChopEndingApostropheFromWordAgressive(ByRef sTerm As String)
        If sTerm.Length > 1 AndAlso sTerm.Substring(sTerm.Length - 1, 1) = "'" Then
            sTerm = sTerm.Substring(0, sTerm.Length - 1)
        End If
        If sTerm.Length > 1 AndAlso sTerm.Substring(sTerm.Length - 1, 1) = "’" Then
            sTerm = sTerm.Substring(0, sTerm.Length - 1)
        End If
        If sTerm.Length > 2 AndAlso sTerm.Substring(sTerm.Length - 2, 2) = "'s" Then
            sTerm = sTerm.Substring(0, sTerm.Length - 2)
        End If
        If sTerm.Length > 2 AndAlso sTerm.Substring(sTerm.Length - 2, 2) = "’s" Then
            sTerm = sTerm.Substring(0, sTerm.Length - 2)
        End If
    End Sub

    Public Sub UnAccent(ByRef sString As String) 'This prepares the string for counting.
        ' The two arrays are parallel: each character is replaced by the character at the same
        ' index in the second array. Spaces line up between groups and map to themselves, and the
        ' loop bound comes from the first array, so the second must be at least as long.
        Dim sAccent1() As Char = "àèìòùÀÈÌÒÙ äëïöüÄËÏÖÜ âêîôûÂÊÎÔÛ áćéíóúÁÉÍÓÚðÐýÝ ãñõÃÑÕšŠžŽçÇåÅøØ āēīōū čňř ş".ToCharArray
        Dim sAccent2() As Char = "aeiouAEIOU aeiouAEIOU aeiouAEIOU aceiouAEIOUdDyY anoANOsSzZcCaAoO aeiou cnr s".ToCharArray
        Dim iArrayCount As Integer

        For iArrayCount = 0 To sAccent1.GetUpperBound(0)
            sString = sString.Replace(sAccent1(iArrayCount), sAccent2(iArrayCount))
        Next
    End Sub

    ''' <summary>
    ''' Maps the listed lowercase Greek letters to their names so they become a–z letters. Otherwise
    ''' the word-listing scans would treat them as unlisted separators. Each IndexOf guard skips the
    ''' Replace call when the letter is absent.
    ''' </summary>
    Public Sub ReplaceGreekLettersWithWords(ByRef sString As String) 'This prepares the string for counting.
        If sString.IndexOf("α") >= 0 Then
            sString = sString.Replace("α", "alpha")
        End If
        If sString.IndexOf("β") >= 0 Then
            sString = sString.Replace("β", "beta")
        End If
        If sString.IndexOf("γ") >= 0 Then
            sString = sString.Replace("γ", "gamma")
        End If
        If sString.IndexOf("δ") >= 0 Then
            sString = sString.Replace("δ", "delta")
        End If
        If sString.IndexOf("ε") >= 0 Then
            sString = sString.Replace("ε", "epsilon")
        End If
        If sString.IndexOf("λ") >= 0 Then
            sString = sString.Replace("λ", "lambda")
        End If
        If sString.IndexOf("μ") >= 0 Then
            sString = sString.Replace("μ", "mu")
        End If
        If sString.IndexOf("θ") >= 0 Then
            sString = sString.Replace("θ", "theta")
        End If
        If sString.IndexOf("ω") >= 0 Then
            sString = sString.Replace("ω", "omega")
        End If
    End Sub

    ''' <summary>
    ''' Removes inf and sup tags but keeps their content, so "CO&lt;inf&gt;2&lt;/inf&gt;" becomes
    ''' "CO2". Strings without "&lt;" return at once, and other tags are untouched.
    ''' </summary>
    Public Sub ReplaceMathsTags(ByRef sString As String) 'This prepares the string for counting.
        If sString.IndexOf("<") < 0 Then Exit Sub
        If sString.IndexOf("</inf>") >= 0 Then
            sString = sString.Replace("</inf>", "")
        End If
        If sString.IndexOf("<inf>") >= 0 Then
            sString = sString.Replace("<inf>", "")
        End If
        If sString.IndexOf("</sup>") >= 0 Then
            sString = sString.Replace("</sup>", "")
        End If
        If sString.IndexOf("<sup>") >= 0 Then
            sString = sString.Replace("<sup>", "")
        End If
    End Sub

End Module
