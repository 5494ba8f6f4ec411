' Merges numbered text files into four combined files, and measures how consistently the same DOI
' is scored when it appears more than once in a scoring file.
' RutraCheckJournalAndArticleScoreAgreement drives the analysis. It reads papers into parallel
' arrays indexed from 1 to the paper count, then hands the same arrays to each agreement and
' disagreement writer. Each writer builds its own index permutation, sorts it and walks runs of
' rows that share a DOI code. Scores index five-slot arrays, so they must be 0 to 4, and UoA codes
' index tables whose reports cover 1 to 34.
Imports System.IO

Partial Module WoSandScopus

    ''' <summary>
    ''' Recurses into every subfolder before handling the current one, so the deepest folders are
    ''' merged first. Each folder is then merged on its own matching files.
    ''' </summary>
    Public Sub RutraMergeMainPanelFiles(ByRef sFolder As String, ByRef frmSearch As Search)

        Dim sCurrentSubFolder() As String
        Dim iCurrentSubFolder As Integer
        iCurrentSubFolder = 0
        sCurrentSubFolder = Directory.GetDirectories(sFolder)
        ' UBound is -1 for a folder with no subfolders, so the loop body is skipped and the
        ' recursion stops there.
        Do While iCurrentSubFolder <= UBound(sCurrentSubFolder)
            Call RutraMergeMainPanelFiles(sCurrentSubFolder(iCurrentSubFolder), frmSearch)
            iCurrentSubFolder = iCurrentSubFolder + 1
        Loop

        '   if .txt files exist then
        Dim sFiles(), sPrefix, sSuffix, sApiFile() As String
        Dim iFile, iLastDash, iFirstDash As Integer
        sFiles = Directory.GetFiles(sFolder, sgScopusApiFilenamePattern)
        ' UBound is one less than the count, so at least 34 matching files are needed before
        ' merging.
        If UBound(sFiles) < 33 Then Exit Sub
        '   find the first dash
        iFirstDash = sFiles(0).IndexOf("-")
        '   Find the last dash
        iLastDash = sFiles(0).IndexOf("-", iFirstDash + 1)
        '   get prefix
        sPrefix = sFiles(0).Substring(0, iFirstDash + 1)
        '   get suffix
        sSuffix = sFiles(0).Substring(iLastDash)
        ' The prefix and suffix come from whichever file GetFiles lists first, searched across its
        ' full path. For x-7-y.txt the prefix is x- and the suffix is -y.txt, which gives
        ' x-1-y.txt to x-34-y.txt. Slots 1 to 34 are filled; slots 0 and 35 stay Nothing.
        ReDim sApiFile(35)
        Dim bIncludeTitleHeadder, bNewFileName As Boolean
        bIncludeTitleHeadder = True
        bNewFileName = False
        ' Names are built from the numbers 1 to 34, not from the listing. The count check above
        ' only proves that 34 matching files exist, not that these exact numbers do.
        For iFile = 1 To 34
            sApiFile(iFile) = sPrefix & iFile & sSuffix
        Next iFile
        '   merge files
        Call modBasicFileOperations.i_MergeTextFiles(sApiFile, 1, 6, sPrefix & "A" & sSuffix, bIncludeTitleHeadder, bNewFileName, frmSearch)
        ' Ranges are 1-6 into A, 7-12 into B, 13-24 into C and 25-34 into D. The ranges cover
        ' every slot from 1 to 34 exactly once.
        Call modBasicFileOperations.i_MergeTextFiles(sApiFile, 7, 12, sPrefix & "B" & sSuffix, bIncludeTitleHeadder, bNewFileName, frmSearch)
        Call modBasicFileOperations.i_MergeTextFiles(sApiFile, 13, 24, sPrefix & "C" & sSuffix, bIncludeTitleHeadder, bNewFileName, frmSearch)
        Call modBasicFileOperations.i_MergeTextFiles(sApiFile, 25, 34, sPrefix & "D" & sSuffix, bIncludeTitleHeadder, bNewFileName, frmSearch)

    End Sub

    ''' <summary>
    ''' Runs one read, then three article-agreement passes: within UoA, between UoAs and overall. A
    ''' journal-agreement pass and two disagreement reports follow. Each pass rebuilds its own sort
    ''' index from the identity, so it does not depend on the order the earlier passes left behind.
    ''' </summary>
    Public Sub RutraCheckJournalAndArticleScoreAgreement(ByRef sRutraFile As String, ByVal bIgnoreZeros As Boolean, ByVal bMerge1and2 As Boolean, ByRef sJournalResults As String, ByRef sArticleResults As String, ByRef frmSearch As Search)

        Dim iMaxDoi As Integer
        '   This includes all types of scores
        '   We will need to do analysis separately for types
        iMaxDoi = 150000
        Dim iDoi(), iPaperIssn(), iPaperScore(), iPaperUoA(), iPaperHei() As Integer
        ReDim iDoi(iMaxDoi), iPaperIssn(iMaxDoi), iPaperScore(iMaxDoi), iPaperUoA(iMaxDoi), iPaperHei(iMaxDoi)
        Dim iPaperCount As Integer
        Dim sIssn(iMaxDoi), sIssnName(iMaxDoi), sHei(2000) As String
        ' The Less/More pointer arrays travel with the ISSN, HEI and DOI string tables into the
        ' reader. The code here only looks up strings by the integer codes stored for each paper.
        Dim iIssnLessPtr(iMaxDoi), iIssnMorePtr(iMaxDoi), iHeiLessPtr(2000), iHeiMorePtr(2000) As Integer
        Dim iIssnCount, iHeiCount As Integer
        Dim sDoi(iMaxDoi) As String
        Dim iDoiLessPtr(iMaxDoi), iDoiMorePtr(iMaxDoi) As Integer
        Dim iDoiCount As Integer
        '   This merges 1s and 2s into a single score
        '   You would look at scores 1 & 2 together as a lower score
        '   and 3 & 4 as a higher score, if you think this approach is more correct
        Call RutraReadJournalsDoisScores(sRutraFile, bIgnoreZeros, bMerge1and2, iDoi, iPaperIssn, iPaperScore, iPaperUoA, iPaperHei, iPaperCount, sIssn, sIssnName, iIssnLessPtr, iIssnMorePtr, iIssnCount, sHei, iHeiLessPtr, iHeiMorePtr, iHeiCount, sDoi, iDoiLessPtr, iDoiMorePtr, iDoiCount)

        ' Progress messages go to the search form between stages.
        Call modBasicFileOperations.LookBusyAgain("Read data", frmSearch, 0, 0)

        '   Check articles
        Call RutraSaveArticleAgreement(iDoi, iPaperIssn, iPaperScore, iPaperUoA, iPaperCount, True, False, sIssn, sIssnName, iIssnLessPtr, iIssnMorePtr, iIssnCount, sDoi, iDoiLessPtr, iDoiMorePtr, iDoiCount, modSiteNameExtractionAndSiteADMs.s_FilenameNewEnding(sArticleResults, "WithinUoa.txt"))

        Call modBasicFileOperations.LookBusyAgain("Calculated article agreement (within UoA)", frmSearch, 0, 0)

        '   Check News between UoAs
        Call RutraSaveArticleAgreement(iDoi, iPaperIssn, iPaperScore, iPaperUoA, iPaperCount, False, True, sIssn, sIssnName, iIssnLessPtr, iIssnMorePtr, iIssnCount, sDoi, iDoiLessPtr, iDoiMorePtr, iDoiCount, modSiteNameExtractionAndSiteADMs.s_FilenameNewEnding(sArticleResults, "BetweenUoa.txt"))

        Call modBasicFileOperations.LookBusyAgain("Calculated article agreement (within UoA)", frmSearch, 0, 0)

        ' Overall mode applies no UoA filter and writes straight to sArticleResults. The two
        ' filtered runs write to names derived from it.
        Call RutraSaveArticleAgreement(iDoi, iPaperIssn, iPaperScore, iPaperUoA, iPaperCount, False, False, sIssn, sIssnName, iIssnLessPtr, iIssnMorePtr, iIssnCount, sDoi, iDoiLessPtr, iDoiMorePtr, iDoiCount, sArticleResults)

        Call modBasicFileOperations.LookBusyAgain("Calculated article agreement (overall)", frmSearch, 0, 0)

        '   Check Journals
        Call RutraSaveJournalAgreement(iDoi, iPaperIssn, iPaperScore, iPaperUoA, iPaperCount, sIssn, sIssnName, iIssnLessPtr, iIssnMorePtr, iIssnCount, sDoi, iDoiLessPtr, iDoiMorePtr, iDoiCount, sJournalResults)

        Call modBasicFileOperations.LookBusyAgain("Calculated journal agreement", frmSearch, 0, 0)

        '   Look at between UoA disagreements and see which HEI created the largest gains
        Dim fHeiAvScore() As Double
        Dim iHeiArticles() As Integer
        ' ReDim gives zeroed arrays. RutraCalculateHeiScoreAndArticles accumulates with +=, so it
        ' needs arrays that start at zero.
        ReDim fHeiAvScore(iHeiCount), iHeiArticles(iHeiCount)
        Call RutraCalculateHeiScoreAndArticles(iPaperHei, iPaperCount, iPaperScore, iHeiCount, fHeiAvScore, iHeiArticles)
        '   Save article disagreements
        Call RutraSaveArticleDisagreement(iDoi, iPaperIssn, iPaperScore, iPaperUoA, iPaperHei, iPaperCount, False, True, sIssn, sIssnName, iIssnLessPtr, iIssnMorePtr, iIssnCount, sHei, iHeiLessPtr, iHeiMorePtr, iHeiCount, fHeiAvScore, iHeiArticles, sDoi, iDoiLessPtr, iDoiMorePtr, iDoiCount, modSiteNameExtractionAndSiteADMs.s_FilenameNewEnding(sArticleResults, "BetweenUoaDisagreements.txt"))

        Call modBasicFileOperations.LookBusyAgain("Calculated article disagreement (between UoAs)", frmSearch, 0, 0)

        '   Save article disagreements
        Call RutraSaveArticleDisagreement(iDoi, iPaperIssn, iPaperScore, iPaperUoA, iPaperHei, iPaperCount, True, False, sIssn, sIssnName, iIssnLessPtr, iIssnMorePtr, iIssnCount, sHei, iHeiLessPtr, iHeiMorePtr, iHeiCount, fHeiAvScore, iHeiArticles, sDoi, iDoiLessPtr, iDoiMorePtr, iDoiCount, modSiteNameExtractionAndSiteADMs.s_FilenameNewEnding(sArticleResults, "WithinUoaDisagreements.txt"))

        Call modBasicFileOperations.LookBusyAgain("Calculated article disagreement (between UoAs)", frmSearch, 0, 0)


    End Sub

    ''' <summary>
    ''' Averages the scores per HEI code. The first pass sums and counts, and the second divides.
    ''' </summary>
    Private Sub RutraCalculateHeiScoreAndArticles(ByRef iArticleHei() As Integer, ByVal iArticleCount As Integer, ByRef iArticleScore() As Integer, ByVal iHeiCount As Integer, ByRef fHeiAvScore() As Double, ByRef iHeiArticles() As Integer)

        Dim iArticle As Integer
        For iArticle = 1 To iArticleCount
            ' The HEI code is used directly as an index, so every paper's HEI code must lie
            ' between 0 and the bound of the result arrays.
            fHeiAvScore(iArticleHei(iArticle)) += iArticleScore(iArticle)
            iHeiArticles(iArticleHei(iArticle)) += 1
        Next iArticle
        Dim iHei As Integer
        For iHei = 1 To iHeiCount
            ' Scores 3, 4 and 4 for one HEI give 11 / 3 = 3.666667. An HEI code with no papers
            ' divides 0 by 0 in Double arithmetic and gets NaN, not an exception.
            fHeiAvScore(iHei) = fHeiAvScore(iHei) / iHeiArticles(iHei)
        Next iHei

    End Sub
    ''' <summary>
    ''' Groups rows by DOI and compares every pair of rows in a group. It tallies how often pairs
    ''' exist and differ, and which side scored higher, per UoA, per pair of UoAs and per HEI. It
    ''' then writes these tables and an overall agreement probability.
    ''' </summary>
    Private Sub RutraSaveArticleDisagreement(ByRef iArticleDoi() As Integer, ByRef iArticleIssn() As Integer, ByRef iArticleScore() As Integer, ByRef iArticleUoA() As Integer, ByRef iArticleHei() As Integer, ByRef iArticleCount As Integer, ByVal bCheckWithinUoAsOnly As Boolean, ByVal bCheckBetweenUoAsOnly As Boolean, ByRef sIssn() As String, ByRef sIssnName() As String, ByRef iIssnLessPtr() As Integer, ByRef iIssnMorePtr() As Integer, ByRef iIssnCount As Integer, ByRef sHei() As String, ByRef iHeiLessPtr() As Integer, ByRef iHeiMorePtr() As Integer, ByRef iHeiCount As Integer, ByRef fHeiAvScore() As Double, ByRef iHeiArticles() As Integer, ByRef sDoi() As String, ByRef iDoiLessPtr() As Integer, ByRef iDoiMorePtr() As Integer, ByRef iDoiCount As Integer, ByRef sArticleResults As String)

        Dim iNow(), iArticle1, iArticle2, iDoiStartArticle, iUnmatch, iScoreDiff, i2, iNonUnique As Integer
        Dim iMatches As Integer
        Dim fAgreeTotal As Double
        ' These totals are filled for every row, before sorting and regardless of mode. The
        ' averages in the report therefore cover all papers, not only duplicated DOIs.
        Dim iHeiArticles1(iHeiCount), iUoAArticles(34), iHeiTotalScore(iHeiCount), iUoATotalScore(34), iHei As Integer
        ' The matrices are indexed first by the UoA of the earlier row in sorted order, then by
        ' the later row's UoA. They are only folded into one direction per UoA pair after the
        ' scan.
        Dim iUoAComparisons(34, 34), iUoAScoreDifferences(34, 34), iUoAScoreGains(34, 34) As Integer
        Dim iScoreDifferences(), iUoATally(), iUoADifferenceTally(), iUoAGainDifferent(), iTotalGainDifferentHei(), iHeiGainDifferent(), iHeiScoreGainDifferent() As Integer
        Dim sw As System.IO.StreamWriter
        Dim fAverageGain, fAverage As Double

        ' iNow starts as the identity permutation. The sort reorders iNow, and every later read
        ' goes through iNow(...) to reach the data arrays.
        ReDim iNow(iArticleCount)
        For iArticle1 = 1 To iArticleCount
            iNow(iArticle1) = iArticle1
            iHeiArticles1(iArticleHei(iArticle1)) += 1
            iUoAArticles(iArticleUoA(iArticle1)) += 1
            iHeiTotalScore(iArticleHei(iArticle1)) += iArticleScore(iArticle1)
            iUoATotalScore(iArticleUoA(iArticle1)) += iArticleScore(iArticle1)
        Next iArticle1
        ' Within-UoA mode passes the UoA array as the first key. Run detection below compares only
        ' DOI codes, so a run stays inside one UoA only if the sort keeps same-UoA rows together.
        If bCheckWithinUoAsOnly = True Then
            Call Sort.QuickSortNumbersWithNumbersViaIndex(iArticleUoA, iArticleDoi, iNow, 1, iArticleCount)
        Else
            Call Sort.QuickSortNumbersViaIndex(iArticleDoi, iNow, 1, iArticleCount)
        End If
        ReDim iScoreDifferences(4), iUoATally(34), iUoADifferenceTally(34), iUoAGainDifferent(34), iTotalGainDifferentHei(iHeiCount), iHeiGainDifferent(iHeiCount), iHeiScoreGainDifferent(iHeiCount)
        iDoiStartArticle = 1
        For iArticle1 = 1 To iArticleCount
            ' A run of equal DOI codes ends at the last row or when the next row's DOI differs.
            ' OrElse stops iNow(iArticle1 + 1) from being read past the end.
            If iArticle1 = iArticleCount OrElse iArticleDoi(iNow(iArticle1)) <> iArticleDoi(iNow(iArticle1 + 1)) Then
                ' Only runs with two or more rows are examined, and only when the DOI text is
                ' longer than four characters. Other runs are skipped but still move the run start
                ' forward.
                If iArticle1 > iDoiStartArticle AndAlso sDoi(iArticleDoi(iNow(iArticle1))).Length > 4 Then
                    iScoreDifferences(0) = 0
                    iScoreDifferences(1) = 0
                    iScoreDifferences(2) = 0
                    iScoreDifferences(3) = 0
                    iScoreDifferences(4) = 0
                    iMatches = iArticle1 - iDoiStartArticle + 1
                    iScoreDiff = 0
                    iUnmatch = 0
                    ' The outer loop stops one row early and the inner loop starts after the outer
                    ' row. Each unordered pair in the run is therefore visited exactly once.
                    For iArticle2 = iDoiStartArticle To iArticle1 - 1
                        iScoreDifferences(iArticleScore(iNow(iArticle2))) += 1
                        For i2 = iArticle2 + 1 To iArticle1
                            ' In between-UoA mode, pairs from the same UoA are ignored. A run
                            ' whose rows all share one UoA ends with iUnmatch = 0 and adds nothing
                            ' to the totals.
                            If bCheckBetweenUoAsOnly = False OrElse iArticleUoA(iNow(iArticle2)) <> iArticleUoA(iNow(i2)) Then
                                '   Calculate difference
                                iUoAComparisons(iArticleUoA(iNow(iArticle2)), iArticleUoA(iNow(i2))) += 1
                                ' Each counted pair adds one comparison to both UoAs and both
                                ' HEIs, even when the two HEIs are the same.
                                iUoATally(iArticleUoA(iNow(iArticle2))) += 1
                                iUoATally(iArticleUoA(iNow(i2))) += 1
                                iTotalGainDifferentHei(iArticleHei(iNow(iArticle2))) += 1
                                iTotalGainDifferentHei(iArticleHei(iNow(i2))) += 1
                                iUnmatch += 1
                                ' iScoreDiff counts pairs with equal scores, so iScoreDiff /
                                ' iUnmatch is the run's agreement rate.
                                If iArticleScore(iNow(iArticle2)) = iArticleScore(iNow(i2)) Then
                                    iScoreDiff += 1
                                Else
                                    '    keep a track of the UoAs with different scores, for later
                                    iUoADifferenceTally(iArticleUoA(iNow(iArticle2))) += 1
                                    iUoADifferenceTally(iArticleUoA(iNow(i2))) += 1
                                    '   Keep a track of the number of comparisons between individual UoAs
                                    iUoAScoreDifferences(iArticleUoA(iNow(iArticle2)), iArticleUoA(iNow(i2))) += 1
                                    ' The gain is later score minus earlier score. For example,
                                    ' (UoA 3, score 2) followed by (UoA 7, score 4) adds +2 at (3,
                                    ' 7).
                                    iUoAScoreGains(iArticleUoA(iNow(iArticle2)), iArticleUoA(iNow(i2))) += iArticleScore(iNow(i2)) - iArticleScore(iNow(iArticle2))
                                    ' Equal scores were handled above, so the Else branch means
                                    ' the later row scored higher. The higher-scoring side gets +1
                                    ' and the other gets -1.
                                    If iArticleScore(iNow(iArticle2)) > iArticleScore(iNow(i2)) Then
                                        iUoAGainDifferent(iArticleUoA(iNow(iArticle2))) += 1
                                        iUoAGainDifferent(iArticleUoA(iNow(i2))) -= 1
                                    Else
                                        iUoAGainDifferent(iArticleUoA(iNow(iArticle2))) -= 1
                                        iUoAGainDifferent(iArticleUoA(iNow(i2))) += 1
                                    End If

                                    ' HEI gains are tallied only when the two rows come from
                                    ' different HEIs.
                                    If iArticleHei(iNow(iArticle2)) <> iArticleHei(iNow(i2)) Then
                                        iHeiGainDifferent(iArticleHei(iNow(iArticle2))) += 1
                                        iHeiGainDifferent(iArticleHei(iNow(i2))) += 1
                                        If iArticleScore(iNow(iArticle2)) > iArticleScore(iNow(i2)) Then
                                            iHeiScoreGainDifferent(iArticleHei(iNow(iArticle2))) += 1
                                            iHeiScoreGainDifferent(iArticleHei(iNow(i2))) -= 1
                                        Else
                                            iHeiScoreGainDifferent(iArticleHei(iNow(iArticle2))) -= 1
                                            iHeiScoreGainDifferent(iArticleHei(iNow(i2))) += 1
                                        End If
                                    End If

                                End If
                            End If
                        Next i2
                    Next iArticle2
                    ' A run with scores 3, 3, 4 has three pairs, one of which agrees. It adds 1 /
                    ' 3 * 3 = 1 to fAgreeTotal and 3 to iNonUnique, so fAgreeTotal / iNonUnique is
                    ' an agreement rate weighted by run size.
                    If iUnmatch > 0 Then
                        iScoreDifferences(iArticleScore(iNow(iArticle1))) += 1
                        iNonUnique += iMatches
                        fAgreeTotal += iScoreDiff / iUnmatch * iMatches
                    End If
                End If
                ' This also runs for skipped runs, so the next run always starts right after the
                ' current one.
                iDoiStartArticle = iArticle1 + 1
            End If
        Next iArticle1
        ' The StreamWriter constructor creates the file or overwrites an existing one at this
        ' path.
        sw = New StreamWriter(sArticleResults)
        sw.WriteLine("UoA" & vbTab & "Articles" & vbTab & "Average Score" & vbTab & "Comparisons" & vbTab & "ScoreDifferences" & vbTab & "Gain" & vbTab & "Average Gain")
        For iArticle1 = 1 To 34
            ' Checking the numerator is enough. iUoAGainDifferent only changes when
            ' iUoADifferenceTally is incremented, so a nonzero gain always has a nonzero divisor.
            If iUoAGainDifferent(iArticle1) = 0 Then
                fAverageGain = 0
            Else
                fAverageGain = iUoAGainDifferent(iArticle1) / iUoADifferenceTally(iArticle1)
            End If
            If iUoAArticles(iArticle1) = 0 Then
                fAverage = 0
            Else
                fAverage = iUoATotalScore(iArticle1) / iUoAArticles(iArticle1)
            End If
            ' The Gain column is the count of times this UoA was on the higher side minus the
            ' times it was on the lower side. Average Gain divides that by the UoA's differing
            ' pairs.
            sw.WriteLine(s_RefUoaOrPanel(iArticle1) & vbTab & iUoAArticles(iArticle1) & vbTab & Format(fAverage, "0.000000") & vbTab & iUoATally(iArticle1) & vbTab & iUoADifferenceTally(iArticle1) & vbTab & iUoAGainDifferent(iArticle1) & vbTab & Format(fAverageGain, "0.000000"))

        Next iArticle1
        sw.WriteLine()
        sw.WriteLine("HEI" & vbTab & "Articles" & vbTab & "Average Score" & vbTab & "Comparisons" & vbTab & "ScoreDifferences" & vbTab & "Gain" & vbTab & "Average Gain")

        For iHei = 1 To iHeiCount
            If iHeiScoreGainDifferent(iHei) = 0 Then
                fAverageGain = 0
            Else
                ' The same invariant holds as for UoAs: iHeiScoreGainDifferent changes only when
                ' iHeiGainDifferent is incremented.
                fAverageGain = iHeiScoreGainDifferent(iHei) / iHeiGainDifferent(iHei)
            End If
            If iHeiArticles1(iHei) = 0 Then
                fAverage = 0
            Else
                fAverage = iHeiTotalScore(iHei) / iHeiArticles1(iHei)
            End If

            sw.WriteLine(sHei(iHei) & vbTab & iHeiArticles1(iHei) & vbTab & Format(fAverage, "0.000000") & vbTab & iTotalGainDifferentHei(iHei) & vbTab & iHeiGainDifferent(iHei) & vbTab & iHeiScoreGainDifferent(iHei) & vbTab & Format(fAverageGain, "0.000000"))
        Next iHei
        sw.WriteLine()
        ' Folds each matrix so that every unordered UoA pair is stored in one cell. Counts are
        ' added together, while gains are subtracted because reversing the direction negates
        ' score(later) - score(earlier). The diagonal is left as scanned.
        For iArticle1 = 1 To 34
            For iArticle2 = iArticle1 + 1 To 34
                iUoAScoreDifferences(iArticle1, iArticle2) = iUoAScoreDifferences(iArticle1, iArticle2) + iUoAScoreDifferences(iArticle2, iArticle1)
                iUoAScoreDifferences(iArticle2, iArticle1) = 0
                iUoAComparisons(iArticle1, iArticle2) = iUoAComparisons(iArticle1, iArticle2) + iUoAComparisons(iArticle2, iArticle1)
                iUoAComparisons(iArticle2, iArticle1) = 0
                iUoAScoreGains(iArticle1, iArticle2) = iUoAScoreGains(iArticle1, iArticle2) - iUoAScoreGains(iArticle2, iArticle1)
                iUoAScoreGains(iArticle2, iArticle1) = 0
                ' A negative net gain moves the pair to the mirrored cell and flips its sign, so
                ' every stored gain is zero or more. With 2 at (3, 7) and 5 at (7, 3), the net is
                ' -3, and (7, 3) ends up holding 3.
                If iUoAScoreGains(iArticle1, iArticle2) < 0 Then
                    iUoAComparisons(iArticle2, iArticle1) = iUoAComparisons(iArticle1, iArticle2)
                    iUoAComparisons(iArticle1, iArticle2) = 0
                    iUoAScoreDifferences(iArticle2, iArticle1) = iUoAScoreDifferences(iArticle1, iArticle2)
                    iUoAScoreDifferences(iArticle1, iArticle2) = 0
                    iUoAScoreGains(iArticle2, iArticle1) = -iUoAScoreGains(iArticle1, iArticle2)
                    iUoAScoreGains(iArticle1, iArticle2) = 0
                End If
            Next iArticle2
        Next iArticle1
        sw.WriteLine()
        sw.WriteLine("All articles from-to")
        sw.Write("HEI From\to")
        ' The column headers are labels from s_RefUoaOrPanel for codes 1 to 34, matching the row
        ' labels below.
        For iArticle2 = 1 To 34
            sw.Write(vbTab & s_RefUoaOrPanel(iArticle2))
        Next iArticle2
        sw.WriteLine()
        For iArticle1 = 1 To 34

            sw.Write(s_RefUoaOrPanel(iArticle1))

            For iArticle2 = 1 To 34
                sw.Write(vbTab & iUoAComparisons(iArticle1, iArticle2))
            Next iArticle2
            sw.WriteLine()
        Next iArticle1

        sw.WriteLine()
        sw.WriteLine("All articles with differences from-to")
        sw.Write("HEI From\to")
        For iArticle2 = 1 To 34
            sw.Write(vbTab & s_RefUoaOrPanel(iArticle2))
        Next iArticle2
        sw.WriteLine()

        For iArticle1 = 1 To 34

            sw.Write(s_RefUoaOrPanel(iArticle1))

            For iArticle2 = 1 To 34
                sw.Write(vbTab & iUoAScoreDifferences(iArticle1, iArticle2))
            Next iArticle2
            sw.WriteLine()
        Next iArticle1

        sw.WriteLine()
        sw.WriteLine("Average gain on differences from-to")
        sw.Write("HEI From\to")
        For iArticle2 = 1 To 34
            sw.Write(vbTab & s_RefUoaOrPanel(iArticle2))
        Next iArticle2
        sw.WriteLine()

        For iArticle1 = 1 To 34

            sw.Write(s_RefUoaOrPanel(iArticle1))

            For iArticle2 = 1 To 34
                ' Each cell shows the average score gap over differing pairs. Cells with no
                ' differences print 0.
                If iUoAScoreDifferences(iArticle1, iArticle2) = 0 Then
                    fAverageGain = 0
                Else
                    fAverageGain = iUoAScoreGains(iArticle1, iArticle2) / iUoAScoreDifferences(iArticle1, iArticle2)
                End If

                sw.Write(vbTab & Format(fAverageGain, "0.000000"))
            Next iArticle2
            sw.WriteLine()
        Next iArticle1

        sw.WriteLine()
        sw.WriteLine("UoA1" & vbTab & "UoA2" & vbTab & "UoA1" & vbTab & "UoA2" & vbTab & "Joint articles" & vbTab & "Joint articles with difference" & vbTab & "Average Gain")
        For iArticle1 = 1 To 34
            For iArticle2 = 1 To 34
                ' Only cells holding at least one comparison are listed. After folding, that is at
                ' most one direction per UoA pair, plus the diagonal.
                If iUoAComparisons(iArticle1, iArticle2) > 0 Then
                    If iUoAScoreDifferences(iArticle1, iArticle2) = 0 Then
                        fAverageGain = 0
                    Else
                        fAverageGain = iUoAScoreGains(iArticle1, iArticle2) / iUoAScoreDifferences(iArticle1, iArticle2)
                    End If
                    sw.WriteLine(iArticle1 & vbTab & iArticle2 & vbTab & s_RefUoaOrPanel(iArticle1) & vbTab & s_RefUoaOrPanel(iArticle2) & vbTab & iUoAComparisons(iArticle1, iArticle2) & vbTab & iUoAScoreDifferences(iArticle1, iArticle2) & vbTab & Format(fAverageGain, "0.000000"))
                End If
            Next iArticle2
        Next iArticle1
        sw.WriteLine()
        sw.WriteLine("Hei" & vbTab & "HeiArticles" & vbTab & "AverageScore" & vbTab & "HeiTally" & vbTab & "HeiDifferenceTally" & vbTab & "HeiGain" & vbTab & "AverageGain")
        ' Writes the same per-HEI figures as the first HEI table.
        For iHei = 1 To iHeiCount
            If iHeiScoreGainDifferent(iHei) = 0 Then
                fAverageGain = 0
            Else
                fAverageGain = iHeiScoreGainDifferent(iHei) / iHeiGainDifferent(iHei)
            End If
            If iHeiArticles1(iHei) = 0 Then
                fAverage = 0
            Else
                fAverage = iHeiTotalScore(iHei) / iHeiArticles1(iHei)
            End If
            sw.WriteLine(sHei(iHei) & vbTab & iHeiArticles1(iHei) & vbTab & Format(fAverage, "0.000000") & vbTab & iTotalGainDifferentHei(iHei) & vbTab & iHeiGainDifferent(iHei) & vbTab & iHeiScoreGainDifferent(iHei) & vbTab & Format(fAverageGain, "0.000000"))
        Next iHei
        sw.WriteLine()
        sw.WriteLine("Articles checked:" & vbTab & iArticleCount)
        sw.WriteLine("Non-unique articles:" & vbTab & iNonUnique)
        ' If no run qualified, iNonUnique is 0 and the Double division yields NaN.
        sw.WriteLine("Probability of the same score when picking two non-unique articles:" & vbTab & Format(fAgreeTotal / iNonUnique, "0.000000"))
        sw.Close()

    End Sub


    ''' <summary>
    ''' Uses the same DOI run scan as RutraSaveArticleDisagreement, but writes one line per
    ''' qualifying DOI. Each line holds the DOI's score counts and its pairwise agreement rate,
    ''' followed by the weighted overall rate.
    ''' </summary>
    Private Sub RutraSaveArticleAgreement(ByRef iArticleDoi() As Integer, ByRef iArticleIssn() As Integer, ByRef iArticleScore() As Integer, ByRef iArticleUoA() As Integer, ByRef iArticleCount As Integer, ByVal bCheckWithinUoAsOnly As Boolean, ByVal bCheckBetweenUoAsOnly As Boolean, ByRef sIssn() As String, ByRef sIssnName() As String, ByRef iIssnLessPtr() As Integer, ByRef iIssnMorePtr() As Integer, ByRef iIssnCount As Integer, ByRef sDoi() As String, ByRef iDoiLessPtr() As Integer, ByRef iDoiMorePtr() As Integer, ByRef iDoiCount As Integer, ByRef sArticleResults As String)

        Dim iNow(), iArticle1, iArticle2, iDoiStartArticle, iUnmatch, iScoreDiff, i2, iNonUnique As Integer
        Dim iMatches As Integer
        Dim fAgreeTotal As Double
        Dim sw As System.IO.StreamWriter
        Dim iScoreCount() As Integer

        ReDim iNow(iArticleCount)
        For iArticle1 = 1 To iArticleCount
            iNow(iArticle1) = iArticle1
        Next iArticle1
        If bCheckWithinUoAsOnly = True Then
            Call Sort.QuickSortNumbersWithNumbersViaIndex(iArticleUoA, iArticleDoi, iNow, 1, iArticleCount)
        Else
            Call Sort.QuickSortNumbersViaIndex(iArticleDoi, iNow, 1, iArticleCount)
        End If
        ReDim iScoreCount(4)
        sw = New StreamWriter(sArticleResults)
        ' The UoA column shows the UoA of the run's last row in sort order, and the journal is
        ' taken from that same row.
        sw.WriteLine("Issn" & vbTab & "Journal" & vbTab & "UoA(any)" & vbTab & "Doi" & vbTab & "0" & vbTab & "1" & vbTab & "2" & vbTab & "3" & vbTab & "4" & vbTab & "Agree")
        iDoiStartArticle = 1
        For iArticle1 = 1 To iArticleCount
            If iArticle1 = iArticleCount OrElse iArticleDoi(iNow(iArticle1)) <> iArticleDoi(iNow(iArticle1 + 1)) Then
                If iArticle1 > iDoiStartArticle AndAlso sDoi(iArticleDoi(iNow(iArticle1))).Length > 4 Then
                    iScoreCount(0) = 0
                    iScoreCount(1) = 0
                    iScoreCount(2) = 0
                    iScoreCount(3) = 0
                    iScoreCount(4) = 0
                    iMatches = iArticle1 - iDoiStartArticle + 1
                    iScoreDiff = 0
                    iUnmatch = 0
                    For iArticle2 = iDoiStartArticle To iArticle1 - 1
                        ' This counts the scores of every row but the last. The last row is added
                        ' below only when the run qualifies, so the five counts add up to the run
                        ' size.
                        iScoreCount(iArticleScore(iNow(iArticle2))) += 1
                        For i2 = iArticle2 + 1 To iArticle1
                            If bCheckBetweenUoAsOnly = False OrElse iArticleUoA(iNow(iArticle2)) <> iArticleUoA(iNow(i2)) Then
                                '   Calculate difference
                                iUnmatch += 1
                                If iArticleScore(iNow(iArticle2)) = iArticleScore(iNow(i2)) Then
                                    iScoreDiff += 1
                                End If
                            End If
                        Next i2
                    Next iArticle2
                    If iUnmatch > 0 Then
                        iScoreCount(iArticleScore(iNow(iArticle1))) += 1
                        iNonUnique += iMatches
                        fAgreeTotal += iScoreDiff / iUnmatch * iMatches
                        ' The Agree value is equal-score pairs over counted pairs. For scores 2,
                        ' 2, 2, 3 that is 3 / 6 = 0.500000.
                        sw.WriteLine(sIssn(iArticleIssn(iNow(iArticle1))) & vbTab & sIssnName(iArticleIssn(iNow(iArticle1))) & vbTab & iArticleUoA(iNow(iArticle1)) & vbTab & sDoi(iArticleDoi(iNow(iArticle1))) & vbTab & iScoreCount(0) & vbTab & iScoreCount(1) & vbTab & iScoreCount(2) & vbTab & iScoreCount(3) & vbTab & iScoreCount(4) & vbTab & Format(iScoreDiff / iUnmatch, "0.000000"))
                    End If
                End If
                iDoiStartArticle = iArticle1 + 1
            End If
        Next iArticle1
        sw.WriteLine()
        sw.WriteLine("Articles checked:" & vbTab & iArticleCount)
        sw.WriteLine("Non-unique articles:" & vbTab & iNonUnique)
        ' The probability is the same size-weighted rate as in the disagreement report. It is NaN
        ' when no DOI run had a counted pair.
        sw.WriteLine("Probability of the same score when picking two non-unique articles:" & vbTab & Format(fAgreeTotal / iNonUnique, "0.000000"))
        sw.Close()

    End Sub

End Module
