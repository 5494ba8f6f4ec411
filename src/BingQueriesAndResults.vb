''' <summary>
''' Reads a query list and a file of search result lines, counts for each query its unique URLs,
''' domains, sites, second-level domains and top-level domains, and computes means, standard
''' deviations and confidence intervals over those counts. b_Initialise must run first: it loads the
''' queries into a trie-backed list, then matches each result line's query text against that list
''' and passes each run of URLs to MakeADMs, which reduces them one level at a time. Methods pick a
''' level with iADM from 1 to 5. CalculateNormalisedScores stores world reference values and fills
''' the normalised matrix that the later interval and printing methods read.
''' </summary>
Public Class BingQueriesAndResults
    ''' <summary>
    ''' Set and group names come from the query file's name in b_Initialise; scGroupName is assigned
    ''' only when that name has a dash after its first character.
    ''' </summary>
    Public scSetName As String
    Public scGroupName As String
    Public scQueryFilename As String
    Public scLongResultsFilename As String

    ''' <summary>
    ''' Query strings sit at indices 1 to icQueryListCount; index 0 is never used by the loops.
    ''' </summary>
    Public scQueryList() As String
    Public icQueryListCount As Integer

    ''' <summary>
    ''' Per-query counts for the five levels, indexed like scQueryList; b_ReadLongResultsFile sizes
    ''' them to icQueryListCount, and a query with no result lines keeps zero.
    ''' </summary>
    Public icQueryUniqueURLCount() As Integer
    Public icQueryUniqueDomainCount() As Integer
    Public icQueryUniqueSiteCount() As Integer
    Public icQueryUniqueSLDCount() As Integer
    Public icQueryUniqueTLDCount() As Integer
    ''' <summary>
    ''' Normalised scores indexed (query, level 1 to 5). The matrix stays Nothing until
    ''' CalculateNormalisedScores runs with queries and a non-zero world mean, and whether it exists
    ''' decides which branch PrintAllData takes.
    ''' </summary>
    Public fcQueryMatchesCountNormalised(,) As Double
    ''' <summary>
    ''' World reference mean and SD of log(count + 1) per level, indexed 1 to 5 by iADM; element 0
    ''' is unused.
    ''' </summary>
    Public fcWorldMean(5) As Double
    Public fcWorldSD(5) As Double
    ''' <summary>
    ''' One value each for all levels, holding whatever the latest CalculateNormalisedScores call
    ''' passed.
    ''' </summary>
    Public icWorldNumberOfNonZeroValues As Integer
    Public icWorldSampleSize As Integer

    'trie 
    Private icQueryListLessPtr() As Integer
    Private icQueryListMorePtr() As Integer
    ''' <summary>
    ''' Capacity of the query trie arrays, taken from the query file's line count so that each line
    ''' can hold a query.
    ''' </summary>
    Private icQueryListMax As Integer

    ''' <summary>
    ''' The query file is read before the results file because the results reader sizes its count
    ''' arrays by icQueryListCount and resolves each result's query text against scQueryList.
    ''' Returns False only if one of the two readers does.
    ''' </summary>
    Public Function b_Initialise(ByRef sQueryFilename As String, ByRef sLongResultsFilename As String) As Boolean
        Dim scTemp As String
        Dim iPtr As Integer
        icQueryListCount = 0
        scQueryFilename = sQueryFilename
        scLongResultsFilename = sLongResultsFilename

        scTemp = s_FileNameOfFile(sQueryFilename)
        scTemp = s_ChopFileNameExtension(scTemp)
        ' Example: a trimmed name "news-uk" gives set "news" and group "uk"; "a-b-c" splits at the
        ' last dash into "a-b" and "c"; a name with no dash, or whose only dash is its first
        ' character, becomes the whole set name.
        iPtr = scTemp.LastIndexOf("-")
        If iPtr > 0 Then
            scSetName = scTemp.Substring(0, iPtr)
            scGroupName = scTemp.Substring(iPtr + 1)
        Else
            scSetName = scTemp
        End If


        If b_ReadQueryFile(sQueryFilename) = False Then Return False
        If b_ReadLongResultsFile(sLongResultsFilename) = False Then Return False

        Return True
    End Function

    ''' <summary>
    ''' Compares this set's count of queries with at least one URL against the world count. The
    ''' world non-zero count and sample size are those stored by CalculateNormalisedScores, so that
    ''' method must run first or both world values are zero.
    ''' </summary>
    Public Sub ConfidenceIntervalForNormalisedProportionCited(ByVal fAlpha As Double, ByRef fProportionRatio As Double, _
                ByRef fLowerLimit As Double, ByRef fUpperLimit As Double)

        Stats.ConfidenceIntervalForSampleProportionRatio(i_NumberOfNonZeroValues(), icQueryListCount, icWorldNumberOfNonZeroValues, icWorldSampleSize, fAlpha, fProportionRatio, fLowerLimit, fUpperLimit, True)

    End Sub


    ''' <summary>
    ''' Turns each count into a 0/1 presence flag, so later means and log statistics measure
    ''' presence only; a log(count + 1) value becomes 0 or ln 2, about 0.693. The non-zero tallies
    ''' used by the proportion methods are not changed by this.
    ''' </summary>
    Public Sub ConvertAllCountsToBinary()
        Dim iCount As Integer
        For iCount = 1 To icQueryListCount
            If icQueryUniqueURLCount(iCount) > 0 Then icQueryUniqueURLCount(iCount) = 1
            If icQueryUniqueDomainCount(iCount) > 0 Then icQueryUniqueDomainCount(iCount) = 1
            If icQueryUniqueSiteCount(iCount) > 0 Then icQueryUniqueSiteCount(iCount) = 1
            If icQueryUniqueSLDCount(iCount) > 0 Then icQueryUniqueSLDCount(iCount) = 1
            If icQueryUniqueTLDCount(iCount) > 0 Then icQueryUniqueTLDCount(iCount) = 1
        Next iCount
    End Sub

    ''' <summary>
    ''' Mean of ln(1 + count) over all queries for the chosen level; adding 1 keeps a zero count
    ''' finite at ln 1 = 0. Example: counts 0 and 3 give (0 + ln 4) / 2 ≈ 0.693. With no queries the
    ''' result is NaN. For an iADM outside 1 to 5 the function ends without a Return and yields 0.0.
    ''' </summary>
    Public Function f_ArithmeticMeanOfLogCountPlusOne(ByVal iADM As Integer) As Double
        Dim iCount As Integer
        Dim fSum As Double

        If icQueryListCount = 0 Then
            Return Double.NaN
        Else


            Select Case iADM
                Case 1
                    For iCount = 1 To icQueryListCount
                        fSum += Math.Log(CDbl(1 + icQueryUniqueURLCount(iCount)))
                    Next iCount
                    Return fSum / icQueryListCount
                Case 2
                    For iCount = 1 To icQueryListCount
                        fSum += Math.Log(CDbl(1 + icQueryUniqueDomainCount(iCount)))
                    Next iCount
                    Return fSum / icQueryListCount
                Case 3
                    For iCount = 1 To icQueryListCount
                        fSum += Math.Log(CDbl(1 + icQueryUniqueSiteCount(iCount)))
                    Next iCount
                    Return fSum / icQueryListCount
                Case 4
                    For iCount = 1 To icQueryListCount
                        fSum += Math.Log(CDbl(1 + icQueryUniqueSLDCount(iCount)))
                    Next iCount
                    Return fSum / icQueryListCount
                Case 5
                    For iCount = 1 To icQueryListCount
                        fSum += Math.Log(CDbl(1 + icQueryUniqueTLDCount(iCount)))
                    Next iCount
                    Return fSum / icQueryListCount
            End Select
        End If
    End Function

    ''' <summary>
    ''' Share of queries with at least one unique URL. Only the URL counts are checked, whatever
    ''' level is of interest. Example: counts 0, 2, 5 and 1 give 3 / 4 = 0.75.
    ''' </summary>
    Public Function f_ProportionOfNonZeroValues() As Double
        Dim iCount As Integer
        Dim iCountNonZero As Integer

        If icQueryListCount < 1 _
                    OrElse icQueryUniqueURLCount Is Nothing _
                    Then
            Return Double.NaN
        End If

        For iCount = 1 To icQueryListCount
            If icQueryUniqueURLCount(iCount) > 0 Then
                iCountNonZero += 1
            End If
        Next iCount

        Return CDbl(iCountNonZero) / CDbl(icQueryListCount)


    End Function

    ''' <summary>
    ''' Applies the same test as f_ProportionOfNonZeroValues but returns the raw tally, and 0 rather
    ''' than NaN when there is no data.
    ''' </summary>
    Public Function i_NumberOfNonZeroValues() As Integer
        Dim iCount As Integer
        Dim iCountNonZero As Integer

        If icQueryListCount < 1 _
                    OrElse icQueryUniqueURLCount Is Nothing _
                    Then
            Return 0
        End If

        For iCount = 1 To icQueryListCount
            If icQueryUniqueURLCount(iCount) > 0 Then
                iCountNonZero += 1
            End If
        Next iCount

        Return iCountNonZero


    End Function

    Public Sub ConfidenceIntervalForProportion(ByRef fAlpha As Double, ByRef fSampleProportion As Double, ByRef fLowerLimit As Double, ByRef fUpperLimit As Double)
        'based on formula given in
        '"Statistical methods in bibliometrics", p 75

        Dim fTabulatedNormal As Double
        Dim dblTempN As Double
        Dim dblTempP As Double

        'first get proportion of non-zero cells - this is also the MLE for the population proportion
        If icQueryListCount = 0 _
                    Or icQueryUniqueURLCount Is Nothing _
                    Then
            ' With no queries or no counts, all three outputs become NaN instead of dividing by
            ' zero.
            fLowerLimit = Double.NaN
            fUpperLimit = Double.NaN
            fSampleProportion = Double.NaN
            Exit Sub
        End If

        fSampleProportion = f_ProportionOfNonZeroValues()

        'get tabulated normal ("Z") value 
        fTabulatedNormal = Stats.f_NormalTabulatedCritcalValue(fAlpha)

        'now apply the formula
        dblTempN = CDbl(icQueryListCount)
        dblTempP = fSampleProportion

        ' Interval of the form (p + z²/2n ± z·sqrt(p(1−p)/n + z²/4n²)) / (1 + z²/n), which stays
        ' within 0 to 1 even at p = 0 or 1. Example with n = 10, p = 0.5 and a tabulated z of
        ' 1.96: z²/n ≈ 0.384, centre term 0.692, root term ≈ 0.365, factor ≈ 0.722, giving about
        ' 0.237 to 0.763.
        fLowerLimit = 1.0# / (1.0# + 1.0# / dblTempN * fTabulatedNormal * fTabulatedNormal) * (dblTempP + 1.0# / (2.0# * dblTempN) * fTabulatedNormal * fTabulatedNormal - fTabulatedNormal * Math.Sqrt(1.0# / dblTempN * dblTempP * (1.0# - dblTempP) + 1.0# / (4.0# * dblTempN * dblTempN) * fTabulatedNormal * fTabulatedNormal))
        fUpperLimit = 1.0# / (1.0# + 1.0# / dblTempN * fTabulatedNormal * fTabulatedNormal) * (dblTempP + 1.0# / (2.0# * dblTempN) * fTabulatedNormal * fTabulatedNormal + fTabulatedNormal * Math.Sqrt(1.0# / dblTempN * dblTempP * (1.0# - dblTempP) + 1.0# / (4.0# * dblTempN * dblTempN) * fTabulatedNormal * fTabulatedNormal))

    End Sub

    ''' <summary>
    ''' Plain mean of the chosen level's counts. Unlike the other mean functions it returns 0.0, not
    ''' NaN, for an empty list. An iADM outside 1 to 5 leaves the sum at 0, so the result is also 0.
    ''' </summary>
    Public Function f_ArithmeticMeanOfRawData(ByVal iADM As Integer) As Double
        Dim iCount As Integer, iSum As Integer

        If icQueryListCount = 0 Then
            Return 0.0#
        Else


            Select Case iADM
                Case 1
                    For iCount = 1 To icQueryListCount
                        iSum += icQueryUniqueURLCount(iCount)
                    Next iCount
                Case 2
                    For iCount = 1 To icQueryListCount
                        iSum += icQueryUniqueDomainCount(iCount)
                    Next iCount
                Case 3
                    For iCount = 1 To icQueryListCount
                        iSum += icQueryUniqueSiteCount(iCount)
                    Next iCount
                Case 4
                    For iCount = 1 To icQueryListCount
                        iSum += icQueryUniqueSLDCount(iCount)
                    Next iCount
                Case 5
                    For iCount = 1 To icQueryListCount
                        iSum += icQueryUniqueTLDCount(iCount)
                    Next iCount
            End Select

            Return CDbl(iSum) / CDbl(icQueryListCount)

        End If

    End Function

    ''' <summary>
    ''' Mean of column iADM of the normalised matrix. The result is NaN when there are no queries or
    ''' the matrix was never created. A level whose scores were never computed reads as zeros once
    ''' another level has created the matrix.
    ''' </summary>
    Public Function f_ArithmeticMeanOfNormalisedData(ByVal iADM As Integer) As Double
        Dim iCount As Integer
        Dim fSum As Double

        If icQueryListCount = 0 _
                    OrElse fcQueryMatchesCountNormalised Is Nothing _
                    Then
            Return Double.NaN
        End If

        For iCount = 1 To icQueryListCount
            fSum += fcQueryMatchesCountNormalised(iCount, iADM)
        Next iCount

        Return fSum / icQueryListCount

    End Function

    ''' <summary>
    ''' Sample standard deviation with an n − 1 divisor, so at least two queries are needed.
    ''' Example: scores 1 and 3 give mean 2, squared deviations summing to 2, and sqrt(2 / 1) ≈
    ''' 1.414.
    ''' </summary>
    Public Function f_StandardDeviationOfNormalisedData(ByVal iADM As Integer) As Double
        Dim iCount As Integer
        Dim fSum As Double, fMean As Double

        If icQueryListCount < 2 _
                    OrElse fcQueryMatchesCountNormalised Is Nothing _
                    Then
            Return Double.NaN
        End If

        fMean = f_ArithmeticMeanOfNormalisedData(iADM)

        For iCount = 1 To icQueryListCount
            fSum += (fcQueryMatchesCountNormalised(iCount, iADM) - fMean) ^ 2.0#
        Next iCount

        Return Math.Sqrt(fSum / CDbl(icQueryListCount - 1))

    End Function

    ''' <summary>
    ''' Uses the same n − 1 sample SD, taken on ln(1 + count) values around the mean from
    ''' f_ArithmeticMeanOfLogCountPlusOne. For an iADM outside 1 to 5 the sum stays 0 and the result
    ''' is 0.
    ''' </summary>
    Public Function f_StandardDeviationOfLogCountPlusOne(ByVal iADM As Integer) As Double
        Dim iCount As Integer
        Dim fSum As Double, fMean As Double

        If icQueryListCount < 2 Then
            Return Double.NaN
        Else
            fMean = f_ArithmeticMeanOfLogCountPlusOne(iADM)

            Select Case iADM
                Case 1
                    For iCount = 1 To icQueryListCount
                        fSum += (Math.Log(CDbl(icQueryUniqueURLCount(iCount) + 1)) - fMean) ^ 2.0#
                    Next iCount
                Case 2
                    For iCount = 1 To icQueryListCount
                        fSum += (Math.Log(CDbl(icQueryUniqueDomainCount(iCount) + 1)) - fMean) ^ 2.0#
                    Next iCount
                Case 3
                    For iCount = 1 To icQueryListCount
                        fSum += (Math.Log(CDbl(icQueryUniqueSiteCount(iCount) + 1)) - fMean) ^ 2.0#
                    Next iCount
                Case 4
                    For iCount = 1 To icQueryListCount
                        fSum += (Math.Log(CDbl(icQueryUniqueSLDCount(iCount) + 1)) - fMean) ^ 2.0#
                    Next iCount
                Case 5
                    For iCount = 1 To icQueryListCount
                        fSum += (Math.Log(CDbl(icQueryUniqueTLDCount(iCount) + 1)) - fMean) ^ 2.0#
                    Next iCount
            End Select


            Return Math.Sqrt(fSum / CDbl(icQueryListCount - 1))

        End If

    End Function

    ''' <summary>
    ''' t-based interval for the mean normalised score: mean ± t(n − 1, fAlpha) · SD / sqrt(n).
    ''' Example: n = 4, mean 1.0, SD 0.5 and a tabulated t of 3.182 give a half-width of 3.182 × 0.5
    ''' / 2 ≈ 0.796, so about 0.204 to 1.796. A single query still yields the mean, but its limits
    ''' are NaN.
    ''' </summary>
    Public Sub ConfidenceIntervalForNormalisedData_PopulationVersion _
                (ByVal iADM As Integer, ByRef fAlpha As Double, ByRef fMean As Double, _
                ByRef fLowerLimit As Double, ByRef fUpperLimit As Double)
        Dim fSD As Double

        If icQueryListCount = 0 Then
            fLowerLimit = Double.NaN
            fUpperLimit = Double.NaN
            fMean = Double.NaN
        Else
            fMean = f_ArithmeticMeanOfNormalisedData(iADM)

            If icQueryListCount = 1 Then
                fLowerLimit = Double.NaN
                fUpperLimit = Double.NaN
            Else
                fSD = f_StandardDeviationOfNormalisedData(iADM)


                fLowerLimit = fMean - Stats.f_TTabulated(icQueryListCount - 1, fAlpha) * _
                            fSD / Math.Sqrt(CDbl(icQueryListCount))
                fUpperLimit = fMean + Stats.f_TTabulated(icQueryListCount - 1, fAlpha) * _
                            fSD / Math.Sqrt(CDbl(icQueryListCount))
            End If

        End If

    End Sub

    Public Sub ConfidenceIntervalForNormalisedData_SampleVersion _
                (ByVal iADM As Integer, ByVal fAlpha As Double, ByRef fMean As Double, _
                ByRef fLowerLimit As Double, ByRef fUpperLimit As Double)


        If icQueryListCount = 0 Then
            fLowerLimit = Double.NaN
            fUpperLimit = Double.NaN
            fMean = Double.NaN
        Else
            fMean = f_ArithmeticMeanOfNormalisedData(iADM)

            If icQueryListCount = 1 Then
                fLowerLimit = Double.NaN
                fUpperLimit = Double.NaN
            Else
                ' fMean is the mean normalised score, but the limits come from
                ' Stats.ConfidenceIntervalForSampleQuotient. It is given this set's log(count + 1)
                ' mean and SD together with the level's world mean, SD and sample size, so
                ' CalculateNormalisedScores must already have stored those for iADM.
                Stats.ConfidenceIntervalForSampleQuotient(f_ArithmeticMeanOfLogCountPlusOne(iADM), _
                        f_StandardDeviationOfLogCountPlusOne(iADM), _
                    icQueryListCount, fcWorldMean(iADM), fcWorldSD(iADM), icWorldSampleSize, fAlpha, fLowerLimit, fUpperLimit)
            End If

        End If

    End Sub

    ''' <summary>
    ''' Uses the same t interval as the normalised population version, applied directly to ln(1 +
    ''' count) values, so all three outputs are on the log scale.
    ''' </summary>
    Public Sub ConfidenceIntervalForLogCountPlusOne(ByVal iADM As Integer, ByRef fAlpha As Double, _
                        ByRef fMean As Double, ByRef fLowerLimit As Double, ByRef fUpperLimit As Double)
        Dim fSD As Double

        If icQueryListCount = 0 Then
            fLowerLimit = Double.NaN
            fUpperLimit = Double.NaN
            fMean = Double.NaN
        Else

            fMean = f_ArithmeticMeanOfLogCountPlusOne(iADM)
            If icQueryListCount = 1 Then
                fLowerLimit = Double.NaN
                fUpperLimit = Double.NaN
            Else

                fSD = f_StandardDeviationOfLogCountPlusOne(iADM)

                fLowerLimit = fMean - Stats.f_TTabulated(icQueryListCount - 1, fAlpha) * fSD / Math.Sqrt(CDbl(icQueryListCount))
                fUpperLimit = fMean + Stats.f_TTabulated(icQueryListCount - 1, fAlpha) * fSD / Math.Sqrt(CDbl(icQueryListCount))
            End If

        End If

    End Sub

    Public Sub ConfidenceIntervalForRawDataGeometricMean(ByVal iADM As Integer, ByRef fAlpha As Double, _
                        ByRef fMean As Double, ByRef fLowerLimit As Double, ByRef fUpperLimit As Double)

        'this sub fills in the boxplot values for the geometric means of the raw data, from the log-normal values


        ConfidenceIntervalForLogCountPlusOne(iADM, fAlpha, fMean, fLowerLimit, fUpperLimit)

        Try
            ' exp(x) − 1 undoes the log(count + 1) step. Example: a log mean of 0.693 becomes
            ' exp(0.693) − 1 ≈ 1, which is the back-transformed mean of counts 0 and 3. NaN inputs
            ' stay NaN.
            fMean = Math.Exp(fMean) - 1.0#
        Catch exErr As Exception

        End Try
        Try
            fLowerLimit = Math.Exp(fLowerLimit) - 1.0#
        Catch exErr As Exception

        End Try
        Try
            fUpperLimit = Math.Exp(fUpperLimit) - 1.0#
        Catch exErr As Exception

        End Try

    End Sub


    ''' <summary>
    ''' The world reference values are stored before the early exits, so they are kept even when no
    ''' scores are computed. The sample size and non-zero tally overwrite those given for any
    ''' earlier level.
    ''' </summary>
    Public Sub CalculateNormalisedScores(ByVal iADM As Integer, _
                        ByVal fWorldFieldAndYearMeanLogToDivideBy As Double, _
                        ByVal fWorldFieldAndYearSDLog As Double, ByVal iWorldNumberOfNonZeroValues As Integer, _
                        ByVal iWorldFieldAndYearSampleSize As Integer)

        Dim iCount As Integer

        icWorldSampleSize = iWorldFieldAndYearSampleSize
        fcWorldMean(iADM) = fWorldFieldAndYearMeanLogToDivideBy
        fcWorldSD(iADM) = fWorldFieldAndYearSDLog
        icWorldNumberOfNonZeroValues = iWorldNumberOfNonZeroValues
        If icQueryListCount = 0 Then Exit Sub
        ' A zero world mean would make every score a division by zero, so in that case the matrix
        ' is left untouched.
        If fWorldFieldAndYearMeanLogToDivideBy = 0.0# Then Exit Sub


        ' The matrix is created only once, so scores computed earlier for other levels are kept;
        ' its size comes from icQueryListCount at that moment.
        If fcQueryMatchesCountNormalised Is Nothing Then
            ReDim fcQueryMatchesCountNormalised(icQueryListCount, 5)
        End If

        'power ("P") score
        'normalised value should be log of base connectivity plus one divided by field-and-year world mean (of the log of base community connectivity plus one)
        Select Case iADM
            ' Example: a count of 9 with a world mean of 1.5 gives ln 10 / 1.5 ≈ 1.535; a zero
            ' count always scores 0.
            Case 1
                For iCount = 1 To icQueryListCount
                    fcQueryMatchesCountNormalised(iCount, iADM) = Math.Log(CDbl(1 + icQueryUniqueURLCount(iCount))) / fWorldFieldAndYearMeanLogToDivideBy
                Next iCount
            Case 2
                For iCount = 1 To icQueryListCount
                    fcQueryMatchesCountNormalised(iCount, iADM) = Math.Log(CDbl(1 + icQueryUniqueDomainCount(iCount))) / fWorldFieldAndYearMeanLogToDivideBy
                Next iCount
            Case 3
                For iCount = 1 To icQueryListCount
                    fcQueryMatchesCountNormalised(iCount, iADM) = Math.Log(CDbl(1 + icQueryUniqueSiteCount(iCount))) / fWorldFieldAndYearMeanLogToDivideBy
                Next iCount
            Case 4
                For iCount = 1 To icQueryListCount
                    fcQueryMatchesCountNormalised(iCount, iADM) = Math.Log(CDbl(1 + icQueryUniqueSLDCount(iCount))) / fWorldFieldAndYearMeanLogToDivideBy
                Next iCount
            Case 5
                For iCount = 1 To icQueryListCount
                    fcQueryMatchesCountNormalised(iCount, iADM) = Math.Log(CDbl(1 + icQueryUniqueTLDCount(iCount))) / fWorldFieldAndYearMeanLogToDivideBy
                Next iCount
        End Select

    End Sub

    ''' <summary>
    ''' Writes 13 column names, matching the 8 raw fields and 5 normalised fields of each
    ''' PrintAllData row.
    ''' </summary>
    Public Sub PrintDataHeader(ByRef swOut As IO.StreamWriter)
        swOut.WriteLine("Set" & vbTab & "Group" & vbTab & "Query" & vbTab & "UniqueURLCount" & vbTab _
                    & "UniqueDomainCount" & vbTab & "UniqueSiteCount" & vbTab & "UniqueSTLDCount" _
                    & vbTab & "UniqueTLDCount" & vbTab & "UniqueURLCountLognorm" & vbTab _
                    & "UniqueDomainCountLognorm" & vbTab & "UniqueSiteCountLognorm" & vbTab _
                    & "UniqueSTLDCountLognorm" & vbTab & "UniqueTLDCountLognorm")
    End Sub

    ''' <summary>
    ''' Writes one tab-separated row per query. Without a normalised matrix the five trailing fields
    ''' are left empty by the extra tabs, so every row keeps 13 columns; otherwise each score is
    ''' formatted to six decimals.
    ''' </summary>
    Public Sub PrintAllData(ByRef swOut As IO.StreamWriter)
        Dim iCount As Integer


        If fcQueryMatchesCountNormalised Is Nothing Then
            For iCount = 1 To icQueryListCount
                swOut.WriteLine(scSetName & vbTab _
                        & scGroupName & vbTab _
                        & scQueryList(iCount) & vbTab _
                        & icQueryUniqueURLCount(iCount) & vbTab _
                        & icQueryUniqueDomainCount(iCount) & vbTab _
                        & icQueryUniqueSiteCount(iCount) & vbTab _
                        & icQueryUniqueSLDCount(iCount) & vbTab _
                        & icQueryUniqueTLDCount(iCount) & vbTab & vbTab & vbTab & vbTab & vbTab)

            Next iCount
        Else
            For iCount = 1 To icQueryListCount
                swOut.WriteLine(scSetName & vbTab _
                    & scGroupName & vbTab _
                    & scQueryList(iCount) & vbTab _
                    & icQueryUniqueURLCount(iCount) & vbTab _
                    & icQueryUniqueDomainCount(iCount) & vbTab _
                    & icQueryUniqueSiteCount(iCount) & vbTab _
                    & icQueryUniqueSLDCount(iCount) & vbTab _
                    & icQueryUniqueTLDCount(iCount) & vbTab _
                    & Format(fcQueryMatchesCountNormalised(iCount, 1), "0.000000") & vbTab _
                    & Format(fcQueryMatchesCountNormalised(iCount, 2), "0.000000") & vbTab _
                    & Format(fcQueryMatchesCountNormalised(iCount, 3), "0.000000") & vbTab _
                    & Format(fcQueryMatchesCountNormalised(iCount, 4), "0.000000") & vbTab _
                    & Format(fcQueryMatchesCountNormalised(iCount, 5), "0.000000"))

            Next iCount
        End If

    End Sub

    ''' <summary>
    ''' Lines are counted first to size the query trie arrays. An empty file returns True with no
    ''' queries and leaves scQueryList unallocated. Lines are trimmed and blank ones skipped. Each
    ''' query goes through Trie.i_GetTriePositionForString, whose ByRef count argument the rest of
    ''' the class reads as icQueryListCount.
    ''' </summary>
    Private Function b_ReadQueryFile(ByRef sQueryFilename As String) As Boolean

        icQueryListMax = i_CountLinesInFile(sQueryFilename, False)
        If icQueryListMax = 0 Then Return True
        ReDim scQueryList(icQueryListMax), icQueryListLessPtr(icQueryListMax), icQueryListMorePtr(icQueryListMax)
        Dim sr As New IO.StreamReader(sQueryFilename)
        Dim scLine As String
        Dim scTemp() As String

        scLine = sr.ReadLine
        While scLine Is Nothing = False
            scLine = scLine.Trim
            If scLine <> "" Then
                If scLine.IndexOf(vbTab) < 0 Then
                    'no tabs, just a basic query file, so just read each line as a query
                    Trie.i_GetTriePositionForString(scLine, scQueryList, icQueryListLessPtr, icQueryListMorePtr, icQueryListCount, False)
                Else
                    'else (ie tabs), this could be a short query file that already contains counts, 
                    'in which case the first column is the query string to be read,
                    'or this could be multiple engine results - use first column
                    scTemp = Split(scLine, vbTab)
                    ' For tabbed lines only the trimmed first column is used, and a line whose
                    ' first column is blank adds nothing.
                    scTemp(0) = scTemp(0).Trim
                    If scTemp(0) <> "" Then
                        Trie.i_GetTriePositionForString(scTemp(0), scQueryList, icQueryListLessPtr, icQueryListMorePtr, icQueryListCount, False)
                    End If
                End If
            End If
            scLine = sr.ReadLine
        End While

        sr.Close()

        Return True
    End Function

    ''' <summary>
    ''' Each usable line needs a tab after a non-empty first column and at least four columns:
    ''' column 0 holds the URL and column 2 the query text. Result lines for one query are expected
    ''' to be consecutive. Each run of URLs is gathered in a local trie and condensed by MakeADMs
    ''' when the query changes.
    ''' </summary>
    Private Function b_ReadLongResultsFile(ByRef sLongResultsFilename As String) As Boolean
        ' Declared Static, so a No answer silences the message for later lines and for later calls
        ' on this object.
        Static bShowMessageAgain As Boolean = True

        Dim iBracketPos As Integer, iCountMax As Integer
        Dim sURL() As String
        Dim iaLessPtr() As Integer, iaMorePtr() As Integer
        Dim iMax As Integer, iPreviousQueryPosition As Integer
        Dim sr As IO.StreamReader
        Dim scLine As String, saLine() As String
        Dim iQueryPosition As Integer

        ' The arrays are sized before the empty-file check, so the statistics see zero counts for
        ' every query even when the file has no results.
        ReDim icQueryUniqueURLCount(icQueryListCount)
        ReDim icQueryUniqueDomainCount(icQueryListCount)
        ReDim icQueryUniqueSiteCount(icQueryListCount)
        ReDim icQueryUniqueSLDCount(icQueryListCount)
        ReDim icQueryUniqueTLDCount(icQueryListCount)

        iCountMax = i_CountLinesInFile(sLongResultsFilename, False)
        If iCountMax = 0 Then Return True

        ' Every line could be a distinct URL, so the line count is enough capacity for any one
        ' query's URL trie.
        ReDim sURL(iCountMax), iaLessPtr(iCountMax), iaMorePtr(iCountMax)

        sr = New IO.StreamReader(sLongResultsFilename)
        scLine = sr.ReadLine
        While scLine Is Nothing = False
            If scLine <> "" Then
                If scLine.IndexOf(vbTab) > 0 Then
                    saLine = Split(scLine, vbTab)
                    If UBound(saLine) >= 3 Then
                        'remove the square bracket query text from column 3: first, find the square bracket
                        iBracketPos = saLine(2).LastIndexOf("[")
                        If iBracketPos > 0 Then
                            If saLine(2).LastIndexOf("]") > iBracketPos Then
                                saLine(2) = saLine(2).Substring(0, iBracketPos)
                            End If
                        End If
                        saLine(2) = saLine(2).Trim

                        If saLine(2) <> "" Then

                            ' With the last argument True, a position of zero or less is treated
                            ' as the text not being in scQueryList, and the line is skipped after
                            ' the optional message.
                            iQueryPosition = Trie.i_GetTriePositionForString(saLine(2), scQueryList, icQueryListLessPtr, icQueryListMorePtr, icQueryListCount, True)
                            If iQueryPosition <= 0 Then
                                If bShowMessageAgain = True Then
                                    If MsgBox("Text reading error - query" & vbNewLine _
                                            & saLine(2) & vbNewLine _
                                            & "in long results file" & vbNewLine _
                                            & sLongResultsFilename & vbNewLine _
                                            & "could not be found in short results file." & vbNewLine _
                                            & "Show this error message again next time it happens?", MsgBoxStyle.YesNo) _
                                            = MsgBoxResult.No Then
                                        bShowMessageAgain = False
                                    End If
                                End If
                            Else

                                ' A change of query closes the previous run: its URLs are
                                ' condensed into that query's counts and the URL trie is cleared.
                                ' MakeADMs assigns counts rather than adding to them, so each
                                ' condensed run overwrites whatever that query held before.
                                If iQueryPosition <> iPreviousQueryPosition Then
                                    If iMax > 0 Then
                                        'create ADMs for the previous query, then reset trie
                                        MakeADMs(sURL, iMax, icQueryUniqueURLCount(iPreviousQueryPosition), icQueryUniqueDomainCount(iPreviousQueryPosition), icQueryUniqueSiteCount(iPreviousQueryPosition), icQueryUniqueSLDCount(iPreviousQueryPosition), icQueryUniqueTLDCount(iPreviousQueryPosition))
                                        Trie.SetTrieToZero(iaLessPtr, iaMorePtr, iMax)
                                    End If
                                    iPreviousQueryPosition = iQueryPosition
                                End If
                                'and store the URL
                                Trie.i_GetTriePositionForString(saLine(0), sURL, iaLessPtr, iaMorePtr, iMax, False)

                            End If
                        End If
                    End If
                End If
            End If
            scLine = sr.ReadLine
        End While
        sr.Close()
        ' The last run has no following query change to trigger it, so it is condensed here after
        ' the loop.
        If iMax > 0 Then
            MakeADMs(sURL, iMax, icQueryUniqueURLCount(iPreviousQueryPosition), icQueryUniqueDomainCount(iPreviousQueryPosition), icQueryUniqueSiteCount(iPreviousQueryPosition), icQueryUniqueSLDCount(iPreviousQueryPosition), icQueryUniqueTLDCount(iPreviousQueryPosition))
        End If

        Return True

    End Function

    ''' <summary>
    ''' Derives the counts by successive reduction: distinct domains from the URLs, sites from those
    ''' domains, SLDs from those sites, and TLDs from those SLDs. Each level can have no more
    ''' entries than the one before it, which is why each array is sized by the previous count.
    ''' </summary>
    Private Sub MakeADMs(ByRef sURL() As String, ByVal iURLCount As Integer, _
                ByRef iUniqueURLCount As Integer, ByRef iUniqueDomainCount As Integer, _
                ByRef iUniqueSiteCount As Integer, ByRef iUniqueSLDCount As Integer, ByRef iUniqueTLDCount As Integer)
        'calculate the ADMs (eg domain counts) for one query of the results file

        'This function takes an array of search result URLs for one query, and calculates the number of unique domains, sites, SLDs and TLDs
        Dim iCount As Integer
        Dim sDomain() As String, iaDomainLessPtr() As Integer, iaDomainMorePtr() As Integer
        Dim sSite() As String, iaSiteLessPtr() As Integer, iaSiteMorePtr() As Integer
        Dim sSLD() As String, iaSLDLessPtr() As Integer, iaSLDMorePtr() As Integer
        Dim sTLD() As String, iaTLDLessPtr() As Integer, iaTLDMorePtr() As Integer


        iUniqueDomainCount = 0
        iUniqueSiteCount = 0
        iUniqueSLDCount = 0
        iUniqueTLDCount = 0
        ' The URL count is the number of entries already in the caller's URL trie.
        iUniqueURLCount = iURLCount  'this is just iMax renamed, but have changed name of variable for clarity

        If iURLCount = 0 Then Exit Sub

        ' A single URL means exactly one entry at every coarser level.
        If iURLCount = 1 Then
            'quick exit to save time!
            iUniqueDomainCount = 1
            iUniqueSiteCount = 1
            iUniqueSLDCount = 1
            iUniqueTLDCount = 1
        Else

            ReDim sDomain(iURLCount), iaDomainLessPtr(iURLCount), iaDomainMorePtr(iURLCount)


            ' Each trie call may grow iUniqueDomainCount through its ByRef count argument, and the
            ' site loop below uses the final value as its bound.
            For iCount = 1 To iURLCount
                Trie.i_GetTriePositionForString(s_DomainNameOfURL(sURL(iCount), False, False), _
                            sDomain, iaDomainLessPtr, iaDomainMorePtr, iUniqueDomainCount, False)
            Next iCount

            If iUniqueDomainCount = 1 Then
                'quick exit to save time - if number of domains is one, so is everything else
                iUniqueSiteCount = 1
                iUniqueSLDCount = 1
                iUniqueTLDCount = 1
            Else

                ReDim sSite(iUniqueDomainCount), iaSiteLessPtr(iUniqueDomainCount), iaSiteMorePtr(iUniqueDomainCount)
                For iCount = 1 To iUniqueDomainCount
                    Trie.i_GetTriePositionForString(s_GetSiteNameFromDomainName(sDomain(iCount), False), _
                        sSite, iaSiteLessPtr, iaSiteMorePtr, iUniqueSiteCount, False)
                Next iCount

                If iUniqueSiteCount = 1 Then
                    'quick exit to save time - if number of sites is one, so is everything else
                    iUniqueSLDCount = 1
                    iUniqueTLDCount = 1
                Else

                    ReDim sSLD(iUniqueSiteCount), iaSLDLessPtr(iUniqueSiteCount), iaSLDMorePtr(iUniqueSiteCount)
                    For iCount = 1 To iUniqueSiteCount
                        Trie.i_GetTriePositionForString(s_GetSLDFromDomainName(sSite(iCount)), _
                        sSLD, iaSLDLessPtr, iaSLDMorePtr, iUniqueSLDCount, False)
                    Next iCount

                    If iUniqueSLDCount = 1 Then
                        'quick exit to save time - if number of second level domains is one, so is the number of TLDs
                        iUniqueTLDCount = 1
                    Else

                        ReDim sTLD(iUniqueSLDCount), iaTLDLessPtr(iUniqueSLDCount), iaTLDMorePtr(iUniqueSLDCount)
                        For iCount = 1 To iUniqueSLDCount
                            Trie.i_GetTriePositionForString(s_GetTLDFromDomainName(sSLD(iCount)), _
                            sTLD, iaTLDLessPtr, iaTLDMorePtr, iUniqueTLDCount, False)
                        Next iCount

                    End If
                End If
            End If

        End If

    End Sub

End Class
