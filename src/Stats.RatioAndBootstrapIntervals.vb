' Computes confidence intervals for a ratio of two means, for a ratio of two proportions on the
' log scale, and for means by bootstrap resampling, along with helpers that read and write
' tab-separated text files and combine intervals. Every bootstrap routine uses the same percentile
' scheme: it puts one statistic per resample in slots 1 to N, fills an index array 1 to N, sorts
' through Sort.QuickSortDoubleViaIndex, and reads the two limits at rank positions derived from
' fConfidenceProportion. The file-driven routines form chains:
' CalculateMeanAnd95CIForColsInAllFiles feeds CalculateMeanAnd95CIForColsInFile, and the public
' BootstrapConfidenceIntervalsForGroups entry points write a header and then call the private
' worker with a shared StreamWriter. Arrays are 1-based throughout, with element 0 allocated but
' unused. The ratio routines report inputs they cannot handle by returning NaN limits rather than
' raising an exception.
Partial Module Stats

    ''' <summary>
    ''' Builds the interval around a shifted centre, quotient/(1-fB), using the form of Fieller's
    ''' theorem for independent means. For example, take mean A 10, SD 2, n 4 and mean B 5, SD 1, n
    ''' 4, and suppose f_TTabulated returns 2. The standard errors are 1 and 0.5, fB is (2*0.5/5)^2
    ''' = 0.04 and the quotient is 2. The centre is 2/0.96 = 2.0833, and the spread is
    ''' 2.0833*sqrt(0.96*1/100 + 0.25/25) = 2.0833*0.14 = 0.2917. The limits are therefore 1.5 and
    ''' 2.667.
    ''' </summary>
    Sub ConfidenceIntervalForSampleQuotient(ByVal fMean_A As Double, ByVal fSD_A As Double, ByVal iSampleSizeA As Integer, ByVal fMean_B As Double, ByVal fSD_B As Double, ByVal iSampleSizeB As Integer, ByVal fAlpha As Double, ByRef fLowerLimit As Double, ByRef fUpperLimit As Double)
        'Adapted from the program accompanying the book:
        'Exact Statistical Tests in Basic
        'by Lyman Ott and Ramon J. Mendenhall
        'Wadsworth / Thomson Learning
        'Duxbury Thomson Learning Australia
        'ISBN 0-534-37815-1
        'July 2002
        'It uses the t/Normal distributions to estimate the confidence interval of the ratio of means of two experiments.  Beware of propagation of error here -i.e. the accumulation of errors that multiply the error for each
        'mean by the average value of the other.  Do not use if variance of denominator is not low (e.g. SD/ mean > 3%).
        Dim fTTabulatedCritcalValue As Double
        Dim fStandardDeviationOfMean_A As Double
        Dim fStandardDeviationOfMean_B As Double
        Dim fB As Double
        Dim fQuotient As Double
        Dim fQuotientStandardDeviation As Double
        ' Rejects empty samples and a zero denominator mean before any division, returning NaN for
        ' both limits.
        If iSampleSizeA < 1 Or iSampleSizeB < 1 Or fMean_B = 0 Then
            fLowerLimit = System.Double.NaN
            fUpperLimit = System.Double.NaN
        Else
            ' Degrees of freedom are pooled from both samples, nA + nB - 2.
            fTTabulatedCritcalValue = f_TTabulated(iSampleSizeA + iSampleSizeB - 2, fAlpha)
            ' Converts each sample SD into the standard error of its mean, SD/sqrt(n).
            fStandardDeviationOfMean_A = fSD_A / Math.Sqrt(iSampleSizeA)
            fStandardDeviationOfMean_B = fSD_B / Math.Sqrt(iSampleSizeB)
            ' fB is the squared ratio of the denominator's t half-width to its mean. It reaches 1
            ' exactly when the t interval for mean B touches zero, and then the ratio has no
            ' bounded interval.
            fB = (fTTabulatedCritcalValue * fStandardDeviationOfMean_B / fMean_B) ^ 2
            If fB >= 1 Then  'Cannot calculate confidence interval because the denominator is not accurate enough.
                fLowerLimit = System.Double.NaN
                fUpperLimit = System.Double.NaN
            Else
                fQuotient = fMean_A / fMean_B
                'The following forumla has a sum of squares and, in my opinion, should be preceded by the sign of the difference between x and y ...
                fQuotientStandardDeviation = fQuotient / (1 - fB) * Math.Sqrt((1 - fB) * fStandardDeviationOfMean_A ^ 2 / fMean_A ^ 2 + fStandardDeviationOfMean_B ^ 2 / fMean_B ^ 2)
                ' The limits are symmetric about the shifted centre quotient/(1-fB), not about the
                ' plain quotient, so the quotient itself sits below the midpoint whenever fB > 0.
                fLowerLimit = fQuotient / (1 - fB) - fTTabulatedCritcalValue * fQuotientStandardDeviation
                fUpperLimit = fQuotient / (1 - fB) + fTTabulatedCritcalValue * fQuotientStandardDeviation
            End If
        End If
    End Sub
    ''' <summary>
    ''' Proportion overload. It works on the log scale: ln(ratio) ± z*sqrt(1/xA - 1/nA + 1/xB -
    ''' 1/nB), where x is the success count recovered as proportion times sample size. It then
    ''' exponentiates both ends, so the interval is asymmetric about the ratio. With pA 0.2, pB 0.1,
    ''' both n 100, no correction and z 1.96, the variance term is 0.04 + 0.09 = 0.13. The
    ''' half-width is 0.707 on the log scale, giving limits 0.987 and 4.05 around the ratio 2.
    ''' </summary>
    Sub ConfidenceIntervalForSampleProportionRatio(ByVal fSampleProportionA As Double, ByVal iSampleSizeA As Integer, ByVal fSampleProportionB As Double, ByVal iSampleSizeB As Integer, ByVal fAlpha As Double, ByRef fProportionRatio As Double, ByRef fLowerLimit As Double, ByRef fUpperLimit As Double, Optional ByVal bUseContinuityCorrection As Boolean = True)
        Dim fNormalTabulatedCriticalValue As Double
        Dim fSampleSuccessesA As Double
        Dim fSampleSuccessesB As Double
        Dim fSampleFailuresA As Double
        Dim fSampleFailuresB As Double
        Dim fTemp As Double
        Dim fLRR As Double
        ' On rejection only the limits are set to NaN; fProportionRatio keeps whatever value the
        ' caller passed in.
        If iSampleSizeA < 1 Or iSampleSizeB < 1 Or fSampleProportionB = 0 Then
            fLowerLimit = System.Double.NaN
            fUpperLimit = System.Double.NaN
            Exit Sub
        End If
        ' The reported ratio never receives the continuity correction; only the variance term
        ' does.
        fProportionRatio = fSampleProportionA / fSampleProportionB
        fNormalTabulatedCriticalValue = f_NormalTabulatedCritcalValue(fAlpha)
        fSampleSuccessesA = fSampleProportionA * iSampleSizeA
        ' The 0.5 correction keeps 1/x finite when a success count is zero. Without it, pA = 0
        ' would give infinite variance.
        If bUseContinuityCorrection Then
            fSampleSuccessesA = fSampleSuccessesA + 0.5
        End If
        fSampleSuccessesB = fSampleProportionB * iSampleSizeB
        If bUseContinuityCorrection Then
            fSampleSuccessesB = fSampleSuccessesB + 0.5
        End If
        ' Despite their names, these two variables hold the trial totals n, so each variance term
        ' (n - x)/(x*n) equals 1/x - 1/n.
        fSampleFailuresA = iSampleSizeA
        fSampleFailuresB = iSampleSizeB
        fTemp = fNormalTabulatedCriticalValue * Math.Sqrt((fSampleFailuresA - fSampleSuccessesA) / fSampleSuccessesA / fSampleFailuresA + (fSampleFailuresB - fSampleSuccessesB) / fSampleSuccessesB / fSampleFailuresB)
        ' If proportion A is zero the ratio is zero, its logarithm is negative infinity, and both
        ' limits come out as 0.
        fLRR = Math.Log(fProportionRatio)
        fLowerLimit = Math.Exp(fLRR - fTemp)
        fUpperLimit = Math.Exp(fLRR + fTemp)
    End Sub
    
    ''' <summary>
    ''' Passes every argument through unchanged, including the continuity correction flag, so risk
    ''' ratio results equal proportion ratio results exactly.
    ''' </summary>
    Sub ConfidenceIntervalForRiskRatio(ByVal fSampleProportionA As Double, ByVal iSampleSizeA As Integer, ByVal fSampleProportionB As Double, ByVal iSampleSizeB As Integer, ByVal fAlpha As Double, ByRef fProportionRatio As Double, ByRef fLowerLimit As Double, ByRef fUpperLimit As Double, Optional ByVal bUseContinuityCorrection As Boolean = True)
        'A cloaking module for ConfidenceIntervalForSampleProportionRatio
        ConfidenceIntervalForSampleProportionRatio(fSampleProportionA, iSampleSizeA, fSampleProportionB, iSampleSizeB, fAlpha, fProportionRatio, fLowerLimit, fUpperLimit, bUseContinuityCorrection)
    End Sub
    
    ''' <summary>
    ''' Count overload. It uses the same log-scale formula as the proportion overload, but takes
    ''' success counts directly, so nothing is lost by converting counts to proportions and back.
    ''' </summary>
    Sub ConfidenceIntervalForSampleProportionRatio(ByVal iNumberOfSuccessesA As Integer, ByVal iNumberOfTrialsA As Integer, ByVal iNumberOfSuccessesB As Integer, ByVal iNumberOfTrialsB As Integer, ByVal fAlpha As Double, ByRef fProportionRatio As Double, ByRef fLowerLimit As Double, ByRef fUpperLimit As Double, Optional ByVal bUseContinuityCorrection As Boolean = True)
        Dim fNormalTabulatedCriticalValue As Double
        Dim fSampleSuccessesA As Double
        Dim fSampleSuccessesB As Double
        Dim fSampleFailuresA As Double
        Dim fSampleFailuresB As Double
        Dim fTemp As Double
        Dim fLRR As Double
        ' A zero success count in group B is rejected because the ratio's denominator would be
        ' zero.
        If iNumberOfTrialsA < 1 Or iNumberOfTrialsB < 1 Or iNumberOfSuccessesB = 0 Then
            fLowerLimit = System.Double.NaN
            fUpperLimit = System.Double.NaN
            Exit Sub
        End If
        ' In VB the / operator on Integers yields a Double, so the proportions are not truncated.
        ' For example, 3/10 gives 0.3, not 0.
        fProportionRatio = iNumberOfSuccessesA / iNumberOfTrialsA / (iNumberOfSuccessesB / iNumberOfTrialsB)
        fNormalTabulatedCriticalValue = f_NormalTabulatedCritcalValue(fAlpha)
        fSampleSuccessesA = iNumberOfSuccessesA
        If bUseContinuityCorrection Then
            fSampleSuccessesA = fSampleSuccessesA + 0.5
        End If
        fSampleSuccessesB = iNumberOfSuccessesB
        If bUseContinuityCorrection Then
            fSampleSuccessesB = fSampleSuccessesB + 0.5
        End If
        fSampleFailuresA = iNumberOfTrialsA
        fSampleFailuresB = iNumberOfTrialsB
        ' The continuity-corrected counts enter only this variance term. The ratio on the line
        ' above uses the raw counts.
        fTemp = fNormalTabulatedCriticalValue * Math.Sqrt((fSampleFailuresA - fSampleSuccessesA) / fSampleSuccessesA / fSampleFailuresA + (fSampleFailuresB - fSampleSuccessesB) / fSampleSuccessesB / fSampleFailuresB)
        fLRR = Math.Log(fProportionRatio)
        fLowerLimit = Math.Exp(fLRR - fTemp)
        fUpperLimit = Math.Exp(fLRR + fTemp)
    End Sub
    
    ''' <summary>
    ''' Reads a tab-separated file line by line and averages ln(fOffset + value) over one column,
    ''' using each row whose value is non-negative after the optional clamp. It returns -1 when no
    ''' row qualified.
    ''' </summary>
    Function f_LogMean(ByRef sFilename As String, ByVal iCol As Integer, ByVal fOffset As Double, ByVal bSkipFirstLine As Boolean, ByVal bTreatNegativeAsZero As Boolean) As Double
        'Mean of logged variables (this function ignores negative values)
        'iCol counts from 0, not 1.
        Dim sr As System.IO.StreamReader
        Dim s As String
        Dim StringArray() As String
        Dim fValue As Double
        Dim fTotal As Double
        Dim iCount As Integer
        sr = New System.IO.StreamReader(sFilename)
        s = sr.ReadLine
        ' The heading is skipped only when a first line exists, so an empty file goes straight to
        ' the loop with s set to Nothing.
        If Not s Is Nothing Then
            If bSkipFirstLine Then s = sr.ReadLine 'Skip heading
        End If
        While Not s Is Nothing
            StringArray = s.Split(vbTab)
            ' Rows with too few fields for iCol are passed over silently and not counted.
            If UBound(StringArray) >= iCol Then
                Try
                    ' Val reads only a leading number and returns 0 for text or an empty cell, so
                    ' such cells are averaged as zeros rather than skipped.
                    fValue = Val(StringArray(iCol))
                    If bTreatNegativeAsZero Then
                        If fValue < 0 Then fValue = 0
                    End If
                    ' Without bTreatNegativeAsZero, negative values are excluded. With it, they
                    ' are clamped to 0 and counted, contributing ln(fOffset).
                    If fValue >= 0 Then
                        iCount += 1
                        fTotal += Math.Log(fOffset + fValue)
                    End If
                Catch Exp As Exception
                End Try
            End If
            s = sr.ReadLine
        End While
        sr.Close()
        ' Lets the Windows Forms message loop run after the file pass so the interface stays
        ' responsive.
        Application.DoEvents()
        If iCount > 0 Then
            f_LogMean = fTotal / iCount
        Else
            f_LogMean = -1
        End If
    End Function
    
    ''' <summary>
    ''' Resamples iDataCount values with replacement from fData(1..iDataCount) and stores each
    ''' resample's mean, then takes percentile limits from the sorted means. fConfidenceProportion
    ''' acts as the two-sided tail total. With 0.05 and 1000 iterations, the rank positions are (1 -
    ''' 0.025)*1000 = 975 and 1000 - 975 = 25.
    ''' </summary>
    Sub BootStrapMeanConfidenceInterval(ByRef fData() As Double, ByVal iDataCount As Integer, ByVal fConfidenceProportion As Double, ByVal iBootstrapIterations As Integer, ByRef fMean As Double, ByRef fLower95 As Double, ByRef fUpper95 As Double)
        'See Wilson and Hilferty p653
        'Computes the mean, and 95% confidence intervals using the bootstrap method.
        Dim i As Integer, j As Integer
        Dim fSum As Double
        ' Both arrays run from 0 so that slots 1 to iBootstrapIterations match the loop and the
        ' sort range; slot 0 is unused.
        Dim iSample(0 To iBootstrapIterations) As Integer
        Dim fSampleSum(0 To iBootstrapIterations) As Double
        Dim iLowerMeanSumIndex As Integer
        Dim iUpperMeanSumIndex As Integer
        ' Seeds Rnd from the system timer, so repeated calls give different intervals.
        Randomize()
        For i = 1 To iBootstrapIterations
            fSum = 0
            iSample(i) = i
            For j = 1 To iDataCount
                ' Rnd returns a value in [0,1), so Floor(Rnd()*n)+1 is a 1-based index from 1 to n
                ' inclusive.
                fSum = fSum + fData(Math.Floor(Rnd() * (iDataCount)) + 1)
            Next j
            fSampleSum(i) = fSum / iDataCount       'Adjusted from (fSum/iDataCount)/fMean 13/02/13; 14/02/13
        Next i
        ' The sort receives both the means and the index array. The limits below are read through
        ' iSample at rank positions.
        Sort.QuickSortDoubleViaIndex(fSampleSum, iSample, 1, iBootstrapIterations)
        ' Assigning the Double product to an Integer rounds it, for example 0.975*1000 becomes
        ' 975.
        iLowerMeanSumIndex = (1 - fConfidenceProportion / 2) * iBootstrapIterations
        iUpperMeanSumIndex = iBootstrapIterations - iLowerMeanSumIndex
        ' The lower limit comes from the smaller rank position (25 in the example) and the upper
        ' limit from the larger one (975).
        fLower95 = fSampleSum(iSample(iUpperMeanSumIndex))
        fUpper95 = fSampleSum(iSample(iLowerMeanSumIndex))
        ' The returned mean is that of the original data, not the average of the bootstrap means.
        fMean = f_SampleMean(fData, 1, iDataCount)
    End Sub
    
    ''' <summary>
    ''' Bootstraps the mean of a discrete distribution given as values with proportions rather than
    ''' raw data. Each resample draws iDataCount values by inverse cumulative lookup, tallies how
    ''' often each value is drawn, and records the weighted mean. Percentile limits follow the same
    ''' rank rule as BootStrapMeanConfidenceInterval.
    ''' </summary>
    Sub BootStrapMeanConfidenceIntervalFromFrequencyTable(ByRef iValue() As Integer, ByVal fValueProportion() As Double, ByVal iValueCount As Integer, ByVal iDataCount As Integer, ByVal fConfidenceProportion As Double, ByVal iBootstrapIterations As Integer, ByRef fMean As Double, ByRef fLower95 As Double, ByRef fUpper95 As Double)
        'See Wilson and Hilferty p653
        'Computes the mean, and 95% confidence intervals using the bootstrap method.
        If iValueCount < 2 Or iDataCount < 2 Then Exit Sub
        Dim i As Integer, j As Integer, k As Integer
        Dim iSample(0 To iBootstrapIterations) As Integer
        Dim fSampleSum(0 To iBootstrapIterations) As Double
        Dim iLowerMeanSumIndex As Integer
        Dim iUpperMeanSumIndex As Integer
        Dim fRand As Double
        Dim fUpperLimit(0 To iValueCount) As Double 'Index on resamples
        Dim iValueFrequencyInResample(0 To iValueCount) As Integer
        Randomize()
        ' Builds cumulative upper bounds. For example, proportions 0.2, 0.5 and 0.3 give bounds
        ' 0.2, 0.7 and 1.0.
        fUpperLimit(1) = fValueProportion(1)
        For i = 2 To iValueCount
            fUpperLimit(i) = fUpperLimit(i - 1) + fValueProportion(i)
        Next i
        For i = 1 To iBootstrapIterations
            For j = 1 To iValueCount
                iValueFrequencyInResample(j) = 0
            Next j
            For k = 1 To iDataCount
                fRand = Rnd()
                ' Finds the first value whose cumulative bound is at least the random number. With
                ' the bounds above, 0.65 selects value 2.
                For j = 1 To iValueCount - 1
                    If fRand <= fUpperLimit(j) Then
                        iValueFrequencyInResample(j) += 1
                        Exit For
                    End If
                Next j
                ' After Exit For, j is less than iValueCount. If no bound matched, the For loop
                ' leaves j at iValueCount, so the last value takes the remaining probability; 0.9
                ' selects value 3. Each draw is therefore counted exactly once.
                If j = iValueCount Then iValueFrequencyInResample(iValueCount) += 1
            Next k
            iSample(i) = i
            For j = 1 To iValueCount
                ' fSampleSum starts at zero because the array is allocated fresh on each call, so
                ' the += accumulates value times draw count for this resample only.
                fSampleSum(i) += iValue(j) * iValueFrequencyInResample(j)
            Next j
            fSampleSum(i) = fSampleSum(i) / iDataCount       'Adjusted from (fSum/iDataCount)/fMean 13/02/13; 14/02/13
        Next i
        Sort.QuickSortDoubleViaIndex(fSampleSum, iSample, 1, iBootstrapIterations)
        iLowerMeanSumIndex = (1 - fConfidenceProportion / 2) * iBootstrapIterations
        iUpperMeanSumIndex = iBootstrapIterations - iLowerMeanSumIndex
        fLower95 = fSampleSum(iSample(iUpperMeanSumIndex))
        fUpper95 = fSampleSum(iSample(iLowerMeanSumIndex))
        ' The reported mean comes from the table itself, weighting each value by its proportion,
        ' not from the resamples.
        fMean = 0
        For i = 1 To iValueCount
            fMean = fMean + iValue(i) * fValueProportion(i)
        Next i
    End Sub
    
    ''' <summary>
    ''' Takes bootstrap statistics already computed in fBootstrapIndicator(1..N) and applies the
    ''' same rank-position rule to obtain the limits. Here fMean is the average of those bootstrap
    ''' values, not of any original data.
    ''' </summary>
    Sub ConfidenceIntervalFromBootstrap(ByRef fBootstrapIndicator() As Double, ByVal iBootstrapIterations As Integer, ByVal fConfidenceProportion As Double, ByRef fMean As Double, ByRef fLower95 As Double, ByRef fUpper95 As Double)
        'fBootstrapIndicator must be prepared elsewhere, e.g. see ConfidenceIntervalForSampleQuotientUsingBootstrap
        Dim i As Integer
        Dim iSample(0 To iBootstrapIterations) As Integer
        Dim iLowerMeanSumIndex As Integer
        Dim iUpperMeanSumIndex As Integer
        ' The index array starts as the identity 1 to N so the sort can record the ranked order in
        ' it.
        For i = 1 To iBootstrapIterations
            iSample(i) = i
        Next i
        Sort.QuickSortDoubleViaIndex(fBootstrapIndicator, iSample, 1, iBootstrapIterations)
        iLowerMeanSumIndex = (1 - fConfidenceProportion / 2) * iBootstrapIterations
        iUpperMeanSumIndex = iBootstrapIterations - iLowerMeanSumIndex
        fLower95 = fBootstrapIndicator(iSample(iUpperMeanSumIndex))
        fUpper95 = fBootstrapIndicator(iSample(iLowerMeanSumIndex))
        fMean = f_SampleMean(fBootstrapIndicator, 1, iBootstrapIterations)
    End Sub
    
    ''' <summary>
    ''' Two-dimensional overload. It copies row iGroup into a one-dimensional buffer, then sorts and
    ''' averages only that copy, so the caller's matrix is only read.
    ''' </summary>
    Sub ConfidenceIntervalFromBootstrap(ByRef fBootstrapIndicatorD(,) As Double, ByVal iGroup As Integer, ByVal iBootstrapIterations As Integer, ByVal fConfidenceProportion As Double, ByRef fMean As Double, ByRef fLower95 As Double, ByRef fUpper95 As Double)
        'fBootstrapIndicatorD should be from a c-parameter elsewhere, e.g. from BootStrapTwoGroupConfidenceIntervalSumDifferenceAsProportionOfMeanUsingCParameter or BootStrapTwoGroupConfidenceIntervalSumDifferenceAsProportionOfMeanUsingCParameter
        'It must be prepared elsewhere, but is in the group array dimension here. e.g. see ConfidenceIntervalForSampleQuotientUsingBootstrap
        Dim i As Integer
        Dim iSample(0 To iBootstrapIterations) As Integer
        Dim fTemp(0 To iBootstrapIterations) As Double
        Dim iLowerMeanSumIndex As Integer
        Dim iUpperMeanSumIndex As Integer
        For i = 1 To iBootstrapIterations
            iSample(i) = i
            ' The matrix is indexed (group, iteration), so the second subscript runs over the
            ' bootstrap iterations.
            fTemp(i) = fBootstrapIndicatorD(iGroup, i)
        Next i
        Sort.QuickSortDoubleViaIndex(fTemp, iSample, 1, iBootstrapIterations)
        iLowerMeanSumIndex = (1 - fConfidenceProportion / 2) * iBootstrapIterations
        iUpperMeanSumIndex = iBootstrapIterations - iLowerMeanSumIndex
        fLower95 = fTemp(iSample(iUpperMeanSumIndex))
        fUpper95 = fTemp(iSample(iLowerMeanSumIndex))
        fMean = f_SampleMean(fTemp, 1, iBootstrapIterations)
    End Sub
    
    ''' <summary>
    ''' Writes fData(iFirst..iLast) one value per line with three decimals, for example 3.14159
    ''' becomes 3.142. Any existing file at sFileName is overwritten.
    ''' </summary>
    Sub PrintVector(ByRef fData() As Double, ByVal iFirst As Integer, ByVal iLast As Integer, ByRef sFileName As String)
        'A simple calculator to write a single vector of data to a file
        Dim i As Integer
        Dim sw As System.IO.StreamWriter
        sw = New System.IO.StreamWriter(sFileName)
        For i = iFirst To iLast
            sw.WriteLine(Format(fData(i), "0.000"))
        Next i
        sw.Close()
    End Sub
    
    ''' <summary>
    ''' Writes a table whose columns are groups and whose rows are positions iFirst to iLast,
    ''' reading fData(group, position). The first line holds the group numbers, for example "1 2 3"
    ''' separated by tabs when iGroupCount is 3.
    ''' </summary>
    Sub PrintTable(ByRef fData(,) As Double, ByVal iGroupCount As Integer, ByVal iFirst As Integer, ByVal iLast As Integer, ByRef sFileName As String)
        'A simple calculator to write a multiple vectors to a table
        Dim i As Integer, j As Integer
        Dim sw As System.IO.StreamWriter
        sw = New System.IO.StreamWriter(sFileName)
        For j = 1 To iGroupCount - 1
            sw.Write(j & vbTab)
        Next j
        ' The last group on each line is written with WriteLine, so lines end without a trailing
        ' tab.
        sw.WriteLine(iGroupCount)
        For i = iFirst To iLast
            For j = 1 To iGroupCount - 1
                sw.Write(Format(fData(j, i), "0.000") & vbTab)
            Next j
            sw.WriteLine(Format(fData(iGroupCount, i), "0.000"))
        Next i
        sw.Close()
    End Sub
    
    ''' <summary>
    ''' Converts the 1-based column numbers to the 0-based form that
    ''' CalculateMeanAnd95CIForColsInFile expects, then processes each file in turn. Each output
    ''' name is built from s_ChopFileNameExtension of the input path plus "_CIs.txt".
    ''' </summary>
    Sub CalculateMeanAnd95CIForColsInAllFiles(ByRef sFileList() As String, ByRef iColList() As Integer, ByVal iSplitCol As Integer, ByRef sSplitDelimiterUseTextAfter As String, ByVal iNonBlankCol As Integer)
        'iColList, 
        'iSplitCol, and 
        'iNonBlankCol  count from 1.
        Dim i As Integer
        ' A column number of 0 becomes -1, which the per-file routine reads as "no split column"
        ' or "no non-blank column".
        iSplitCol = iSplitCol - 1
        iNonBlankCol = iNonBlankCol - 1
        For i = 0 To UBound(iColList)
            ' Arrays are reference types, so this decrement also changes the caller's iColList;
            ' passing the same array again would shift every column down once more.
            iColList(i) -= 1
        Next i
        For i = 0 To UBound(sFileList)
            CalculateMeanAnd95CIForColsInFile(sFileList(i), iColList, iSplitCol, sSplitDelimiterUseTextAfter, iNonBlankCol, s_ChopFileNameExtension(sFileList(i)) & "_CIs.txt")
        Next i
    End Sub
    ''' <summary>
    ''' Reads the header and the selected columns, storing missing cells as -1 and a parallel
    ''' ln(x+1) copy. It assigns each row a split number from the text in the split column, and
    ''' flags each row by whether its non-blank column has text. For every column and split, it
    ''' computes arithmetic and back-transformed geometric means with interval half-widths for the
    ''' flagged and unflagged rows separately.
    ''' </summary>
    Sub CalculateMeanAnd95CIForColsInFile(ByRef sInputFile As String, ByRef iColList() As Integer, ByVal iSplitCol As Integer, ByRef sSplitDelimiterUseTextAfter As String, ByVal iNonBlankCol As Integer, ByRef sSaveFile As String)
        'Specifically for January Inlinks.
        'Loads data, and eliminates any case with a 0 or blank in any of the non-blank-proportionalisation steps.
        'It then generates mean and 95% confidence interval for all (N from a q-parameter) geometric and arithmetic means total/split/nonblank-split/blank-split.
        'The output is a table of q+1 cols and r rows.
        'Missing data is encoded using -1, even for the Ln(x). This ensures that x>=0 treated 0 as a valid value.
        'It excludes missing data in the proportionalisation in all stages. i.e. for the logged variables, all three (total, nonblank-split,and blank-splits) means must be comparable, they are all Ln(Y+1) with the same comparison set (which in a q value).
        'The nonblank and blank MDM are calculated by extracting by overwriting the withheld data with blanks and zeros.
        'iColList, 
        'iSplitCol, and 
        'iNonBlankCol  count from 0 here.
        Dim iNonSelectionCodeBlank As Integer = -1
        Dim iDataCount As Integer
        iDataCount = i_CountLinesInFile(sInputFile, False)
        Application.DoEvents()
        ' With fewer than two lines there is at most a header, so nothing is computed and no
        ' output file is created.
        If iDataCount < 2 Then Exit Sub
        Dim fData(0 To UBound(iColList), 0 To iDataCount) As Double
        Dim fLogData(0 To UBound(iColList), 0 To iDataCount) As Double
        Dim bFlagMissingDataBlankInOptionalSplitColumn(0 To iDataCount) As Boolean
        ' The split texts and the two pointer arrays form the storage
        ' Trie.i_GetTriePositionForString works in. iTrieNext is passed with them, and the later
        ' loop treats it as the number of split numbers in use.
        Dim iSplitTextMax As Integer = 100
        Dim sSplitText(0 To iSplitTextMax) As String
        Dim iSplitTextLessPtr(0 To iSplitTextMax) As Integer
        Dim iSplitTextMorePtr(0 To iSplitTextMax) As Integer
        Dim iTrieNext As Integer
        Dim iTriePosition(0 To iDataCount) As Integer
        Dim s As String
        Dim StringArray() As String, StringArrayHeader() As String
        Dim sSplitSource As String
        Dim iSplitPosition As Integer
        Dim i As Integer, j As Integer
        Dim iRowCount As Integer
        Dim sSave As System.IO.StreamWriter
        Dim sr As New System.IO.StreamReader(sInputFile)
        Try
        s = sr.ReadLine
        ' The first line becomes the header only when it is non-empty. Otherwise it falls into the
        ' loop, which skips it because it contains no tab.
        If s <> "" Then
            StringArrayHeader = s.Split(vbTab)
            s = sr.ReadLine
        End If
        While Not s Is Nothing
            ' Lines without any tab are ignored and do not use up a row number, so rows 1 to
            ' iRowCount are contiguous.
            If s.IndexOf(vbTab) >= 0 Then
                iRowCount += 1
                StringArray = s.Split(vbTab)
                For i = 0 To UBound(iColList)
                    ' AndAlso stops the field from being read when the row is too short, and short
                    ' or empty cells become missing.
                    If UBound(StringArray) >= iColList(i) AndAlso StringArray(iColList(i)) <> "" Then
                        Try
                            fData(i, iRowCount) = Val(StringArray(iColList(i)))
                        Catch Exp As Exception
                            fData(i, iRowCount) = iNonSelectionCodeBlank
                        End Try
                    Else
                        fData(i, iRowCount) = iNonSelectionCodeBlank
                    End If
                    If fData(i, iRowCount) = iNonSelectionCodeBlank Then
                        fLogData(i, iRowCount) = iNonSelectionCodeBlank
                    Else
                        ' Using ln(x+1) keeps zero values finite: 0 maps to 0.
                        fLogData(i, iRowCount) = Math.Log(fData(i, iRowCount) + 1)
                    End If
                Next i
                ' Rows are flagged True when no non-blank column is in use or when that column has
                ' text. Flagged rows feed the SplitNonblank outputs and unflagged rows the
                ' SplitBlank outputs.
                If iNonBlankCol < 0 OrElse (iNonBlankCol <= UBound(StringArray) AndAlso StringArray(iNonBlankCol) <> "") Then
                    bFlagMissingDataBlankInOptionalSplitColumn(iRowCount) = True
                Else
                    bFlagMissingDataBlankInOptionalSplitColumn(iRowCount) = False
                End If
                If iSplitCol >= 0 Then
                    'Populate the Split description array
                    If UBound(StringArray) < iSplitCol Then
                        sSplitSource = ""
                    ElseIf sSplitDelimiterUseTextAfter <> "" Then
                        iSplitPosition = StringArray(iSplitCol).LastIndexOf(sSplitDelimiterUseTextAfter)
                        ' Keeps the text after the last delimiter, for example "a/b/c" with "/"
                        ' gives "c". If the delimiter is absent, the whole cell is used.
                        If iSplitPosition >= 0 Then sSplitSource = StringArray(iSplitCol).Substring(iSplitPosition + 1) Else sSplitSource = StringArray(iSplitCol)
                    Else
                        sSplitSource = StringArray(iSplitCol)
                    End If
                    ' Later code uses this returned position as a split number from 1 to iTrieNext
                    ' and prints sSplitText at that number as the split's label.
                    iTriePosition(iRowCount) = Trie.i_GetTriePositionForString(sSplitSource, sSplitText, iSplitTextLessPtr, iSplitTextMorePtr, iTrieNext, False)
                End If
            End If
            s = sr.ReadLine
        End While
        Finally
        ' The Finally block closes the reader even if parsing throws.
        sr.Close()
        End Try
        Application.DoEvents()
        If iRowCount = 0 Then
            Exit Sub
        End If
        'Without a split column, all cases go into a single split
        If iSplitCol < 0 Then
            ' The trie is never filled in this case, so sSplitText(1) is empty and the Split column
            ' is written blank.
            iTrieNext = 1
            For i = 1 To iRowCount
                iTriePosition(i) = 1
            Next i
        End If
        ' fData1 and fData3 hold raw and logged values of unflagged rows (Blank); fData2 and
        ' fData4 hold those of flagged rows (Nonblank). Each is sized by the row count because a
        ' split can never hold more rows than that.
        Dim fData1(0 To iRowCount) As Double
        Dim fData2(0 To iRowCount) As Double
        Dim fData3(0 To iRowCount) As Double
        Dim fData4(0 To iRowCount) As Double
        Dim iCount1 As Integer
        Dim iCount2 As Integer
        Dim fArithMeanSplitNonblank As Double, fArithL95SplitNonblank As Double, fArithU95SplitNonblank As Double, fSDSplitNonblank As Double
        Dim fLogArithMeanSplitNonblank As Double, fLogArithL95SplitNonblank As Double, fLogArithU95SplitNonblank As Double, fLogSDSplitNonblank As Double
        Dim fArithMeanSplitBlank As Double, fArithL95SplitBlank As Double, fArithU95SplitBlank As Double, fSDSplitBlank As Double
        Dim fLogArithMeanSplitBlank As Double, fLogArithL95SplitBlank As Double, fLogArithU95SplitBlank As Double, fLogSDSplitBlank As Double
        Dim fGeomMeanSplitBlank As Double, fGeomL95SplitBlank As Double, fGeomU95SplitBlank As Double
        Dim fGeomMeanSplitNonblank As Double, fGeomL95SplitNonblank As Double, fGeomU95SplitNonblank As Double
        ' Opened only after reading succeeded, so a file with no usable rows leaves no output
        ' behind.
        sSave = New System.IO.StreamWriter(sSaveFile)
        ' Each selected column produces a block: its header name, a column-title line, one line
        ' per split, and a blank separator line.
        For j = 0 To UBound(iColList)
            sSave.WriteLine(StringArrayHeader(iColList(j)))
            sSave.Write("Split" & vbTab & "SampleSizeSplitNonblank" & vbTab & "MeanSplitNonblank" & vbTab & "L95SplitNonblank" & vbTab & "U95SplitNonblank" & vbTab & "SDSplitNonblank" & vbTab & "GeoMeanSplitNonblank" & vbTab & "GeoL95SplitNonblank" & vbTab & "GeoU95SplitNonblank" & vbTab & "LogSDSplitNonblank")
            sSave.WriteLine(vbTab & "SampleSizeSplitBlank" & vbTab & "MeanSplitBlank" & vbTab & "L95SplitBlank" & vbTab & "U95SplitBlank" & vbTab & "SDSplitBlank" & vbTab & "GeoMeanSplitBlank" & vbTab & "GeoL95SplitBlank" & vbTab & "GeoU95SplitBlank" & vbTab & "LogSDSplitBlank")
            For i = 1 To iTrieNext
                iCount1 = 0
                iCount2 = 0
                ' fData1 to fData4 are reused for every split and column. Only the first iCount1
                ' or iCount2 entries belong to the current split. Missing cells (-1) are left out.
                For k = 1 To iRowCount
                    If iTriePosition(k) = i AndAlso fData(j, k) <> iNonSelectionCodeBlank Then
                        If bFlagMissingDataBlankInOptionalSplitColumn(k) Then 'Data is present in the optional select column (OPTIONAL) and the data has an entry in that column
                            iCount2 += 1
                            fData2(iCount2) = fData(j, k)
                            fData4(iCount2) = fLogData(j, k)
                        Else
                            iCount1 += 1
                            fData1(iCount1) = fData(j, k)
                            fData3(iCount1) = fLogData(j, k)
                        End If
                    End If
                Next k
                ' An empty class reports NaN for the mean and SDs but 0 for the half-widths.
                If iCount1 = 0 Then
                    fArithMeanSplitBlank = Double.NaN
                    fArithL95SplitBlank = 0
                    fArithU95SplitBlank = 0
                    fSDSplitBlank = Double.NaN
                    fGeomMeanSplitBlank = Double.NaN
                    fGeomL95SplitBlank = 0
                    fGeomU95SplitBlank = 0
                    fLogSDSplitBlank = Double.NaN
                ElseIf iCount1 = 1 Then
                    ' With one value, no spread exists. Its geometric mean equals the value
                    ' itself, since exp(ln(x+1)) - 1 returns x.
                    fArithMeanSplitBlank = fData1(1)
                    fArithL95SplitBlank = Double.NaN
                    fArithU95SplitBlank = Double.NaN
                    fSDSplitBlank = Double.NaN
                    fGeomMeanSplitBlank = fData1(1)
                    fGeomL95SplitBlank = Double.NaN
                    fGeomU95SplitBlank = Double.NaN
                    fLogSDSplitBlank = Double.NaN
                Else
                    ' ConfidenceInterval returns the mean, SD and both limits. The next two lines
                    ' turn the limits into distances from the mean, so a mean of 10 with limits 8
                    ' and 12 is written as 2 and 2.
                    ConfidenceInterval(fData1, iCount1, fArithMeanSplitBlank, fSDSplitBlank, fArithL95SplitBlank, fArithU95SplitBlank)
                    fArithL95SplitBlank = fArithMeanSplitBlank - fArithL95SplitBlank
                    fArithU95SplitBlank = fArithU95SplitBlank - fArithMeanSplitBlank
                    ConfidenceInterval(fData3, iCount1, fLogArithMeanSplitBlank, fLogSDSplitBlank, fLogArithL95SplitBlank, fLogArithU95SplitBlank)
                    ' Back-transforms through exp(m) - 1 to undo ln(x+1). If the log mean is ln 5
                    ' and the log limits are ln 3 and ln 8, the geometric mean is 4 with
                    ' half-widths 4 - 3 + 1 = 2 and 8 - 1 - 4 = 3, so the interval is asymmetric.
                    fGeomMeanSplitBlank = Math.Exp(fLogArithMeanSplitBlank) - 1
                    fGeomL95SplitBlank = fGeomMeanSplitBlank - Math.Exp(fLogArithL95SplitBlank) + 1
                    fGeomU95SplitBlank = Math.Exp(fLogArithU95SplitBlank) - 1 - fGeomMeanSplitBlank
                End If
                If iCount2 = 0 Then
                    fArithMeanSplitNonblank = Double.NaN
                    fArithL95SplitNonblank = 0
                    fArithU95SplitNonblank = 0
                    fSDSplitNonblank = Double.NaN
                    fGeomMeanSplitNonblank = Double.NaN
                    fGeomL95SplitNonblank = 0
                    fGeomU95SplitNonblank = 0
                    fLogSDSplitNonblank = Double.NaN
                ElseIf iCount2 = 1 Then
                    fArithMeanSplitNonblank = fData2(1)
                    fArithL95SplitNonblank = Double.NaN
                    fArithU95SplitNonblank = Double.NaN
                    fSDSplitNonblank = Double.NaN
                    fGeomMeanSplitNonblank = fData2(1)
                    fGeomL95SplitNonblank = Double.NaN
                    fGeomU95SplitNonblank = Double.NaN
                    fLogSDSplitNonblank = Double.NaN
                Else
                    ConfidenceInterval(fData2, iCount2, fArithMeanSplitNonblank, fSDSplitNonblank, fArithL95SplitNonblank, fArithU95SplitNonblank)
                    fArithL95SplitNonblank = fArithMeanSplitNonblank - fArithL95SplitNonblank
                    fArithU95SplitNonblank = fArithU95SplitNonblank - fArithMeanSplitNonblank
                    ConfidenceInterval(fData4, iCount2, fLogArithMeanSplitNonblank, fLogSDSplitNonblank, fLogArithL95SplitNonblank, fLogArithU95SplitNonblank)
                    fGeomMeanSplitNonblank = Math.Exp(fLogArithMeanSplitNonblank) - 1
                    fGeomL95SplitNonblank = fGeomMeanSplitNonblank - Math.Exp(fLogArithL95SplitNonblank) + 1
                    fGeomU95SplitNonblank = Math.Exp(fLogArithU95SplitNonblank) - 1 - fGeomMeanSplitNonblank
                End If
                ' Nonblank figures (iCount2) are written before Blank ones (iCount1), matching the
                ' column titles written above.
                sSave.Write(sSplitText(i) & vbTab & iCount2 & vbTab & Format(fArithMeanSplitNonblank, "0.000000") & vbTab & Format(fArithL95SplitNonblank, "0.000000") & vbTab & Format(fArithU95SplitNonblank, "0.000000") & vbTab & Format(fSDSplitNonblank, "0.000000") & vbTab & Format(fGeomMeanSplitNonblank, "0.000000") & vbTab & Format(fGeomL95SplitNonblank, "0.000000") & vbTab & Format(fGeomU95SplitNonblank, "0.000000") & vbTab & Format(fLogSDSplitNonblank, "0.000000"))
                sSave.WriteLine(vbTab & iCount1 & vbTab & Format(fArithMeanSplitBlank, "0.000000") & vbTab & Format(fArithL95SplitBlank, "0.000000") & vbTab & Format(fArithU95SplitBlank, "0.000000") & vbTab & Format(fSDSplitBlank, "0.000000") & vbTab & Format(fGeomMeanSplitBlank, "0.000000") & vbTab & Format(fGeomL95SplitBlank, "0.000000") & vbTab & Format(fGeomU95SplitBlank, "0.000000") & vbTab & Format(fLogSDSplitBlank, "0.000000"))
            Next i
            sSave.WriteLine()
        Next j
        sSave.Close()
    End Sub

    ''' <summary>
    ''' Turns the range into a presence indicator in place: zeros stay 0 and every other value,
    ''' negative ones included, becomes 1.
    ''' </summary>
    Sub ConvertNonZeroValuesTo1(ByRef fData() As Double, ByVal iFirst As Integer, ByVal iLast As Integer)
        Dim i As Integer
        For i = iFirst To iLast
            If fData(i) <> 0 Then fData(i) = 1
        Next i
    End Sub
    
    ''' <summary>
    ''' Averages several intervals using fShare as weights. The estimate is the weighted sum of
    ''' estimates, and each side's half-width is the weighted sum of half-widths. For example,
    ''' shares 0.5 and 0.5 with 10 (8, 13) and 20 (16, 22) give 15 with half-widths 3 and 2.5, that
    ''' is 12 to 17.5.
    ''' </summary>
    Sub AverageConfidenceIntervals(ByRef fEstimate() As Double, ByRef fLower() As Double, ByRef fUpper() As Double, ByRef fShare() As Double, ByVal iFirst As Integer, ByVal iLast As Integer, ByRef fOverallEstimate As Double, ByRef fOverallLower As Double, ByRef fOverallUpper As Double)
        Dim j As Integer
        Dim fOverallLowerDelta As Double
        Dim fOverallUpperDelta As Double
        ' An empty range yields NaN for all three outputs, and a single entry is returned
        ' unchanged with its share ignored.
        If iFirst > iLast Then
            fOverallEstimate = System.Double.NaN
            fOverallLower = System.Double.NaN
            fOverallUpper = System.Double.NaN
        ElseIf iFirst = iLast Then
            fOverallEstimate = fEstimate(iFirst)
            fOverallLower = fLower(iFirst)
            fOverallUpper = fUpper(iFirst)
        Else
            fOverallEstimate = fShare(iFirst) * fEstimate(iFirst)
            fOverallLowerDelta = fShare(iFirst) * (fEstimate(iFirst) - fLower(iFirst))
            fOverallUpperDelta = fShare(iFirst) * (fUpper(iFirst) - fEstimate(iFirst))
            For j = iFirst + 1 To iLast
                fOverallEstimate = fOverallEstimate + fShare(j) * fEstimate(j)
                fOverallLowerDelta = fOverallLowerDelta + fShare(j) * (fEstimate(j) - fLower(j))
                fOverallUpperDelta = fOverallUpperDelta + fShare(j) * (fUpper(j) - fEstimate(j))
            Next j
            fOverallLower = fOverallEstimate - fOverallLowerDelta
            fOverallUpper = fOverallEstimate + fOverallUpperDelta
        End If
    End Sub
    
    Sub BootstrapConfidenceIntervalsForGroupsPrintHeader(ByRef swOut As System.IO.StreamWriter)
        ' The column order here must match the data line written by the private
        ' BootstrapConfidenceIntervalsForGroups.
        swOut.WriteLine("File" & vbTab & "Group" & vbTab & "N" & vbTab & "Mean" & vbTab & "SD" & vbTab & "Skewness" & vbTab & "ExcessKurtosis" & vbTab & "Lower95Formula" & vbTab & "Upper95Formula" & vbTab & "Lower95Bootstrap" & vbTab & "Upper95Bootstrap")
    End Sub
    
    ''' <summary>
    ''' Handles a single file. It creates the output file, writes the header once, lets the private
    ''' worker append one line per group, and closes the writer.
    ''' </summary>
    Sub BootstrapConfidenceIntervalsForGroups(ByRef sFile As String, ByVal iDataCol As Integer, ByVal iFirstCol As Integer, ByVal iSecondCol As Integer, ByVal bLogTransform As Boolean, ByRef sSaveFile As String)
        Dim swOut As New System.IO.StreamWriter(sSaveFile)
        BootstrapConfidenceIntervalsForGroupsPrintHeader(swOut)
        BootstrapConfidenceIntervalsForGroups(sFile, iDataCol, iFirstCol, iSecondCol, bLogTransform, swOut)
        swOut.Close()
    End Sub
    
    ''' <summary>
    ''' Writes every file's group results into one output with a single header. The form title shows
    ''' progress such as "3/10 path" while the third of ten files runs, and DoEvents lets that title
    ''' repaint.
    ''' </summary>
    Sub BootstrapConfidenceIntervalsForGroupsAllFiles(ByRef sFolder() As String, ByVal iDataCol As Integer, ByVal iFirstCol As Integer, ByVal iSecondCol As Integer, ByVal bLogTransform As Boolean, ByRef sSaveFile As String, ByRef frmSearch As Search)
        Dim swOut As New System.IO.StreamWriter(sSaveFile)
        BootstrapConfidenceIntervalsForGroupsPrintHeader(swOut)
        For iFileCount = 0 To UBound(sFolder)
            frmSearch.Text = iFileCount + 1 & "/" & UBound(sFolder) + 1 & " " & sFolder(iFileCount)
            Application.DoEvents()
            BootstrapConfidenceIntervalsForGroups(sFolder(iFileCount), iDataCol, iFirstCol, iSecondCol, bLogTransform, swOut)
        Next iFileCount
        swOut.Close()
    End Sub
    
    ''' <summary>
    ''' Splits one file's data into groups with ReadDataIntoGroups, which fills the group names, the
    ''' group number of each row and the values from 1 to iDataCount. For each group it writes the
    ''' formula-based interval, a 1000-iteration bootstrap interval, skewness and excess kurtosis.
    ''' The bootstrap mean is computed but not written.
    ''' </summary>
    Private Sub BootstrapConfidenceIntervalsForGroups(ByRef sFile As String, ByVal iDataCol As Integer, ByVal iFirstCol As Integer, ByVal iSecondCol As Integer, ByVal bLogTransform As Boolean, ByRef swOut As System.IO.StreamWriter)
        Dim GroupName() As String
        Dim iGroup() As Integer
        Dim iGroupCount As Integer
        Dim iDataCount As Integer
        Dim fData() As Double
        Dim iGroupSize As Integer
        Dim fThisGroupData() As Double
        Dim fMean As Double
        Dim fSD As Double
        Dim fSkewness As Double
        Dim fExcessKurtosis As Double
        Dim f95CIL As Double
        Dim f95CIU As Double
        Dim fLower95Bootstrap As Double
        Dim fMeanBootstrap As Double
        Dim fUpper95Bootstrap As Double
        ReadDataIntoGroups(sFile, iDataCol, iFirstCol, iSecondCol, bLogTransform, -1, GroupName, iGroupCount, iGroup, iDataCount, fData)
        ' One buffer sized to the whole file is reused for every group. Entries beyond iGroupSize
        ' are left over from earlier groups, and each call below reads only the first iGroupSize.
        ReDim fThisGroupData(0 To iDataCount)
        For i = 1 To iGroupCount
            iGroupSize = 0
            For j = 1 To iDataCount
                If iGroup(j) = i Then
                    iGroupSize += 1
                    fThisGroupData(iGroupSize) = fData(j)
                End If
            Next j
            ConfidenceInterval(fThisGroupData, iGroupSize, fMean, fSD, f95CIL, f95CIU)
            ' Passing 0.05 with 1000 iterations places the bootstrap limits at ranks 25 and 975,
            ' the 2.5th and 97.5th percentiles of the resampled means.
            BootStrapMeanConfidenceInterval(fThisGroupData, iGroupSize, 0.05, 1000, fMeanBootstrap, fLower95Bootstrap, fUpper95Bootstrap)
            ' Skewness and kurtosis use the mean and SD from the formula interval above, not the
            ' bootstrap mean.
            fSkewness = f_SampleSkewness(fThisGroupData, fMean, fSD, 1, iGroupSize)
            fExcessKurtosis = f_SampleKurtosisExcess(fThisGroupData, fMean, fSD, 1, iGroupSize)
            swOut.WriteLine(sFile & vbTab & GroupName(i) & vbTab & iGroupSize & vbTab & Format(fMean, "0.000000") & vbTab & Format(fSD, "0.000000") & vbTab & Format(fSkewness, "0.000000") & vbTab & Format(fExcessKurtosis, "0.000000") & vbTab & Format(f95CIL, "0.000000") & vbTab & Format(f95CIU, "0.000000") & vbTab & Format(fLower95Bootstrap, "0.000000") & vbTab & Format(fUpper95Bootstrap, "0.000000"))
        Next i
    End Sub
    
End Module
