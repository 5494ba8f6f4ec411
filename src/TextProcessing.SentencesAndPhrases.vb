Imports System.IO
Imports System.Text

Imports Microsoft.VisualBasic.ControlChars

Partial Module TextProcessing

#Region "Non-Specific Text Processing"

    ''' <summary>
    ''' Splits the cells of column iSourceCol by sSeparator and, for each distinct text, sums the
    ''' value in column iFreqCol of every line it appears in.
    ''' </summary>
    Public Sub CountFrequencyOfTextsInColumnNVariableSeparatorAndFreq(ByRef sSourceFile As String, ByVal iSourceCol As Integer, ByVal iFreqCol As Integer, ByVal bToLower As Boolean, ByVal sTargetFile As String, ByVal sSeparator As String)
        'similar to below sub, but freq is given in col iFreqCol rather than calculated as lines
        Dim LineItems() As String
        Dim TextListItems() As String
        Dim lineIn As String
        Dim srSource As StreamReader
        Dim swTarget As StreamWriter
        ' Columns are given 1-based and used 0-based here.
        iSourceCol = iSourceCol - 1
        iFreqCol = iFreqCol - 1
        '---------------Trie structure fields--------------
        Dim WordTrie() As String            'text being searched for (Node x contains WordTrie(x)(=WordIndex)
        Dim TextIndex() As Integer
        Dim TextFrequency() As Integer
        Dim MaxNoOfTrieTexts As Integer = 10000
        Dim iTextPositionInTrie As Integer
        'The next is an estimate of the max numbers of different words
        ReDim WordTrie(MaxNoOfTrieTexts)
        ReDim TextIndex(MaxNoOfTrieTexts)
        ReDim TextFrequency(MaxNoOfTrieTexts)
        '----------------End of Trie Structure------------
        Dim TextLines(MaxNoOfTrieTexts) As Integer
        Dim TextFrequencyInLine(MaxNoOfTrieTexts) As Integer
        Dim NoOfTexts As Integer
        Dim iText As Integer

        srSource = New StreamReader(sSourceFile)
        Try
        lineIn = srSource.ReadLine
        Do Until lineIn Is Nothing
            If lineIn <> "" Then
                LineItems = lineIn.Split(CChar(vbTab))
                If UBound(LineItems) >= iSourceCol Then
                    If LineItems(iSourceCol) <> "" Then
                        If bToLower Then
                            ' CChar keeps only the first character of sSeparator.
                            TextListItems = LineItems(iSourceCol).ToLower.Split(CChar(sSeparator))
                        Else
                            TextListItems = LineItems(iSourceCol).Split(CChar(sSeparator))
                        End If
                        For iText = 0 To UBound(TextListItems)
                            TextListItems(iText) = TextListItems(iText).Trim
                            If TextListItems(iText) <> "" Then
                                '-------------------------------------------------------------New part as adapting old trie code
                                If NoOfTexts = MaxNoOfTrieTexts Then
                                    'Increase size of arrays
                                    MaxNoOfTrieTexts = MaxNoOfTrieTexts * 2
                                    ReDim Preserve WordTrie(MaxNoOfTrieTexts)
                                    ReDim Preserve TextIndex(MaxNoOfTrieTexts)
                                    ReDim Preserve TextFrequency(MaxNoOfTrieTexts)
                                    ReDim Preserve TextLines(MaxNoOfTrieTexts)
                                    ReDim Preserve TextFrequencyInLine(MaxNoOfTrieTexts)
                                End If
                                iTextPositionInTrie = i_GetTriePositionForStringAndRecordCount(TextListItems(iText), 1, WordTrie, TextLines, TextIndex, TextFrequency, NoOfTexts)
                                ' Val gives 0 for a non-numeric frequency cell, so such a cell
                                ' adds nothing to the frequency total; nor does a row too short
                                ' to hold the frequency cell.
                                If UBound(LineItems) >= iFreqCol Then TextFrequencyInLine(iTextPositionInTrie) = CInt(TextFrequencyInLine(iTextPositionInTrie) + Val(LineItems(iFreqCol)))
                                '-------------------------------------------------------------
                            End If
                        Next iText
                    End If
                End If
            End If
            lineIn = srSource.ReadLine
        Loop
        Finally
            srSource.Close()
        End Try
        'Now print output
        swTarget = New StreamWriter(sTargetFile)
        swTarget.WriteLine("Text" & vbTab & "Lines" & vbTab & "FrequencyTotal")
        ' Slot 0 is not written out; texts are read from index 1 to NoOfTexts.
        For iText = 1 To NoOfTexts
            swTarget.WriteLine(WordTrie(iText) & vbTab & CStr(TextLines(iText)) & vbTab & CStr(TextFrequencyInLine(iText)))
        Next iText
        swTarget.Close()

    End Sub

    Public Function s_MakeListOfHyperlinksFromText(ByRef sHTML As String, sSeparator As String) As String
        'Parse hyperlinks froma raw HTMl suchn as an abstract
        Dim sList1 As String = s_MakeListOfHyperlinksFromTextSpecifiedStart(sHTML, "http://", sSeparator)
        Dim sList2 As String = s_MakeListOfHyperlinksFromTextSpecifiedStart(sHTML, "https://", sSeparator)
        ' Returning the other list alone avoids a stray separator when one scan finds nothing.
        If sList1 = "" Then Return sList2
        If sList2 = "" Then Return sList1
        Return (sList1 & sSeparator & sList2)
    End Function

    Public Function s_MakeListOfHyperlinksFromTextSpecifiedStart(ByRef sHTML As String, ByRef sHyperlinkStart As String, ByVal sSeparator As String) As String
        'Parse hyperlinks froma raw HTMl suchn as an abstract
        Dim iHyperlinkStart As Integer
        Dim iHyperlinkAddOn As Integer
        Dim iMax As Integer
        Dim sList As String

        iHyperlinkStart = sHTML.IndexOf(sHyperlinkStart)
        If iHyperlinkStart < 0 Then Return ""
        Do Until iHyperlinkStart < 0
            iMax = iHyperlinkStart + sHyperlinkStart.Length
            '.....look for next null character (space or HTML symbol)
            For iHyperlinkAddOn = iMax To sHTML.Length - 1
                ' The first character outside this set ends the link, so a space, a double quote
                ' or "<" stops it. "&" and ";" are in the set, which keeps encoded entities such
                ' as "&amp;" inside the link for the cleanup afterwards.
                If "ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz0123456789-._~:/?#[]@!$&'()*+,;=%".IndexOf(sHTML.Substring(iHyperlinkAddOn, 1)) < 0 Then
                    Exit For
                End If
            Next iHyperlinkAddOn
            ' The link runs to the end of the text, so return at once.
            If iHyperlinkAddOn >= sHTML.Length Then
                ' Trimming with the separator's first character removes the separator added in
                ' front of the first link.
                Return (sList & sSeparator & s_TrimBadCharsFromURLinText(sHTML.Substring(iHyperlinkStart))).Trim(CChar(sSeparator))
            Else
                sList = sList & sSeparator & s_TrimBadCharsFromURLinText(sHTML.Substring(iHyperlinkStart, iHyperlinkAddOn - iHyperlinkStart))
            End If
            ' Searching resumes at the character that ended the last link.
            iHyperlinkStart = sHTML.IndexOf(sHyperlinkStart, iHyperlinkAddOn)
        Loop
        Return sList.Trim(CChar(sSeparator))
    End Function

    Private Function s_TrimBadCharsFromURLinText(ByVal sURL As String) As String
        If sURL.IndexOf(".") >= 0 Then sURL = sURL.Trim("."c)
        If sURL.IndexOf(",") >= 0 Then sURL = sURL.Trim(","c)
        If sURL.IndexOf(")") >= 0 Then sURL = sURL.Trim(")"c)
        ' The escaped SUB tags are removed before "&lt;" and "&gt;" are, since removing those
        ' alone would leave "SUB" in the link.
        If sURL.IndexOf("&lt;SUB&gt;") >= 0 Then sURL = sURL.Replace("&lt;SUB&gt;", "")
        If sURL.IndexOf("&lt;/SUB&gt;") >= 0 Then sURL = sURL.Replace("&lt;/SUB&gt;", "")
        ' "&amp;" is decoded to "&", while the other entities are dropped.
        If sURL.IndexOf("&amp;") >= 0 Then sURL = sURL.Replace("&amp;", "&")
        If sURL.IndexOf("&gt;") >= 0 Then sURL = sURL.Replace("&gt;", "")
        If sURL.IndexOf("&lt;") >= 0 Then sURL = sURL.Replace("&lt;", "")
        If sURL.IndexOf("&quot;") >= 0 Then sURL = sURL.Replace("&quot;", "")
        If sURL.IndexOf(";") >= 0 Then sURL = sURL.Trim(";"c)
        If sURL.IndexOf(".") >= 0 Then sURL = sURL.Trim("."c)
        Return sURL
    End Function

#End Region

#Region "Shakespeare"

    Public Sub CreateShakespeareSentencesAllFilesInFolder(ByRef sInputFolder As String)
        'Take the pure text versions of Spakespeare's plays and convert them into 
        'files containin one sentence trext per row
        'Sentences can be sentence enders (. ! ? ; :) or art to next sentence ender.
        'The output files will be called <inputname><sSuffix>[long|short] sentences.txt

        Dim sLongSentenceEnders() As String = "!|?".Split(CChar("|"))
        Dim sLongSuffix As String = " long sentences"
        Dim sShortSentenceEnders() As String = "!|?|;|:".Split(CChar("|"))
        Dim sShortSuffix As String = " short sentences"
        ' The file list is taken before any output is written, so this run does not read its own
        ' outputs. Being .txt files in the same folder, they are picked up by a later run.
        Dim sFilenames() As String = Directory.GetFiles(sInputFolder, "*.txt")
        Dim iFile As Integer


        For iFile = 0 To UBound(sFilenames)
            ' The suffix follows the full name: "a.txt" gives "a.txt long sentences.txt".
            CreateShakespeareSentences(sFilenames(iFile), sLongSentenceEnders, sFilenames(iFile) & sLongSuffix & ".txt")
            CreateShakespeareSentences(sFilenames(iFile), sShortSentenceEnders, sFilenames(iFile) & sShortSuffix & ".txt")
        Next iFile

    End Sub

    Private Sub CreateShakespeareSentences(ByRef sInput As String, ByRef sSentenceEnders() As String, ByRef sOutput As String)
        'Take the pure text versions of Spakespeare's plays and convert them into 
        'files containin one sentence trext per row
        'Sentences can be sentence enders (. ! ? ; :) or art to next sentence ender.
        Dim sLine As String
        Dim sSentence As String = ""
        Dim iEnd As Integer
        Dim srIn As StreamReader
        Dim swOut As StreamWriter = Nothing
        Dim bSkip As Boolean

        srIn = New StreamReader(sInput, System.Text.Encoding.UTF8)
        Try
        swOut = New StreamWriter(sOutput)
        sLine = srIn.ReadLine
        Do Until sLine Is Nothing
            ' A stage direction marker skips itself and the next two lines. The third line read is
            ' then processed as normal text.
            If sLine = "<STAGE DIR>" Then
                sLine = srIn.ReadLine
                sLine = srIn.ReadLine
                sLine = srIn.ReadLine
            End If
            If sLine Is Nothing Then Exit Do
            ' Any line containing "<" is treated as markup: it is not split, and it ends the
            ' pending sentence.
            If sLine.IndexOf("<") >= 0 Then
                bSkip = True
            Else
                bSkip = False
            End If
            If bSkip Then
                PrintIfNotNull(sSentence, swOut)
            Else
                '....break up into sentences
                iEnd = i_SentenceEnd(sLine, sSentenceEnders)
                Do Until iEnd < 0
                    ' The ender character stays on the sentence.
                    sSentence = sSentence & " " & sLine.Substring(0, iEnd + 1).Trim
                    PrintIfNotNull(sSentence, swOut)
                    Try
                        sLine = sLine.Substring(iEnd + 1)
                    Catch ex As Exception
                        sSentence = ""
                    End Try
                    iEnd = i_SentenceEnd(sLine, sSentenceEnders)
                Loop
                ' An unfinished remainder carries into the next line, joined with a space.
                If sLine <> "" Then sSentence = sSentence & " " & sLine
            End If
            sLine = srIn.ReadLine
        Loop
        ' Writes any sentence left unfinished at the end of the file.
        PrintIfNotNull(sSentence, swOut)
        Finally
            srIn.Close()
            If swOut IsNot Nothing Then swOut.Close()
        End Try
    End Sub

    Public Function i_SentenceEnd(ByRef sLine As String, ByRef sSentenceEnders() As String) As Integer
        Dim iEnd As Integer
        Dim iThisEnd As Integer
        Dim iNext As Integer
        ' Returns -1 only when no ender occurs in the line at all.
        iEnd = sLine.IndexOf(".")
        For iNext = 0 To UBound(sSentenceEnders)
            iThisEnd = sLine.IndexOf(sSentenceEnders(iNext))
            ' And binds tighter than OrElse, so this reads "iEnd < 0 OrElse (iThisEnd > 0 And
            ' iThisEnd < iEnd)". An ender at position 0 never displaces a full stop already found:
            ' for "? Yes." the result is 5, not 0.
            If iEnd < 0 OrElse iThisEnd > 0 And iThisEnd < iEnd Then iEnd = iThisEnd
        Next iNext
        Return iEnd
    End Function

    Public Sub PrintIfNotNull(ByRef sText As String, ByRef swOut As StreamWriter)
        ' ByRef: on return sText is always empty, whether it was written or held only whitespace,
        ' so callers can reuse it as the next sentence buffer.
        sText = s_StripMultipleSpaces(sText).Trim
        If sText <> "" Then
            swOut.WriteLine(sText)
            sText = ""
        End If
    End Sub
    Public Function s_StripMultipleSpaces(ByRef sText As String) As String
        ' Returns the input unchanged when there is nothing to collapse. Otherwise it works on a
        ' copy, so the caller's variable is not changed.
        If sText.IndexOf("  ") < 0 AndAlso sText.IndexOf(vbTab) < 0 Then
            Return sText
        Else
            Dim sOut As String = sText
            StripMultipleSpaces(sOut)
            Return sOut
        End If
    End Function

    Public Function s_StripMultipleCharacters(ByRef sText As String, ByRef sChar As String) As String
        If sText.IndexOf(sChar & sChar) < 0 Then
            Return sText
        Else
            Dim sOut As String = sText
            StripMultipleCharacters(sOut, sChar)
            Return sOut
        End If
    End Function

    Public Sub StripMultipleCharacters(ByRef sText As String, ByRef sChar As String)
        ' Any consequtive occurrences of the character are converted to just the one instance
        Dim iLengthBefore As Integer
        If sText.IndexOf(sChar & sChar) < 0 Then Exit Sub
        ' Runs of 8 are collapsed first, then runs of 4, then runs of 2, so long runs shrink in
        ' few passes. A run of 20 becomes 6, then 3, then 1.
        Do Until sText.IndexOf(sChar & sChar & sChar & sChar & sChar & sChar & sChar & sChar) < 0
            iLengthBefore = sText.Length
            sText = sText.Replace(sChar & sChar & sChar & sChar & sChar & sChar & sChar & sChar, sChar)
            ' IndexOf(String) compares by the current culture while Replace compares ordinally, so
            ' IndexOf can report a match that Replace does not remove. Stopping when the length
            ' does not shrink keeps the loop from running forever.
            If sText.Length >= iLengthBefore Then Exit Sub
        Loop
        Do Until sText.IndexOf(sChar & sChar & sChar & sChar) < 0
            iLengthBefore = sText.Length
            sText = sText.Replace(sChar & sChar & sChar & sChar, sChar)
            If sText.Length >= iLengthBefore Then Exit Sub
        Loop
        Do Until sText.IndexOf(sChar & sChar) < 0
            iLengthBefore = sText.Length
            sText = sText.Replace(sChar & sChar, sChar)
            If sText.Length >= iLengthBefore Then Exit Sub
        Loop
    End Sub

    Public Sub StripMultipleSpaces(ByRef sText As String)
        ' Converts multiple spaces into a single space
        Dim iLengthBefore As Integer
        If sText.IndexOf("  ") < 0 AndAlso sText.IndexOf(vbTab) < 0 Then Exit Sub
        ' Tabs become spaces first, so runs mixing tabs and spaces collapse together.
        If sText.IndexOf(vbTab) >= 0 Then
            sText = sText.Replace(vbTab, " ")
        End If
        Do Until sText.IndexOf("        ") < 0
            iLengthBefore = sText.Length
            sText = sText.Replace("        ", " ")
            If sText.Length >= iLengthBefore Then Exit Sub
        Loop
        Do Until sText.IndexOf("    ") < 0
            iLengthBefore = sText.Length
            sText = sText.Replace("    ", " ")
            If sText.Length >= iLengthBefore Then Exit Sub
        Loop
        Do Until sText.IndexOf("  ") < 0
            iLengthBefore = sText.Length
            sText = sText.Replace("  ", " ")
            If sText.Length >= iLengthBefore Then Exit Sub
        Loop
    End Sub

    Public Sub StripQuotes(ByRef sString As String)
        If sString.IndexOf("""") < 0 Then Exit Sub
        ' An escaped quote (\") becomes one apostrophe, backslash included, so a\"b gives a'b.
        ' This must come before the plain replacement, which would otherwise leave "\'".
        If sString.IndexOf("\""") >= 0 Then sString = sString.Replace("\""", "'")
        If sString.IndexOf("""") >= 0 Then sString = sString.Replace("""", "'")
    End Sub

#End Region

#Region "Phrase Citation Impact"

    ''' <summary>
    ''' Writes one row per file and phrase with at least one article, plus the "All" and "Any"
    ''' totals. It then writes a companion "_info.txt" with each file's article count and log mean.
    ''' </summary>
    Public Sub CalculateAverageCitationImpactOfPhrases(ByRef sFilenames() As String, ByRef sPhrases() As String, ByRef iTextColList() As Integer, ByRef sDelimterList() As String, ByVal iCitationCol As Integer, ByRef sSaveFile As String)
        'Calculates citation impact, based on log-transformed normalised citation counts
        'Output citation impact, sd and count of articles for each phrase globally and for each file
        'Includes articles with a phrase in any of the specified columns
        Dim fLogMean(UBound(sFilenames)) As Double
        Dim iArticleCount(UBound(sFilenames)) As Integer
        Dim fErrorBar As Double
        Dim iFile As Integer
        Dim iPhrase As Integer
        Dim iFilePhrase As Integer
        Dim sFileName As String
        Dim sPhrase As String
        'Returned:
        Dim iPhraseArticleCount(UBound(sFilenames) + 1, UBound(sPhrases) + 1) As Integer  'Number of articles containing each phrase
        Dim fNormalisedCitationImpact_LogMean(UBound(sFilenames) + 1, UBound(sPhrases) + 1) As Double 'Average citation impact
        Dim fNormalisedCitationImpact_LogSD(UBound(sFilenames) + 1, UBound(sPhrases) + 1) As Double 'SD citation impact
        CalculateAverageCitationImpactOfPhrasesInFiles(sFilenames, sPhrases, iTextColList, sDelimterList, iCitationCol, fNormalisedCitationImpact_LogMean, fNormalisedCitationImpact_LogSD, iPhraseArticleCount, fLogMean, iArticleCount)
        Dim swOut As StreamWriter
        swOut = New StreamWriter(sSaveFile)
        swOut.WriteLine("File" & vbTab & "Phrase" & vbTab & "Articles" & vbTab & "MeanLogTransformedNormalised" & vbTab & "SDLogTransformedNormalised" & vbTab & "Lower95" & vbTab & "Upper95" & vbTab & "ErrorBar95")
        For iFilePhrase = 0 To UBound(sFilenames) + 1
            For iPhrase = 0 To UBound(sPhrases) + 1
                ' Combinations with no articles are left out of the output.
                If iPhraseArticleCount(iFilePhrase, iPhrase) > 0 Then
                    ' Half-width of the 95% interval, 1.96 × SD / √n. An SD of 0.5 over 25
                    ' articles gives 0.196.
                    fErrorBar = 1.96 * fNormalisedCitationImpact_LogSD(iFilePhrase, iPhrase) / Math.Sqrt(iPhraseArticleCount(iFilePhrase, iPhrase))
                    If iFilePhrase <= UBound(sFilenames) Then sFileName = sFilenames(iFilePhrase) Else sFileName = "All"
                    If iPhrase <= UBound(sPhrases) Then sPhrase = sPhrases(iPhrase) Else sPhrase = "Any"
                    swOut.WriteLine(sFileName & vbTab & sPhrase & vbTab &
                        CStr(iPhraseArticleCount(iFilePhrase, iPhrase)) & vbTab &
                        Format(fNormalisedCitationImpact_LogMean(iFilePhrase, iPhrase), "0.000") & vbTab &
                        Format(fNormalisedCitationImpact_LogSD(iFilePhrase, iPhrase), "0.000") & vbTab &
                        Format(fNormalisedCitationImpact_LogMean(iFilePhrase, iPhrase) - fErrorBar, "0.000") & vbTab &
                        Format(fNormalisedCitationImpact_LogMean(iFilePhrase, iPhrase) + fErrorBar, "0.000") & vbTab &
                        Format(fErrorBar, "0.000"))
                End If
            Next iPhrase
        Next iFilePhrase
        swOut.Close()
        ' Lets the Windows Forms message loop run, so the interface stays responsive.
        System.Windows.Forms.Application.DoEvents()
        swOut = New StreamWriter(s_ChopFileNameExtension(sSaveFile) & "_info.txt")
        swOut.WriteLine("File" & vbTab & "Articles" & vbTab & "Logmean")
        For iFile = 0 To UBound(sFilenames)
            swOut.WriteLine(sFilenames(iFile) & vbTab & CStr(iArticleCount(iFile)) & vbTab & Format(fLogMean(iFile), "0.000"))
        Next iFile
        swOut.Close()
    End Sub

    Public Sub CalculateAverageCitationImpactOfTerms(ByRef sFilenames() As String, ByRef iTextColList() As Integer, ByRef sDelimterList() As String, ByVal iCitationCol As Integer, ByRef sSaveFile As String)
        'Calculates citation impact, based on log-transformed normalised citation counts
        'Output citation impact, sd and count of articles for each term phrase globally for all files combined
        'Includes articles with a term in any of the specified columns; one count per term
        Dim sWords() As String        'Array of unique words
        Dim iWordArticles() As Integer     'Number of articles with each word
        Dim iWordFrequencies() As Integer  'Number of terms in all articles for each word
        Dim iWords As Integer          'Number of unique words
        Dim iArticles As Integer       'Number of articles analysed
        Dim iPos As Integer
        Dim iWord As Integer          'Current unique word
        Dim iFreq As Integer          'Current frequency
        Dim iLine As Integer
        Dim lngMax As Integer          'Maximum frequency of a word
        Dim fTermLogmeans() As Double
        Dim fTermLogSDs() As Double
        Dim iTermsWithXFrequency() As Integer
        Dim fSumLogX() As Double
        Dim fSumLogXSq() As Double
        Dim iUniqueTermsWithXFrequency() As Integer
        Dim iFile As Integer
        Dim fLogMean() As Double
        Dim iArticleCount() As Integer
        ReDim fLogMean(UBound(sFilenames))
        ReDim iArticleCount(UBound(sFilenames))
        Dim fErrorBar As Double
        Dim iTermFrequency() As Integer
        Dim iSortArray() As Integer
        Dim iTerm As Integer


        ' Counts the frequency of terms in text files.

        'Step 1: Make a trie with values as number of articles
        MakeWordFrequencyArrayOfTermsInFiles(sFilenames, iTextColList, sDelimterList, sWords, iWordArticles, iWordFrequencies, iWords, iArticles, iTermFrequency)

        'Step 2: Make trie with values as number of terms 
        'This starts at step 2
        For iWord = 1 To iWords
            ' lngMax is the largest number of articles any single term occurs in. The
            ' per-frequency arrays below are indexed by that count, from 1 to lngMax.
            If iTermFrequency(iWord) > lngMax Then lngMax = iTermFrequency(iWord)
        Next iWord
        ReDim iTermsWithXFrequency(lngMax)
        ReDim fSumLogX(lngMax)
        ReDim fSumLogXSq(lngMax)
        ReDim fTermLogmeans(lngMax)
        ReDim fTermLogSDs(lngMax)
        'Now convert this into a frequency trie
        MakeWordFrequencyArrayOfTermFrequenciesForTermsInFiles(sFilenames, iTextColList, sDelimterList, iCitationCol, sWords, iWordArticles, iWordFrequencies, iWords, iTermFrequency, iTermsWithXFrequency, fSumLogX, fSumLogXSq, fLogMean, iArticleCount)
        'Get order of output, by number of articles
        ReDim iSortArray(iWords)
        ReDim iUniqueTermsWithXFrequency(lngMax)
        For iLine = 1 To iWords
            iSortArray(iLine) = iLine
            ' Counts how many distinct terms share each article count.
            iUniqueTermsWithXFrequency(iTermFrequency(iLine)) += 1
        Next iLine
        'Sort in order of number of articles
        Sort.QuickSortNumbersViaIndex(iTermFrequency, iSortArray, 1, iWords)

        'Output the list of terms and frequencies
        Dim swOut As StreamWriter
        swOut = New StreamWriter(sSaveFile)
        swOut.WriteLine("TermFreq" & vbTab & "ArticleTerms" & vbTab & "MeanLogTransformedNormalised" & vbTab & "SDLogTransformedNormalised" & vbTab & "Lower95" & vbTab & "Upper95" & vbTab & "ErrorBar95" & vbTab & "UniqueTerms" & vbTab & "ExampleTerm")
        ' Frequencies that no term has are skipped.
        For iFreq = 1 To lngMax
            If iTermsWithXFrequency(iFreq) > 0 Then
                fTermLogmeans(iFreq) = fSumLogX(iFreq) / iTermsWithXFrequency(iFreq)
                ' Same population SD as for phrases, dividing by n.
                fTermLogSDs(iFreq) = Math.Sqrt(fSumLogXSq(iFreq) / iTermsWithXFrequency(iFreq) - fTermLogmeans(iFreq) * fTermLogmeans(iFreq))
                fErrorBar = 1.96 * fTermLogSDs(iFreq) / Math.Sqrt(iTermsWithXFrequency(iFreq))
                ' Scans the sorted order from the end and takes the first term with this article
                ' count as the example.
                For iTerm = iWords To 1 Step -1
                    If iTermFrequency(iSortArray(iTerm)) = iFreq Then Exit For
                Next iTerm
                swOut.WriteLine(CStr(iFreq) & vbTab &
                    CStr(iTermsWithXFrequency(iFreq)) & vbTab &
                    Format(fTermLogmeans(iFreq), "0.000") & vbTab &
                    Format(fTermLogSDs(iFreq), "0.000") & vbTab &
                    Format(fTermLogmeans(iFreq) - fErrorBar, "0.000") & vbTab &
                    Format(fTermLogmeans(iFreq) + fErrorBar, "0.000") & vbTab &
                    Format(fErrorBar, "0.000") & vbTab &
                    CStr(iUniqueTermsWithXFrequency(iFreq)) & vbTab &
                    sWords(iSortArray(iTerm)))
            End If
        Next iFreq
        swOut.Close()
        System.Windows.Forms.Application.DoEvents()

        'Print out the term list
        swOut = New StreamWriter(s_ChopFileNameExtension(sSaveFile) & "_list.txt")
        swOut.WriteLine("Term" & vbTab & "Articles")
        For iPos = 1 To iWords
            swOut.WriteLine(sWords(iSortArray(iPos)) & vbTab & CStr(iTermFrequency(iSortArray(iPos))))
        Next iPos
        swOut.Close()

        'Print out info
        swOut = New StreamWriter(s_ChopFileNameExtension(sSaveFile) & "_info.txt")
        swOut.WriteLine("File" & vbTab & "Articles" & vbTab & "Logmean")
        For iFile = 0 To UBound(sFilenames)
            swOut.WriteLine(sFilenames(iFile) & vbTab & CStr(iArticleCount(iFile)) & vbTab & Format(fLogMean(iFile), "0.000"))
        Next iFile
        swOut.Close()


    End Sub
    ''' <summary>
    ''' The count and sum arrays are only added to, never cleared, so the caller must pass freshly
    ''' allocated arrays sized (files + 1, phrases + 1). The extra file index holds the total over
    ''' all files, and the extra phrase index holds "Any".
    ''' </summary>
    Public Sub CalculateAverageCitationImpactOfPhrasesInFiles(ByRef sFilenames() As String, ByRef sPhrases() As String, ByRef iTextColList() As Integer, ByRef sDelimterList() As String, ByVal iCitationCol As Integer, ByRef fNormalisedCitationImpactLogMean(,) As Double, ByRef fNormalisedCitationImpactLogSD(,) As Double, ByRef iPhraseArticleCount(,) As Integer, ByRef fLogMean() As Double, ByRef iArticles() As Integer)
        'Calculates citation impact, based on log-transformed normalised citation counts
        'Returns citation impact, sd and count of articles for each phrase globally and for each file
        'Includes articles with a phrase in any of the specified columns
        Dim iFileColumn As Integer   'Search column
        Dim iFile As Integer  'Current file being searched
        Dim iPhrase As Integer  'Current phrase being searched for
        Dim sLineIn As String    'Current line being searched
        Dim sLineInChopped() As String
        Dim iPos As Integer
        Dim fValue As Double
        Dim fValueSq As Double
        Dim bOK As Boolean
        Dim iTextColumn As Integer  'Current text 'column' being searched
        Dim sr As StreamReader
        Dim bFoundInArticle() As Boolean
        Dim bFoundInFile As Boolean
        Dim fSumLogX(UBound(sFilenames) + 1, UBound(sPhrases) + 1) As Double
        Dim fSumLogXSq(UBound(sFilenames) + 1, UBound(sPhrases) + 1) As Double

        ReDim bFoundInArticle(UBound(sPhrases) + 1)
        ' iFileColumn ends as the highest column a row must reach: the citation column or any text
        ' column.
        iFileColumn = iCitationCol
        For iTextColumn = 0 To UBound(iTextColList)
            If iTextColList(iTextColumn) > iFileColumn Then iFileColumn = iTextColList(iTextColumn)
        Next
        For iFile = 0 To UBound(sFilenames)
            'Find the average log for the file
            fLogMean(iFile) = Stats.f_LogMean(sFilenames(iFile), iCitationCol, 1, True, True)
            iArticles(iFile) = 0
            ' Files whose log mean is not positive are skipped, which also keeps the division
            ' below from dividing by zero. Their article and phrase counts stay zero.
            If fLogMean(iFile) > 0 Then
                sr = New StreamReader(sFilenames(iFile))
                sLineIn = sr.ReadLine
                ' The first line is skipped as a header unless it is empty.
                If sLineIn <> "" Then sLineIn = sr.ReadLine 'skip header
                Do Until sLineIn Is Nothing
                    ' The whole line is lower-cased, so phrases only match when they are given in
                    ' lower case.
                    sLineInChopped = sLineIn.ToLower.Split(CChar(vbTab))
                    ' Rows too short to hold every text column and the citation column are ignored
                    ' and are not counted as articles.
                    If UBound(sLineInChopped) >= iFileColumn Then
                        Try
                            fValue = Val(sLineInChopped(iCitationCol))
                            If fValue < 0 Then fValue = 0
                            ' Val turns text without a leading number into 0. Example: a count of
                            ' 9 gives ln(10) ≈ 2.303, and with a file log mean of 1.151 the
                            ' normalised value is about 2.0.
                            fValue = Math.Log(fValue + 1) / fLogMean(iFile)
                            fValueSq = fValue * fValue
                            bOK = True
                        Catch ex As Exception
                            bOK = False
                        End Try
                        If bOK Then
                            'Only consider lines where referent variables are valid number
                            iArticles(iFile) += 1
                            For iPhrase = 0 To UBound(sPhrases)
                                bFoundInArticle(iPhrase) = False
                            Next iPhrase
                            'Now see if phrase is in any text column
                            For iTextColumn = 0 To UBound(iTextColList)
                                If sDelimterList(iTextColumn) <> "" Then
                                    iPos = sLineInChopped(iTextColList(iTextColumn)).IndexOf(sDelimterList(iTextColumn))
                                Else
                                    iPos = -1
                                End If
                                ' The text is cut at the first delimiter, but only when the
                                ' delimiter is found after position 0. The cut text is stored back
                                ' into the row.
                                If iPos > 0 Then sLineInChopped(iTextColList(iTextColumn)) = sLineInChopped(iTextColList(iTextColumn)).Substring(0, iPos)
                                For iPhrase = 0 To UBound(sPhrases)
                                    ' This is a plain substring test, so "cat" also matches inside
                                    ' "category".
                                    If sLineInChopped(iTextColList(iTextColumn)).IndexOf(sPhrases(iPhrase)) >= 0 Then
                                        'Found phrase in this text
                                        bFoundInArticle(iPhrase) = True
                                    End If
                                Next iPhrase
                            Next iTextColumn
                            'Print this once for each article
                            bFoundInFile = False
                            For iPhrase = 0 To UBound(sPhrases)
                                ' An article counts once per phrase, even if the phrase occurs in
                                ' several columns.
                                If bFoundInArticle(iPhrase) Then
                                    'YES, found a phrase in the text
                                    iPhraseArticleCount(iFile, iPhrase) += 1
                                    bFoundInFile = True
                                    fSumLogX(iFile, iPhrase) += fValue
                                    fSumLogXSq(iFile, iPhrase) += fValueSq
                                End If
                            Next iPhrase
                            ' The Any slot counts an article once, however many phrases it
                            ' contains.
                            If bFoundInFile Then 'YES, found phrase in file so add to the Any count
                                iPhrase = UBound(sPhrases) + 1
                                iPhraseArticleCount(iFile, iPhrase) += 1
                                fSumLogX(iFile, iPhrase) += fValue
                                fSumLogXSq(iFile, iPhrase) += fValueSq
                            End If
                        End If
                    End If
                    sLineIn = sr.ReadLine
                Loop
                sr.Close()
                System.Windows.Forms.Application.DoEvents()
            End If
        Next iFile
        'Deal with totals
        For iPhrase = 0 To UBound(sPhrases) + 1
            For iFile = 0 To UBound(sFilenames)
                If iPhraseArticleCount(iFile, iPhrase) > 0 Then
                    fNormalisedCitationImpactLogMean(iFile, iPhrase) = fSumLogX(iFile, iPhrase) / iPhraseArticleCount(iFile, iPhrase)
                    ' Population SD: sqrt(mean of squares − square of mean), dividing by n. Values
                    ' 1 and 3 give mean 2, mean square 5 and SD 1.
                    fNormalisedCitationImpactLogSD(iFile, iPhrase) = Math.Sqrt(fSumLogXSq(iFile, iPhrase) / iPhraseArticleCount(iFile, iPhrase) - fNormalisedCitationImpactLogMean(iFile, iPhrase) * fNormalisedCitationImpactLogMean(iFile, iPhrase))
                    ' The All row pools the sums of every file, so each file weighs in by its
                    ' number of matching articles rather than by its mean.
                    iPhraseArticleCount(UBound(sFilenames) + 1, iPhrase) += iPhraseArticleCount(iFile, iPhrase)
                    fSumLogX(UBound(sFilenames) + 1, iPhrase) += fSumLogX(iFile, iPhrase)
                    fSumLogXSq(UBound(sFilenames) + 1, iPhrase) += fSumLogXSq(iFile, iPhrase)
                End If
            Next iFile
            If iPhraseArticleCount(UBound(sFilenames) + 1, iPhrase) > 0 Then
                iFile = UBound(sFilenames) + 1
                fNormalisedCitationImpactLogMean(iFile, iPhrase) = fSumLogX(iFile, iPhrase) / iPhraseArticleCount(iFile, iPhrase)
                fNormalisedCitationImpactLogSD(iFile, iPhrase) = Math.Sqrt(fSumLogXSq(iFile, iPhrase) / iPhraseArticleCount(iFile, iPhrase) - fNormalisedCitationImpactLogMean(iFile, iPhrase) * fNormalisedCitationImpactLogMean(iFile, iPhrase))
            End If
        Next iPhrase
    End Sub

#End Region

End Module
