Option Strict Off
Option Explicit On

''' <summary>
''' Means and sums of Double arrays and of indexed entries, weighted means and SDs, Pearson and
''' Spearman correlations with Fisher-z confidence intervals, and chi-square tests with their
''' p-values. Data rows are 1-based, as in the other Stats files, unless first and last indices
''' are passed.
''' </summary>
Partial Module Stats
#Region "Means and sums"
    Public Function f_SampleMean(ByRef fArr() As Double, iArrFirst As Integer, iArrLast As Integer) As Double
        Dim Sum As Double
        For i As Integer = iArrFirst To iArrLast
            Sum += fArr(i)
        Next i
        ' An empty range gives 0 / 0, which is NaN.
        Return Sum / (iArrLast - iArrFirst + 1)
    End Function
    Public Function f_SampleMean(ByRef fArr() As Double, ByRef iIndex() As Integer, iArrFirst As Integer, iArrLast As Integer) As Double
        ' Values are read through iIndex, so the range refers to positions in the index.
        Return f_SumIndexed(fArr, iIndex, iArrFirst, iArrLast) / (iArrLast - iArrFirst + 1)
    End Function
    Public Function f_SampleMean(ByRef iArr() As Integer, ByRef iIndex() As Integer, iArrFirst As Integer, iArrLast As Integer) As Double
        Dim Sum As Double
        For i As Integer = iArrFirst To iArrLast
            Sum += iArr(iIndex(i))
        Next i
        Return Sum / (iArrLast - iArrFirst + 1)
    End Function
    Public Function f_SumIndexed(ByRef fArr() As Double, ByRef iIndex() As Integer, iFirst As Integer, iLast As Integer) As Double
        Dim Sum As Double
        For i As Integer = iFirst To iLast
            Sum += fArr(iIndex(i))
        Next i
        Return Sum
    End Function
    Public Function i_SumIndexed(ByRef iArr() As Integer, ByRef iIndex() As Integer, iFirst As Integer, iLast As Integer) As Integer
        Dim Sum As Integer
        For i As Integer = iFirst To iLast
            Sum += iArr(iIndex(i))
        Next i
        Return Sum
    End Function
    ''' <summary>
    ''' Sum of w·x over the sum of w for the entries iIndex(iFirst) to iIndex(iLast).
    ''' </summary>
    Public Function f_SampleMeanWeighted(ByRef fArr() As Double, ByRef fWeights() As Double, ByRef iIndex() As Integer, iFirst As Integer, iLast As Integer) As Double
        Dim fSum As Double
        For i As Integer = iFirst To iLast
            fSum += fArr(iIndex(i)) * fWeights(iIndex(i))
        Next i
        Return fSum / f_SumIndexed(fWeights, iIndex, iFirst, iLast)
    End Function
    ''' <summary>
    ''' Weighted SD with reliability weights: Sum w(x - mean)² / (V1 - V2 / V1), where V1 is the sum
    ''' of the weights and V2 the sum of their squares. With every weight 1 it is the n - 1 sample
    ''' SD; fewer than two values return 0, as f_SampleStandardDeviation does.
    ''' </summary>
    Public Function f_SampleSdWeighted(ByVal fMean As Double, ByRef fArr() As Double, ByRef fWeights() As Double, ByRef iIndex() As Integer, iFirst As Integer, iLast As Integer) As Double
        Dim fSum, V1, V2, w As Double
        If iLast <= iFirst Then Return 0
        For i As Integer = iFirst To iLast
            w = fWeights(iIndex(i))
            fSum += w * (fArr(iIndex(i)) - fMean) ^ 2
            V1 += w
            V2 += w * w
        Next i
        Return Math.Sqrt(fSum / (V1 - V2 / V1))
    End Function
#End Region
#Region "Correlations"
    ''' <summary>
    ''' Pearson correlation of fX(iXFirst + k) with fY(iYFirst + k); the shorter range sets the
    ''' number of pairs. Fewer than two pairs or a constant variable give NaN.
    ''' </summary>
    Public Function f_PearsonCorrelation(ByRef fX() As Double, iXFirst As Integer, iXLast As Integer, ByRef fY() As Double, iYFirst As Integer, iYLast As Integer) As Double
        Dim n As Integer = Math.Min(iXLast - iXFirst, iYLast - iYFirst) + 1
        Dim fXMean, fYMean, fSxy, fSxx, fSyy, dx, dy As Double
        Dim k As Integer
        If n < 2 Then Return Double.NaN
        For k = 0 To n - 1
            fXMean += fX(iXFirst + k)
            fYMean += fY(iYFirst + k)
        Next k
        fXMean /= n
        fYMean /= n
        For k = 0 To n - 1
            dx = fX(iXFirst + k) - fXMean
            dy = fY(iYFirst + k) - fYMean
            fSxy += dx * dy
            fSxx += dx * dx
            fSyy += dy * dy
        Next k
        Return fSxy / Math.Sqrt(fSxx * fSyy)
    End Function
    Public Function f_PearsonCorrelation(ByRef iX() As Integer, iXFirst As Integer, iXLast As Integer, ByRef iY() As Integer, iYFirst As Integer, iYLast As Integer) As Double
        Return f_PearsonCorrelation(f_ToDoubles(iX), iXFirst, iXLast, f_ToDoubles(iY), iYFirst, iYLast)
    End Function
    ''' <summary>
    ''' Pearson correlation over the rows iFirst to iLast whose bSelected entry is True.
    ''' </summary>
    Public Function f_PearsonCorrelationSelected(ByRef iX() As Integer, ByRef iY() As Integer, iFirst As Integer, iLast As Integer, ByRef bSelected() As Boolean) As Double
        Dim fX(iLast - iFirst + 1), fY(iLast - iFirst + 1) As Double
        Dim n As Integer
        For i As Integer = iFirst To iLast
            If bSelected(i) Then
                n += 1
                fX(n) = iX(i)
                fY(n) = iY(i)
            End If
        Next i
        Return f_PearsonCorrelation(fX, 1, n, fY, 1, n)
    End Function
    ''' <summary>
    ''' Spearman correlation of fX(1..iCount) and fY(1..iCount): the Pearson correlation of their
    ''' ranks, tied values taking the average of their ranks. Pairs where either value is
    ''' fMissing are left out (a NaN marker matches NaN values).
    ''' </summary>
    Public Function f_SpearmanCorrelation(ByRef fX() As Double, ByRef fY() As Double, iCount As Integer, Optional ByVal fMissing As Double = Double.NaN) As Double
        Return f_CorrelationOfPairs(fX, fY, 1, iCount, fMissing, True)
    End Function
    Public Function f_SpearmanCorrelation(ByRef iX() As Integer, ByRef iY() As Integer, iCount As Integer) As Double
        Return f_SpearmanCorrelation(f_ToDoubles(iX), f_ToDoubles(iY), iCount)
    End Function
    ''' <summary>
    ''' Spearman correlation of column iCol1 of fArr1 with column iCol2 of fArr2, where the first
    ''' index is the column: fArr1(iCol1, 1..iCount).
    ''' </summary>
    Public Function f_SpearmanCorrelation(ByRef fArr1(,) As Double, iCol1 As Integer, ByRef fArr2(,) As Double, iCol2 As Integer, iCount As Integer, fMissing As Double) As Double
        Return f_SpearmanCorrelation(f_Column(fArr1, iCol1, 1, iCount, False), f_Column(fArr2, iCol2, 1, iCount, False), iCount, fMissing)
    End Function
    ''' <summary>
    ''' As f_SpearmanCorrelation for tables whose second index is the column: fArr1(1..iCount, iCol1).
    ''' </summary>
    Public Function f_SpearmanCorrelationDoubleExtractCol(ByRef fArr1(,) As Double, iCol1 As Integer, ByRef fArr2(,) As Double, iCol2 As Integer, iCount As Integer, fMissing As Double) As Double
        Return f_SpearmanCorrelation(f_Column(fArr1, iCol1, 1, iCount, True), f_Column(fArr2, iCol2, 1, iCount, True), iCount, fMissing)
    End Function
    ''' <summary>
    ''' Spearman (bSpearman) or Pearson correlation of columns iCol1 and iCol2 of fData(row, col)
    ''' over rows iFirstRow to iLastRow, leaving out rows where either value is fMissing.
    ''' </summary>
    Public Function f_Correlation(ByRef fData(,) As Double, iCol1 As Integer, iCol2 As Integer, iFirstRow As Integer, iLastRow As Integer, fMissing As Double, bSpearman As Boolean) As Double
        Return f_CorrelationOfPairs(f_Column(fData, iCol1, iFirstRow, iLastRow, True), f_Column(fData, iCol2, iFirstRow, iLastRow, True), iFirstRow, iLastRow, fMissing, bSpearman)
    End Function
    ''' <summary>
    ''' Spearman correlation of column iCol with column iOtherCol of fScore(row, col).
    ''' </summary>
    Public Function f_SpearmanCorrelationMatrix(ByRef fScore(,) As Double, iFirstRow As Integer, iLastRow As Integer, iCol As Integer, iOtherCol As Integer, fMissing As Double) As Double
        Return f_Correlation(fScore, iCol, iOtherCol, iFirstRow, iLastRow, fMissing, True)
    End Function
    ''' <summary>
    ''' Spearman correlation of each row's average over the columns in iCols with column iOtherCol
    ''' of fScore(row, col). Missing values are left out of a row's average; a row with all of
    ''' them missing is left out of the correlation.
    ''' </summary>
    Public Function f_SpearmanCorrelationMatrixAverage(ByRef fScore(,) As Double, iFirstRow As Integer, iLastRow As Integer, ByRef iCols() As Integer, iOtherCol As Integer, fMissing As Double) As Double
        Dim fAverage(iLastRow) As Double
        For i As Integer = iFirstRow To iLastRow
            Dim fSum As Double = 0
            Dim iValues As Integer = 0
            For Each iCol As Integer In iCols
                If Not b_IsMissing(fScore(i, iCol), fMissing) Then
                    fSum += fScore(i, iCol)
                    iValues += 1
                End If
            Next iCol
            fAverage(i) = If(iValues > 0, fSum / iValues, fMissing)
        Next i
        Return f_CorrelationOfPairs(fAverage, f_Column(fScore, iOtherCol, iFirstRow, iLastRow, True), iFirstRow, iLastRow, fMissing, True)
    End Function
    ''' <summary>
    ''' Correlation r with its 95% confidence limits from Fisher's z = atanh(r), whose standard
    ''' error is 1/√(n - 3).
    ''' </summary>
    Public Sub PearsonCorrelationCI(ByRef fX() As Double, ByRef fY() As Double, iCount As Integer, ByRef fCorrelation As Double, ByRef fLower95 As Double, ByRef fUpper95 As Double)
        fCorrelation = f_PearsonCorrelation(fX, 1, iCount, fY, 1, iCount)
        FisherZConfidenceInterval(fCorrelation, iCount, 1.0, fLower95, fUpper95)
    End Sub
    ''' <summary>
    ''' Spearman's rho with 95% limits from Fisher's z, with the variance 1.06/(n - 3) of Fieller,
    ''' Hartley and Pearson for rank correlations.
    ''' </summary>
    Public Sub SpearmanCorrelationCI(ByRef fX() As Double, ByRef fY() As Double, iCount As Integer, ByRef fCorrelation As Double, ByRef fLower95 As Double, ByRef fUpper95 As Double)
        fCorrelation = f_SpearmanCorrelation(fX, fY, iCount)
        FisherZConfidenceInterval(fCorrelation, iCount, 1.06, fLower95, fUpper95)
    End Sub
    Private Sub FisherZConfidenceInterval(ByVal fR As Double, ByVal iCount As Integer, ByVal fVarianceFactor As Double, ByRef fLower95 As Double, ByRef fUpper95 As Double)
        Dim fZ As Double = 0.5 * Math.Log((1 + fR) / (1 - fR))
        ' Three pairs or fewer leave no degrees of freedom, so the limits are -1 and 1.
        Dim fHalfWidth As Double = Double.PositiveInfinity
        If iCount > 3 Then fHalfWidth = f_NormalTabulatedCritcalValue(0.05) * Math.Sqrt(fVarianceFactor / (iCount - 3))
        fLower95 = Math.Tanh(fZ - fHalfWidth)
        fUpper95 = Math.Tanh(fZ + fHalfWidth)
    End Sub
    Private Function f_CorrelationOfPairs(ByRef fX() As Double, ByRef fY() As Double, iFirst As Integer, iLast As Integer, fMissing As Double, bSpearman As Boolean) As Double
        Dim fXKept(iLast - iFirst + 1), fYKept(iLast - iFirst + 1) As Double
        Dim n As Integer
        For i As Integer = iFirst To iLast
            If Not b_IsMissing(fX(i), fMissing) AndAlso Not b_IsMissing(fY(i), fMissing) Then
                n += 1
                fXKept(n) = fX(i)
                fYKept(n) = fY(i)
            End If
        Next i
        If bSpearman AndAlso n > 0 Then
            Dim fXRanks(n), fYRanks(n) As Double
            RankDouble(fXKept, n, fXRanks)
            RankDouble(fYKept, n, fYRanks)
            Return f_PearsonCorrelation(fXRanks, 1, n, fYRanks, 1, n)
        End If
        Return f_PearsonCorrelation(fXKept, 1, n, fYKept, 1, n)
    End Function
    Private Function b_IsMissing(ByVal f As Double, ByVal fMissing As Double) As Boolean
        Return f = fMissing OrElse (Double.IsNaN(f) AndAlso Double.IsNaN(fMissing))
    End Function
    Private Function f_Column(ByRef fArr(,) As Double, iCol As Integer, iFirstRow As Integer, iLastRow As Integer, bColIsSecondIndex As Boolean) As Double()
        Dim fCol(iLastRow) As Double
        For i As Integer = iFirstRow To iLastRow
            fCol(i) = If(bColIsSecondIndex, fArr(i, iCol), fArr(iCol, i))
        Next i
        Return fCol
    End Function
    Private Function f_ToDoubles(ByRef iArr() As Integer) As Double()
        Return Array.ConvertAll(iArr, Function(i) CDbl(i))
    End Function
#End Region
#Region "Chi-square"
    ''' <summary>
    ''' Chi-square of the 2x2 table (a b / c d), as twitter.f_ChiSq2By2.
    ''' </summary>
    Public Function f_ChiSq2x2(ByVal iA As Integer, ByVal iB As Integer, ByVal iC As Integer, ByVal iD As Integer) As Double
        Return twitter.f_ChiSq2By2(iA, iB, iC, iD)
    End Function
    ''' <summary>
    ''' Yates-corrected chi-square, Sum (|O - E| - 0.5)² / E, of the rows iRowFirst to iRowLast and
    ''' columns iColFirst to iColLast of iTable; rows or columns with no counts add nothing.
    ''' </summary>
    Public Function f_ChiSqNxM(ByRef iTable(,) As Integer, iRowFirst As Integer, iRowLast As Integer, iColFirst As Integer, iColLast As Integer) As Double
        Dim fRowSum(iRowLast), fColSum(iColLast), fTotal, fExpected, fChiSq As Double
        Dim i, j As Integer
        For i = iRowFirst To iRowLast
            For j = iColFirst To iColLast
                fRowSum(i) += iTable(i, j)
                fColSum(j) += iTable(i, j)
                fTotal += iTable(i, j)
            Next j
        Next i
        For i = iRowFirst To iRowLast
            For j = iColFirst To iColLast
                fExpected = fRowSum(i) * fColSum(j) / fTotal
                If fExpected > 0 Then fChiSq += Math.Max(0, Math.Abs(iTable(i, j) - fExpected) - 0.5) ^ 2 / fExpected
            Next j
        Next i
        Return fChiSq
    End Function
    ''' <summary>
    ''' p-value of a chi-square statistic: the upper tail Q(k/2, x/2) of the regularised incomplete
    ''' gamma function, by its series below k/2 + 1 and by a continued fraction (modified Lentz)
    ''' above, to a relative precision of about 1E-12.
    ''' </summary>
    Public Function f_ChiSquarePApprox(ByVal iDegreesOfFreedom As Integer, ByVal fChiSquare As Double) As Double
        If iDegreesOfFreedom < 1 Then Return Double.NaN
        If fChiSquare <= 0 Then Return 1
        Dim a As Double = iDegreesOfFreedom / 2
        Dim x As Double = fChiSquare / 2
        Dim n As Integer
        ' Gamma(a) for a whole or half a: Gamma(1) = 1, Gamma(1/2) = √π, Gamma(f + 1) = f·Gamma(f).
        Dim fLogGamma As Double = If(iDegreesOfFreedom Mod 2 = 0, 0, 0.5 * Math.Log(Math.PI))
        For f As Double = If(iDegreesOfFreedom Mod 2 = 0, 1, 0.5) To a - 1
            fLogGamma += Math.Log(f)
        Next f
        Dim fPrefix As Double = Math.Exp(a * Math.Log(x) - x - fLogGamma)
        If x < a + 1 Then
            ' P(a, x) = e^-x x^a / Gamma(a) · Sum x^n / (a (a + 1) ... (a + n))
            Dim fTerm As Double = 1 / a
            Dim fSum As Double = fTerm
            For n = 1 To 10000
                fTerm *= x / (a + n)
                fSum += fTerm
                If fTerm < fSum * 0.000000000001 Then Exit For
            Next n
            Return 1 - fPrefix * fSum
        End If
        ' Q(a, x) = e^-x x^a / Gamma(a) · 1/(x + 1 - a - 1(1 - a)/(x + 3 - a - 2(2 - a)/(x + 5 - a - ...)))
        Dim fB As Double = x + 1 - a
        Dim fC As Double = 1.0E+300
        Dim fD As Double = 1 / fB
        Dim fH As Double = fD
        Dim fAn, fDelta As Double
        For n = 1 To 10000
            fAn = -n * (n - a)
            fB += 2
            fD = fAn * fD + fB
            If fD = 0 Then fD = 1.0E-300
            fC = fB + fAn / fC
            If fC = 0 Then fC = 1.0E-300
            fD = 1 / fD
            fDelta = fD * fC
            fH *= fDelta
            If Math.Abs(fDelta - 1) < 0.000000000001 Then Exit For
        Next n
        Return fPrefix * fH
    End Function
#End Region
End Module
