' Computes confidence intervals for means, differences between two means, geometric means and
' proportions, and looks up the critical values they need. Data arrays are read from index 1, and
' slot 0 is ignored. Most routines copy or filter the input into a packed working array, then call
' f_SampleMean and f_SampleStandardDeviation, then f_TTabulated with the degrees of freedom, and
' hand results back through ByRef parameters. The geometric routines work on Log(1 + x) and
' transform back with Exp(...) - 1. The proportion routines use the Wilson score form with
' critical values from f_NormalTabulatedCritcalValue.
Option Strict Off
Option Explicit On

Imports System.Math
Imports System.Array

Partial Module Stats

    ''' <summary>
    ''' Gives the 95% interval for the mean of the selected items of iData1Add minus the mean of the
    ''' selected items of iData2Subtract, using a pooled standard deviation. Each selector array
    ''' runs parallel to its data array, and only items whose selector equals the given value are
    ''' used.
    ''' </summary>
    Public Sub ConfidenceIntervalSelectedDifferencesIn2ColsColumnInt(ByRef iData1Add() As Integer, ByVal iData1Points As Integer, _
    ByRef iSelector1() As Integer, ByVal iSelector1Value As Integer, _
    ByRef iData2Subtract() As Integer, ByVal iData2Points As Integer, _
    ByRef iSelector2() As Integer, ByVal iSelector2Value As Integer, _
    ByRef fMeanDiff As Double, ByRef fSdPooled As Double, ByRef fLower95 As Double, ByRef fUpper95 As Double)

        ' The working arrays have one spare slot and are filled from position 1, so each index
        ' ends up as the count of selected items.
        Dim fTempArray() As Double = New Double(iData1Points + 1) {}
        Dim iIndex1, ii, iSampleN, iSampleN2 As Integer
        For ii = 1 To iData1Points
            ' A selector equal to the requested value keeps the item, and the Integer is widened
            ' to Double as it is copied.
            If iSelector1(ii) = iSelector1Value Then
                iIndex1 = iIndex1 + 1
                fTempArray(iIndex1) = iData1Add(ii)
            End If
        Next
        Dim fTempArray2() As Double = New Double(iData2Points + 1) {}
        Dim iIndex2 As Integer
        For ii = 1 To iData2Points
            If iSelector2(ii) = iSelector2Value Then
                iIndex2 = iIndex2 + 1
                fTempArray2(iIndex2) = iData2Subtract(ii)
            End If
        Next
        ' The means and SDs cover only the packed ranges 1..iIndex1 and 1..iIndex2, so unselected
        ' items play no part.
        Dim fMean1 As Double = f_SampleMean(fTempArray, 1, iIndex1)
        Dim fMean2 As Double = f_SampleMean(fTempArray2, 1, iIndex2)
        ' The degrees of freedom are n1 + n2 - 2; for example, 3 and 5 selected items give 6.
        iSampleN = iIndex1 + iIndex2 - 2
        fMeanDiff = fMean1 - fMean2

        'Calculate pooled standard deviation.
        Dim fSD1 As Double = f_SampleStandardDeviation(fTempArray, fMean1, 1, iIndex1)
        Dim fSD2 As Double = f_SampleStandardDeviation(fTempArray2, fMean2, 1, iIndex2)
        ' Each variance is weighted by its own n - 1. With n1 = 3, SD1 = 2, n2 = 5 and SD2 = 1
        ' this gives (2*4 + 4*1)/6 = 2, so the pooled SD is about 1.414.
        fSdPooled = Sqrt(((iIndex1 - 1) * fSD1 ^ 2 + (iIndex2 - 1) * fSD2 ^ 2) / iSampleN)

        'Calculate 95% CI.
        Dim fTCrit As Double = f_TTabulated(iSampleN, 0.05)
        ' The half width is t * pooled SD * Sqrt(1/n1 + 1/n2). Continuing the example, 2.45 *
        ' 1.414 * 0.730 is about 2.53 on each side of the difference.
        fLower95 = fMeanDiff - fTCrit * fSdPooled * Sqrt(1 / iIndex1 + 1 / iIndex2)
        fUpper95 = fMeanDiff + fTCrit * fSdPooled * Sqrt(1 / iIndex1 + 1 / iIndex2)

    End Sub


    ''' <summary>
    ''' Geometric-mean interval for a Double array: the mean and interval are found on the log scale
    ''' and then transformed back.
    ''' </summary>
    Public Sub ConfidenceIntervalGeometric1(ByRef fData1() As Double, ByRef iSampleSize As Integer, _
        ByRef fGeoMean As Double, ByRef fLower95 As Double, ByRef fUpper95 As Double)

        Dim fData() As Double = New Double(iSampleSize + 1) {}
        Dim ii As Integer
        For ii = 1 To iSampleSize
            ' Adding 1 before the log lets zero values take part. Values at or below -1 give
            ' -Infinity or NaN from Math.Log.
            fData(ii) = Log(1 + fData1(ii))
        Next
        Dim fAverage As Double = f_SampleMean(fData, 1, iSampleSize)
        Dim fStdDev As Double = f_SampleStandardDeviation(fData, fAverage, 1, iSampleSize)

        'Calculate  CI.
        Dim fCriticalT As Double = f_TTabulated(iSampleSize - 1, 0.05)
        ' The interval is symmetric on the log scale only; the back-transform below makes it
        ' asymmetric.
        fLower95 = fAverage - fCriticalT * fStdDev / Sqrt(iSampleSize)
        fUpper95 = fAverage + fCriticalT * fStdDev / Sqrt(iSampleSize)

        ' Exp(mean of logs) - 1 is the geometric mean of (1 + x), less 1. For data 0 and 3, the
        ' logs are 0 and 1.386, their mean is 0.693, and Exp(0.693) - 1 = 1.
        fGeoMean = Exp(fAverage) - 1
        fLower95 = Exp(fLower95) - 1
        fUpper95 = Exp(fUpper95) - 1
    End Sub
    ''' <summary>
    ''' Same calculation as ConfidenceIntervalGeometric1, except that it also returns the log-scale
    ''' standard deviation through fLogSd.
    ''' </summary>
    Public Sub ConfidenceIntervalGeometric(ByRef fData1() As Double, ByRef iSampleSize As Integer, _
        ByRef fGeoMean As Double, ByRef fLogSd As Double, ByRef fLower95 As Double, ByRef fUpper95 As Double)

        Dim fData() As Double = New Double(iSampleSize + 1) {}
        Dim ii As Integer
        For ii = 1 To iSampleSize
            fData(ii) = Log(1 + fData1(ii))
        Next
        Dim fAverage As Double = f_SampleMean(fData, 1, iSampleSize)
        fLogSd = f_SampleStandardDeviation(fData, fAverage, 1, iSampleSize)

        'Calculate  CI.
        Dim fCriticalT As Double = f_TTabulated(iSampleSize - 1, 0.05)
        fLower95 = fAverage - fCriticalT * fLogSd / Sqrt(iSampleSize)
        fUpper95 = fAverage + fCriticalT * fLogSd / Sqrt(iSampleSize)

        fGeoMean = Exp(fAverage) - 1
        fLower95 = Exp(fLower95) - 1
        fUpper95 = Exp(fUpper95) - 1
    End Sub

    ''' <summary>
    ''' Returns the geometric mean and the distances from it down to the lower limit and up to the
    ''' upper limit, ready to draw as asymmetric error bars.
    ''' </summary>
    Public Sub ConfidenceIntervalGeometricErrorBars(ByRef iData1() As Integer, ByRef iSampleSize As Integer, _
        ByRef fGeoMean As Double, ByRef fLogSd As Double, ByRef fLower95Bar As Double, ByRef fUpper95Bar As Double)

        ' With no items, every output is NaN, so callers can detect the empty case.
        If iSampleSize < 1 Then
            fGeoMean = Double.NaN
            fLogSd = Double.NaN
            fLower95Bar = Double.NaN
            fUpper95Bar = Double.NaN
            Return
        End If

        Dim fData() As Double = New Double(iSampleSize + 1) {}
        Dim ii As Integer
        For ii = 1 To iSampleSize
            ' Integer counts are converted to Double by the addition before Log is applied.
            fData(ii) = Log(1 + iData1(ii))
        Next
        Dim fAverage As Double = f_SampleMean(fData, 1, iSampleSize)
        fLogSd = f_SampleStandardDeviation(fData, fAverage, 1, iSampleSize)

        'Calculate  CI.
        Dim fCriticalT As Double = f_TTabulated(iSampleSize - 1, 0.05)
        fLower95Bar = fAverage - fCriticalT * fLogSd / Sqrt(iSampleSize)
        fUpper95Bar = fAverage + fCriticalT * fLogSd / Sqrt(iSampleSize)

        fGeoMean = Exp(fAverage) - 1
        fLower95Bar = Exp(fLower95Bar) - 1
        fUpper95Bar = Exp(fUpper95Bar) - 1

        ' The limits must be transformed back before these differences are taken. With a log mean
        ' of 1 and a half width of 0.5, the limits are 0.649 and 3.482 and the mean is 1.718, so
        ' the upper bar is 1.763 and the lower bar is 1.070.
        fUpper95Bar = fUpper95Bar - fGeoMean
        fLower95Bar = fGeoMean - fLower95Bar
    End Sub

    ''' <summary>
    ''' Geometric-mean interval for one slice of a 2-D array, where the first index picks the slice
    ''' (iCol1) and the second runs over the items 1..iSampleSize.
    ''' </summary>
    Public Sub ConfidenceIntervalGeometricArrayCol1(ByRef fData1(,) As Double, ByRef iCol1 As Integer, ByRef iSampleSize As Integer, _
    ByRef fGeoMean As Double, ByRef fLower95 As Double, ByRef fUpper95 As Double)

        Dim fData() As Double = New Double(iSampleSize + 1) {}
        Dim ii As Integer
        For ii = 1 To iSampleSize
            fData(ii) = Log(1 + fData1(iCol1, ii))
        Next
        Dim fAverage As Double = f_SampleMean(fData, 1, iSampleSize)
        Dim fStdDev As Double = f_SampleStandardDeviation(fData, fAverage, 1, iSampleSize)

        'Calculate  CI.
        Dim fCriticalT As Double = f_TTabulated(iSampleSize - 1, 0.05)
        fLower95 = fAverage - fCriticalT * fStdDev / Sqrt(iSampleSize)
        fUpper95 = fAverage + fCriticalT * fStdDev / Sqrt(iSampleSize)

        fGeoMean = Exp(fAverage) - 1
        fLower95 = Exp(fLower95) - 1
        fUpper95 = Exp(fUpper95) - 1
    End Sub
    ''' <summary>
    ''' Integer-array overload of ConfidenceIntervalGeometric1; the arithmetic is the same as in the
    ''' Double version.
    ''' </summary>
    Public Sub ConfidenceIntervalGeometric1(ByRef iData() As Integer, ByRef iSampleSize As Integer, _
    ByRef fGeoMean As Double, ByRef fLower95 As Double, ByRef fUpper95 As Double)

        Dim fData() As Double = New Double(iSampleSize + 1) {}
        Dim ii As Integer
        For ii = 1 To iSampleSize
            fData(ii) = Log(1 + iData(ii))
        Next
        Dim fAverage As Double = f_SampleMean(fData, 1, iSampleSize)
        Dim fStdDev As Double = f_SampleStandardDeviation(fData, fAverage, 1, iSampleSize)

        'Calculate  CI.
        Dim fCriticalT As Double = f_TTabulated(iSampleSize - 1, 0.05)
        fLower95 = fAverage - fCriticalT * fStdDev / Sqrt(iSampleSize)
        fUpper95 = fAverage + fCriticalT * fStdDev / Sqrt(iSampleSize)

        fGeoMean = Exp(fAverage) - 1
        fLower95 = Exp(fLower95) - 1
        fUpper95 = Exp(fUpper95) - 1
    End Sub

    ''' <summary>
    ''' Geometric-mean interval over the flagged items (or the unflagged ones when bInvert is True).
    ''' NaN values are skipped, and the number of items used comes back in iSampleSize.
    ''' </summary>
    Public Sub ConfidenceIntervalSelectedGeometric(ByRef fData1() As Double, ByRef bSelected() As Boolean, _
    ByRef iSampleN1 As Integer, ByVal bInvert As Boolean, _
    ByRef fGeoMean As Double, ByRef fLower95 As Double, ByRef fUpper95 As Double, ByRef iSampleSize As Integer)

        ' The output count must start at zero because it doubles as the write position in fData.
        iSampleSize = 0 'ByRef.
        Dim fData() As Double = New Double(iSampleN1 + 1) {}
        Dim ii As Integer
        ' bInvert only flips which flag value is kept; the rest of the work is shared.
        If bInvert Then
            For ii = 1 To iSampleN1
                ' AndAlso stops at the flag test, so a NaN in an item that is not wanted is never
                ' examined.
                If Not bSelected(ii) AndAlso Not Double.IsNaN(fData1(ii)) Then
                    iSampleSize = iSampleSize + 1
                    fData(iSampleSize) = Log(1 + fData1(ii))
                End If
            Next
        Else
            For ii = 1 To iSampleN1
                If bSelected(ii) AndAlso Not Double.IsNaN(fData1(ii)) Then
                    iSampleSize = iSampleSize + 1
                    fData(iSampleSize) = Log(1 + fData1(ii))
                End If
            Next
        End If
        ' The statistics use the packed count, not iSampleN1, so skipped items and NaNs do not
        ' dilute the mean.
        Dim fAverage As Double = f_SampleMean(fData, 1, iSampleSize)
        Dim fStdDev As Double = f_SampleStandardDeviation(fData, fAverage, 1, iSampleSize)

        'Calculate  CI.
        Dim fCriticalT As Double = f_TTabulated(iSampleSize - 1, 0.05)
        fLower95 = fAverage - fCriticalT * fStdDev / Sqrt(iSampleSize)
        fUpper95 = fAverage + fCriticalT * fStdDev / Sqrt(iSampleSize)



        fGeoMean = Exp(fAverage) - 1
        fLower95 = Exp(fLower95) - 1
        fUpper95 = Exp(fUpper95) - 1
    End Sub

    ''' <summary>
    ''' Copies the items of a 3-D array, with the first and last indices held fixed, into a 1-D
    ''' array and passes it to the array overload of ConfidenceInterval.
    ''' </summary>
    Public Sub ConfidenceInterval(ByRef fData(,,) As Double, ByVal iRowToUse As Integer, ByVal iLastDimensionVal As Integer, _
    ByVal iSampleN As Integer, ByRef fMean As Double, ByRef fSD As Double, ByRef fLower95 As Double, ByRef fUpper95 As Double)
        'Assumes 95%; first dimension is constant; second is the items.
        Dim fData1() As Double = New Double(iSampleN) {}
        Dim ii As Integer
        For ii = 1 To iSampleN
            ' The middle index walks the items 1..iSampleN, and slot 0 of the copy stays unused.
            fData1(ii) = fData(iRowToUse, ii, iLastDimensionVal)
        Next
        ' Mean, SD and both limits all come from the array overload.
        ConfidenceInterval(fData1, iSampleN, fMean, fSD, fLower95, fUpper95)
    End Sub

    ''' <summary>
    ''' Same pattern for a 2-D array: the first index is fixed and the second index runs over the
    ''' cases.
    ''' </summary>
    Public Sub ConfidenceIntervalForRow(ByRef fData(,) As Double, ByVal iDim1ToUse As Integer, ByVal iSampleN As Integer, _
  ByRef fMean As Double, ByRef fSD As Double, ByRef fLower95 As Double, ByRef fUpper95 As Double)
        'Assumes 95% CI; Col = 1; Row = cases.
        Dim fData1() As Double = New Double(iSampleN) {}
        Dim ii As Integer
        For ii = 1 To iSampleN
            fData1(ii) = fData(iDim1ToUse, ii)
        Next
        ConfidenceInterval(fData1, iSampleN, fMean, fSD, fLower95, fUpper95)
    End Sub

    ''' <summary>
    ''' Builds the interval for one column, leaving out items equal to fMissing, then also returns
    ''' skewness and excess kurtosis over the same items.
    ''' </summary>
    Public Sub ConfidenceIntervalForCol(ByRef fData(,) As Double, ByVal iDim2ToUse As Integer, ByVal iSampleN As Integer, _
    ByVal fMissing As Double, _
    ByRef fMean As Double, ByRef fSD As Double, ByRef fLower95 As Double, ByRef fUpper95 As Double, _
    ByRef fSkew As Double, ByRef fExcessKurtosis As Double)
        'Assumes 95% CI; Row = 1; Col = cases.
        Dim fData1() As Double = New Double(iSampleN) {}
        Dim ii, iSamples As Integer
        For ii = 1 To iSampleN
            ' Missing values are found by exact equality with fMissing. Kept items are packed from
            ' position 1, so iSamples is their count.
            If fData(ii, iDim2ToUse) <> fMissing Then
                iSamples = iSamples + 1
                fData1(iSamples) = fData(ii, iDim2ToUse)
            End If
        Next
        ' This call must come first, because skewness and kurtosis need the mean and SD it
        ' returns.
        ConfidenceInterval(fData1, iSamples, fMean, fSD, fLower95, fUpper95)
        fSkew = f_SampleSkewness(fData1, fMean, fSD, 1, iSamples)
        fExcessKurtosis = f_SampleKurtosisExcess(fData1, fMean, fSD, 1, iSamples)
    End Sub

    ''' <summary>
    ''' Works from a known mean and SD without any data: the half width is t(n - 1) * SD / Sqrt(n).
    ''' </summary>
    Public Sub ConfidenceInterval(ByRef fMean As Double, ByRef fSD As Double, ByVal iSampleN As Integer, _
        ByRef fLower95 As Double, ByRef fUpper95 As Double)
        'One mean and sd, one value for maximum sample count.

        Dim fCriticalT As Double = f_TTabulated(iSampleN - 1, 0.05)
        fLower95 = fMean - fCriticalT * fSD / Sqrt(iSampleN)
        fUpper95 = fMean + fCriticalT * fSD / Sqrt(iSampleN)
        Return
    End Sub

    ''' <summary>
    ''' Takes two sample means and SDs and returns the interval for their difference at fAlpha, the
    ''' effect size as the difference divided by the pooled SD, and a star rating of significance.
    ''' </summary>
    Public Sub ConfidenceIntervalAndTTestAndEffectSizeForDifferenceBetweenTwoSampleMeans(ByRef fMean1Add As Double, ByRef fMean2Subtract As Double, _
    ByRef fSD1 As Double, ByRef fSD2 As Double, ByVal iSampleN1 As Integer, ByVal iSampleN2 As Integer, ByVal fAlpha As Double, _
    ByRef fLower95 As Double, ByRef fUpper95 As Double, ByRef fEffectSize As Double, ByRef iPtestStars As Integer)
        'Delivers CI 95%, Cohen's effect size and p < 0.05 significance.
        'iPtestStars indicates that vivible difference: 3, 2 or 1 stars; could be adaped for any number.

        If iSampleN1 < 2 OrElse iSampleN2 < 2 OrElse fSD1 < 0 OrElse fSD2 < 0 Then
            ' Fewer than two items in either sample or a negative SD gives zeros for every output
            ' instead of an interval.
            fLower95 = 0
            fUpper95 = 0
            fEffectSize = 0
            iPtestStars = 0
            Return
        End If

        ' The interval uses the caller's fAlpha, but the star rating below always tests the fixed
        ' levels 0.001, 0.01 and 0.05.
        Dim fCriticalT As Double = f_TTabulated(iSampleN1 + iSampleN2 - 2, fAlpha)
        Dim fMeanDiff As Double = fMean1Add - fMean2Subtract
        'Calculate pooled standard deviation.
        Dim fPooledSd As Double = Sqrt(((iSampleN1 - 1) * fSD1 * fSD1 + (iSampleN2 - 1) * fSD2 * fSD2) / (iSampleN1 + iSampleN2 - 2))
        fLower95 = fMeanDiff - fCriticalT * fPooledSd * Sqrt(1 / iSampleN1 + 1 / iSampleN2)
        fUpper95 = fMeanDiff + fCriticalT * fPooledSd * Sqrt(1 / iSampleN1 + 1 / iSampleN2)

        ' The effect size carries the sign of the difference. A pooled SD of zero makes it
        ' Infinity or NaN under Double arithmetic.
        fEffectSize = fMeanDiff / fPooledSd

        ' The absolute t statistic is the difference divided by its standard error, so the rating
        ' ignores direction.
        Dim fTTestResult As Double = Abs(fMeanDiff / (fPooledSd * Sqrt((1 / iSampleN1) + (1 / iSampleN2))))

        ' The strictest level is tested first, so the highest star count that applies wins. With
        ' df 10 and |t| = 3.5: 3.5 is below 4.59 but at least 3.17, giving 2 stars.
        If fTTestResult >= f_TTabulated(iSampleN1 + iSampleN2 - 2, 0.001) Then
            iPtestStars = 3
        ElseIf fTTestResult >= f_TTabulated(iSampleN1 + iSampleN2 - 2, 0.01) Then
            iPtestStars = 2
        ElseIf fTTestResult >= f_TTabulated(iSampleN1 + iSampleN2 - 2, 0.05) Then
            iPtestStars = 1
        Else
            iPtestStars = 0
        End If

    End Sub


    ''' <summary>
    ''' Basic overload: it computes the mean and SD of items 1..iSampleN and then the 95% interval
    ''' with n - 1 degrees of freedom.
    ''' </summary>
    Public Sub ConfidenceInterval(ByRef fData() As Double, ByVal iSampleN As Integer, _
    ByRef fMean As Double, ByRef fSD As Double, ByRef fLower95 As Double, ByRef fUpper95 As Double)

        fMean = f_SampleMean(fData, 1, iSampleN)
        fSD = f_SampleStandardDeviation(fData, fMean, 1, iSampleN)

        'Calculate t-value for a two-tailed 95% CI with 95% confidence.
        Dim fCriticalT As Double = f_TTabulated(iSampleN - 1, 0.05)

        ' Example: a mean of 10, an SD of 4 and n = 16 give df 15 and t 2.13, so the limits are 10
        ' -/+ 2.13 and the interval is 7.87 to 12.13.
        fLower95 = fMean - fCriticalT * fSD / Sqrt(iSampleN)
        fUpper95 = fMean + fCriticalT * fSD / Sqrt(iSampleN)
    End Sub

    ''' <summary>
    ''' Like the basic overload, but the items are reached through iIndex over the positions
    ''' iFirst..iLast.
    ''' </summary>
    Public Sub ConfidenceInterval(ByRef fData() As Double, ByRef iIndex() As Integer, ByVal iFirst As Integer, ByVal iLast As Integer, _
    ByRef fMean As Double, ByRef fSD As Double, ByRef fLower95 As Double, ByRef fUpper95 As Double)
        'Applies a filter; beware here. Assumes 95% CI.
        fMean = f_SampleMean(fData, iIndex, iFirst, iLast)
        fSD = f_SampleStandardDeviation(fData, iIndex, fMean, iFirst, iLast)

        'Calculate t-value for a two-tailed 95% CI with 95% confidence.
        Dim fCriticalT As Double = f_TTabulated(iLast - iFirst, 0.05)

        ' The count here is the number of positions. With iFirst 1 and iLast 10, df is 9, t is
        ' 2.26, and the divisor is Sqrt(10).
        fLower95 = fMean - fCriticalT * fSD / Sqrt(iLast - iFirst + 1)
        fUpper95 = fMean + fCriticalT * fSD / Sqrt(iLast - iFirst + 1)
    End Sub

    ''' <summary>
    ''' Returns the two half widths of the 95% interval around a given mean. Both come out equal to
    ''' t * SD / Sqrt(n).
    ''' </summary>
    Public Sub MeanConfidenceIntervalBars(ByRef fMean As Double, ByRef fSD As Double, ByVal iSampleSize As Integer, _
      ByRef fLower95Bar As Double, ByRef fUpper95Bar As Double)
        'Send fMean and fSD; routine returns the length of each conf interval limit below or above the mean.

        If iSampleSize = 0 Then
            ' With a zero sample size the outputs are not written, so the caller keeps whatever
            ' values it passed in.
            Return
        End If

        'Calculate t-value for a two-tailed 95% CI with 95% confidence.
        Dim fCriticalT As Double = f_TTabulated(iSampleSize - 1, 0.05)

        Dim fLower95 As Double = fMean - fCriticalT * fSD / Sqrt(iSampleSize)
        Dim fUpper95 As Double = fMean + fCriticalT * fSD / Sqrt(iSampleSize)

        ' Subtracting the mean turns the limits back into distances. For example, an SD of 4 with
        ' n = 16 gives 2.13 for each bar.
        fLower95Bar = fMean - fLower95
        fUpper95Bar = fUpper95 - fMean
    End Sub

    ''' <summary>
    ''' Weighted version of the indexed overload. The degrees of freedom and the divisor come from
    ''' the number of positions iFirst..iLast, not from the weights.
    ''' </summary>
    Public Sub ConfidenceIntervalWeightedPossible(ByRef fData() As Double, ByRef fWeights() As Double, ByRef iIndex() As Integer, ByVal iFirst As Integer, ByVal iLast As Integer, _
   ByRef fMean As Double, ByRef fSD As Double, ByRef fLower95 As Double, ByRef fUpper95 As Double)
        'Applies a filter; beware here. Assumes 95% CI.
        fMean = f_SampleMeanWeighted(fData, fWeights, iIndex, iFirst, iLast)
        fSD = f_SampleSdWeighted(fMean, fData, fWeights, iIndex, iFirst, iLast)

        'Calculate t-value for a two-tailed 95% CI with 95% confidence.
        Dim fCriticalT As Double = f_TTabulated(iLast - iFirst, 0.05)

        fLower95 = fMean - fCriticalT * fSD / Sqrt(iLast - iFirst + 1)
        fUpper95 = fMean + fCriticalT * fSD / Sqrt(iLast - iFirst + 1)
    End Sub
    ''' <summary>
    ''' Does the same work as the basic ConfidenceInterval overload: mean, SD and 95% limits. No t
    ''' statistic is returned.
    ''' </summary>
    Public Sub TTest(ByRef fData() As Double, ByRef iSampleN As Integer, _
      ByRef fMean As Double, ByRef fSD As Double, ByRef fLower95 As Double, ByRef fUpper95 As Double)

        fMean = f_SampleMean(fData, 1, iSampleN)
        fSD = f_SampleStandardDeviation(fData, fMean, 1, iSampleN)

        'Calculate t-value for a two-tailed 95% CI with 95% confidence.
        Dim fCriticalT As Double = f_TTabulated(iSampleN - 1, 0.05)

        fLower95 = fMean - fCriticalT * fSD / Sqrt(iSampleN)
        fUpper95 = fMean + fCriticalT * fSD / Sqrt(iSampleN)
    End Sub

    ''' <summary>
    ''' Two-tailed normal critical value for a given alpha, used by the proportion routines.
    ''' </summary>
    Public Function f_NormalTabulatedCritcalValue(ByVal fAlpha As Double) As Double
        'Critical values for normal distribution.

        Select Case fAlpha
            ' Select Case on a Double matches only exact values. Any other alpha returns NaN,
            ' which then turns every limit computed from it into NaN.
            Case 0.1
                Return 1.644854
            Case 0.05
                Return 1.959964
            Case 0.01
                Return 2.575829
            Case 0.001
                Return 3.290527
            Case Else
                Return Double.NaN
        End Select

    End Function

    ''' <summary>
    ''' Two-tailed Student's t critical value, looked up from tables for alpha 0.05, 0.01 and 0.001.
    ''' </summary>
    Public Function f_TTabulated(ByVal iDegreesOfFreedom As Integer, ByVal fAlpha As Double) As Double
        'Returns the Student's t value for a two-tailed test.
        'Do not use if above 1000.

        If fAlpha = 0.05 Then

            ' Each table gives exact values for df 1 to 29, then one value per band of df.
            Select Case iDegreesOfFreedom

                Case 1
                    Return 12.71
                Case 2
                    Return 4.3
                Case 3
                    Return 3.18
                Case 4
                    Return 2.78
                Case 5
                    Return 2.57
                Case 6
                    Return 2.45
                Case 7
                    Return 2.37
                Case 8
                    Return 2.31
                Case 9
                    Return 2.26
                Case 10
                    Return 2.23
                Case 11
                    Return 2.2
                Case 12
                    Return 2.18
                Case 13
                    Return 2.16
                Case 14
                    Return 2.14
                Case 15
                    Return 2.13
                Case 16
                    Return 2.12
                Case 17
                    Return 2.11
                Case 18
                    Return 2.1
                Case 19
                    Return 2.09
                Case 20
                    Return 2.09
                Case 21
                    Return 2.08
                Case 22
                    Return 2.07
                Case 23
                    Return 2.07
                Case 24
                    Return 2.06
                Case 25
                    Return 2.06
                Case 26
                    Return 2.06
                Case 27
                    Return 2.05
                Case 28
                    Return 2.05
                Case 29
                    Return 2.05
                ' Banded lookup: df 45, for example, falls in 40 To 59 and returns 2.02.
                Case 30 To 39
                    Return 2.04
                Case 40 To 59
                    Return 2.02
                Case 60 To 119
                    Return 2.0
                Case 120 To 999
                    Return 1.98
                ' Case Else covers df of 1000 or more, and also zero or negative df, and returns
                ' the normal limiting value.
                Case Else
                    Return 1.96
            End Select

        ElseIf fAlpha = 0.01 Then

            ' Table for alpha 0.01, with the same df layout as the 0.05 table.
            Select Case iDegreesOfFreedom

                Case 1
                    Return 63.66
                Case 2
                    Return 9.93
                Case 3
                    Return 5.84
                Case 4
                    Return 4.6
                Case 5
                    Return 4.03
                Case 6
                    Return 3.71
                Case 7
                    Return 3.5
                Case 8
                    Return 3.36
                Case 9
                    Return 3.25
                Case 10
                    Return 3.17
                Case 11
                    Return 3.11
                Case 12
                    Return 3.06
                Case 13
                    Return 3.01
                Case 14
                    Return 2.98
                Case 15
                    Return 2.95
                Case 16
                    Return 2.92
                Case 17
                    Return 2.9
                Case 18
                    Return 2.88
                Case 19
                    Return 2.86
                Case 20
                    Return 2.85
                Case 21
                    Return 2.83
                Case 22
                    Return 2.82
                Case 23
                    Return 2.82
                Case 24
                    Return 2.8
                Case 25
                    Return 2.79
                Case 26
                    Return 2.78
                Case 27
                    Return 2.77
                Case 28
                    Return 2.76
                Case 29
                    Return 2.76
                Case 30 To 39
                    Return 2.75
                Case 40 To 59
                    Return 2.7
                Case 60 To 119
                    Return 2.66
                Case 120 To 999
                    Return 2.62
                Case Else
                    Return 2.58
            End Select

        ElseIf fAlpha = 0.001 Then

            ' Table for alpha 0.001, with the same df layout; it is used both for the top star
            ' rating and by any caller passing 0.001.
            Select Case iDegreesOfFreedom

                Case 1
                    Return 636.62
                Case 2
                    Return 31.6
                Case 3
                    Return 12.92
                Case 4
                    Return 8.61
                Case 5
                    Return 6.87
                Case 6
                    Return 5.96
                Case 7
                    Return 5.41
                Case 8
                    Return 5.04
                Case 9
                    Return 4.78
                Case 10
                    Return 4.59
                Case 11
                    Return 4.44
                Case 12
                    Return 4.32
                Case 13
                    Return 4.22
                Case 14
                    Return 4.14
                Case 15
                    Return 4.07
                Case 16
                    Return 4.02
                Case 17
                    Return 3.97
                Case 18
                    Return 3.92
                Case 19
                    Return 3.88
                Case 20
                    Return 3.85
                Case 21
                    Return 3.82
                Case 22
                    Return 3.79
                Case 23
                    Return 3.77
                Case 24
                    Return 3.75
                Case 25
                    Return 3.73
                Case 26
                    Return 3.71
                Case 27
                    Return 3.69
                Case 28
                    Return 3.67
                Case 29
                    Return 3.66
                Case 30 To 39
                    Return 3.65
                Case 40 To 59
                    Return 3.55
                Case 60 To 119
                    Return 3.46
                Case 120 To 999
                    Return 3.37
                Case Else
                    Return 3.29
            End Select

        End If

    End Function


    ''' <summary>
    ''' Counts the positive items in iData(iFirst..iLast) and returns that proportion with a Wilson
    ''' score interval at the two-sided normal critical value for fAlpha.
    ''' </summary>
    Public Sub ConfidenceIntervalForProportionPositive(ByRef iData() As Integer, ByVal iFirst As Integer, ByVal iLast As Integer, _
  ByRef fAlpha As Double, ByRef fSampleProportion As Double, ByRef fLowerLimit As Double, ByRef fUpperLimit As Double)
        'Returns confidence interval for sample proportion.

        If iFirst > iLast Or iData Is Nothing Then
            ' An empty range or a missing array gives NaN for all three outputs.
            fLowerLimit = Double.NaN
            fUpperLimit = Double.NaN
            fSampleProportion = Double.NaN
            Return
        End If

        Dim iCount As Integer = iLast - iFirst + 1
        Dim iNumber As Integer
        Dim ii As Integer
        For ii = iFirst To iLast
            ' Only values above zero count as positive, so zeros and negatives count alike.
            If iData(ii) > 0 Then iNumber += 1
        Next

        ' The count includes every position in the range, so the proportion is positives / (iLast
        ' - iFirst + 1).
        fSampleProportion = CDbl(iNumber) / CDbl(iCount)

        'Rewrote thus on 24 October 2008.
        Dim fCrit As Double = f_NormalTabulatedCritcalValue(fAlpha)
        Dim fN As Double = iCount
        Dim fP As Double = fSampleProportion

        ' Wilson score limits: (p + z²/2n -/+ z * Sqrt(p(1-p)/n + z²/4n²)) / (1 + z²/n). With n =
        ' 10, p = 0.5 and z = 1.96 they come to about 0.237 and 0.763. With p = 0 the lower limit
        ' comes out as exactly 0, so the limits stay within 0 to 1.
        fLowerLimit = 1 / (1 + 1 / fN * fCrit * fCrit) * (fP + 1 / (2 * fN) * fCrit * fCrit _
            - fCrit * Sqrt(1 / fN * fP * (1 - fP) + 1 / (4 * fN * fN) * fCrit * fCrit))

        fUpperLimit = 1 / (1 + 1 / fN * fCrit * fCrit) * (fP + 1 / (2 * fN) * fCrit * fCrit _
            + fCrit * Sqrt(1 / fN * fP * (1 - fP) + 1 / (4 * fN * fN) * fCrit * fCrit))

    End Sub

    ''' <summary>
    ''' Same interval when the caller already has the number of positives and the total count.
    ''' </summary>
    Public Sub ConfidenceIntervalForProportionPositive(ByRef iNumberSelected As Integer, ByVal iCount As Integer, _
  ByRef fAlpha As Double, ByRef fSampleProportion As Double, ByRef fLowerLimit As Double, ByRef fUpperLimit As Double)
        'Returns confidence interval for sample proportion.

        If iCount < 1 Then
            fLowerLimit = Double.NaN
            fUpperLimit = Double.NaN
            fSampleProportion = Double.NaN
            Return
        End If

        ' iNumberSelected is not checked against iCount, so the proportion is exactly whatever
        ' ratio is passed in.
        fSampleProportion = CDbl(iNumberSelected) / CDbl(iCount)

        'Rewrote thus on 24 October 2008.
        Dim fCrit As Double = f_NormalTabulatedCritcalValue(fAlpha)
        Dim fN As Double = iCount
        Dim fP As Double = fSampleProportion

        fLowerLimit = 1 / (1 + 1 / fN * fCrit * fCrit) * (fP + 1 / (2 * fN) * fCrit * fCrit _
            - fCrit * Sqrt(1 / fN * fP * (1 - fP) + 1 / (4 * fN * fN) * fCrit * fCrit))

        fUpperLimit = 1 / (1 + 1 / fN * fCrit * fCrit) * (fP + 1 / (2 * fN) * fCrit * fCrit _
            + fCrit * Sqrt(1 / fN * fP * (1 - fP) + 1 / (4 * fN * fN) * fCrit * fCrit))

    End Sub

    ''' <summary>
    ''' Wilson score limits for a proportion the caller has already computed, with the normal
    ''' critical value for fAlpha.
    ''' </summary>
    Public Sub ConfidenceIntervalForSampleProportion(ByVal fSampleProportion As Double, ByVal iSampleSize As Integer, _
  ByVal fAlpha As Double, ByRef fLowerLimit As Double, ByRef fUpperLimit As Double)
        'Returns one-tailed confidence interval for sample proportion P.

        If iSampleSize < 1 Then
            fLowerLimit = Double.NaN
            fUpperLimit = Double.NaN
            fSampleProportion = Double.NaN
            Return
        Else

            Dim fCrit As Double = f_NormalTabulatedCritcalValue(fAlpha)
            Dim fN As Double = iSampleSize
            Dim fP As Double = fSampleProportion

            fLowerLimit = 1 / (1 + 1 / fN * fCrit * fCrit) * (fP + 1 / (2 * fN) * fCrit * fCrit _
                - fCrit * Sqrt(1 / fN * fP * (1 - fP) + 1 / (4 * fN * fN) * fCrit * fCrit))

            fUpperLimit = 1 / (1 + 1 / fN * fCrit * fCrit) * (fP + 1 / (2 * fN) * fCrit * fCrit _
                + fCrit * Sqrt(1 / fN * fP * (1 - fP) + 1 / (4 * fN * fN) * fCrit * fCrit))

        End If
    End Sub

    ''' <summary>
    ''' Limits for the proportion of positives in a future sample of size n2, given the proportion
    ''' observed in a sample of size n1, using a normal critical value.
    ''' </summary>
    Public Sub PredictionIntervalForSampleProportion(ByVal fSampleProportion As Double, ByVal iSampleSize1 As Integer, ByVal iSampleSize2 As Integer, _
ByVal fAlpha As Double, ByRef fLowerLimit As Double, ByRef fUpperLimit As Double)
        'Returns one-tailed prediction interval that a single random item,
        'from a future sample of iSampleSize2, will be positive, given fSampleProportion and iSampleSize1.

        If iSampleSize1 < 1 OrElse iSampleSize2 < 1 Then
            fLowerLimit = Double.NaN
            fUpperLimit = Double.NaN
            fSampleProportion = Double.NaN
            Return
        Else

            Dim fCrit As Double = f_NormalTabulatedCritcalValue(fAlpha)
            Dim fN1 As Double = iSampleSize1
            Dim fN2 As Double = iSampleSize2
            Dim fP As Double = fSampleProportion

            ' fTemp is the number of positives expected in the future sample, p * n2, so the parts
            ' below are on the count scale.
            Dim fTemp As Double = fP * fN2
            ' fPart1 is the centre on the count scale, shrunk by z²/(n1 + n2) and shifted by n2 *
            ' z²/(2 * n1).
            Dim fPart1 As Double = fTemp * (1 - (fCrit ^ 2 / (fN2 + fN1))) + fN2 * fCrit ^ 2 / (2 * fN1)
            ' fPart2 is the half width. Its variance term grows with both 1/n1 and 1/n2, so a
            ' small future sample widens the interval.
            Dim fPart2 As Double = fCrit * Sqrt(fTemp * (fN2 - fTemp) * (1 / fN2 + 1 / fN1) + fN2 ^ 2 * fCrit ^ 2 / (4 * fN1 ^ 2))
            Dim fPart3 As Double = 1 + fN2 * fCrit ^ 2 / (fN1 * (fN2 + fN1))

            ' Dividing by fPart3 and then by n2 turns the count limits back into proportions.
            fLowerLimit = ((fPart1 - fPart2) / fPart3 / fN2)
            fUpperLimit = ((fPart1 + fPart2) / fPart3 / fN2)

        End If
    End Sub
End Module
