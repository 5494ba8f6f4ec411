' Computes descriptive statistics, ranks, frequency tables, medians and confidence intervals over
' arrays that are mostly 1-based, with callers passing explicit first and last bounds and, for the
' column routines, a sentinel value that marks missing data. The ranking routines share one
' pattern: an identity index is sorted by value through the Sort module, positional ranks are
' written back through that index, and runs of equal values are then given their average rank;
' RankDoubleArrayHighest1 and f_FractionalRank build on this. The confidence-interval routines
' gather the chosen points and then call f_SampleMean, f_SampleStandardDeviation and f_TTabulated
' in that order, because the standard deviation takes the mean as an input.
Partial Module Stats
#Region "General Statistics"
    ''' <summary>
    ''' Averages column iCol over rows iArrFirst..iArrLast, skipping cells equal to iMissing, e.g.
    ''' column values 3, -9, 5 with iMissing = -9 give (3+5)/2 = 4. Returns NaN both for an empty
    ''' range and for a range in which every cell is missing, so callers can tell "no data" apart
    ''' from a real mean of 0.
    ''' </summary>
    Public Function f_SampleMeanIntByCol(ByRef iArr(,) As Integer, iCol As Integer, iArrFirst As Integer, iArrLast As Integer, iMissing As Integer) As Double
        Dim Sum As Double
        Dim iCount As Integer
        Dim i As Integer
        'Guard
        If iArrLast < iArrFirst Then Return Double.NaN

        For i = iArrFirst To iArrLast
            If iArr(i, iCol) <> iMissing Then
                Sum += iArr(i, iCol)
                iCount += 1
            End If
        Next i
        ' Guards the division when every cell matched the missing code.
        If iCount = 0 Then Return Double.NaN
        Return Sum / iCount
    End Function
    ''' <summary>
    ''' Counts the non-missing cells of one column of a Double matrix. The test is exact equality
    ''' with fMissing, so a value that differs from the sentinel only by rounding is counted. An
    ''' empty range gives 0.
    ''' </summary>
    Public Function i_SampleSizeByCol(ByRef fArr(,) As Double, iCol As Integer, iArrFirst As Integer, iArrLast As Integer, fMissing As Double) As Integer
        Dim i As Integer 'Counter
        Dim n As Integer 'Sample size
        'Guard
        If iArrLast < iArrFirst Then Return 0

        For i = iArrFirst To iArrLast
            If fArr(i, iCol) <> fMissing Then n += 1
        Next i
        Return n
    End Function
    ''' <summary>
    ''' Integer overload of the column count, with the same inclusive range and the same 0 for an
    ''' empty range.
    ''' </summary>
    Public Function i_SampleSizeByCol(ByRef iArr(,) As Integer, iCol As Integer, iArrFirst As Integer, iArrLast As Integer, iMissing As Integer) As Integer
        Dim i As Integer 'Counter
        Dim n As Integer 'Sample size
        'Guard
        If iArrLast < iArrFirst Then Return 0

        For i = iArrFirst To iArrLast
            If iArr(i, iCol) <> iMissing Then n += 1
        Next i
        Return n
    End Function
    ''' <summary>
    ''' Same averaging as f_SampleMeanIntByCol, but the missing code is a Double. Each Integer cell
    ''' is widened before the comparison, so a non-integral iMissing never matches and every cell is
    ''' then averaged.
    ''' </summary>
    Public Function f_SampleMeanByCol(ByRef iArr(,) As Integer, iCol As Integer, iArrFirst As Integer, iArrLast As Integer, iMissing As Double) As Double
        Dim Sum As Double
        Dim iCount As Integer
        Dim i As Integer
        'Guard
        If iArrLast < iArrFirst Then Return Double.NaN

        For i = iArrFirst To iArrLast
            If iArr(i, iCol) <> iMissing Then
                Sum += iArr(i, iCol)
                iCount += 1
            End If
        Next i
        If iCount = 0 Then Return Double.NaN
        Return Sum / iCount
    End Function
    ''' <summary>
    ''' Averages Log(x + 1) over the inclusive range, takes Exp and subtracts 1, i.e. the geometric
    ''' mean of the values shifted by one. For 0 and 3: Log(1) + Log(4) = 1.386, halved 0.693, Exp
    ''' gives 2, minus 1 gives 1. The shift lets zero entries take part.
    ''' </summary>
    Public Function f_GeometricMean1(ByRef fArr() As Double, iArrFirst As Integer, iArrLast As Integer) As Double
        '! 05 January 2015
        'Note: might generate error on negative numbers (but all entries must be positive in comparison data)
        Dim Ln As Double
        Dim i As Integer
        Try
            ' The first element seeds the sum, so iArrFirst must be a valid index even when the
            ' range holds one element.
            Ln = Math.Log(fArr(iArrFirst) + 1)
            For i = iArrFirst + 1 To iArrLast
                Ln += Math.Log(fArr(i) + 1)
            Next
            f_GeometricMean1 = Math.Exp(Ln / (iArrLast - iArrFirst + 1)) - 1
        Catch ex As Exception
            ' Any exception, such as an index outside the array, is reported as -1. Math.Log
            ' returns NaN or -Infinity for arguments at or below zero instead of throwing, so
            ' entries at or below -1 do not reach this branch.
            f_GeometricMean1 = -1
        End Try
    End Function
    ''' <summary>
    ''' Sample standard deviation of the elements reached through iIndex(iArrFirst..iArrLast), which
    ''' lets a caller use a sorted or filtered view without reordering fArr. The mean is supplied by
    ''' the caller and is not recomputed here.
    ''' </summary>
    Public Function f_SampleStandardDeviation(ByRef fArr() As Double, ByRef iIndex() As Integer, ByRef fMean As Double, iArrFirst As Integer, iArrLast As Integer) As Double
        Dim Sum As Double
        Dim i As Integer
        ' A range of one element or an empty range returns 0 rather than dividing by zero in the n
        ' - 1 denominator.
        If iArrLast <= iArrFirst Then Return 0
        Sum = Math.Pow(fArr(iIndex(iArrFirst)) - fMean, 2)
        For i = iArrFirst + 1 To iArrLast
            Sum = Sum + Math.Pow((fArr(iIndex(i)) - fMean), 2)
        Next i
        ' Divides by n - 1, where n = iArrLast - iArrFirst + 1. For 2, 4, 6 with mean 4 the
        ' squared deviations sum to 8, 8 / 2 = 4, and the square root is 2.
        Return Math.Sqrt(Sum / (iArrLast - iArrFirst))
    End Function
    ''' <summary>
    ''' Direct-index overload of the sample standard deviation: same n - 1 divisor, caller-supplied
    ''' mean, and 0 for fewer than two elements.
    ''' </summary>
    Public Function f_SampleStandardDeviation(ByRef fArr() As Double, ByRef fMean As Double, iArrFirst As Integer, iArrLast As Integer) As Double
        Dim Sum As Double
        Dim i As Integer
        If iArrLast <= iArrFirst Then Return 0
        Sum = Math.Pow(fArr(iArrFirst) - fMean, 2)
        For i = iArrFirst + 1 To iArrLast
            Sum += Math.Pow((fArr(i) - fMean), 2)
        Next i
        Return Math.Sqrt(Sum / (iArrLast - iArrFirst))
    End Function
    ''' <summary>
    ''' Averages the cubed deviations over n (not n - 1) and divides by the cube of the supplied
    ''' standard deviation. Fewer than two elements give 0, and a zero or negative standard
    ''' deviation gives NaN so the division by zero never happens.
    ''' </summary>
    Public Function f_SampleSkewness(ByRef fArr() As Double, ByRef fMean As Double, ByRef fStandardDeviation As Double, iArrFirst As Integer, iArrLast As Integer) As Double
        Dim i As Integer
        If iArrLast <= iArrFirst Then Return 0
        If fStandardDeviation <= 0 Then Return Double.NaN
        Dim Sum As Double = Math.Pow((fArr(iArrFirst) - fMean), 3)
        For i = iArrFirst + 1 To iArrLast
            Sum += Math.Pow((fArr(i) - fMean), 3)
        Next i
        Sum /= (iArrLast - iArrFirst + 1)
        Return Sum / Math.Pow(fStandardDeviation, 3)
    End Function
    ''' <summary>
    ''' Fourth-moment measure. The fourth-power deviations are averaged over n, and the divisor is
    ''' the supplied standard deviation scaled by (n - 1) / n, raised to the fourth power. It
    ''' returns 0 and NaN on the same two guards as the skewness routine.
    ''' </summary>
    Public Function f_SampleKurtosis(ByRef fArr() As Double, ByRef fMean As Double, ByRef fStandardDeviation As Double, iArrFirst As Integer, iArrLast As Integer) As Double
        Dim i As Integer
        If iArrLast <= iArrFirst Then Return 0
        If fStandardDeviation <= 0 Then Return Double.NaN
        ' n counts the inclusive range and is used both as the averaging divisor and in the
        ' scaling factor.
        Dim n As Integer = iArrLast - iArrFirst + 1
        Dim Sum As Double = Math.Pow((fArr(iArrFirst) - fMean), 4)
        For i = iArrFirst + 1 To iArrLast
            Sum += Math.Pow((fArr(i) - fMean), 4)
        Next i
        Sum /= n
        Return Sum / Math.Pow(fStandardDeviation * (n - 1) / n, 4)
    End Function
    ''' <summary>
    ''' Subtracts 3 from f_SampleKurtosis. The early -3 matches the 0 that f_SampleKurtosis returns
    ''' for fewer than two elements, so both paths agree.
    ''' </summary>
    Public Function f_SampleKurtosisExcess(ByRef fArr() As Double, ByRef fMean As Double, ByRef fStandardDeviation As Double, iArrFirst As Integer, iArrLast As Integer) As Double
        If iArrLast <= iArrFirst Then Return -3
        If fStandardDeviation <= 0 Then Return Double.NaN
        Return f_SampleKurtosis(fArr, fMean, fStandardDeviation, iArrFirst, iArrLast) - 3.0
    End Function
    ''' <summary>
    ''' Arithmetic mean of iArr(iArrFirst..iArrLast), accumulated in a Double. There is no guard, so
    ''' the caller must pass iArrLast &gt;= iArrFirst; the first element is read unconditionally.
    ''' </summary>
    Public Function f_SampleMean(ByRef iArr() As Integer, iArrFirst As Integer, iArrLast As Integer) As Double
        Dim Sum As Double
        Dim i As Integer 'Counter
        Sum += iArr(iArrFirst)
        For i = iArrFirst + 1 To iArrLast
            Sum += iArr(i)
        Next i
        Return Sum / (iArrLast - iArrFirst + 1)
    End Function
    ''' <summary>
    ''' Median of a comma-separated list. Val turns each piece into a number, and a piece with no
    ''' leading digits becomes 0. Nothing or an empty string returns 0.
    ''' </summary>
    Public Function f_SampleMedian(ByRef sCommaSeparatedListOfNumbers As String) As Double
        Dim fArr() As Double
        Dim sArr() As String
        Dim i As Integer
        Dim f As Double
        Dim iInt As Integer

        If sCommaSeparatedListOfNumbers Is Nothing OrElse sCommaSeparatedListOfNumbers = "" Then Return 0.0

        sArr = sCommaSeparatedListOfNumbers.Split(","c)
        ' The array is 0-based with the same upper bound as the split result, so every piece gets
        ' a slot.
        ReDim fArr(UBound(sArr))
        For i = 0 To UBound(sArr)
            fArr(i) = Val(sArr(i))
        Next
        Sort.QuickSortDouble(fArr, 0, UBound(sArr))
        ' Half the upper bound finds the middle. Five items give UBound 4 and f = 2, an integer,
        ' so fArr(2) is returned. Four items give UBound 3 and f = 1.5, so iInt = 1 and the result
        ' is the average of fArr(1) and fArr(2).
        f = UBound(sArr) / 2.0
        iInt = Int(f)
        If iInt = f Then
            Return fArr(iInt)
        Else
            Return (fArr(iInt) + fArr(iInt + 1)) / 2.0
        End If
    End Function
    ''' <summary>
    ''' Median of a 0-based Integer array. The values are copied into a Double array first, so the
    ''' sort acts on the copy and not on the caller's array.
    ''' </summary>
    Public Function f_SampleMedian(ByRef iNumber() As Integer) As Double
        Dim fArr() As Double
        Dim i As Integer
        Dim f As Double
        Dim iInt As Integer

        ' Nothing or an empty array (UBound -1) returns 0.
        If iNumber Is Nothing OrElse UBound(iNumber) < 0 Then Return 0.0

        ReDim fArr(UBound(iNumber))
        For i = 0 To UBound(iNumber)
            fArr(i) = iNumber(i)
        Next
        Sort.QuickSortDouble(fArr, 0, UBound(iNumber))
        f = UBound(iNumber) / 2.0
        iInt = Int(f)
        If iInt = f Then
            Return fArr(iInt)
        Else
            Return (fArr(iInt) + fArr(iInt + 1)) / 2.0
        End If
    End Function
#End Region 'General Statistics
#Region "Ranking of Sources"
    ''' <summary>
    ''' Builds a frequency table of sString(iFirst..iLast). sUniqueElement and iUniqueElementFreq
    ''' are reallocated and filled from index 1 in sorted order, and iUniqueElementCount receives
    ''' the number of distinct strings. For "b", "a", "b" the result is a:1, b:2 with a count of 2.
    ''' </summary>
    Public Sub FrequencyTableOfStringArray(ByRef sString() As String, iFirst As Integer, iLast As Integer, ByRef sUniqueElement() As String, ByRef iUniqueElementFreq() As Integer, ByRef iUniqueElementCount As Integer)
        'Guard
        If iLast < iFirst Then
            iUniqueElementCount = 0
            Exit Sub
        End If

        Dim i As Integer
        ' The index is sized to iLast, so slots below iFirst exist but are never used.
        Dim iIndex(iLast) As Integer

        For i = iFirst To iLast
            iIndex(i) = i
        Next
        ' The rest of the routine relies on this call leaving iIndex(iFirst..iLast) in string
        ' order, so that equal strings sit next to each other.
        Sort.QuickSortStringsViaIndex(sString, iIndex, iFirst, iLast)

        'How many unque elements
        iUniqueElementCount = 0
        For i = iFirst + 1 To iLast
            ' Counts only the boundaries between runs, which is one less than the number of
            ' distinct strings. The allocation below adds room for that and for 1-based storage.
            If sString(iIndex(i)) <> sString(iIndex(i - 1)) Then iUniqueElementCount += 1
        Next

        'Allocate vectors to store unque elements and their counts
        ReDim sUniqueElement(iUniqueElementCount + 1)
        ReDim iUniqueElementFreq(iUniqueElementCount + 1)
        ' The first sorted string always opens run 1, because the range is known to be non-empty
        ' at this point.
        iUniqueElementCount = 1
        sUniqueElement(iUniqueElementCount) = sString(iIndex(iFirst))
        iUniqueElementFreq(iUniqueElementCount) = 1

        'Now actually tabulate the unique elements
        For i = iFirst + 1 To iLast
            If sString(iIndex(i)) <> sString(iIndex(i - 1)) Then
                iUniqueElementCount += 1
                sUniqueElement(iUniqueElementCount) = sString(iIndex(i))
                iUniqueElementFreq(iUniqueElementCount) = 1
            Else
                iUniqueElementFreq(iUniqueElementCount) += 1
            End If
        Next

    End Sub
    ''' <summary>
    ''' Reads one number per line from sSourceFile and writes "number&lt;TAB&gt;count" lines to
    ''' sTargetFile in first-seen order, with no header. Val converts each line, and assigning the
    ''' result to an Integer rounds it. Blank lines are skipped.
    ''' </summary>
    Public Sub MakeFrequencyTableOfListOfNumbers(sSourceFile As String, sTargetFile As String)
        ' Starting capacity. It doubles whenever the list of distinct numbers fills, so input size
        ' is not limited by this value.
        Dim iMaxNumbers As Integer = 10000
        Dim iNumberStrings(iMaxNumbers) As Integer
        Dim iFrequencies(iMaxNumbers) As Integer
        Dim iCurrentNumbers As Integer
        Dim iNumber As Integer
        Dim i As Integer
        Dim sLine As String
        'Read in numbers
        Try
            Dim swInput As New System.IO.StreamReader(sSourceFile)
            sLine = swInput.ReadLine
            Do Until sLine Is Nothing
                If sLine <> "" Then
                    iNumber = Val(sLine)
                    'Find the string number in the list
                    For i = 1 To iCurrentNumbers
                        If iNumberStrings(i) = iNumber Then
                            iFrequencies(i) += 1
                            Exit For
                        End If
                    Next
                    'String was not found
                    If i = iCurrentNumbers + 1 Then
                        If iCurrentNumbers = iMaxNumbers Then 'Expand the list
                            iMaxNumbers *= 2
                            ' ReDim Preserve keeps the values and counts already gathered while
                            ' growing both parallel arrays together.
                            ReDim Preserve iNumberStrings(iMaxNumbers)
                            ReDim Preserve iFrequencies(iMaxNumbers)
                        End If
                        'Add new string
                        iCurrentNumbers += 1
                        iNumberStrings(iCurrentNumbers) = iNumber
                        iFrequencies(iCurrentNumbers) = 1
                    End If
                End If
                sLine = swInput.ReadLine
            Loop
            swInput.Close()
        Catch ex As Exception
            ' Any read error shows a message box, and End then terminates the whole application,
            ' so the output file is never written.
            MsgBox("Error " & ex.Message)
            End
        End Try

        'Print out the results
        Dim swOutput As System.IO.StreamWriter = New System.IO.StreamWriter(sTargetFile)
        For i = 1 To iCurrentNumbers
            swOutput.WriteLine(iNumberStrings(i) & vbTab & iFrequencies(i))
        Next
        swOutput.Close()
    End Sub
    ''' <summary>
    ''' Tabulates iNumbers(1..iNumbersCount) by linear search and writes a header plus one line per
    ''' distinct value, in first-seen order, to a newly created or overwritten file. The table is
    ''' sized to iNumbersCount because there can be no more distinct values than inputs.
    ''' </summary>
    Public Sub PrintFrequencyTableOfListOfNumbers(ByRef iNumbers() As Integer, iNumbersCount As Integer, ByRef sTargetFile As String)
        Dim iNumberStrings(iNumbersCount) As Integer
        Dim iFrequencies(iNumbersCount) As Integer
        Dim iCurrentNumbers As Integer
        Dim iNumber As Integer
        Dim i As Integer
        Dim k As Integer

        'Tablulate
        For k = 1 To iNumbersCount
            iNumber = iNumbers(k)
            'Find the string number in the list
            For i = 1 To iCurrentNumbers
                If iNumberStrings(i) = iNumber Then
                    iFrequencies(i) += 1
                    Exit For
                End If
            Next
            'String was not found
            If i = iCurrentNumbers + 1 Then
                'Add new string
                iCurrentNumbers += 1
                iNumberStrings(iCurrentNumbers) = iNumber
                iFrequencies(iCurrentNumbers) = 1
            End If
        Next

        'Print out the results
        Dim swOutput As System.IO.StreamWriter = New System.IO.StreamWriter(sTargetFile)
        swOutput.WriteLine("Number" & vbTab & "Freq")
        For i = 1 To iCurrentNumbers
            swOutput.WriteLine(iNumberStrings(i) & vbTab & iFrequencies(i))
        Next
        swOutput.Close()
    End Sub
    ''' <summary>
    ''' Same tabulation as the file overload, but the rows are written in ascending value order to a
    ''' writer owned by the caller. The writer is left open so the caller can add more output or
    ''' close it.
    ''' </summary>
    Public Sub PrintFrequencyTableOfListOfNumbers(ByRef iNumbers() As Integer, iNumbersCount As Integer, ByRef swOutput As System.IO.StreamWriter)
        Dim iNumberStrings(iNumbersCount) As Integer
        Dim iFrequencies(iNumbersCount) As Integer
        Dim iCurrentNumbers As Integer
        Dim iNumber As Integer
        Dim iIndex() As Integer 'Optional
        Dim i As Integer
        Dim k As Integer

        'Tablulate
        For k = 1 To iNumbersCount
            iNumber = iNumbers(k)
            'Find the string number in the list
            For i = 1 To iCurrentNumbers
                If iNumberStrings(i) = iNumber Then
                    iFrequencies(i) += 1
                    Exit For
                End If
            Next
            'String was not found
            If i = iCurrentNumbers + 1 Then
                'Add new string
                iCurrentNumbers += 1
                iNumberStrings(iCurrentNumbers) = iNumber
                iFrequencies(iCurrentNumbers) = 1
            End If
        Next

        'Print out the results. Sort the numbers
        ReDim iIndex(iCurrentNumbers)
        For i = 1 To iCurrentNumbers
            iIndex(i) = i
        Next
        ' Sorts an index rather than the two parallel arrays, so each value stays paired with its
        ' frequency.
        Sort.QuickSortNumbersViaIndex(iNumberStrings, iIndex, 1, iCurrentNumbers)
        swOutput.WriteLine("Number" & vbTab & "Freq")
        For i = 1 To iCurrentNumbers
            swOutput.WriteLine(iNumberStrings(iIndex(i)) & vbTab & iFrequencies(iIndex(i)))
        Next
    End Sub
    ''' <summary>
    ''' Gives each of iNumber(1..iLastNumber) its ascending rank in fRanks at the same position,
    ''' with tied values sharing their average rank. For 10, 20, 10 the sorted order gives
    ''' positional ranks 1, 3, 2; the two 10s share (1 + 2) / 2, so fRanks = 1.5, 3, 1.5.
    ''' </summary>
    Public Sub RankIntegers(ByRef iNumber() As Integer, iLastNumber As Integer, ByRef fRanks() As Double)
        If iLastNumber < 1 Then Exit Sub
        ' fRanks is reallocated only when it is missing or too short. A ReDim without Preserve
        ' discards any earlier contents, and a large enough array is reused as it is.
        If fRanks Is Nothing OrElse UBound(fRanks) < iLastNumber Then ReDim fRanks(iLastNumber)
        Dim i As Integer
        Dim ii As Integer
        Dim iIndex(iLastNumber) As Integer
        Dim iFirstMatch As Integer
        Dim fRank As Double
        For i = 1 To iLastNumber
            iIndex(i) = i
        Next
        ' The ranking relies on this call leaving iIndex(1..n) in ascending value order, so that
        ' equal values are adjacent.
        Sort.QuickSortNumbersViaIndex(iNumber, iIndex, 1, iLastNumber)
        'First assign ranks
        For i = 1 To iLastNumber
            ' Writes each rank back at the element's original position, not its sorted position.
            fRanks(iIndex(i)) = i
        Next

        'Then amend for Ties
        iFirstMatch = 1
        For i = 2 To iLastNumber
            ' A tie run closes only when a different value appears. Runs of length 1 keep their
            ' positional rank, and longer runs are replaced by the mean of the consecutive ranks
            ' they occupy.
            If iNumber(iIndex(i)) <> iNumber(iIndex(iFirstMatch)) Then
                If i - iFirstMatch > 1 Then
                    fRank = fRanks(iIndex(iFirstMatch))
                    For ii = iFirstMatch + 1 To i - 1
                        fRank += fRanks(iIndex(ii))
                    Next ii
                    fRank /= (i - iFirstMatch)
                    For ii = iFirstMatch To i - 1
                        fRanks(iIndex(ii)) = fRank
                    Next ii
                End If
                iFirstMatch = i
            End If
        Next i
        ' The last run has no following different value to close it, so it is averaged here. Its
        ' length is iLastNumber - iFirstMatch + 1.
        If iLastNumber - iFirstMatch > 0 Then
            fRank = fRanks(iIndex(iFirstMatch))
            For ii = iFirstMatch + 1 To iLastNumber
                fRank += fRanks(iIndex(ii))
            Next ii
            fRank /= (iLastNumber - iFirstMatch + 1)
            For ii = iFirstMatch To iLastNumber
                fRanks(iIndex(ii)) = fRank
            Next ii
        End If
    End Sub
    ''' <summary>
    ''' Long version of RankIntegers, with identical ascending ranking and average ranks for ties.
    ''' </summary>
    Public Sub RankLong(ByRef iNumber() As Long, iLastNumber As Integer, ByRef fRanks() As Double)
        If iLastNumber < 1 Then Exit Sub
        If fRanks Is Nothing OrElse UBound(fRanks) < iLastNumber Then ReDim fRanks(iLastNumber)
        Dim i As Integer
        Dim ii As Integer
        Dim iIndex(iLastNumber) As Integer
        Dim iFirstMatch As Integer
        Dim fRank As Double
        For i = 1 To iLastNumber
            iIndex(i) = i
        Next
        Sort.QuickSortLongViaIndex(iNumber, iIndex, 1, iLastNumber)
        'First assign ranks
        For i = 1 To iLastNumber
            fRanks(iIndex(i)) = i
        Next

        'Then amend for Ties
        iFirstMatch = 1
        For i = 2 To iLastNumber
            If iNumber(iIndex(i)) <> iNumber(iIndex(iFirstMatch)) Then
                If i - iFirstMatch > 1 Then
                    fRank = fRanks(iIndex(iFirstMatch))
                    For ii = iFirstMatch + 1 To i - 1
                        fRank += fRanks(iIndex(ii))
                    Next ii
                    fRank /= (i - iFirstMatch)
                    For ii = iFirstMatch To i - 1
                        fRanks(iIndex(ii)) = fRank
                    Next ii
                End If
                iFirstMatch = i
            End If
        Next i
        If iLastNumber - iFirstMatch > 0 Then
            fRank = fRanks(iIndex(iFirstMatch))
            For ii = iFirstMatch + 1 To iLastNumber
                fRank += fRanks(iIndex(ii))
            Next ii
            fRank /= (iLastNumber - iFirstMatch + 1)
            For ii = iFirstMatch To iLastNumber
                fRanks(iIndex(ii)) = fRank
            Next ii
        End If
    End Sub
    ''' <summary>
    ''' Ranks column iCol2Value over rows 1..iLastCol1Number so that the highest value gets rank 1.
    ''' Cells equal to iMissingValue are left out of the ranking and receive iMissingValue in
    ''' fRanks. For 5, missing, 9 the result is 2, missing, 1. fRanks must already cover these rows
    ''' and this column.
    ''' </summary>
    Public Sub RankDoubleArrayHighest1(ByRef fNumber(,) As Double, iCol2Value As Integer, iLastCol1Number As Integer, ByRef fRanks(,) As Double, iMissingValue As Integer)
        If iLastCol1Number < 1 Then Exit Sub
        Dim fNumberTemp(iLastCol1Number) As Double
        Dim fRanksTemp(iLastCol1Number) As Double
        Dim i As Integer
        Dim iCount As Integer
        For i = 1 To iLastCol1Number
            ' The Double cell is compared exactly with the Integer missing code after the code is
            ' widened to Double.
            If fNumber(i, iCol2Value) <> iMissingValue Then
                iCount += 1
                fNumberTemp(iCount) = fNumber(i, iCol2Value)
            End If
        Next i
        If iCount = 0 Then
            ' With no usable values, every row of the output column is marked missing and no
            ' ranking is attempted.
            For i = 1 To iLastCol1Number
                fRanks(i, iCol2Value) = iMissingValue
            Next i
            Exit Sub
        End If

        'Rank the array free of missing data
        RankDoubleHighest1(fNumberTemp, iCount, fRanksTemp)

        'Transfer ranks back into the source array of double
        iCount = 0
        For i = 1 To iLastCol1Number
            If fNumber(i, iCol2Value) <> iMissingValue Then
                iCount += 1
                fRanks(i, iCol2Value) = fRanksTemp(iCount)
            Else
                fRanks(i, iCol2Value) = iMissingValue
            End If
        Next i
    End Sub
    ''' <summary>
    ''' Averages row iFirstCol across columns iSecondColFirst..iSecondColLast, skipping fMissing.
    ''' When nothing remains it returns fMissing itself, not NaN, so callers test the result against
    ''' the same sentinel.
    ''' </summary>
    Public Function f_MeanFixedCol1(ByRef fArray(,) As Double, iFirstCol As Integer, iSecondColFirst As Integer, iSecondColLast As Integer, fMissing As Double) As Double
        Dim iCount As Integer
        Dim fSum As Double
        Dim i As Integer
        For i = iSecondColFirst To iSecondColLast
            If fArray(iFirstCol, i) <> fMissing Then
                iCount += 1
                fSum += fArray(iFirstCol, i)
            End If
        Next i
        If iCount > 0 Then
            f_MeanFixedCol1 = fSum / iCount
        Else
            f_MeanFixedCol1 = fMissing
        End If
    End Function
    ''' <summary>
    ''' Integer version of f_MeanFixedCol1. The sum is kept in a Long so that many large Integers do
    ''' not overflow before the division, and the empty result is iMissing returned as a Double.
    ''' </summary>
    Public Function f_MeanIntFixedCol1(ByRef iArray(,) As Integer, iFirstCol As Integer, iSecondColFirst As Integer, iSecondColLast As Integer, iMissing As Integer) As Double
        Dim iCount As Integer
        Dim iSum As Long
        Dim i As Integer
        For i = iSecondColFirst To iSecondColLast
            If iArray(iFirstCol, i) <> iMissing Then
                iCount += 1
                iSum += iArray(iFirstCol, i)
            End If
        Next i
        If iCount > 0 Then
            f_MeanIntFixedCol1 = iSum / iCount
        Else
            f_MeanIntFixedCol1 = iMissing
        End If
    End Function
    ''' <summary>
    ''' Averages column iSecondCol down rows iFirstColFirst..iFirstColLast, with the same
    ''' missing-value rule and fMissing result as f_MeanFixedCol1.
    ''' </summary>
    Public Function f_MeanFixedCol2(ByRef fArray(,) As Double, iFirstColFirst As Integer, iFirstColLast As Integer, iSecondCol As Integer, fMissing As Double) As Double
        Dim iCount As Integer
        Dim fSum As Double
        Dim i As Integer
        For i = iFirstColFirst To iFirstColLast
            If fArray(i, iSecondCol) <> fMissing Then
                iCount += 1
                fSum += fArray(i, iSecondCol)
            End If
        Next i
        If iCount > 0 Then
            f_MeanFixedCol2 = fSum / iCount
        Else
            f_MeanFixedCol2 = fMissing
        End If
    End Function
    ''' <summary>
    ''' Descending version of RankDouble: the largest value gets rank 1, and exactly equal values
    ''' share their average rank. RankDoubleArrayHighest1 calls it on its compacted array.
    ''' </summary>
    Public Sub RankDoubleHighest1(ByRef fNumber() As Double, iLastNumber As Integer, ByRef fRanks() As Double)
        If iLastNumber < 1 Then Exit Sub
        If fRanks Is Nothing OrElse UBound(fRanks) < iLastNumber Then ReDim fRanks(iLastNumber)
        Dim i As Integer
        Dim ii As Integer
        Dim iIndex(iLastNumber) As Integer
        Dim iFirstMatch As Integer
        Dim fRank As Double
        For i = 1 To iLastNumber
            iIndex(i) = i
        Next
        ' The descending sort is what makes the highest value come first; the tie handling after
        ' it is the same as in the ascending routines.
        Sort.QuickSortDoubleViaIndexDescending(fNumber, iIndex, 1, iLastNumber)
        'First assign ranks
        For i = 1 To iLastNumber
            fRanks(iIndex(i)) = i
        Next

        'Then amend for Ties
        iFirstMatch = 1
        For i = 2 To iLastNumber
            If fNumber(iIndex(i)) <> fNumber(iIndex(iFirstMatch)) Then
                If i - iFirstMatch > 1 Then
                    fRank = fRanks(iIndex(iFirstMatch))
                    For ii = iFirstMatch + 1 To i - 1
                        fRank += fRanks(iIndex(ii))
                    Next ii
                    fRank /= (i - iFirstMatch)
                    For ii = iFirstMatch To i - 1
                        fRanks(iIndex(ii)) = fRank
                    Next ii
                End If
                iFirstMatch = i
            End If
        Next i
        If iLastNumber - iFirstMatch > 0 Then
            fRank = fRanks(iIndex(iFirstMatch))
            For ii = iFirstMatch + 1 To iLastNumber
                fRank += fRanks(iIndex(ii))
            Next ii
            fRank /= (iLastNumber - iFirstMatch + 1)
            For ii = iFirstMatch To iLastNumber
                fRanks(iIndex(ii)) = fRank
            Next ii
        End If
    End Sub
    ''' <summary>
    ''' Ascending ranking of Doubles with average ranks for ties. Ties are detected by exact
    ''' equality, so values that differ only by rounding get distinct ranks.
    ''' </summary>
    Public Sub RankDouble(ByRef fNumber() As Double, iLastNumber As Integer, ByRef fRanks() As Double)
        If iLastNumber < 1 Then Exit Sub
        If fRanks Is Nothing OrElse UBound(fRanks) < iLastNumber Then ReDim fRanks(iLastNumber)
        Dim i As Integer
        Dim ii As Integer
        Dim iIndex(iLastNumber) As Integer
        Dim iFirstMatch As Integer
        Dim fRank As Double
        For i = 1 To iLastNumber
            iIndex(i) = i
        Next
        Sort.QuickSortDoubleViaIndex(fNumber, iIndex, 1, iLastNumber)
        'First assign ranks
        For i = 1 To iLastNumber
            fRanks(iIndex(i)) = i
        Next

        'Then amend for Ties
        iFirstMatch = 1
        For i = 2 To iLastNumber
            If fNumber(iIndex(i)) <> fNumber(iIndex(iFirstMatch)) Then
                If i - iFirstMatch > 1 Then
                    fRank = fRanks(iIndex(iFirstMatch))
                    For ii = iFirstMatch + 1 To i - 1
                        fRank += fRanks(iIndex(ii))
                    Next ii
                    fRank /= (i - iFirstMatch)
                    For ii = iFirstMatch To i - 1
                        fRanks(iIndex(ii)) = fRank
                    Next ii
                End If
                iFirstMatch = i
            End If
        Next i
        If iLastNumber - iFirstMatch > 0 Then
            fRank = fRanks(iIndex(iFirstMatch))
            For ii = iFirstMatch + 1 To iLastNumber
                fRank += fRanks(iIndex(ii))
            Next ii
            fRank /= (iLastNumber - iFirstMatch + 1)
            For ii = iFirstMatch To iLastNumber
                fRanks(iIndex(ii)) = fRank
            Next ii
        End If
    End Sub
#End Region
#Region "Medians"
    ''' <summary>
    ''' Scales the rank of the element at position iNumberToRank (a position, not a value) onto 0..1
    ''' as (rank - 1) / (n - 1). With n = 5, rank 3 gives 0.5, and a tied rank of 1.5 gives 0.125.
    ''' </summary>
    Public Function f_FractionalRank(ByRef iNumber() As Integer, iLastNumber As Integer, iNumberToRank As Integer) As Double
        ' A single element would make n - 1 zero, so it is placed in the middle instead.
        If iLastNumber = 1 Then Return 0.5

        Dim fRanks(iLastNumber) As Double
        RankIntegers(iNumber, iLastNumber, fRanks)
        Return (fRanks(iNumberToRank) - 1) / (iLastNumber - 1)
    End Function
    ''' <summary>
    ''' Median of iUnsortedNumbers(1..iTotalNumbers), reading through a sorted index. A count of 0
    ''' returns -1 and the result is a Single.
    ''' </summary>
    Public Function f_Median(ByRef iUnsortedNumbers() As Integer, iTotalNumbers As Integer) As Single
        Dim i As Integer
        Dim fNumber As Single
        If iTotalNumbers = 0 Then Return -1
        Dim iIndex(iTotalNumbers) As Integer

        For i = 1 To iTotalNumbers
            iIndex(i) = i
        Next i
        Sort.QuickSortNumbersViaIndex(iUnsortedNumbers, iIndex, 1, iTotalNumbers)
        ' (n + 1) / 2 is the middle position. For n = 5 it is 3, an integer, so element 3 is
        ' taken. For n = 4 it is 2.5, so elements 2 and 3 are averaged.
        fNumber = (iTotalNumbers + 1) / 2
        If fNumber = Int(fNumber) Then
            'Odd total count, pick index at the midpoint
            f_Median = iUnsortedNumbers(iIndex(Int(fNumber)))
        Else
            'Even total count
            f_Median = (iUnsortedNumbers(iIndex(Int(fNumber))) + iUnsortedNumbers(iIndex(Int(fNumber) + 1))) / 2
        End If
    End Function
    ''' <summary>
    ''' Double overload of f_Median. It returns 0 rather than -1 for a count of zero or less, and
    ''' uses the same midpoint rule.
    ''' </summary>
    Public Function f_Median(ByRef fUnsortedNumbers() As Double, iTotalNumbers As Integer) As Double
        Dim i As Integer
        Dim fNumber As Single
        If iTotalNumbers <= 0 Then Return 0
        Dim iIndex(iTotalNumbers) As Integer
        For i = 1 To iTotalNumbers
            iIndex(i) = i
        Next i
        Sort.QuickSortDoubleViaIndex(fUnsortedNumbers, iIndex, 1, iTotalNumbers)
        fNumber = (iTotalNumbers + 1) / 2
        If fNumber = Int(fNumber) Then
            'Odd total count, pick index at the midpoint
            f_Median = fUnsortedNumbers(iIndex(Int(fNumber)))
        Else
            'Even total count
            f_Median = (fUnsortedNumbers(iIndex(Int(fNumber))) + fUnsortedNumbers(iIndex(Int(fNumber) + 1))) / 2
        End If
    End Function
#End Region 'Medians
#Region "Tabulate Confidence Intervals"
    ''' <summary>
    ''' Collects the entries whose bSelected flag is True, or False when bInvert is set, then
    ''' returns their mean, sample standard deviation and the bounds mean ± T·SD/√n. For example, n
    ''' = 4, mean 10 and SD 2 give a standard error of 1 and bounds of 10 ± T.
    ''' </summary>
    Public Sub ConfidenceIntervalSelected(ByRef fData1() As Double, ByRef bSelected() As Boolean, iSampleN1 As Integer, bInvert As Boolean, ByRef fMean As Double, ByRef fSD As Double, ByRef fLower95 As Double, ByRef fUpper95 As Double)
        ' The buffer holds every input point plus one, so it is large enough for any selection.
        ' Selected points are packed from index 1.
        Dim fDataPoints(iSampleN1 + 1) As Double
        Dim iSelectedDataPointsN As Integer
        Dim i As Integer
        Dim T As Double

        If bInvert Then
            For i = 1 To iSampleN1
                If Not bSelected(i) Then
                    iSelectedDataPointsN += 1
                    fDataPoints(iSelectedDataPointsN) = fData1(i)
                End If
            Next
        Else
            For i = 1 To iSampleN1
                If bSelected(i) Then
                    iSelectedDataPointsN += 1
                    fDataPoints(iSelectedDataPointsN) = fData1(i)
                End If
            Next
        End If

        ' The mean must be computed first because the standard deviation call takes it as an
        ' input.
        fMean = f_SampleMean(fDataPoints, 1, iSelectedDataPointsN)
        fSD = f_SampleStandardDeviation(fDataPoints, fMean, 1, iSelectedDataPointsN)
        ' f_TTabulated is given n - 1 degrees of freedom and 0.05; the value it returns scales the
        ' standard error into the bounds below.
        T = f_TTabulated(iSelectedDataPointsN - 1, 0.05)
        fLower95 = fMean - T * fSD / Math.Sqrt(iSelectedDataPointsN)
        fUpper95 = fMean + T * fSD / Math.Sqrt(iSelectedDataPointsN)
    End Sub
    ''' <summary>
    ''' Same interval calculation as ConfidenceIntervalSelected, but a point is chosen when its
    ''' iSelector entry equals iSelectorValue, so one selector column can split the data into
    ''' groups.
    ''' </summary>
    Public Sub ConfidenceIntervalSelectedValueInColumn(ByRef fData1() As Double, iDataPoints As Integer, ByRef iSelector() As Integer, iSelectorValue As Integer, ByRef fMean As Double, ByRef fSD As Double, ByRef fLower95 As Double, ByRef fUpper95 As Double)
        Dim fDataPoints(iDataPoints + 1) As Double
        Dim iSelectedDataPointsN As Integer
        Dim i As Integer
        Dim T As Double

        For i = 1 To iDataPoints
            If iSelector(i) = iSelectorValue Then
                iSelectedDataPointsN += 1
                fDataPoints(iSelectedDataPointsN) = fData1(i)
            End If
        Next

        fMean = f_SampleMean(fDataPoints, 1, iSelectedDataPointsN)
        fSD = f_SampleStandardDeviation(fDataPoints, fMean, 1, iSelectedDataPointsN)
        T = f_TTabulated(iSelectedDataPointsN - 1, 0.05)
        fLower95 = fMean - T * fSD / Math.Sqrt(iSelectedDataPointsN)
        fUpper95 = fMean + T * fSD / Math.Sqrt(iSelectedDataPointsN)
    End Sub
    ''' <summary>
    ''' Integer-data version of ConfidenceIntervalSelectedValueInColumn. The chosen points are
    ''' widened into a Double buffer before the same mean, standard deviation and t-bound steps.
    ''' </summary>
    Public Sub ConfidenceIntervalSelectedValueInColumnInt(ByRef iData1() As Integer, iDataPoints As Integer, ByRef iSelector() As Integer, iSelectorValue As Integer, ByRef fMean As Double, ByRef fSD As Double, ByRef fLower95 As Double, ByRef fUpper95 As Double)
        Dim fDataPoints(iDataPoints + 1) As Double
        Dim iSelectedDataPointsN As Integer
        Dim i As Integer
        Dim T As Double

        For i = 1 To iDataPoints
            If iSelector(i) = iSelectorValue Then
                iSelectedDataPointsN += 1
                fDataPoints(iSelectedDataPointsN) = iData1(i)
            End If
        Next

        fMean = f_SampleMean(fDataPoints, 1, iSelectedDataPointsN)
        fSD = f_SampleStandardDeviation(fDataPoints, fMean, 1, iSelectedDataPointsN)
        T = f_TTabulated(iSelectedDataPointsN - 1, 0.05)
        fLower95 = fMean - T * fSD / Math.Sqrt(iSelectedDataPointsN)
        fUpper95 = fMean + T * fSD / Math.Sqrt(iSelectedDataPointsN)
    End Sub
#End Region
End Module
