' Reads per-article scores from tab-separated files and writes tab-separated reports.
' RutraReadJournalsDoisScores fills parallel article arrays (DOI, ISSN, score, UoA and HEI
' indexes). RutraSaveJournalAgreement then sorts those arrays through an index array to measure
' how often two articles from the same journal share a score, first overall and then for each UoA
' from 1 to 34. TaraWeightedGpaVsGpa compares each institution's mean score with a mean weighted
' by one over the author count. RutraSimulatePartialScoring recodes scores and then runs per-UoA
' sampling simulations at 50, 25 and 10 percent. The annotation routines append an institution
' article-count column to each file in a folder that matches a name pattern.
Option Strict Off
Option Explicit On

Imports System.IO

Partial Module WoSandScopus
#Region "Rutra"

    ''' <summary>
    ''' Writes one agreement row per journal with at least two articles, a pooled summary, then the
    ''' same rows grouped by UoA, and finally a per-UoA summary table. Scores must lie in 0 to 4
    ''' because they index iScore directly. UoAs must lie in 1 to 34 for the per-UoA arrays.
    ''' </summary>
    Private Sub RutraSaveJournalAgreement(ByRef iArticleDoi() As Integer, ByRef iArticleIssn() As Integer, ByRef iArticleScore() As Integer, ByRef iArticleUoA() As Integer, ByRef iArticleCount As Integer,
                                          ByRef sIssn() As String, ByRef sIssnName() As String, ByRef iIssnLessPtr() As Integer, ByRef iIssnMorePtr() As Integer, ByRef iIssnCount As Integer,
                                          ByRef sDoi() As String, ByRef iDoiLessPtr() As Integer, ByRef iDoiMorePtr() As Integer, ByRef iDoiCount As Integer,
                                          ByRef sJournalResults As String)
        ' Only entries 1 to iArticleCount are used, so the articles themselves are never moved and
        ' all later reads go through iSort.
        Dim iSort(iArticleCount) As Integer
        Dim i As Integer, j As Integer, k As Integer
        Dim iSameTotal As Integer, iTotal As Integer, dSameProbability As Double
        Dim iSame() As Integer, iScore() As Integer
        Dim swJournalResults As StreamWriter
        Dim iStart As Integer
        Dim iSame1 As Integer, iPairs As Integer
        Dim dTopicSameProbability() As Double, iTopicStart() As Integer

        For i = 1 To iArticleCount : iSort(i) = i : Next i
        ' After this sort, articles with the same ISSN index are adjacent in iSort, so each
        ' journal forms one contiguous run from iStart to i.
        Call QuickSortNumbersViaIndex(iArticleIssn, iSort, 1, iArticleCount)

        ReDim iScore(4)
        swJournalResults = New StreamWriter(sJournalResults)
        swJournalResults.WriteLine("Journal" & vbTab & "Issn" & vbTab & "0" & vbTab & "1" & vbTab & "2" & vbTab & "3" & vbTab & "4" & vbTab & "Agree")
        iStart = 1 : For i = 1 To iArticleCount
            ' The OrElse short-circuit keeps iSort(i + 1) from being read at the last article,
            ' which would be past the end of iSort. A run ends when the next article has a
            ' different ISSN.
            If i = iArticleCount OrElse iArticleIssn(iSort(i)) <> iArticleIssn(iSort(i + 1)) Then
                ' Requiring i > iStart keeps only runs of two or more articles, which guarantees
                ' iPairs > 0 below. ISSN strings of four characters or fewer are skipped.
                If i > iStart AndAlso sIssn(iArticleIssn(iSort(i))).Length > 4 Then ' no blank issn (#xxxx) and real issn
                    iScore(0) = 0 : iScore(1) = 0 : iScore(2) = 0 : iScore(3) = 0 : iScore(4) = 0
                    iTotal = i - iStart + 1 : iSame1 = 0 : iPairs = 0
                    ' Counts each unordered pair once, so a run of n articles gives n(n-1)/2
                    ' pairs. For example, scores 2, 2, 3 give 3 pairs with 1 match and an
                    ' agreement of 0.333333, with iScore(2) = 2 and iScore(3) = 1.
                    For j = iStart To i - 1
                        iScore(iArticleScore(iSort(j))) += 1
                        For k = j + 1 To i
                            iPairs += 1
                            If iArticleScore(iSort(j)) = iArticleScore(iSort(k)) Then iSame1 += 1
                        Next k
                    Next j
                    ' The outer loop stops at i - 1 so that it can pair j with later articles,
                    ' which leaves the last article of the run still to be tallied here.
                    iScore(iArticleScore(iSort(i))) += 1 ' add last in article loop
                    ' Each journal's agreement is weighted by its article count, so dividing by
                    ' iSameTotal later gives an article-weighted mean. For example, a 2-article
                    ' journal at 1.0 and a 4-article journal at 0.5 give (2 + 2) / 6 = 0.666667.
                    iSameTotal += iTotal : dSameProbability += iSame1 / iPairs * iTotal

                    Call swJournalResults.WriteLine(sIssnName(iArticleIssn(iSort(i))) & vbTab & sIssn(iArticleIssn(iSort(i))) & vbTab & _
                                                    iScore(0) & vbTab & iScore(1) & vbTab & iScore(2) & vbTab & iScore(3) & vbTab & iScore(4) & vbTab & _
                                                    Format(iSame1 / iPairs, "0.000000"))

                End If
                ' The next run always starts after this boundary, including when the run was
                ' skipped for being a single article or a short ISSN.
                iStart = i + 1
            End If
        Next i
        swJournalResults.WriteLine()
        swJournalResults.WriteLine("Articles checked:" & vbTab & iArticleCount)
        swJournalResults.WriteLine("Articles in the same journal as another:" & vbTab & iSameTotal)
        ' If no journal qualified, this is 0 / 0 on Doubles, so the value formatted is NaN rather
        ' than an error.
        swJournalResults.WriteLine("Probability of the same score when picking two articles from the same journal:" & vbTab & Format(dSameProbability / iSameTotal, "0.000000"))

        ' iSame and dTopicSameProbability are indexed by UoA 1 to 34. iTopicStart also uses slot
        ' 35 as an end sentinel so that counts can be taken as differences between neighbouring
        ' slots.
        ReDim iSame(34), iTopicStart(35) : ReDim dTopicSameProbability(34)
        For i = 1 To iArticleCount : iSort(i) = i : Next i
        ' This re-sorts so that each UoA's articles are contiguous, and the run logic below also
        ' expects equal ISSNs to be adjacent within each UoA.
        Call QuickSortNumbersWithNumbersViaIndex(iArticleUoA, iArticleIssn, iSort, 1, iArticleCount)
        ' With no articles, UoA 1 is used so that the header and iTopicStart still have a valid
        ' index.
        Dim iFirstUoA As Integer = If(iArticleCount > 0, iArticleUoA(iSort(1)), 1)
        swJournalResults.WriteLine() : swJournalResults.WriteLine("UoA " & iFirstUoA)
        swJournalResults.WriteLine("Journal" & vbTab & "Issn" & vbTab & "0" & vbTab & "1" & vbTab & "2" & vbTab & "3" & vbTab & "4" & vbTab & "Agree")
        ' The totals from the pooled pass are cleared here, because the per-UoA figures accumulate
        ' in the same variables.
        iStart = 1 : iTopicStart(iFirstUoA) = 1 : iTopicStart(35) = iArticleCount + 1 : iSameTotal = 0 : dSameProbability = 0 : iTotal = 0
        For i = 1 To iArticleCount
            ' A journal appearing in two UoAs is split into two runs, so its agreement is measured
            ' within each UoA separately.
            If i = iArticleCount OrElse iArticleIssn(iSort(i)) <> iArticleIssn(iSort(i + 1)) OrElse _
                iArticleUoA(iSort(i)) <> iArticleUoA(iSort(i + 1)) Then
                If i > iStart AndAlso sIssn(iArticleIssn(iSort(i))).Length > 4 Then ' no blank issn (#xxxx) and real issn
                    iScore(0) = 0 : iScore(1) = 0 : iScore(2) = 0 : iScore(3) = 0 : iScore(4) = 0
                    iTotal = i - iStart + 1 : iSame1 = 0 : iPairs = 0
                    For j = iStart To i - 1
                        iScore(iArticleScore(iSort(j))) += 1
                        For k = j + 1 To i
                            iPairs += 1
                            If iArticleScore(iSort(j)) = iArticleScore(iSort(k)) Then iSame1 += 1
                        Next k
                    Next j
                    iScore(iArticleScore(iSort(i))) += 1 ' add last in article loop
                    iSameTotal += iTotal : dSameProbability += iSame1 / iPairs * iTotal

                    Call swJournalResults.WriteLine(sIssnName(iArticleIssn(iSort(i))) & vbTab & sIssn(iArticleIssn(iSort(i))) & vbTab & _
                                                    iScore(0) & vbTab & iScore(1) & vbTab & iScore(2) & vbTab & iScore(3) & vbTab & iScore(4) & vbTab & _
                                                    Format(iSame1 / iPairs, "0.000000"))

                End If
                iStart = i + 1
            End If
            ' This check comes after the journal block, so the final journal of a UoA is already
            ' added to iSameTotal before the totals are stored.
            If i = iArticleCount OrElse iArticleUoA(iSort(i)) <> iArticleUoA(iSort(i + 1)) Then
                ' The totals are stored under the UoA just finished, so UoAs with no articles keep
                ' 0 in iSame and dTopicSameProbability.
                iSame(iArticleUoA(iSort(i))) = iSameTotal : dTopicSameProbability(iArticleUoA(iSort(i))) = dSameProbability
                ' The guard avoids reading iSort(i + 1) at the last article. The start of the next
                ' UoA is recorded as the first position of its own run.
                If i < iArticleCount Then
                    iSameTotal = 0 : dSameProbability = 0 : iTopicStart(iArticleUoA(iSort(i + 1))) = i + 1
                    swJournalResults.WriteLine() : swJournalResults.WriteLine("UoA " & iArticleUoA(iSort(i + 1)))
                    swJournalResults.WriteLine("Journal" & vbTab & "Issn" & vbTab & "0" & vbTab & "1" & vbTab & "2" & vbTab & "3" & vbTab & "4" & vbTab & "Agree")
                End If
            End If
        Next i
        ' UoAs with no articles still hold 0, so they take the next UoA's start, and the
        ' difference on output becomes 0. For example, if UoA 5 starts at 100, UoA 6 is absent and
        ' UoA 7 starts at 180, then UoA 6 gets 180 and UoA 5 counts 80 articles.
        For i = 34 To 1 Step -1
            If iTopicStart(i) = 0 Then iTopicStart(i) = iTopicStart(i + 1)
        Next i
        swJournalResults.WriteLine()
        swJournalResults.WriteLine("UoA" & vbTab & "Name" & vbTab & "Articles checked:" & vbTab & "Articles in the same journal as another:" & vbTab & "Probability of the same score when picking two articles from the same journal:")
        ' A UoA with no qualifying journals has iSame of 0, so its probability column shows the
        ' formatted result of 0 / 0 on Doubles.
        For i = 1 To 34
            Call swJournalResults.WriteLine(i & vbTab & s_RefUoaOrPanel(i) & vbTab & _
                                            iTopicStart(i + 1) - iTopicStart(i) & vbTab & _
                                            iSame(i) & vbTab & Format(dTopicSameProbability(i) / iSame(i), "0.000000"))
        Next i

        swJournalResults.Close()

    End Sub

    ''' <summary>
    ''' Appends rows to the article arrays starting after the current iArticleCount, with no
    ''' capacity check on the arrays passed in. The column positions are fixed, and only rows with
    ''' at least 48 tab-separated fields are used.
    ''' </summary>
    Private Sub RutraReadJournalsDoisScores(ByRef sRutraFile As String, ByVal bIgnoreZeros As Boolean, ByVal bMerge1and2 As Boolean,
                                            ByRef iArticleDoi() As Integer, ByRef iArticleIssn() As Integer, ByRef iArticleScore() As Integer, ByRef iArticleUoA() As Integer, ByRef iArticleHei() As Integer, ByRef iArticleCount As Integer,
                                            ByRef sIssn() As String, ByRef sIssnName() As String, ByRef iIssnLessPtr() As Integer, ByRef iIssnMorePtr() As Integer, ByRef iIssnCount As Integer,
                                            ByRef sHei() As String, ByRef iHeiLessPtr() As Integer, ByRef iHeiMorePtr() As Integer, ByRef iHeiCount As Integer,
                                            ByRef sDoi() As String, ByRef iDoiLessPtr() As Integer, ByRef iDoiMorePtr() As Integer, ByRef iDoiCount As Integer)
        Dim iHeiLocation As Integer = 4
        Dim iInstitutionCodeLocation As Integer = 3
        Dim iJournalLocation As Integer = 12
        Dim iIssnLocation As Integer = 18
        Dim iScoreLocation As Integer = 47
        Dim iDoiLocation As Integer = 19
        Dim iUoaLocation As Integer = 1
        Dim srRutraFile As New StreamReader(sRutraFile)
        Dim sLine As String, sData() As String, iIssnId As Integer

        ' Skip the header line
        sLine = srRutraFile.ReadLine
        ' The first line read is discarded as a header, and the loop starts with the second line.
        If sLine IsNot Nothing Then sLine = srRutraFile.ReadLine
        Do While sLine IsNot Nothing
            sData = sLine.Split(vbTab)
            ' With bIgnoreZeros set, rows whose score parses to 0 or less are skipped. Val reads
            ' any leading number, so a text score counts as 0.
            If UBound(sData) >= iScoreLocation AndAlso (Not bIgnoreZeros OrElse Val(sData(iScoreLocation)) > 0) Then
                iArticleCount += 1
                ' The DOI is trimmed and lowercased before lookup, so variants that differ only in
                ' case or surrounding spaces share one index.
                iArticleDoi(iArticleCount) = i_GetTriePositionForString(sData(iDoiLocation).Trim.ToLower, sDoi, iDoiLessPtr, iDoiMorePtr, iDoiCount, False)
                iIssnId = i_GetTriePositionForString(sData(iIssnLocation), sIssn, iIssnLessPtr, iIssnMorePtr, iIssnCount, False)
                iArticleIssn(iArticleCount) = iIssnId
                ' When several rows share an ISSN, the journal name from the last such row is the
                ' one kept.
                sIssnName(iIssnId) = sData(iJournalLocation)
                iArticleScore(iArticleCount) = CInt(Val(sData(iScoreLocation)))
                iArticleUoA(iArticleCount) = CInt(Val(sData(iUoaLocation)))
                ' This is a shortcut for consecutive rows from the same HEI, comparing against the
                ' previous article's stored string. For the first article it compares against
                ' element 0. A mismatch, including an untrimmed value, just falls through to the
                ' full lookup.
                If sHei(iArticleHei(iArticleCount - 1)) = sData(iHeiLocation) Then
                    iArticleHei(iArticleCount) = iArticleHei(iArticleCount - 1)
                Else
                    iArticleHei(iArticleCount) = i_GetTriePositionForString(sData(iHeiLocation).Trim, sHei, iHeiLessPtr, iHeiMorePtr, iHeiCount, False)
                End If
                ' The merge is applied after the score is stored, so the later code only ever sees
                ' 2 in place of 1.
                If bMerge1and2 AndAlso iArticleScore(iArticleCount) = 1 Then iArticleScore(iArticleCount) = 2
            End If
            sLine = srRutraFile.ReadLine
        Loop
        srRutraFile.Close()
    End Sub
#End Region

    ''' <summary>
    ''' Loads HEI names and article counts, then writes an annotated copy of each matching
    ''' prediction file. The second pattern is tried only when the first matches nothing. Capacity
    ''' is fixed at 800 HEIs.
    ''' </summary>
    Public Sub ScopusAiRutraAnnotateInstitutionSizesOnInstitutionFiles(ByRef sHeiFreqFile As String, ByRef sFolderWithInstitutionalPredictionsCompiled As String, ByRef sFilenamePattern As String, ByRef sFilenamePattern2 As String, ByRef frmSearch As Search)
        ' Read rutra HEI by articles to annotate institutions for institution file with percentage agreement

        Dim HeiMax As Integer = 800
        Dim sHEI(HeiMax) As String, iHeiLessPtr(HeiMax) As Integer, iHeiMorePtr(HeiMax) As Integer, iHeiArticles(HeiMax) As Integer
        Dim iHeiCount As Integer, sNotes As String
        Dim LookForFiles() As String, i As Integer, sFilename As String

        Call ReadTextPlusNumbersIntoArrays(sHeiFreqFile, sNotes, sHEI, iHeiArticles, iHeiLessPtr, iHeiMorePtr, iHeiCount)

        ' Loop through files
        LookForFiles = Directory.GetFiles(sFolderWithInstitutionalPredictionsCompiled, sFilenamePattern)
        If UBound(LookForFiles) < 0 Then LookForFiles = Directory.GetFiles(sFolderWithInstitutionalPredictionsCompiled, sFilenamePattern2)
        ' When neither pattern matches, a message is shown and the sub exits through EndTag
        ' without processing anything.
        If UBound(LookForFiles) < 0 Then MsgBox("No files match pattern " & sFilenamePattern & " or " & sFilenamePattern2) : GoTo EndTag

        frmSearch.sbrStatusBar.Text = sFolderWithInstitutionalPredictionsCompiled
        For i = 0 To UBound(LookForFiles)
            sFilename = s_FileNameOfFile(LookForFiles(i))
            Call LookBusyAgain(sFilename, frmSearch, i + 1, UBound(LookForFiles) + 1)

            ' The output name replaces the file ending with Sz.txt and also removes a fixed prefix
            ' from the path.
            Call ScopusAiRutraAnnotateInstitutionSizesOnInstitution(LookForFiles(i), sHEI, iHeiArticles, iHeiLessPtr, iHeiMorePtr, iHeiCount,
                                                                    s_FilenameNewEnding(LookForFiles(i), "Sz.txt").Replace("Q_Outputs3ScopusDoiOrTitle-", ""))
        Next i
EndTag:
    End Sub

    ''' <summary>
    ''' Copies each line of the input, appending the HEI article count found for the first field, or
    ''' an empty column if it is not found. Lines with fewer than two fields are not written out.
    ''' </summary>
    Private Sub ScopusAiRutraAnnotateInstitutionSizesOnInstitution(ByRef sInstitutionalPredictionsCompiledFile As String, ByRef sHeiName() As String, ByRef iHeiNameArticles() As Integer,
                                                                   ByRef iHeiNameLessPtr() As Integer, ByRef iHeiNameMorePtr() As Integer, ByRef iHeiNameCount As Integer, ByRef sSaveFile As String)
        ' Because this is Static, Md persists across calls, so answering No once suppresses the
        ' prompt for every later file in the run.
        Static Md As Boolean = True
        Dim swOutput As System.IO.StreamWriter, srReadFile As System.IO.StreamReader
        Dim sLine As String, iArray() As String, iValue As Integer

        ' Open read and write files
        srReadFile = New StreamReader(sInstitutionalPredictionsCompiledFile)
        swOutput = New StreamWriter(sSaveFile)

        ' Read first line and header line
        sLine = srReadFile.ReadLine : If sLine Is Nothing Then GoTo EndTag
        iArray = sLine.Split(vbTab)
        ' When the header's last field begins with Note:, the new column is placed before that
        ' notes field so that the notes stay last.
        If UBound(iArray) >= 1 AndAlso iArray(UBound(iArray)).IndexOf("Note:") = 0 Then
            ' Save any notes on institutional predictions, and amend 1st header after the notes
            iArray(UBound(iArray)) = "HeiArticles" & vbTab & iArray(UBound(iArray))
            Call WriteArrayToTabSeparatedFile(iArray, swOutput)
        Else
            swOutput.WriteLine(sLine & vbTab & "HeiArticles")
        End If

        ' Loop through other lines in the institutional predictions file
        sLine = srReadFile.ReadLine
        Do While Not sLine Is Nothing
            ' Split line into array
            iArray = sLine.Split(vbTab)
            If UBound(iArray) >= 1 Then
                ' Try to find raw HEI in selected list of HEIs
                iValue = i_GetTriePositionForString(iArray(0), sHeiName, iHeiNameLessPtr, iHeiNameMorePtr, iHeiNameCount, True)

                ' If HEI found, then add HEI articles (number of articles in the HEI) to institution
                If iValue > 0 Then
                    Call swOutput.WriteLine(sLine & vbTab & iHeiNameArticles(iValue))
                Else
                    Call swOutput.WriteLine(sLine & vbTab)
                    If Md Then
                        ' Cancel closes both files and then End stops the whole program
                        ' immediately. No stops only the prompt, and the line has already been
                        ' written with an empty count.
                        Select Case MsgBox("Institution " & iArray(0) & vbCrLf & "in linein fileNot found. Show this message again?", MsgBoxStyle.YesNoCancel, "Cancel to quit altogether")
                            Case = MsgBoxResult.Cancel : srReadFile.Close() : swOutput.Close() : End
                            Case = MsgBoxResult.No : Md = False
                        End Select
                    End If
                End If
            End If

            sLine = srReadFile.ReadLine
        Loop

EndTag:
        srReadFile.Close() : swOutput.Close()
    End Sub

    ''' <summary>
    ''' Reads articles with their UoA, score, institution and author count, then writes per-UoA GPA
    ''' comparisons. Capacity is fixed at 150000 articles and 300 institutions.
    ''' </summary>
    Public Sub TaraWeightedGpaVsGpa(ByRef sRutraFile As String, ByRef sSaveFile As String, ByRef frmSearch As Search)
        Dim iScoreLocation As Integer = 47, iUoaLocation As Integer = 1, iAuthorString As Integer = 19, iCitationsLocation As Integer = 21, iInstitutionStringLocation As Integer = 24
        Dim MaxArticles As Integer = 150000
        Dim MaxInstitutions As Integer = 300
        Dim sInstitution(MaxInstitutions) As String, iInstitutionArticles(MaxInstitutions) As Integer, iInstitutionAuthors(MaxInstitutions) As Integer
        Dim iInstitutionCount As Integer
        Dim iUoA(MaxArticles) As Integer, iScore(MaxArticles) As Integer, iInstitutionId(MaxArticles) As Integer, iAuthors(MaxArticles) As Integer
        Dim iArticleCount As Integer

        Call RutraReadInstitutionUoAScoreAndAuthors(sRutraFile, iUoA, iScore, iInstitutionId, iAuthors, iArticleCount, sInstitution, iInstitutionArticles, iInstitutionAuthors, iInstitutionCount)
        Call LookBusyAgain("Read data", frmSearch, 0, 0)

        Call SaveInstitutionGpaAndWeightedGpaByAuthors(iUoA, iScore, iInstitutionId, iAuthors, iArticleCount, sInstitution, iInstitutionCount, sSaveFile)

    End Sub

    ''' <summary>
    ''' All matrices are indexed as (UoA 0 to 34, institution 0 to iInstitutionCount), so UoA and
    ''' institution ids from the reader must fall in those ranges.
    ''' </summary>
    Private Sub SaveInstitutionGpaAndWeightedGpaByAuthors(ByRef iUoA() As Integer, ByRef iScore() As Integer, ByRef iInstitutionId() As Integer, ByRef iAuthors() As Integer, ByRef iArticleCount As Integer,
                                                          ByRef sInstitution() As String, ByRef iInstitutionCount As Integer, ByRef sSaveFile As String)
        Dim dGpa(34, iInstitutionCount) As Double, dGpaWeightedByAuthors(34, iInstitutionCount) As Double, dGpaPw(34, iInstitutionCount) As Double, dGpaWeightedByAuthorsPw(34, iInstitutionCount) As Double, dWeightedQ(34, iInstitutionCount) As Double
        Dim iWeightedArticlesFourStar(34, iInstitutionCount) As Integer
        Dim dGpaByInstitution(iInstitutionCount) As Double, dGpaByInstitutionByAuthors(iInstitutionCount) As Double, dGpaByAuthorsGain(iInstitutionCount) As Double
        Dim dPcByInstitution(iInstitutionCount) As Double, dPcByInstitutionByAuthors(iInstitutionCount) As Double, dPcGain(iInstitutionCount) As Double
        Dim dGpaByInstitutionUoA(34) As Double, dGpaByInstitutionByAuthorsUoA(34) As Double
        Dim dPcByInstitutionUoA(34) As Double, dPcGainUoA(34) As Double
        Dim iValidInstitutionUoACount(34) As Integer, iValidUoACount(34) As Integer, dValidUoACount(34) As Double
        Dim i As Integer, iInstitution As Integer, iInstitutionInUoACount As Integer, swOutput As StreamWriter, iUoaNo As Integer


        For i = 1 To iArticleCount
            ' Score sums are kept both raw and with each article weighted by 1 / iAuthors. Because
            ' / on Integers yields a Double in VB, fractions are kept.
            dGpa(iUoA(i), iInstitutionId(i)) += iScore(i) : dGpaWeightedByAuthors(iUoA(i), iInstitutionId(i)) += iScore(i) / iAuthors(i)

            ' GPA>3 power
            Select Case iScore(i)
                ' The power measure counts a score of 4 as 1 and a score of 3 as 0.25. Every other
                ' score adds nothing.
                Case = 4 : dGpaPw(iUoA(i), iInstitutionId(i)) += 1 : dGpaWeightedByAuthorsPw(iUoA(i), iInstitutionId(i)) += 1 / iAuthors(i)
                Case = 3 : dGpaPw(iUoA(i), iInstitutionId(i)) += 0.25 : dGpaWeightedByAuthorsPw(iUoA(i), iInstitutionId(i)) += 0.25 / iAuthors(i)
            End Select

            ' Number of articles by UoA and institution
            iWeightedArticlesFourStar(iUoA(i), iInstitutionId(i)) += 1
            ' dWeightedQ is the sum of author weights, which serves as the denominator of the
            ' weighted means below.
            dWeightedQ(iUoA(i), iInstitutionId(i)) += 1 / iAuthors(i)
            iValidUoACount(iUoA(i)) += 1
            dValidUoACount(iUoA(i)) += 1 / iAuthors(i)

        Next i


        swOutput = New StreamWriter(sSaveFile) : swOutput.WriteLine()
        For iUoaNo = 1 To 34
            iInstitutionInUoACount = 0
            swOutput.WriteLine("UoA " & iUoaNo & " " & s_RefUoaOrPanel(iUoaNo))
            swOutput.WriteLine("Institution" & vbTab & "GPA" & vbTab & "Weighted GPA" & vbTab & "GPA advantage" & vbTab & "Power" & vbTab & "Weighted power" & vbTab & "Power advantage")
            For iInstitution = 1 To iInstitutionCount

                ' Checking and saving input
                If iWeightedArticlesFourStar(iUoaNo, iInstitution) > 0 Then
                    iInstitutionInUoACount += 1
                    dGpaByInstitution(iInstitutionInUoACount) = dGpa(iUoaNo, iInstitution) / iWeightedArticlesFourStar(iUoaNo, iInstitution)
                    ' For example, a score of 4 with 1 author plus a score of 2 with 4 authors
                    ' gives a GPA of 3. The weighted GPA is (4 + 0.5) / (1 + 0.25) = 3.6, so the
                    ' gain is -0.6.
                    dGpaByInstitutionByAuthors(iInstitutionInUoACount) = dGpaWeightedByAuthors(iUoaNo, iInstitution) / dWeightedQ(iUoaNo, iInstitution)
                    dGpaByAuthorsGain(iInstitutionInUoACount) = dGpaByInstitution(iInstitutionInUoACount) - dGpaByInstitutionByAuthors(iInstitutionInUoACount)

                    dPcByInstitution(iInstitutionInUoACount) = dGpaPw(iUoaNo, iInstitution) / iWeightedArticlesFourStar(iUoaNo, iInstitution)
                    ' In the same example, the power is (1 + 0) / 2 = 0.5 and the weighted power
                    ' is 1 / 1.25 = 0.8, so the gain is -0.3.
                    dPcByInstitutionByAuthors(iInstitutionInUoACount) = dGpaWeightedByAuthorsPw(iUoaNo, iInstitution) / dWeightedQ(iUoaNo, iInstitution)
                    dPcGain(iInstitutionInUoACount) = dPcByInstitution(iInstitutionInUoACount) - dPcByInstitutionByAuthors(iInstitutionInUoACount)

                    swOutput.WriteLine(sInstitution(iInstitution) & vbTab &
                                       Format(dGpaByInstitution(iInstitutionInUoACount), "0.000000") & vbTab &
                                       Format(dGpaByInstitutionByAuthors(iInstitutionInUoACount), "0.000000") & vbTab &
                                       Format(dGpaByAuthorsGain(iInstitutionInUoACount), "0.000000") & vbTab &
                                       Format(dPcByInstitution(iInstitutionInUoACount), "0.000000") & vbTab &
                                       Format(dPcByInstitutionByAuthors(iInstitutionInUoACount), "0.000000") & vbTab &
                                       Format(dPcGain(iInstitutionInUoACount), "0.000000"))
                End If

            Next iInstitution
            swOutput.WriteLine()

            ' The correlations use only positions 1 to iInstitutionInUoACount. Values left in
            ' higher positions from an earlier UoA therefore fall outside the range passed.
            dGpaByInstitutionUoA(iUoaNo) = f_PearsonCorrelation(dGpaByInstitution, 1, iInstitutionInUoACount, dGpaByInstitutionByAuthors, 1, iInstitutionInUoACount)
            dGpaByInstitutionByAuthorsUoA(iUoaNo) = f_PearsonCorrelation(dGpaByAuthorsGain, 1, iInstitutionInUoACount, dGpaByInstitution, 1, iInstitutionInUoACount)
            dPcByInstitutionUoA(iUoaNo) = f_PearsonCorrelation(dPcByInstitution, 1, iInstitutionInUoACount, dPcByInstitutionByAuthors, 1, iInstitutionInUoACount)
            dPcGainUoA(iUoaNo) = f_PearsonCorrelation(dPcGain, 1, iInstitutionInUoACount, dPcByInstitution, 1, iInstitutionInUoACount)
            iValidInstitutionUoACount(iUoaNo) = iInstitutionInUoACount

        Next iUoaNo

        swOutput.WriteLine("UoA" & vbTab & "Name" & vbTab & "GPA - GPA weighted correlation" & vbTab & "GPA gain - GPA correlation" & vbTab & "Power - Power weighted correlation" & vbTab & "Power gain - Power correlation" & vbTab & "Institutions" & vbTab & "Articles" & vbTab & "Articles (fractional)")
        For iUoaNo = 1 To 34
            swOutput.WriteLine(iUoaNo & vbTab & s_RefUoaOrPanel(iUoaNo) & vbTab & Format(dGpaByInstitutionUoA(iUoaNo), "0.000000") & vbTab & Format(dGpaByInstitutionByAuthorsUoA(iUoaNo), "0.000000") & vbTab & Format(dPcByInstitutionUoA(iUoaNo), "0.000000") & vbTab & Format(dPcGainUoA(iUoaNo), "0.000000") & vbTab & iValidInstitutionUoACount(iUoaNo) & vbTab & iValidUoACount(iUoaNo) & vbTab & Format(dValidUoACount(iUoaNo), "0.000"))
        Next iUoaNo

        swOutput.Close()

    End Sub

    ''' <summary>
    ''' Maps 3 to 1, 2 to 0.25 and anything else to 0. These are the power weights above, shifted
    ''' down one step to the 1 to 3 scale produced in RutraSimulatePartialScoring.
    ''' </summary>
    Private Function f_RutraFinancialScorePercentage(ByVal iScoreThird As Integer) As Double

        Select Case iScoreThird
            Case 3 : Return 1
            Case 2 : Return 0.25
        End Select
        Return 0
    End Function

    ''' <summary>
    ''' Reads articles, recodes their scores, then runs the per-UoA simulation three times with
    ''' samples of 50, 25 and 10 percent, each writing to files named from the input file.
    ''' </summary>
    Public Sub RutraSimulatePartialScoring(ByRef sRutraFile As String, ByRef frmSearch As Search)
        Dim iScoreLocation As Integer = 47, iUoaLocation As Integer = 1, iAuthorString As Integer = 19, iCitationsLocation As Integer = 21, iInstitutionStringLocation As Integer = 29
        Dim MaxArticles As Integer = 150000
        Dim MaxInstitutions As Integer = 300
        Dim sInstitution(MaxInstitutions) As String, iInstitutionArticles(MaxInstitutions) As Integer, iInstitutionAuthors(MaxInstitutions) As Integer
        Dim iInstitutionCount As Integer
        Dim iUoA(MaxArticles) As Integer, iScore(MaxArticles) As Integer, iInstitutionId(MaxArticles) As Integer
        Dim iArticleCount As Integer
        Dim i As Integer

        Call RutraReadInstitutionUoAScore(sRutraFile, iUoA, iScore, iInstitutionId, iArticleCount, sInstitution, iInstitutionArticles, iInstitutionAuthors, iInstitutionCount)
        Call LookBusyAgain("Read data", frmSearch, 0, 0)

        ' Simulate scoring
        For i = 1 To iArticleCount
            ' Recodes 0 and 2 to 1, 3 to 2 and 4 to 3. A score of 1 stays 1, so every score from 0
            ' to 4 ends in the range 1 to 3.
            Select Case iScore(i)
                Case = 0, 2 : iScore(i) = 1
                Case = 3 : iScore(i) = 2
                Case = 4 : iScore(i) = 3
            End Select
        Next i

        ' The institution article and author arrays are passed into the parameters named
        ' iInstitutionLessPtr and iInstitutionMorePtr and forwarded unchanged.
        Call SimulateRandomPartialScoring(iUoA, iScore, iInstitutionId, iArticleCount, sInstitution, iInstitutionArticles, iInstitutionAuthors, iInstitutionCount, 50, s_FilenameNewEnding(sRutraFile, " 50 sample10.txt"), frmSearch)
        Call SimulateRandomPartialScoring(iUoA, iScore, iInstitutionId, iArticleCount, sInstitution, iInstitutionArticles, iInstitutionAuthors, iInstitutionCount, 25, s_FilenameNewEnding(sRutraFile, " 25 sample10.txt"), frmSearch)
        Call SimulateRandomPartialScoring(iUoA, iScore, iInstitutionId, iArticleCount, sInstitution, iInstitutionArticles, iInstitutionAuthors, iInstitutionCount, 10, s_FilenameNewEnding(sRutraFile, " 10 sample10.txt"), frmSearch)

    End Sub

    ''' <summary>
    ''' Runs the single-UoA simulation for UoAs 1 to 34 in order, updating progress before each one.
    ''' Each UoA's output file name is built from sSaveFile and the UoA number.
    ''' </summary>
    Private Sub SimulateRandomPartialScoring(ByRef iUoA() As Integer, ByRef iScore() As Integer, ByRef iInstitutionId() As Integer, ByRef iArticleCount As Integer,
    ByRef sInstitution() As String, ByRef iInstitutionLessPtr() As Integer, ByRef iInstitutionMorePtr() As Integer, ByRef iInstitutionCount As Integer, ByVal iPercentageSample As Integer, ByRef sSaveFile As String, ByRef frmSearch As Search)
        Dim i As Integer

        For i = 1 To 34
            Call LookBusyAgain("UoA ", frmSearch, i, 34)
            Call SimulateRandomPartialScoringForOneUoa(i, iUoA, iScore, iInstitutionId, iArticleCount, sInstitution, iInstitutionLessPtr, iInstitutionMorePtr, iInstitutionCount, iPercentageSample, s_FilenameNewEnding(sSaveFile, "UoA" & i & ".txt"))
        Next i

    End Sub

End Module
