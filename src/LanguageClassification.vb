''' <summary>
''' Tags lines of tab-separated text files by language using keyword lists. In the keyword path, a
''' fixed table of seven languages is built first. Then the chosen text column of each line is
''' lowercased and split into words, and each language scores one point per word equal to one of its
''' keywords. The output copies each line with its per-language scores and the number of the
''' top-scoring language. Scores sit in a 2D array indexed by language and 1-based line number, and
''' row 0 stays zero as the baseline for picking the winner. A separate routine reads a file twice:
''' first it tallies English and foreign substring hits per position that i_GetTriePositionForString
''' returns for the ID column, then it sends each line to an English or a foreign file by those
''' tallies.
''' </summary>
Module LanguageClassification
    ''' <summary>
    ''' Both passes look up the same position for a line's ID, so the second pass reads the totals
    ''' the first pass built. The word lists are comma-separated strings, and StreamWriter
    ''' overwrites both output files.
    ''' </summary>
    Public Sub LanguageID(ByRef sInputYouTubeFile As String, iTextCol As Integer, iIDCol As Integer, _
                          sEnglishWordList As String, sForeignWordList As String, _
                          ByRef sEnglishFileName As String, ByRef sForeignFileName As String)
        ' Fixed room for 500001 positions, shared by the lookup arrays and the two count arrays; a
        ' returned position indexes straight into the counts.
        Dim sUnsortedKey(500000) As String, iLeftLink(500000) As Integer, iRightLink(500000) As Integer
        Dim iEnglishCount(500000) As Integer, iForeignCount(500000) As Integer
        Dim iLast As Integer
        Dim sLine As String, sParts() As String
        Dim iPosition As Integer
        Dim iWordCount As Integer

        'get English info
        Dim sEnglishWord() As String = sEnglishWordList.Split(",")
        ' UBound gives the last index, so the For loops below cover every listed word.
        Dim iEnglishCount400 As Integer = UBound(sEnglishWord)

        Dim sForeignWord() As String = sForeignWordList.Split(",")
        Dim iForeignCount400 As Integer = UBound(sForeignWord)

        Dim sr As New System.IO.StreamReader(sInputYouTubeFile)
        sLine = sr.ReadLine

        Do While Not sLine Is Nothing

            If sLine <> "" Then
                sParts = sLine.Split(vbTab)
                ' Lines without an ID column are skipped, as are blank lines by the test above.
                If UBound(sParts) < iIDCol Then GoTo NextLine

                'search the Trie for this word ID
                iPosition = i_GetTriePositionForString(sParts(iIDCol), sUnsortedKey, iLeftLink, iRightLink, iLast, False)

                'English test
                For iWordCount = 0 To iEnglishCount400

                    'count instances of English words in this video
                    If sParts(iTextCol).IndexOf(sEnglishWord(iWordCount)) >= 0 Then
                        ' IndexOf is a case-sensitive substring test, so "he" also hits "the" or
                        ' "when"; Exit For means a line adds at most one to the English count,
                        ' however many list words it holds.
                        iEnglishCount(iPosition) += 1
                        Exit For
                    End If

                Next iWordCount

                'foreign text
                For iWordCount = 0 To iForeignCount400

                    'count instances of foreign words in this video
                    If sParts(iTextCol).IndexOf(sForeignWord(iWordCount)) >= 0 Then
                        ' Same one-per-line rule for the foreign list; one line can add to both
                        ' counts.
                        iForeignCount(iPosition) += 1
                        Exit For
                    End If
                Next iWordCount
            End If
NextLine:
            sLine = sr.ReadLine
        Loop
        sr.Close()
        ' Lets the window handle pending messages between the two passes.
        System.Windows.Forms.Application.DoEvents()


        'create English and foreign versions
        sr = New System.IO.StreamReader(sInputYouTubeFile)
        Dim swEnglish As System.IO.StreamWriter = Nothing
        Dim swForeign As System.IO.StreamWriter = Nothing
        ' The reader opens before the Try, but Finally still closes it along with whichever
        ' writers were created, even if opening one of them fails.
        Try
        swEnglish = New System.IO.StreamWriter(sEnglishFileName)
        swForeign = New System.IO.StreamWriter(sForeignFileName)

        sLine = sr.ReadLine

        Do While Not sLine Is Nothing

            If sLine <> "" Then
                sParts = sLine.Split(vbTab)
                If UBound(sParts) < iIDCol Then GoTo NextLine3

                'search the Trie for this word ID
                iPosition = i_GetTriePositionForString(sParts(iIDCol), sUnsortedKey, iLeftLink, iRightLink, iLast, False)

                ' Example: English 3 and foreign 0 goes to the English file; English 3 with
                ' foreign 1, or English 0, goes to the foreign file.
                If iEnglishCount(iPosition) > 0 And iForeignCount(iPosition) = 0 Then
                    swEnglish.WriteLine(sLine)
                Else
                    swForeign.WriteLine(sLine)
                End If
            End If
NextLine3:
            sLine = sr.ReadLine
        Loop

        Finally
        sr.Close()
        If swEnglish IsNot Nothing Then swEnglish.Close()
        If swForeign IsNot Nothing Then swForeign.Close()
        End Try

    End Sub
    'actual language classification part
    Public Sub CountWordGroupsInFileColumn(ByRef sFileName As String, ByRef sLines() As String, _
ByRef sLanguageKeywords(,) As String, ByRef sLanguageName() As String, ByRef iLanguageCount As Integer, _
                  ByRef iLanguageKeywordCount() As Integer, iTextCol As Integer, _
                  ByRef iTextWordCount(,) As Integer, ByRef iFileLineCount As Integer)
        ' Fills sLines and iTextWordCount by line number from 1, using keyword tables in the
        ' layout LoadLanguageWords builds.
        Dim iLineCount As Integer, sParseLine() As String
        Dim sWords() As String
        Dim iTextLength As Integer, iWord As Integer, iLanguage As Integer
        Dim jKeyword As Integer, sr As System.IO.StreamReader

        'set up a 2D array for counting words in each comment
        'to avoid problems with resizing 2D arrays, need to use 1 column
        iFileLineCount = modBasicFileOperations.i_CountLinesInFile(sFileName, False)
        ' iTextCol arrives 1-based and becomes a split index, so 4 selects sParseLine(3); it is
        ' ByVal, so the caller's value is unchanged.
        iTextCol = iTextCol - 1

        'some files may have one extra word i.e. December +1
        ReDim iTextWordCount(iLanguageCount, iFileLineCount)
        ' The ReDim above zeroes every score, and row 0 is never written. sLines has one extra
        ' slot because each ReadLine stores into iLineCount + 1 before the counter moves, and the
        ' final Nothing lands there too.
        ReDim sLines(iFileLineCount + 1)
        sr = New System.IO.StreamReader(sFileName)
        ' Slot 0 of sLines stays empty; real lines start at 1.
        sLines(iLineCount + 1) = sr.ReadLine
        Do While sLines(iLineCount + 1) IsNot Nothing

            'increment counter
            iLineCount += 1

            'break the line into tab-delimited columns
            sParseLine = sLines(iLineCount).Split(vbTab)
            ' A line with too few columns keeps zero scores but stays in sLines, so output rows
            ' still line up.
            If UBound(sParseLine) < iTextCol Then GoTo NextLine

            'separate the sentence into words
            sWords = s_SplitSentenceIntoWords(sParseLine(iTextCol).ToLower)
            ' Last index, so the word loop covers every word.
            iTextLength = UBound(sWords)

            'check each keyword against every word in the sentence to see which language 
            For iLanguage = 1 To iLanguageCount

                'for each language, for each word in its keyword table

                For jKeyword = 1 To iLanguageKeywordCount(iLanguage)

                    'check each sentence word to see if it is in the keyword table
                    For iWord = 0 To iTextLength
                        ' Whole-word comparison on lowercased text, unlike the substring test in
                        ' LanguageID. Every occurrence counts, so "The cat, the hat." scores
                        ' English 2 from "the", and a keyword listed twice in one language adds
                        ' twice.
                        If sWords(iWord) = sLanguageKeywords(iLanguage, jKeyword) Then

                            'increment the score of this language
                            iTextWordCount(iLanguage, iLineCount) += 1
                        End If
                    Next iWord
                Next jKeyword
            Next iLanguage
NextLine:
            sLines(iLineCount + 1) = sr.ReadLine
        Loop
        sr.Close()
    End Sub
    ''' <summary>
    ''' Turns sentence punctuation into spaces, pads angle brackets, squeezes runs of spaces and
    ''' splits on single spaces.
    ''' </summary>
    Public Function s_SplitSentenceIntoWords(sSentences As String) As String()

        'replace strange breaks
        If sSentences.IndexOf(".") >= 0 Then sSentences = sSentences.Replace(".", " ")
        If sSentences.IndexOf(",") >= 0 Then sSentences = sSentences.Replace(",", " ")
        If sSentences.IndexOf("?") >= 0 Then sSentences = sSentences.Replace("?", " ")
        If sSentences.IndexOf("!") >= 0 Then sSentences = sSentences.Replace("!", " ")
        If sSentences.IndexOf(":") >= 0 Then sSentences = sSentences.Replace(":", " ")

        'make sure < > tags are not glued to other words
        If sSentences.IndexOf("<") >= 0 Then sSentences = sSentences.Replace("<", " <")
        If sSentences.IndexOf(">") >= 0 Then sSentences = sSentences.Replace("> ", " ")
        If sSentences.IndexOf(">") >= 0 Then sSentences = sSentences.Replace(">", "> ")

        'remove multiple spaces
        If sSentences.IndexOf("    ") >= 0 Then sSentences = sSentences.Replace("    ", " ")
        If sSentences.IndexOf("    ") >= 0 Then sSentences = sSentences.Replace("    ", " ")
        If sSentences.IndexOf("    ") >= 0 Then sSentences = sSentences.Replace("    ", " ")
        ' Replace does not rescan its own output, so three spaces become two on this pass and one
        ' on the next. Runs that remain leave empty entries after Split, which match no keyword.
        If sSentences.IndexOf("  ") >= 0 Then sSentences = sSentences.Replace("  ", " ")
        If sSentences.IndexOf("  ") >= 0 Then sSentences = sSentences.Replace("  ", " ")

        'break the sentence into words
        Return sSentences.Trim.Split(" ")
    End Function
    ''' <summary>
    ''' Language numbers run 1 to 7 and keyword positions start at 1; index 0 in both dimensions is
    ''' unused.
    ''' </summary>
    Public Sub LoadLanguageWords(ByRef sLanguageKeywords(,) As String, ByRef sLanguageName() As String,
ByRef iLanguageCount As Integer, ByRef iLanguageKeywordCount() As Integer)
        Dim jKeyword As Integer
        Dim maxKeywords As Integer
        Dim sWordsInOrder() As String

        'set up language words
        maxKeywords = 50
        ' The arrays are sized for 7 languages and 50 keywords each before the count restarts at 1
        ' and climbs back to 7; adding a language needs this 7 raised, and a list over 50 words
        ' would run past the array.
        iLanguageCount = 7
        ReDim sLanguageName(iLanguageCount)
        ReDim iLanguageKeywordCount(iLanguageCount)
        ReDim sLanguageKeywords(iLanguageCount, maxKeywords)

        iLanguageCount = 1
        sLanguageName(iLanguageCount) = "English"
        sWordsInOrder = ("the,this,that,are,who,why,yes,he,she,it,all,about,and,are,back,be,because,that,what,know,for,have," _
            & "my,just,your,with,right,about,here,like,out,going,if,think").Split(",")
        For jKeyword = 0 To UBound(sWordsInOrder)
            sLanguageKeywords(iLanguageCount, jKeyword + 1) = sWordsInOrder(jKeyword).ToLower
        Next jKeyword
        ' Counts entries, not distinct words: English has 34 entries stored at 1 to 34, with
        ' "are", "that" and "about" listed twice.
        iLanguageKeywordCount(iLanguageCount) = UBound(sWordsInOrder) + 1


        iLanguageCount += 1
        sLanguageName(iLanguageCount) = "French"
        sWordsInOrder = "les,le,elle,donc,est,avoir,ne,vous,aller,faire,tout,ce,une,mes,pouvoir,vouloir,mais,dans,savoir,voir,mon".Split(",")
        For jKeyword = 0 To UBound(sWordsInOrder)
            sLanguageKeywords(iLanguageCount, jKeyword + 1) = sWordsInOrder(jKeyword).ToLower
        Next jKeyword
        iLanguageKeywordCount(iLanguageCount) = UBound(sWordsInOrder) + 1

        iLanguageCount += 1
        sLanguageName(iLanguageCount) = "German"
        sWordsInOrder = "das,ist,du,ich,nicht,und,sie,wir,zu,ein,mir,auf,dass,eine,dich,von,nein,einen,kann".Split(",")
        For jKeyword = 0 To UBound(sWordsInOrder)
            sLanguageKeywords(iLanguageCount, jKeyword + 1) = sWordsInOrder(jKeyword).ToLower
        Next jKeyword
        iLanguageKeywordCount(iLanguageCount) = UBound(sWordsInOrder) + 1

        iLanguageCount += 1
        sLanguageName(iLanguageCount) = "Spanish"
        sWordsInOrder = "las,los,el,haber,para,estar,tener,todo,pero,hacer,decir,poder,este,esta,ir,otro,otra,ya,ver,porque,cuando,mucho,saber,alguno".Split(",")
        For jKeyword = 0 To UBound(sWordsInOrder)
            sLanguageKeywords(iLanguageCount, jKeyword + 1) = sWordsInOrder(jKeyword).ToLower
        Next jKeyword
        iLanguageKeywordCount(iLanguageCount) = UBound(sWordsInOrder) + 1

        iLanguageCount += 1
        sLanguageName(iLanguageCount) = "Italian"
        sWordsInOrder = "che,di,io,ci,bene,sei,mio,tutto,della,gli,lei,mia".Split(",")
        For jKeyword = 0 To UBound(sWordsInOrder)
            sLanguageKeywords(iLanguageCount, jKeyword + 1) = sWordsInOrder(jKeyword).ToLower
        Next jKeyword
        iLanguageKeywordCount(iLanguageCount) = UBound(sWordsInOrder) + 1

        iLanguageCount += 1
        sLanguageName(iLanguageCount) = "Dutch"
        sWordsInOrder = "ik,niet,een,hij,dat,het,zijn,voor,aan,ook,maar,bij,uit,nog,worden,naar,heeft,tot,wordt,meer,kan,hebben,geen,kunnen,deze,veel".Split(",")
        For jKeyword = 0 To UBound(sWordsInOrder)
            sLanguageKeywords(iLanguageCount, jKeyword + 1) = sWordsInOrder(jKeyword).ToLower
        Next jKeyword
        iLanguageKeywordCount(iLanguageCount) = UBound(sWordsInOrder) + 1

        iLanguageCount += 1
        sLanguageName(iLanguageCount) = "Portuguese"
        ' Portuguese, the longest list, has 32 entries. Words such as "sei" (also Italian) or
        ' "kan" (German and Dutch) score for every language that lists them.
        sWordsInOrder = "dem,nao,um,uma,os,bem,em,ele,isso,sim,meu,muito,foi,ela,fazer,vai,isto,tem,minha,ao,tenho,vou,sei,quem,onde,entao,dizer,seu,coisa,mesmo,bom,mim".Split(",")
        For jKeyword = 0 To UBound(sWordsInOrder)
            sLanguageKeywords(iLanguageCount, jKeyword + 1) = sWordsInOrder(jKeyword).ToLower
        Next jKeyword
        iLanguageKeywordCount(iLanguageCount) = UBound(sWordsInOrder) + 1

    End Sub
    ''' <summary>
    ''' Runs the keyword path end to end on the fourth tab-separated field, which the output header
    ''' labels Description.
    ''' </summary>
    Public Sub ClassifyLongResultsFileLanguage(sLongResultsFile As String, sSaveFile As String, ByRef frmSearch As Search)
        'load language-type keywords
        Dim sLanguageKeywords(,) As String, sLanguageName() As String, iLanguageCount As Integer,
            iLanguageKeywordCount() As Integer
        LoadLanguageWords(sLanguageKeywords, sLanguageName, iLanguageCount, iLanguageKeywordCount)
        frmSearch.Text = "Language info loaded"
        ' DoEvents lets the new caption paint before the long counting step.
        System.Windows.Forms.Application.DoEvents()

        Dim iTextWordCount(,) As Integer, sLines() As String, iFileLineCount As Integer
        'classify the text of LongResults files
        CountWordGroupsInFileColumn(sLongResultsFile, sLines, sLanguageKeywords, sLanguageName, iLanguageCount,
iLanguageKeywordCount, 4, iTextWordCount, iFileLineCount)
        frmSearch.Text = "Long results classified"
        System.Windows.Forms.Application.DoEvents()

        'print language results
        PrintLanguageResults(sLines, sLanguageName, iLanguageCount, iTextWordCount, iFileLineCount, sSaveFile)
    End Sub

    Public Sub PrintLanguageResults(ByRef sLines() As String, ByRef sLanguageName() As String, iLanguageCount As Integer,
                                    ByRef iTextWordCount(,) As Integer, iFileLineCount As Integer, ByRef sSaveFile As String)
        Dim swSaveFile As New System.IO.StreamWriter(sSaveFile)
        Dim iLine As Integer, iLanguage As Integer, jLanguage As Integer
        ' The header names four leading columns, but each data row is the original line copied
        ' whole.
        swSaveFile.Write("URL" & vbTab & "Title" & vbTab & "Query" & vbTab & "Description")
        For iLanguage = 1 To iLanguageCount
            swSaveFile.Write(vbTab & sLanguageName(iLanguage))
        Next iLanguage
        swSaveFile.WriteLine(vbTab & "LanguageGuess")
        For iLine = 1 To iFileLineCount
            'find maximum count for this video
            jLanguage = 0
            For iLanguage = 1 To iLanguageCount
                If iTextWordCount(iLanguage, iLine) > iTextWordCount(jLanguage, iLine) Then
                    jLanguage = iLanguage
                End If
            Next iLanguage

            swSaveFile.Write(sLines(iLine))
            For iLanguage = 1 To iLanguageCount
                swSaveFile.Write(vbTab & iTextWordCount(iLanguage, iLine))
            Next iLanguage
            ' The guess is written as the language number, not its name.
            swSaveFile.WriteLine(vbTab & jLanguage)
        Next iLine
        swSaveFile.Close()
    End Sub

End Module
