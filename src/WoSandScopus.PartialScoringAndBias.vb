' Estimates per-institution score statistics from tab-separated article files. One path reads
' Rutra rows (institution, UoA, score) and simulates scoring from random partial samples. The
' other reads Scopus-derived rows, predicts each article's score from an indicator by rank
' matching, and measures the resulting gains. RutraBiasFromBibliometricsByHeiEtc loads the name
' lists, loops over year windows and matching files, and hands each pair to the per-file routine,
' which reads the articles, calls PredictScoreByColumn for NLCS and then for JIF, and writes at
' most one row to the shared summary writer plus separate prediction and per-HEI files.
' Institution names become integer ids through i_GetTriePositionForString, and those ids index the
' per-institution arrays; article and institution arrays are used from index 1.
Partial Module WoSandScopus

    ''' <summary>
    ''' Computes each institution's full mean of f_RutraFinancialScorePercentage over its articles
    ''' in iSelectedUoA. It then draws ten random samples of iPercentageSample percent of those
    ''' articles per institution, tracks the lowest and highest sample mean, and writes a
    ''' tab-separated table to sSaveFile. Articles are read from index 1 to iArticleCount, and
    ''' institution ids must lie in 1..iInstitutionCount.
    ''' </summary>
    Private Sub SimulateRandomPartialScoringForOneUoa(iSelectedUoA As Integer, ByRef iUoA() As Integer, ByRef iScore() As Integer, ByRef iInstitutionId() As Integer, ByRef iArticleCount As Integer, ByRef sInstitution() As String, ByRef iInstitutionLessPtr() As Integer, ByRef iInstitutionMorePtr() As Integer, ByRef iInstitutionCount As Integer, iPercentageSample As Integer, ByRef sSaveFile As String)
        'Simulates prediction of scores for one UoA based on randomly selecting articles and calculating average Rutra score on the partial file

        Dim iInstitution As Integer, iArticle As Integer, iSimulation As Integer, bRecorded() As Boolean
        Dim iInstitutionArticles() As Integer, iSampleInstitutionArticles() As Integer, iInstitutionSampleSize() As Integer, fInstitutionScore() As Double, fSampleInstitutionSum() As Double
        Dim fSimAvMin() As Double, fSimAvMax() As Double
        Dim fInstitutionFinancialScorePercentage() As Double, fRandom() As Single, iSampleIndex() As Integer
        Dim iSimulationCount As Integer, iSorting As Integer
        Dim swOut As IO.StreamWriter

        ' ReDim zero-fills these arrays, so every institution's counts, sums, min/max and recorded
        ' flag start at 0 or False.
        ReDim bRecorded(iInstitutionCount), iInstitutionArticles(iInstitutionCount), iSampleInstitutionArticles(iInstitutionCount), iInstitutionSampleSize(iInstitutionCount), fInstitutionScore(iInstitutionCount), fSampleInstitutionSum(iInstitutionCount), fSimAvMin(iInstitutionCount), fSimAvMax(iInstitutionCount)
        ' Indexed by article number; only articles in the selected UoA receive a value, and the
        ' sampling loop reads only those.
        ReDim fInstitutionFinancialScorePercentage(iArticleCount)

        For iArticle = 1 To iArticleCount
            If iSelectedUoA = iUoA(iArticle) Then
                fInstitutionFinancialScorePercentage(iArticle) = f_RutraFinancialScorePercentage(iScore(iArticle))
                iInstitutionArticles(iInstitutionId(iArticle)) += 1
                fInstitutionScore(iInstitutionId(iArticle)) += fInstitutionFinancialScorePercentage(iArticle)
            End If
        Next iArticle
        For iInstitution = 1 To iInstitutionCount
            ' Institutions with no articles in this UoA keep a score of 0, which avoids dividing
            ' by zero.
            If iInstitutionArticles(iInstitution) > 0 Then
                fInstitutionScore(iInstitution) = fInstitutionScore(iInstitution) / iInstitutionArticles(iInstitution)
            End If
            ' Assigning the Double product to an Integer rounds to the nearest whole number with
            ' ties to even: 30% of 7 articles gives 2.1 → 2, and 50% of 5 gives 2.5 → 2. An
            ' institution whose share rounds to 0 is never sampled and is left out of the output.
            iInstitutionSampleSize(iInstitution) = iPercentageSample / 100 * iInstitutionArticles(iInstitution)
        Next

        'Simulate iSimulationCount times
        iSimulationCount = 10
        ' Allocated once and refilled in every run, since each run overwrites every slot from 1 to
        ' iArticleCount.
        ReDim fRandom(iArticleCount), iSampleIndex(iArticleCount)
        For iSimulation = 1 To iSimulationCount
            'Empty current sample score averages
            For iInstitution = 1 To iInstitutionCount
                iSampleInstitutionArticles(iInstitution) = 0
                fSampleInstitutionSum(iInstitution) = 0#
            Next
            'Sort articles by random number
            For iArticle = 1 To iArticleCount
                fRandom(iArticle) = Rnd()
                iSampleIndex(iArticle) = iArticle
            Next
            iSorting = 1
            ' Pairing every article with a fresh random key and sorting the index by that key
            ' gives a random permutation of article numbers. Taking the first qualifying articles
            ' met for each institution is therefore sampling without replacement.
            Sort.QuickSortSingleViaIndex(fRandom, iSampleIndex, iSorting, iArticleCount)
            For iArticle = 1 To iArticleCount 'Only retain the specified proportion for the simulation run and accumulate their total score
                If iSelectedUoA = iUoA(iSampleIndex(iArticle)) Then
                    iInstitution = iInstitutionId(iSampleIndex(iArticle))
                    ' The cap stops each institution at its own sample size; because the order is
                    ' random, which articles fill it changes from run to run.
                    If iSampleInstitutionArticles(iInstitution) < iInstitutionSampleSize(iInstitution) Then
                        iSampleInstitutionArticles(iInstitution) += 1
                        fSampleInstitutionSum(iInstitution) += fInstitutionFinancialScorePercentage(iSampleIndex(iArticle))
                    End If
                End If
            Next iArticle
            'Accumulate highest and lowest means
            For iInstitution = 1 To iInstitutionCount
                If iSampleInstitutionArticles(iInstitution) > 0 Then
                    ' The sum is overwritten in place by the sample mean. After the last run it
                    ' holds the final simulation's mean, which is what the SimScore1 column
                    ' prints.
                    fSampleInstitutionSum(iInstitution) = fSampleInstitutionSum(iInstitution) / iSampleInstitutionArticles(iInstitution)
                    ' bRecorded makes the first mean seen for an institution set both min and max,
                    ' instead of comparing against the zero left by ReDim.
                    If Not bRecorded(iInstitution) OrElse fSampleInstitutionSum(iInstitution) < fSimAvMin(iInstitution) Then
                        fSimAvMin(iInstitution) = fSampleInstitutionSum(iInstitution)
                    End If
                    If Not bRecorded(iInstitution) OrElse fSampleInstitutionSum(iInstitution) > fSimAvMax(iInstitution) Then
                        fSimAvMax(iInstitution) = fSampleInstitutionSum(iInstitution)
                    End If
                    bRecorded(iInstitution) = True
                End If
            Next
        Next iSimulation

        ' The output file is overwritten. Rows are written only for institutions whose rounded
        ' sample size is above zero.
        swOut = New IO.StreamWriter(sSaveFile)
        swOut.WriteLine("HEI" & vbTab & "Articles" & vbTab & "AvScore" & vbTab & "SimScore1" & vbTab & "SimScoreLowestOf" & CStr(iSimulationCount) & vbTab & "SimScoreHighestOf" & CStr(iSimulationCount))
        For iInstitution = 1 To iInstitutionCount
            If iInstitutionSampleSize(iInstitution) > 0 Then
                swOut.WriteLine(sInstitution(iInstitution) & vbTab & CStr(iInstitutionArticles(iInstitution)) & vbTab & Format(fInstitutionScore(iInstitution), "0.000") & vbTab & Format(fSampleInstitutionSum(iInstitution), "0.000") & vbTab & Format(fSimAvMin(iInstitution), "0.000") & vbTab & Format(fSimAvMax(iInstitution), "0.000"))
            End If
        Next iInstitution
        swOut.Close()
    End Sub

    ''' <summary>
    ''' Appends one article per data row, starting after the incoming iArticleCount, so repeated
    ''' calls accumulate several files. The caller must size all article arrays beyond the final
    ''' count.
    ''' </summary>
    Private Sub RutraReadInstitutionUoAScoreAndAuthors(ByRef sRutraFile As String, ByRef iUoA() As Integer, ByRef iScore() As Integer, ByRef iInstitutionId() As Integer, ByRef iAuthors() As Integer, ByRef iArticleCount As Integer, ByRef sInstitution() As String, ByRef iInstitutionLessPtr() As Integer, ByRef iInstitutionMorePtr() As Integer, ByRef iInstitutionCount As Integer)
        'Reads id, institution name, UoA and article score from a Rutra file

        Dim iInstitutionColumn As Integer, iUoAColumn As Integer, iScoreColumn As Integer, iAuthorColumn As Integer, sLine As String, sField() As String
        Dim sr As IO.StreamReader

        iInstitutionColumn = 4
        iScoreColumn = 47
        iUoAColumn = 1
        iAuthorColumn = 24
        sr = New IO.StreamReader(sRutraFile)
        sLine = sr.ReadLine
        ' The first line is read and discarded as a header, so the loop starts at the second line;
        ' an empty file yields no articles.
        If sLine IsNot Nothing Then sLine = sr.ReadLine
        Do While sLine IsNot Nothing
            sField = sLine.Split(Chr(9))
            ' Rows with too few tab-separated fields to reach the score column are skipped and not
            ' counted.
            If UBound(sField) >= iScoreColumn Then
                iArticleCount += 1
                ' Names are trimmed and lowercased before lookup, so spacing or case variants of
                ' one institution share one id.
                iInstitutionId(iArticleCount) = i_GetTriePositionForString(sField(iInstitutionColumn).Trim.ToLower, sInstitution, iInstitutionLessPtr, iInstitutionMorePtr, iInstitutionCount, False)
                ' Val returns 0 for text that does not start with a number, so malformed cells
                ' become UoA 0 or score 0 rather than raising an error.
                iUoA(iArticleCount) = Val(sField(iUoAColumn))
                iScore(iArticleCount) = Val(sField(iScoreColumn))
                ' Stores the field value plus one, e.g. a cell of 3 is kept as 4.
                iAuthors(iArticleCount) = Val(sField(iAuthorColumn)) + 1
            End If
            sLine = sr.ReadLine()
        Loop
        sr.Close()
    End Sub

    ''' <summary>
    ''' Same reading rules as RutraReadInstitutionUoAScoreAndAuthors, including the skipped header,
    ''' short-row filter and name normalisation, but without the author column.
    ''' </summary>
    Private Sub RutraReadInstitutionUoAScore(ByRef sRutraFile As String, ByRef iUoA() As Integer, ByRef iScore() As Integer, ByRef iInstitutionId() As Integer, ByRef iArticleCount As Integer, ByRef sInstitution() As String, ByRef iInstitutionLessPtr() As Integer, ByRef iInstitutionMorePtr() As Integer, ByRef iInstitutionCount As Integer)
        'Reads id, institution name, UoA and article score from a Rutra file

        Dim iInstitutionColumn As Integer, iUoAColumn As Integer, iScoreColumn As Integer, sLine As String, sField() As String
        Dim sr As IO.StreamReader

        iInstitutionColumn = 4
        iScoreColumn = 47
        iUoAColumn = 1
        sr = New IO.StreamReader(sRutraFile)
        sLine = sr.ReadLine
        If sLine IsNot Nothing Then sLine = sr.ReadLine
        Do While sLine IsNot Nothing
            sField = sLine.Split(Chr(9))
            If UBound(sField) >= iScoreColumn Then
                iArticleCount += 1
                iInstitutionId(iArticleCount) = i_GetTriePositionForString(sField(iInstitutionColumn).Trim.ToLower, sInstitution, iInstitutionLessPtr, iInstitutionMorePtr, iInstitutionCount, False)
                iUoA(iArticleCount) = Val(sField(iUoAColumn))
                iScore(iArticleCount) = Val(sField(iScoreColumn))
            End If
            sLine = sr.ReadLine()
        Loop
        sr.Close()
    End Sub

    ''' <summary>
    ''' For every year y from iFirstYear to iLastYear and every file in sFolder matching the
    ''' pattern, analyses that file's articles from iFirstYear through y, so the windows grow one
    ''' year at a time. Each analysis appends a row under the header written here. The name lists
    ''' are read and sorted once and shared by all calls.
    ''' </summary>
    Public Sub RutraBiasFromBibliometricsByHeiEtc(ByRef sFolder As String, ByRef sScopusApiFilenamePattern As String, iFirstYear As Integer, iLastYear As Integer, ByRef sFemaleFile As String, ByRef sMaleFile As String, ByRef sSaveFile As String, ByRef frmSearch As Search)
        'Extended function that estimates HEI etc. gender bias over time from Scopus and predicts research level indicator in Rutra

        Dim sFilename() As String, sNlcsPredict As String, sJifPredict As String, sNlcsHeiPredict As String, sJmnlcsHeiPredict As String
        Dim sMaleName() As String, iMaleNames As Integer, sFemaleName() As String, iFemaleNames As Integer
        Dim i As Integer, y As Integer
        Dim swOut As IO.StreamWriter

        'Read gender name files
        ReadAndSortTextFileLcTrim(sFemaleFile, sFemaleName, iFemaleNames)
        ReadAndSortTextFileLcTrim(sMaleFile, sMaleName, iMaleNames)

        swOut = New IO.StreamWriter(sSaveFile)
        ' The column order must match the writes in RutraBiasFromBibliometricsByHeiEtcForOneFile:
        ' file details, nine NLCS values, nine JMNLCS values, then UoA.
        swOut.WriteLine("ScopusFile" & vbTab & "FirstYear" & vbTab & "LastYear" & vbTab & "HEIs" & vbTab & "Female" & vbTab & "Male" & vbTab & "Interdisc" & vbTab & "Monodisc" & vbTab & "Articles" & vbTab &
            "HEI Score Gain Correlation NLCS" & vbTab & "L95" & vbTab & "U95" & vbTab & "Female gain NLCS" & vbTab & "L95" & vbTab & "U95" & vbTab & "Inderdisciplinary gain NLCS" & vbTab & "L95" & vbTab & "U95" & vbTab & "HEI Score Gain Correlation JMNLCS" & vbTab & "L95" & vbTab & "U95" & vbTab &
            "Female gain JMNLCS" & vbTab & "L95" & vbTab & "U95" & vbTab & "Inderdisciplinary gain JMNLCS" & vbTab & "L95" & vbTab & "U95" & vbTab & "UoA")
        sFilename = IO.Directory.GetFiles(sFolder, sScopusApiFilenamePattern)
        For y = iFirstYear To iLastYear
            For i = 0 To UBound(sFilename)
                ' Each output name is derived from the input file with the year and a suffix as
                ' its new ending, so every window gets its own prediction files. The JMNLCS
                ' per-HEI file takes the JifHeiPredict ending.
                sNlcsPredict = s_FilenameNewEnding(sFilename(i), CStr(y) & "NlcsPredict.txt")
                sJifPredict = s_FilenameNewEnding(sFilename(i), CStr(y) & "JifPredict.txt")
                sNlcsHeiPredict = s_FilenameNewEnding(sFilename(i), CStr(y) & "NlcsHeiPredict.txt")
                sJmnlcsHeiPredict = s_FilenameNewEnding(sFilename(i), CStr(y) & "JifHeiPredict.txt")
                RutraBiasFromBibliometricsByHeiEtcForOneFile(sFilename(i), sFemaleName, iFemaleNames, sMaleName, iMaleNames, iFirstYear, y, swOut, sNlcsPredict, sJifPredict, sNlcsHeiPredict, sJmnlcsHeiPredict)
                ' Updates progress on the form after each file.
                LookBusyDoingArray(i, sFilename, frmSearch)
            Next i
        Next y
        swOut.Close()
    End Sub

    ''' <summary>
    ''' Reads articles published in iFirstYear..iLastYear and predicts each score by NLCS rank, then
    ''' by JIF rank. For each indicator it correlates HEI mean score with HEI mean gain (predicted
    ''' minus actual), and compares mean gain between female and male first authors and between
    ''' interdisciplinary and other articles. Results go to swOut as one row that is ended only when
    ''' the UoA is appended.
    ''' </summary>
    Private Sub RutraBiasFromBibliometricsByHeiEtcForOneFile(ByRef sScopusFile As String, ByRef sFemaleName() As String, iFemaleNames As Integer, ByRef sMaleName() As String, iMaleNames As Integer, iFirstYear As Integer, iLastYear As Integer, ByRef swOut As IO.StreamWriter, ByRef sNlcsPredictFile As String, ByRef sJifPredictFile As String, ByRef sHeiNlcsPredictGainSaveFile As String, ByRef sHeiJmnlcsPredictGainSaveFile As String)
        'Extended function that estimates HEI etc. gender bias over time from Scopus and predicts research level indicator in Rutra

        Dim sHei() As String
        Dim iHeiLessPtr() As Integer, iHeiMorePtr() As Integer
        Dim iYear As Integer, iLineCount As Integer, iTrue As Integer, iFalse As Integer
        'Scopus articles
        Dim iArticleCount As Integer
        Dim iScopusScore() As Integer, iScopusGender() As Integer, iScopusInterdisciplinary() As Integer, iScopusHei() As Integer
        Dim fScopusNlcs() As Double, fScopusJif() As Double
        Dim iScopusGenderCount() As Integer, iScopusInterdisciplinaryCount() As Integer, iScopusHeis As Integer
        Dim iScopusGain() As Integer
        Dim iScopusActualHei() As Integer, iHeiArticles() As Integer
        Dim dHeiAverageScore() As Double, dHeiAverageGain() As Double
        'Rutra
        Dim iPredictedScore() As Integer
        Dim iPredictedCumulativeGain() As Integer
        Dim iPredictedHeiArticles() As Integer
        Dim fCorrelation As Double, dCorrelationNlcsLower As Double, dCorrelationNlcsUpper As Double
        Dim fNlcsMean As Double
        Dim dNlcsDifMean As Double, dNlcsDifLower As Double, dNlcsDifUpper As Double, dInterdiscNlcsDifMean As Double, dInterdiscNlcsDifLower As Double, dInterdiscNlcsDifUpper As Double
        Dim sUoa As String, sRutraYear As String

        'Read Scopus file into arrays
        iLineCount = i_CountLinesInFile(sScopusFile, False)
        ' The HEI trie arrays hold indices 0..2000, which limits how many distinct HEI names one
        ' file can register.
        ReDim sHei(2000), iHeiLessPtr(2000), iHeiMorePtr(2000)
        ' These are the 1 and 0 codes that ReadScopusFileAndBiasColumns stores for
        ' interdisciplinary articles; below they serve both as selector values and as count
        ' indices.
        iTrue = 1
        iFalse = 0
        ReDim iScopusScore(iLineCount), iPredictedScore(iLineCount), iScopusHei(iLineCount), iScopusGender(iLineCount), iScopusInterdisciplinary(iLineCount), fScopusNlcs(iLineCount), fScopusJif(iLineCount)
        ReadScopusFileAndBiasColumns(sScopusFile, sFemaleName, iFemaleNames, sMaleName, iMaleNames, iFirstYear, iLastYear, sHei, iHeiLessPtr, iHeiMorePtr, iScopusHeis, iScopusScore, iScopusHei, iScopusGender, fScopusNlcs, fScopusJif, iScopusInterdisciplinary, iArticleCount)
        ' With fewer than two articles nothing is written for this file and window, so the summary
        ' file gets no row for it.
        If iArticleCount < 2 Then Exit Sub

        'Predict scores from NLCS and average scores and gains by HEI
        PredictScoreByColumn(iScopusScore, fScopusNlcs, iPredictedScore, iArticleCount)
        ' The gender counts are indexed directly by gender code, so every known code must lie in
        ' 0..2; interdisciplinary codes must lie in 0..1.
        ReDim iPredictedCumulativeGain(iScopusHeis), iScopusActualHei(iScopusHeis), iHeiArticles(iScopusHeis), iPredictedHeiArticles(iScopusHeis),
            iScopusGenderCount(2), iScopusInterdisciplinaryCount(1), iScopusGain(iArticleCount)
        For iYear = 1 To iArticleCount
            ' Gain is the predicted minus the actual score, e.g. predicted 3 and actual 2 gives
            ' +1. It is summed per HEI beside the actual scores so both averages come from the
            ' same articles.
            iScopusGain(iYear) = iPredictedScore(iYear) - iScopusScore(iYear)
            iPredictedCumulativeGain(iScopusHei(iYear)) += iScopusGain(iYear)
            iPredictedHeiArticles(iScopusHei(iYear)) += 1
            iScopusActualHei(iScopusHei(iYear)) += iScopusScore(iYear)
            iHeiArticles(iScopusHei(iYear)) += 1
            ' Articles with unknown gender are left out of the counts; every other code is used as
            ' an index.
            If iScopusGender(iYear) <> igUnknownGender Then
                iScopusGenderCount(iScopusGender(iYear)) += 1
            End If
            iScopusInterdisciplinaryCount(iScopusInterdisciplinary(iYear)) += 1
        Next
        ReDim dHeiAverageScore(iScopusHeis)
        For iYear = 1 To iScopusHeis
            ' Each HEI's average actual score is its total score divided by its article count.
            dHeiAverageScore(iYear) = iScopusActualHei(iYear) / iHeiArticles(iYear)
        Next
        ReDim dHeiAverageGain(iScopusHeis)
        For iYear = 1 To iScopusHeis
            dHeiAverageGain(iYear) = iPredictedCumulativeGain(iYear) / iPredictedHeiArticles(iYear)
        Next

        'Correlation for HEI average score and gain
        Stats.PearsonCorrelationCI(dHeiAverageScore, dHeiAverageGain, iScopusHeis, fCorrelation, dCorrelationNlcsLower, dCorrelationNlcsUpper)
        SaveHeiChanges(sHei, iHeiArticles, dHeiAverageScore, dHeiAverageGain, iScopusHeis, "NLCS", sHeiNlcsPredictGainSaveFile)
        SavePredictions(iScopusScore, fScopusNlcs, iPredictedScore, iArticleCount, iScopusHei, sHei, dHeiAverageScore, "NLCS", sNlcsPredictFile)

        'NLCS difference male-female and interdisc
        Stats.ConfidenceIntervalSelectedDifferencesIn2ColsColumnInt(iScopusGain, iArticleCount, iScopusGender, igFemaleGender, iScopusGain, iArticleCount, iScopusGender, igMaleGender, dNlcsDifMean, fNlcsMean, dNlcsDifLower, dNlcsDifUpper)
        Stats.ConfidenceIntervalSelectedDifferencesIn2ColsColumnInt(iScopusGain, iArticleCount, iScopusInterdisciplinary, iTrue, iScopusGain, iArticleCount, iScopusInterdisciplinary, iFalse, dInterdiscNlcsDifMean, fNlcsMean, dInterdiscNlcsDifLower, dInterdiscNlcsDifUpper)

        'Save the file details
        swOut.Write(sScopusFile & vbTab & CStr(iFirstYear) & vbTab & CStr(iLastYear) & vbTab & CStr(iScopusHeis) & vbTab & CStr(iScopusGenderCount(igFemaleGender)) & vbTab & CStr(iScopusGenderCount(igMaleGender)) & vbTab & CStr(iScopusInterdisciplinaryCount(iTrue)) & vbTab & CStr(iScopusInterdisciplinaryCount(iFalse)) & vbTab & CStr(iArticleCount) & vbTab)
        swOut.Write(Format(fCorrelation, "0.000000") & vbTab & Format(dCorrelationNlcsLower, "0.000000") & vbTab & Format(dCorrelationNlcsUpper, "0.000000") & vbTab & Format(dNlcsDifMean, "0.000000") & vbTab & Format(dNlcsDifLower, "0.000000") & vbTab & Format(dNlcsDifUpper, "0.000000") & vbTab & Format(dInterdiscNlcsDifMean, "0.000000") & vbTab & Format(dInterdiscNlcsDifLower, "0.000000") & vbTab & Format(dInterdiscNlcsDifUpper, "0.000000") & vbTab)

        ' ReDim clears the per-HEI accumulators to zero; without it the JIF pass would add onto
        ' the NLCS sums. The gender and interdisciplinary counts are not recounted because they
        ' were already written.
        ReDim iPredictedCumulativeGain(iScopusHeis), iScopusActualHei(iScopusHeis), iHeiArticles(iScopusHeis), iPredictedHeiArticles(iScopusHeis)
        'JMNLCS correlation
        PredictScoreByColumn(iScopusScore, fScopusJif, iPredictedScore, iArticleCount)
        ' This runs before the HEI averages are recomputed, so it uses dHeiAverageScore from the
        ' NLCS pass. The actual scores and HEI ids are unchanged, so those values are the same.
        SavePredictions(iScopusScore, fScopusJif, iPredictedScore, iArticleCount, iScopusHei, sHei, dHeiAverageScore, "JMNLCS", sJifPredictFile)
        For iYear = 1 To iArticleCount
            iScopusGain(iYear) = iPredictedScore(iYear) - iScopusScore(iYear)
            iPredictedCumulativeGain(iScopusHei(iYear)) += iScopusGain(iYear)
            iPredictedHeiArticles(iScopusHei(iYear)) += 1
            iScopusActualHei(iScopusHei(iYear)) += iScopusScore(iYear)
            iHeiArticles(iScopusHei(iYear)) += 1
        Next
        ' The actual-score averages come out identical to the NLCS pass; only the gain averages
        ' differ.
        For iYear = 1 To iScopusHeis
            dHeiAverageScore(iYear) = iScopusActualHei(iYear) / iHeiArticles(iYear)
        Next
        For iYear = 1 To iScopusHeis
            dHeiAverageGain(iYear) = iPredictedCumulativeGain(iYear) / iPredictedHeiArticles(iYear)
        Next
        Stats.PearsonCorrelationCI(dHeiAverageScore, dHeiAverageGain, iScopusHeis, fCorrelation, dCorrelationNlcsLower, dCorrelationNlcsUpper)
        SaveHeiChanges(sHei, iHeiArticles, dHeiAverageScore, dHeiAverageGain, iScopusHeis, "JMNLCS", sHeiJmnlcsPredictGainSaveFile)
        'JMNLCS difference male-female and interdisc
        Stats.ConfidenceIntervalSelectedDifferencesIn2ColsColumnInt(iScopusGain, iArticleCount, iScopusGender, igFemaleGender, iScopusGain, iArticleCount, iScopusGender, igMaleGender, dNlcsDifMean, fNlcsMean, dNlcsDifLower, dNlcsDifUpper)
        Stats.ConfidenceIntervalSelectedDifferencesIn2ColsColumnInt(iScopusGain, iArticleCount, iScopusInterdisciplinary, iTrue, iScopusGain, iArticleCount, iScopusInterdisciplinary, iFalse, dInterdiscNlcsDifMean, fNlcsMean, dInterdiscNlcsDifLower, dInterdiscNlcsDifUpper)
        swOut.Write(Format(fCorrelation, "0.000000") & vbTab & Format(dCorrelationNlcsLower, "0.000000") & vbTab & Format(dCorrelationNlcsUpper, "0.000000") & vbTab & Format(dNlcsDifMean, "0.000000") & vbTab & Format(dNlcsDifLower, "0.000000") & vbTab & Format(dNlcsDifUpper, "0.000000") & vbTab & Format(dInterdiscNlcsDifMean, "0.000000") & vbTab & Format(dInterdiscNlcsDifLower, "0.000000") & vbTab & Format(dInterdiscNlcsDifUpper, "0.000000"))
        ' The UoA derived from the Scopus file name ends the row and supplies its newline.
        RutraFilenamesUoaAndYear(sScopusFile, sUoa, sRutraYear)
        swOut.WriteLine(vbTab & sUoa)
    End Sub

    ''' <summary>
    ''' Overwrites the target file with a header and then one row per HEI id from 1 to iHeiCount,
    ''' giving the article count and the average score and gain to six decimals.
    ''' </summary>
    Private Sub SaveHeiChanges(ByRef sHei() As String, ByRef iHeiArticles() As Integer, ByRef fHeiIndicatorAvScore() As Double, ByRef fHeiIndicatorAvGain() As Double, iHeiCount As Integer, ByRef sIndicatorName As String, ByRef sHeiIndicatorPredictGainSaveFile As String)

        Dim iHei As Integer, swOut As IO.StreamWriter

        swOut = New IO.StreamWriter(sHeiIndicatorPredictGainSaveFile)
        swOut.WriteLine("Hei" & vbTab & "Hei articles" & vbTab & sIndicatorName & " Average Score" & vbTab & sIndicatorName & " Average Prediction Gain")
        For iHei = 1 To iHeiCount
            swOut.WriteLine(sHei(iHei) & vbTab & CStr(iHeiArticles(iHei)) & vbTab & Format(fHeiIndicatorAvScore(iHei), "0.000000") & vbTab & Format(fHeiIndicatorAvGain(iHei), "0.000000"))
        Next
        swOut.Close()
    End Sub


    ''' <summary>
    ''' Writes one row per article. Each row looks up the HEI name and HEI average through the
    ''' article's HEI id, then gives the indicator, the actual score and the predicted score.
    ''' </summary>
    Private Sub SavePredictions(ByRef iScore() As Integer, ByRef fIndicator() As Double, ByRef iPredictedScore() As Integer, iArticleCount As Integer, ByRef iHei() As Integer, ByRef sHei() As String, ByRef fHeiAverageScore() As Double, ByRef sIndicatorName As String, ByRef sIndicatorPredictSaveFile As String)

        Dim iArticle As Integer, swOut As IO.StreamWriter

        swOut = New IO.StreamWriter(sIndicatorPredictSaveFile)
        swOut.WriteLine("Hei" & vbTab & "Hei score average" & vbTab & sIndicatorName & vbTab & "Score" & vbTab & "PredictedScore")
        For iArticle = 1 To iArticleCount
            swOut.WriteLine(sHei(iHei(iArticle)) & vbTab & Format(fHeiAverageScore(iHei(iArticle)), "0.000000") & vbTab & Format(fIndicator(iArticle), "0.000000") & vbTab & CStr(iScore(iArticle)) & vbTab & CStr(iPredictedScore(iArticle)))
        Next
        swOut.Close()
    End Sub

    ''' <summary>
    ''' Rank-matches scores to an indicator. The article at position i in indicator order receives
    ''' the score at position i in score order, so the multiset of scores is preserved and only
    ''' reassigned. For example, with both sorts ascending, indicators 0.5, 2.0, 1.1 and scores 3,
    ''' 1, 2 give predictions 1, 3, 2. The order among tied indicators depends on the sort.
    ''' </summary>
    Private Sub PredictScoreByColumn(ByRef iScore() As Integer, ByRef fIndicator() As Double, ByRef iPredictedScore() As Integer, iArticleCount As Integer)
        'Predicts the score for a set of articles (less or equal than)

        Dim i As Integer, iIndicatorSortIndex() As Integer, iScoreSortIndex() As Integer, iSorting As Integer

        'Sort by indicator
        ReDim iIndicatorSortIndex(iArticleCount)
        For i = 1 To iArticleCount
            iIndicatorSortIndex(i) = i
        Next i
        iSorting = 1
        Sort.QuickSortDoubleViaIndex(fIndicator, iIndicatorSortIndex, iSorting, iArticleCount)

        'Sort scores and assign them in indicator order
        ReDim iScoreSortIndex(iArticleCount)
        For i = 1 To iArticleCount
            iScoreSortIndex(i) = i
        Next i
        iSorting = 1
        Sort.QuickSortNumbersViaIndex(iScore, iScoreSortIndex, iSorting, iArticleCount)
        For i = 1 To iArticleCount
            ' iPredictedScore is written through the indicator index, so results are stored in
            ' original article order.
            iPredictedScore(iIndicatorSortIndex(i)) = iScore(iScoreSortIndex(i))
        Next i
    End Sub


    ''' <summary>
    ''' Appends matching rows from the file after the incoming iArticleCount, keeping only articles
    ''' whose year lies inside the window. It fills the score, indicator, interdisciplinary, HEI-id
    ''' and first-author gender arrays in parallel.
    ''' </summary>
    Private Sub ReadScopusFileAndBiasColumns(ByRef sScopusRutraFile As String, ByRef sFemaleName() As String, iFemaleNames As Integer, ByRef sMaleName() As String, iMaleNames As Integer, iFirstYear As Integer, iLastYear As Integer, ByRef sHei() As String, ByRef iHeiLessPtr() As Integer, ByRef iHeiMorePtr() As Integer, ByRef iHeiCount As Integer, ByRef iScore() As Integer, ByRef iHei() As Integer, ByRef iGender() As Integer, ByRef fNlcs() As Double, ByRef fJif() As Double, ByRef iInterdisciplinary() As Integer, ByRef iArticleCount As Integer)
        'Reads relevant columns from a Scopus bibliometrics file

        Dim sr As IO.StreamReader, sLine As String, sField() As String, sFirstAuthor As String
        Dim iArticleYearColumn As Integer
        Dim iHEIColumn As Integer, iAuthorNameColumn As Integer, iScoreColumn As Integer, iNlcsColumn As Integer, iJifColumn As Integer, iInterdiscColumn As Integer
        Dim iArticleYear As Integer

        'Define the column numbers (from 0)
        iScoreColumn = 76
        iArticleYearColumn = 50
        iHEIColumn = 33
        iNlcsColumn = 18
        iJifColumn = 6
        iAuthorNameColumn = 15
        iInterdiscColumn = 58

        'Read the file
        sr = New IO.StreamReader(sScopusRutraFile)
        sLine = sr.ReadLine
        If sLine IsNot Nothing Then sLine = sr.ReadLine
        Do While sLine IsNot Nothing
            sField = sLine.Split(Chr(9))
            ' The score column is the highest index read, so this check guarantees that every
            ' field used below exists.
            If UBound(sField) >= iScoreColumn Then
                iArticleYear = Val(sField(iArticleYearColumn))
                ' The year filter is inclusive at both ends, e.g. a window of 2015 to 2017 keeps
                ' articles from 2015, 2016 and 2017.
                If iArticleYear >= iFirstYear AndAlso iArticleYear <= iLastYear Then
                    iArticleCount += 1
                    iScore(iArticleCount) = Val(sField(iScoreColumn))
                    fNlcs(iArticleCount) = Val(sField(iNlcsColumn))
                    fJif(iArticleCount) = Val(sField(iJifColumn))
                    ' Only the exact, case-sensitive text TRUE counts as interdisciplinary;
                    ' anything else, including an empty cell, stores 0.
                    If sField(iInterdiscColumn) = "TRUE" Then
                        iInterdisciplinary(iArticleCount) = 1
                    Else : iInterdisciplinary(iArticleCount) = 0
                    End If
                    'Check if HEI is in list of HEI
                    iHei(iArticleCount) = i_GetTriePositionForString(sField(iHEIColumn), sHei, iHeiLessPtr, iHeiMorePtr, iHeiCount, False)
                    'Extract gender
                    sFirstAuthor = sField(iAuthorNameColumn).Split("|"c)(0)
                    ' Names containing "[" use the single-argument i_Gender overload. All others
                    ' are lowercased and matched against the male and female name lists.
                    If sFirstAuthor.IndexOf("[") >= 0 Then iGender(iArticleCount) = i_Gender(sFirstAuthor) Else iGender(iArticleCount) = i_Gender(sFirstAuthor.ToLower, sMaleName, iMaleNames, sFemaleName, iFemaleNames)
                End If
            End If
            sLine = sr.ReadLine
        Loop
        sr.Close()
    End Sub

End Module
