' Summarises tab-separated files of actual and predicted scores per text, and correlates article
' scores with bibliometric indicators within research fields. The two Summarise routines follow
' one pattern. Each skips a header line, splits every row on tabs and maps the text column to an
' index through i_GetTriePositionForString. It then adds to per-index totals and writes one output
' row per distinct text. RutraScoreCorrelations loads a Scopus field lookup, fills parallel
' per-article arrays from a Rutra file and hands them to RutraAndScopusScoresAnalyse once per
' publication-year window; that routine sorts an index by field key, walks it in runs of equal key
' and writes Spearman correlations between score and each indicator for every run.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic

Partial Module WoSandScopus


    ''' <summary>
    ''' Writes, for each distinct text, its mean actual score and mean predicted score, and the rank
    ''' of each mean among all texts.
    ''' </summary>
    Public Sub SummariseScoresPredictionsDifferencesByFieldRanks(ByRef sScopusPredictionFile As String,
            ByVal iActualCol As Integer, ByVal iPredictionCol As Integer, ByVal iTextCol As Integer, ByRef sSaveFile As String)
        'Purpose: given a file that lists at least 1 score and 1 prediction for each, with possibly multiple articles, summarise the results
        'Input: tab separated text file
        '       column references to the two scores and the title column
        '       file to save to
        'Output: summary file
        'Note: no grey literatuer articles are allowed
        'Date: April 2025

        Dim k As Integer
        ' MAX_TEXTS bounds the distinct texts and MAX_JOURNALS bounds the accepted data rows,
        ' because the per-row arrays are indexed by the row counter iTermCounts starting at 1; a
        ' 10001st row or text raises IndexOutOfRangeException.
        Const MAX_TEXTS As Integer = 10000
        Const MAX_JOURNALS As Integer = 10000
        Dim sTextNames(MAX_TEXTS) As String
        Dim iTextTotal(MAX_TEXTS) As Integer
        Dim iChar1(MAX_TEXTS) As Integer
        Dim iChar2(MAX_TEXTS) As Integer
        ' Per-text sums of the scores, overwritten in place by the per-text means once reading
        ' ends.
        Dim fActualScoreTotal(MAX_TEXTS) As Double
        Dim fPredictedScoreTotal(MAX_TEXTS) As Double
        Dim fActualRanks(MAX_TEXTS) As Double
        Dim fPredictedRanks(MAX_TEXTS) As Double
        Dim iJournalPosition(MAX_JOURNALS) As Integer
        Dim iActualScore(MAX_JOURNALS) As Integer
        Dim iPredictedScore(MAX_JOURNALS) As Integer
        Dim iNumberOfJournals As Integer
        Dim iTermPosition(3, MAX_TEXTS) As Integer
        Dim iPredictedScorePosition(3, MAX_TEXTS) As Integer
        Dim iHighPrediction(MAX_TEXTS) As Integer
        Dim iCorrectPrediction(MAX_TEXTS) As Integer
        Dim iLowPrediction(MAX_TEXTS) As Integer
        Dim iTermCounts As Integer

        ' Opening the reader throws if the input file cannot be opened, before any output file is
        ' created.
        Dim srIn As New System.IO.StreamReader(sScopusPredictionFile)
        Dim sLine As String
        ' Reads and discards the header line; on an empty file both reads give Nothing, the loop
        ' is skipped and the output holds only its header.
        sLine = srIn.ReadLine()
        If sLine IsNot Nothing Then sLine = srIn.ReadLine()
        Dim sData() As String
        Dim swOut As System.IO.StreamWriter

        While sLine IsNot Nothing
            sData = sLine.Split(CChar(vbTab))
            ' Rows with too few fields to reach the prediction column are skipped and count
            ' towards no text.
            If UBound(sData) >= iPredictionCol Then
                iTermCounts += 1
                ' Returns the index of this text among the texts seen; iNumberOfJournals, which
                ' bounds the later loops, is changed in this routine only through this call, so it
                ' ends as the number of distinct texts.
                iJournalPosition(iTermCounts) = i_GetTriePositionForString(sData(iTextCol), sTextNames, iChar1, iChar2, iNumberOfJournals, False)
                iTextTotal(iJournalPosition(iTermCounts)) += 1
                ' Val reads the leading number in the field, giving 0 for non-numeric text, and
                ' assigning it to an Integer rounds it, so 2.5 becomes 2 under banker's rounding.
                iActualScore(iTermCounts) = Val(sData(iActualCol))
                fActualScoreTotal(iJournalPosition(iTermCounts)) += iActualScore(iTermCounts)
                iPredictedScore(iTermCounts) = Val(sData(iPredictionCol))
                fPredictedScoreTotal(iJournalPosition(iTermCounts)) += iPredictedScore(iTermCounts)

            End If
            sLine = srIn.ReadLine()

        End While
        srIn.Close()

        ' Turns sums into means, each index having been counted when it was returned above; for
        ' example, a text with actual scores 3 and 2 and predictions 2 and 2 gets means 2.5 and
        ' 2.0.
        For k = 1 To iNumberOfJournals
            fActualScoreTotal(k) = fActualScoreTotal(k) / iTextTotal(k)
            fPredictedScoreTotal(k) = fPredictedScoreTotal(k) / iTextTotal(k)
        Next

        'save the ranks
        Stats.RankDouble(fActualScoreTotal, iNumberOfJournals, fActualRanks)
        ' Stats.RankDouble fills the rank arrays over indices 1 to iNumberOfJournals, so output
        ' row k pairs each text's means with their ranks.
        Stats.RankDouble(fPredictedScoreTotal, iNumberOfJournals, fPredictedRanks)

        ' Creating the StreamWriter overwrites any existing file at sSaveFile.
        swOut = New System.IO.StreamWriter(sSaveFile)
        swOut.WriteLine("Text" & vbTab & "ActualGpa" & vbTab & "PredictedGpa" & vbTab & "ActualGpaRank" & vbTab & "PredictedGpaRank")
        For k = 1 To iNumberOfJournals
            ' Rows follow the text indices, not rank order; means and ranks are written to three
            ' decimals.
            swOut.WriteLine(sTextNames(k) & vbTab & Format(fActualScoreTotal(k), "0.000") & vbTab & Format(fPredictedScoreTotal(k), "0.000") & vbTab & Format(fActualRanks(k), "0.000") & vbTab & Format(fPredictedRanks(k), "0.000"))
        Next
        swOut.Close()
    End Sub

    ''' <summary>
    ''' Counts, per distinct text, how many articles have each actual and each predicted score from
    ''' 1 to 3 and how often the prediction is above, equal to or below the actual score, then
    ''' writes these counts and their shares of the text's articles.
    ''' </summary>
    Public Sub SummariseScoresPredictionsDifferencesByField(ByRef sScopusPredictionFile As String,
                    ByVal iActualCol As Integer, ByVal iPredictionCol As Integer, ByVal iTextCol As Integer, ByRef sSaveFile As String)
        'Purpose: given a file that lists at least 1 score and 1 prediction for each, with possibly multiple articles, summarise the results
        'Input: tab separated text file
        '       column references to the two scores and the title column
        '       file to save to
        'Output: summary file
        'Note: no grey literatuer articles are allowed
        'Date: Nov 2022

        Dim k As Integer
        Const MAX_TEXTS As Integer = 10000
        Const MAX_JOURNALS As Integer = 10000
        Dim sTextNames(MAX_TEXTS) As String
        Dim iTextTotal(MAX_TEXTS) As Integer
        Dim iChar1(MAX_TEXTS) As Integer
        Dim iChar2(MAX_TEXTS) As Integer
        Dim iJournalPosition(MAX_JOURNALS) As Integer
        Dim iActualScore(MAX_JOURNALS) As Integer
        Dim iPredictedScore(MAX_JOURNALS) As Integer
        Dim iNumberOfJournals As Integer
        ' The first index is the score and the second the text index; the 0 to 3 range means a
        ' score outside 0..3 raises IndexOutOfRangeException, and a score of 0 is counted but
        ' never written.
        Dim iTermPosition(3, MAX_TEXTS) As Integer
        Dim iPredictedScorePosition(3, MAX_TEXTS) As Integer
        Dim iHighPrediction(MAX_TEXTS) As Integer
        Dim iCorrectPrediction(MAX_TEXTS) As Integer
        Dim iLowPrediction(MAX_TEXTS) As Integer
        Dim iTermCounts As Integer


        Dim srIn As New System.IO.StreamReader(sScopusPredictionFile)
        Dim sLine As String
        sLine = srIn.ReadLine()
        ' The same header skip as the ranked summary, so an empty file gives a header-only output.
        If sLine IsNot Nothing Then sLine = srIn.ReadLine()
        Dim sData() As String
        Dim swOut As System.IO.StreamWriter

        While sLine IsNot Nothing
            sData = sLine.Split(CChar(vbTab))
            ' Short rows are skipped here too, so they are absent from every count and every
            ' denominator.
            If UBound(sData) >= iPredictionCol Then
                iTermCounts += 1
                iJournalPosition(iTermCounts) = i_GetTriePositionForString(sData(iTextCol), sTextNames, iChar1, iChar2, iNumberOfJournals, False)
                iTextTotal(iJournalPosition(iTermCounts)) += 1
                iActualScore(iTermCounts) = Val(sData(iActualCol))
                iPredictedScore(iTermCounts) = Val(sData(iPredictionCol))
                iTermPosition(iActualScore(iTermCounts), iJournalPosition(iTermCounts)) += 1
                iPredictedScorePosition(iPredictedScore(iTermCounts), iJournalPosition(iTermCounts)) += 1
                ' The sign of predicted minus actual picks the counter; for example, actual 2 with
                ' prediction 3 gives 1, a high prediction, and actual 3 with prediction 1 gives
                ' -2, a low one.
                Select Case iPredictedScore(iTermCounts) - iActualScore(iTermCounts)
                    Case Is > 0
                        iHighPrediction(iJournalPosition(iTermCounts)) += 1
                    Case Is < 0
                        iLowPrediction(iJournalPosition(iTermCounts)) += 1
                    Case 0
                        iCorrectPrediction(iJournalPosition(iTermCounts)) += 1
                End Select
            End If
            sLine = srIn.ReadLine()

        End While
        srIn.Close()

        ' Creating the StreamWriter overwrites any existing file at sSaveFile.
        swOut = New System.IO.StreamWriter(sSaveFile)
        swOut.WriteLine("Text" & vbTab & "Articles" & vbTab & "1Actual" & vbTab & "2Actual" & vbTab & "3Actual" & vbTab & "1Predicted" & vbTab & "2Predicted" & vbTab & "3Predicted" & vbTab & "HighPrediction" & vbTab & "CorrectPrediction" & vbTab & "LowPrediction" & vbTab & "1ActualPc" & vbTab & "2ActualPc" & vbTab & "3ActualPc" & vbTab & "1PredictedPc" & vbTab & "2PredictedPc" & vbTab & "3PredictedPc" & vbTab & "HighPredictionPc" & vbTab & "CorrectPredictionPc" & vbTab & "LowPredictionPc")
        For k = 1 To iNumberOfJournals
            ' Each share divides a count by the text's article total; a text with 4 articles, 3 of
            ' them predicted exactly, shows CorrectPredictionPc 0.750, and the three actual
            ' columns sum to Articles only when every actual score lies in 1..3.
            swOut.WriteLine(sTextNames(k) & vbTab & iTextTotal(k) & vbTab & iTermPosition(1, k) & vbTab & iTermPosition(2, k) & vbTab & iTermPosition(3, k) & vbTab & iPredictedScorePosition(1, k) & vbTab & iPredictedScorePosition(2, k) & vbTab & iPredictedScorePosition(3, k) & vbTab & iHighPrediction(k) & vbTab & iCorrectPrediction(k) & vbTab & iLowPrediction(k) & vbTab & Format(iTermPosition(1, k) / iTextTotal(k), "0.000") & vbTab & Format(iTermPosition(2, k) / iTextTotal(k), "0.000") & vbTab & Format(iTermPosition(3, k) / iTextTotal(k), "0.000") & vbTab & Format(iPredictedScorePosition(1, k) / iTextTotal(k), "0.000") & vbTab & Format(iPredictedScorePosition(2, k) / iTextTotal(k), "0.000") & vbTab & Format(iPredictedScorePosition(3, k) / iTextTotal(k), "0.000") & vbTab & Format(iHighPrediction(k) / iTextTotal(k), "0.000") & vbTab & Format(iCorrectPrediction(k) / iTextTotal(k), "0.000") & vbTab & Format(iLowPrediction(k) / iTextTotal(k), "0.000"))
        Next
        swOut.Close()

    End Sub


    ''' <summary>
    ''' Reads Rutra and Scopus data with the field lookup, then writes broad-field correlation
    ''' tables for publication years 2014 to 2020 and 2014 to 2018 to files named from the Rutra
    ''' file.
    ''' </summary>
    Public Sub RutraScoreCorrelations(ByRef sRutraFile As String, ByRef sScopusIdFieldLookupTable As String,
                                     ByRef frmSearch As Search)
        'split results by UoA, year
        'FieldType: 0=uoa, 1=scopus journal, 2=broad scopus journal fields
        'Max authors
        'output to file
        'Expeted Rutra File format - UoA, year, 14 indicators
        'Date: Oct 2022
        'add publication age: June 2024, May, June 2025

        Const MAX_RECORDS As Integer = 150000
        ' Number of articles the reader fills; the analysis reads every per-article array below at
        ' positions 1 to this count, so the arrays must stay parallel.
        Dim iArticleCount As Integer
        Dim iScore(MAX_RECORDS) As Integer
        Dim iQueryField(MAX_RECORDS) As Integer
        Dim iUoA(MAX_RECORDS) As Integer
        Dim iRutraYear(MAX_RECORDS) As Integer
        Dim iScopusYear(MAX_RECORDS) As Integer

        Dim fJif(MAX_RECORDS) As Double
        Dim fAuthors(MAX_RECORDS) As Double
        Dim fCountries(MAX_RECORDS) As Double
        Dim fInstitutions(MAX_RECORDS) As Double
        Dim fNlcs(MAX_RECORDS) As Double
        Dim fAbstractRead(MAX_RECORDS) As Double
        Dim fMaxAuthorPapers(MAX_RECORDS) As Double
        Dim fMaxAuthorFracPapers(MAX_RECORDS) As Double
        Dim fMaxAuthorMnlcs(MAX_RECORDS) As Double
        Dim fFirstAuthorPapers(MAX_RECORDS) As Double
        Dim fFirstAuthorFracPapers(MAX_RECORDS) As Double
        Dim fFirstAuthorMnlcs(MAX_RECORDS) As Double

        Dim sScopusIdsForFields() As String
        Dim sScopusFieldSubjects() As String
        Dim iScopusBroadFieldCode() As Integer
        Dim iScopusFieldCode() As Integer
        Dim iCountScopusIdFields As Integer
        ' The lookup arrays and their count filled here are passed unchanged to the reader below.
        LoadFieldCodesForEachScopusId(sScopusIdFieldLookupTable, sScopusIdsForFields, sScopusFieldSubjects, iScopusBroadFieldCode, iScopusFieldCode, iCountScopusIdFields)
        LookBusyAgain("Field codes read", frmSearch, 0, 0)
        ' The reader receives MAX_RECORDS together with the 150000-slot arrays it fills and sets
        ' iArticleCount.
        RutraAndScopusScoresReadWithMultipleScopusIds(sRutraFile, True, sScopusIdsForFields, sScopusFieldSubjects, iScopusBroadFieldCode, iScopusFieldCode, iCountScopusIdFields,
                    iScore, iQueryField, iUoA, iRutraYear, iScopusYear,
                    fJif, fAuthors, fCountries, fInstitutions, fNlcs, fAbstractRead,
                    fMaxAuthorPapers, fMaxAuthorFracPapers, fMaxAuthorMnlcs,
                    fFirstAuthorPapers, fFirstAuthorFracPapers, fFirstAuthorMnlcs, iArticleCount, MAX_RECORDS)
        LookBusyAgain("Read data for broad fields", frmSearch, 0, 0)


        ' Field type 2 groups articles by iQueryField and names each row with
        ' s_ScopusBroadCategoryName; the output name comes from the Rutra file name with a new
        ' ending.
        RutraAndScopusScoresAnalyse(2, 2014, 2020, iScore, iQueryField, iUoA, iRutraYear, iScopusYear, fJif,
                        fAuthors, fCountries, fInstitutions, fNlcs, fAbstractRead,
                        fMaxAuthorPapers, fMaxAuthorFracPapers, fMaxAuthorMnlcs,
                        fFirstAuthorPapers, fFirstAuthorFracPapers, fFirstAuthorMnlcs, iArticleCount, s_FilenameNewEnding(sRutraFile, "ScopusBroadCor2014-20.txt"))
        LookBusyAgain("ScopusBroadCor2014-20", frmSearch, 0, 0)

        ' The same arrays with a narrower year window, written to a separate file.
        RutraAndScopusScoresAnalyse(2, 2014, 2018, iScore, iQueryField, iUoA, iRutraYear, iScopusYear, fJif,
                        fAuthors, fCountries, fInstitutions, fNlcs, fAbstractRead,
                        fMaxAuthorPapers, fMaxAuthorFracPapers, fMaxAuthorMnlcs,
                        fFirstAuthorPapers, fFirstAuthorFracPapers, fFirstAuthorMnlcs, iArticleCount, s_FilenameNewEnding(sRutraFile, "ScopusBroadCor2014-18.txt"))
        LookBusyAgain("ScopusBroadCor2014-18", frmSearch, 0, 0)

    End Sub

    ''' <summary>
    ''' For each field group, writes the number of qualifying articles and the Spearman correlation
    ''' between score and each of 12 indicators.
    ''' </summary>
    Private Sub RutraAndScopusScoresAnalyse(ByRef iFieldType As Integer, ByVal iMinYear As Integer, ByVal iMaxYear As Integer,
        ByRef iScore() As Integer, ByRef iQueryField() As Integer, ByRef iUoA() As Integer, ByRef iRutraYear() As Integer, ByRef iDateScopusYear() As Integer,
        ByRef fJif() As Double, ByRef fAuthors() As Double, ByRef fCountries() As Double,
        ByRef fInstitutions() As Double, ByRef fNlcs() As Double, ByRef fAbstractRead() As Double,
        ByRef fMaxAuthorPapers() As Double, ByRef fMaxAuthorFracPapers() As Double, ByRef fMaxAuthorMnlcs() As Double,
        ByRef fFirstAuthorPapers() As Double, ByRef fFirstAuthorFracPapers() As Double,
        ByRef fFirstAuthorMnlcs() As Double, ByRef iArticlesCount As Integer, ByRef sRutraSaveFile As String)
        'Purpose: carry out various analyses on Rutra and Scopus scores
        'by articles published for year range indicated
        'parameters: fieldtype 0 = uoa, 1 = Scopus subject journal - first field, 2 = Scopus broad field first subject journal
        'Date: Nov 2022

        Dim i As Integer
        Dim x As Integer
        Dim k As Integer
        ' Group buffers run from 0 to iArticlesCount, enough for a group holding every article; i
        ' counts the current group's entries, the buffers are reused for every group and only
        ' their first i entries reach the correlation.
        Dim ScoreOneScore(iArticlesCount) As Integer
        Dim ScoreOneScopusYear(iArticlesCount) As Integer
        Dim ScoreOneScoreValue(iArticlesCount) As Double
        Dim ScoreOneJif(iArticlesCount) As Double
        Dim ScoreOneAuthors(iArticlesCount) As Double
        Dim ScoreOneCountries(iArticlesCount) As Double
        Dim ScoreOneInstitutions(iArticlesCount) As Double
        Dim ScoreOneNlcs(iArticlesCount) As Double
        Dim ScoreOneAbstractRead(iArticlesCount) As Double
        Dim ScoreOneMaxAuthorPapers(iArticlesCount) As Double
        Dim ScoreOneMaxAuthorFracPapers(iArticlesCount) As Double
        Dim ScoreOneMaxAuthorMnlcs(iArticlesCount) As Double
        Dim ScoreOneFirstAuthorPapers(iArticlesCount) As Double
        Dim ScoreOneFirstAuthorFracPapers(iArticlesCount) As Double
        Dim ScoreOneFirstAuthorMnlcs(iArticlesCount) As Double
        Dim bEndOfField As Boolean

        Dim sLastFieldLetter As String
        ' The header label pair for UoA grouping, replaced below when the field type is above 0.
        sLastFieldLetter = "UoA" & vbTab & "UoA number"

        'use quicksort index to order the articles by UoA or Scopus field
        Dim iOrderIndex(iArticlesCount) As Integer
        ' Identity index 1..n that the sort reorders; all per-article arrays are then read through
        ' it.
        For x = 1 To iArticlesCount
            iOrderIndex(x) = x
        Next x
        ' Field types 1 and 2 sort on the same key and differ only in the name function used when
        ' writing; any other value leaves the input order and produces no data rows, only the
        ' header.
        Select Case iFieldType
            Case 0
                QuickSortNumbersViaIndex(iUoA, iOrderIndex, 1, iArticlesCount)
            Case 1
                QuickSortNumbersViaIndex(iQueryField, iOrderIndex, 1, iArticlesCount)
            Case 2
                QuickSortNumbersViaIndex(iQueryField, iOrderIndex, 1, iArticlesCount)
        End Select

        Dim swOut As System.IO.StreamWriter
        ' Creating the StreamWriter overwrites any existing file at sRutraSaveFile.
        swOut = New System.IO.StreamWriter(sRutraSaveFile)
        If iFieldType > 0 Then
            sLastFieldLetter = "Field" & vbTab & "Field number"
        End If
        swOut.WriteLine(sLastFieldLetter & vbTab & "Articles" & vbTab & "Jif" & vbTab & "Authors" & vbTab & "Countries" & vbTab & "Institutions" & vbTab & "Nlcs" & vbTab & "AbstractRead" & vbTab & "MaxAuthorPapers" & vbTab & "MaxAuthorFracPapers" & vbTab & "MaxAuthorMnlcs" & vbTab & "FirstAuthorPapers" & vbTab & "FirstAuthorFracPapers" & vbTab & "FirstAuthorMnlcs")

        ' Walks the articles in sorted order; runs of equal key form one group, so the sort above
        ' must place equal keys next to each other.
        For x = 1 To iArticlesCount
            k = iOrderIndex(x)
            ' Only articles with a positive score and a Scopus year inside the inclusive window
            ' join the group; for example, with window 2014 to 2018, scores 3, 0 and 2 in years
            ' 2015, 2016 and 2021 give a group of one.
            If iScore(k) > 0 AndAlso iDateScopusYear(k) >= iMinYear AndAlso iDateScopusYear(k) <= iMaxYear Then
                i = i + 1
                ScoreOneScoreValue(i) = iScore(k)
                ScoreOneScore(i) = iScore(k)
                ScoreOneScopusYear(i) = iDateScopusYear(k)
                ScoreOneJif(i) = fJif(k)
                ScoreOneAuthors(i) = fAuthors(k)
                ScoreOneCountries(i) = fCountries(k)
                ScoreOneInstitutions(i) = fInstitutions(k)
                ScoreOneNlcs(i) = fNlcs(k)
                ScoreOneAbstractRead(i) = fAbstractRead(k)
                ScoreOneMaxAuthorPapers(i) = fMaxAuthorPapers(k)
                ScoreOneMaxAuthorFracPapers(i) = fMaxAuthorFracPapers(k)
                ScoreOneMaxAuthorMnlcs(i) = fMaxAuthorMnlcs(k)
                ScoreOneFirstAuthorPapers(i) = fFirstAuthorPapers(k)
                ScoreOneFirstAuthorFracPapers(i) = fFirstAuthorFracPapers(k)
                ScoreOneFirstAuthorMnlcs(i) = fFirstAuthorMnlcs(k)
            End If
            ' A group ends at the last article or where the next sorted article has a different
            ' key; the x + 1 lookup below is reached only while x is below the count, so it stays
            ' in range.
            If x = iArticlesCount Then
                bEndOfField = True
            Else
                bEndOfField = False
            End If
            If Not bEndOfField Then
                Select Case iFieldType
                    Case 0
                        If Not iUoA(iOrderIndex(x)) = iUoA(iOrderIndex(x + 1)) Then
                            bEndOfField = True
                        End If
                    Case 1
                        If Not iQueryField(iOrderIndex(x)) = iQueryField(iOrderIndex(x + 1)) Then
                            bEndOfField = True
                        End If
                    Case 2
                        If Not iQueryField(iOrderIndex(x)) = iQueryField(iOrderIndex(x + 1)) Then
                            bEndOfField = True
                        End If
                End Select
            End If
            ' k is the group's last article and shares the group's key, so it supplies the row's
            ' name and number; a group whose articles all fail the filter still gets a row, with
            ' Articles 0.
            If bEndOfField Then
                Select Case iFieldType
                    Case 0
                        ' Each correlation pairs score with one indicator over the group's first i
                        ' entries, written to six decimals in the header's column order.
                        swOut.WriteLine(s_RefUoaOrPanel(iUoA(k)) & vbTab & iUoA(k) & vbTab & i & vbTab & Format(f_SpearmanCorrelation(ScoreOneScoreValue, ScoreOneJif, i), "0.000000") & vbTab & Format(f_SpearmanCorrelation(ScoreOneScoreValue, ScoreOneAuthors, i), "0.000000") & vbTab & Format(f_SpearmanCorrelation(ScoreOneScoreValue, ScoreOneCountries, i), "0.000000") & vbTab & Format(f_SpearmanCorrelation(ScoreOneScoreValue, ScoreOneInstitutions, i), "0.000000") & vbTab & Format(f_SpearmanCorrelation(ScoreOneScoreValue, ScoreOneNlcs, i), "0.000000") & vbTab & Format(f_SpearmanCorrelation(ScoreOneScoreValue, ScoreOneAbstractRead, i), "0.000000") & vbTab & Format(f_SpearmanCorrelation(ScoreOneScoreValue, ScoreOneMaxAuthorPapers, i), "0.000000") & vbTab & Format(f_SpearmanCorrelation(ScoreOneScoreValue, ScoreOneMaxAuthorFracPapers, i), "0.000000") & vbTab & Format(f_SpearmanCorrelation(ScoreOneScoreValue, ScoreOneMaxAuthorMnlcs, i), "0.000000") & vbTab & Format(f_SpearmanCorrelation(ScoreOneScoreValue, ScoreOneFirstAuthorPapers, i), "0.000000") & vbTab & Format(f_SpearmanCorrelation(ScoreOneScoreValue, ScoreOneFirstAuthorFracPapers, i), "0.000000") & vbTab & Format(f_SpearmanCorrelation(ScoreOneScoreValue, ScoreOneFirstAuthorMnlcs, i), "0.000000"))
                    Case 1
                        swOut.WriteLine(s_ScopusCategoryName(iQueryField(k)) & vbTab & iQueryField(k) & vbTab & i & vbTab & Format(f_SpearmanCorrelation(ScoreOneScoreValue, ScoreOneJif, i), "0.000000") & vbTab & Format(f_SpearmanCorrelation(ScoreOneScoreValue, ScoreOneAuthors, i), "0.000000") & vbTab & Format(f_SpearmanCorrelation(ScoreOneScoreValue, ScoreOneCountries, i), "0.000000") & vbTab & Format(f_SpearmanCorrelation(ScoreOneScoreValue, ScoreOneInstitutions, i), "0.000000") & vbTab & Format(f_SpearmanCorrelation(ScoreOneScoreValue, ScoreOneNlcs, i), "0.000000") & vbTab & Format(f_SpearmanCorrelation(ScoreOneScoreValue, ScoreOneAbstractRead, i), "0.000000") & vbTab & Format(f_SpearmanCorrelation(ScoreOneScoreValue, ScoreOneMaxAuthorPapers, i), "0.000000") & vbTab & Format(f_SpearmanCorrelation(ScoreOneScoreValue, ScoreOneMaxAuthorFracPapers, i), "0.000000") & vbTab & Format(f_SpearmanCorrelation(ScoreOneScoreValue, ScoreOneMaxAuthorMnlcs, i), "0.000000") & vbTab & Format(f_SpearmanCorrelation(ScoreOneScoreValue, ScoreOneFirstAuthorPapers, i), "0.000000") & vbTab & Format(f_SpearmanCorrelation(ScoreOneScoreValue, ScoreOneFirstAuthorFracPapers, i), "0.000000") & vbTab & Format(f_SpearmanCorrelation(ScoreOneScoreValue, ScoreOneFirstAuthorMnlcs, i), "0.000000"))
                    Case 2
                        swOut.WriteLine(s_ScopusBroadCategoryName(iQueryField(k)) & vbTab & iQueryField(k) & vbTab & i & vbTab & Format(f_SpearmanCorrelation(ScoreOneScoreValue, ScoreOneJif, i), "0.000000") & vbTab & Format(f_SpearmanCorrelation(ScoreOneScoreValue, ScoreOneAuthors, i), "0.000000") & vbTab & Format(f_SpearmanCorrelation(ScoreOneScoreValue, ScoreOneCountries, i), "0.000000") & vbTab & Format(f_SpearmanCorrelation(ScoreOneScoreValue, ScoreOneInstitutions, i), "0.000000") & vbTab & Format(f_SpearmanCorrelation(ScoreOneScoreValue, ScoreOneNlcs, i), "0.000000") & vbTab & Format(f_SpearmanCorrelation(ScoreOneScoreValue, ScoreOneAbstractRead, i), "0.000000") & vbTab & Format(f_SpearmanCorrelation(ScoreOneScoreValue, ScoreOneMaxAuthorPapers, i), "0.000000") & vbTab & Format(f_SpearmanCorrelation(ScoreOneScoreValue, ScoreOneMaxAuthorFracPapers, i), "0.000000") & vbTab & Format(f_SpearmanCorrelation(ScoreOneScoreValue, ScoreOneMaxAuthorMnlcs, i), "0.000000") & vbTab & Format(f_SpearmanCorrelation(ScoreOneScoreValue, ScoreOneFirstAuthorPapers, i), "0.000000") & vbTab & Format(f_SpearmanCorrelation(ScoreOneScoreValue, ScoreOneFirstAuthorFracPapers, i), "0.000000") & vbTab & Format(f_SpearmanCorrelation(ScoreOneScoreValue, ScoreOneFirstAuthorMnlcs, i), "0.000000"))
                End Select
                ' Resetting i starts the next group at the front of the buffers, overwriting the
                ' previous group's entries.
                i = 0
            End If
        Next
        swOut.Close()

    End Sub


End Module
