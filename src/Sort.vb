' Sorts arrays in place with recursive quicksorts over an inclusive range l..r. Each sort either
' moves the keys themselves, with parallel arrays swapped alongside, or permutes an Integer index
' array so the data stays put and is read through the index. Binary searches look values up in a
' sorted array or through a sorted index and return the position or -1. File routines load
' tab-delimited lines into parallel arrays from slot 1, seed an identity index, sort it and write
' the lines in index order after any header. Files too large for memory are split into value
' ranges of one column and reread once per range.
Option Strict Off
Option Explicit On
Module Sort
    ''' <summary>
    ''' Sorts iArray(l..r) ascending in place. The pivot is the value at the middle position. The
    ''' left scan stops on the first value not below the pivot and the right scan on the first value
    ''' not above it; those two are swapped and both cursors step on until they cross. Then every
    ''' value in l..j is &lt;= p and every value in i..r is &gt;= p, and each side is sorted
    ''' recursively. Equal values may end in any order. Example: 5, 1, 4, 2 at 1..4 gives pivot 1
    ''' and one swap to 1, 5, 4, 2; then j = 1 and i = 2, so only 2..4 is sorted further.
    ''' </summary>
    Public Sub QuickSortIntegers(ByRef iArray() As Integer, ByRef l As Integer, ByRef r As Integer)

        Dim p As Integer
        Dim iTemp As Integer
        ' ... Partition
        Dim i As Integer
        Dim j As Integer

        i = l
        j = r
        ' (l + r) / 2 is a Double division, and with Option Strict Off the result is rounded to
        ' the nearest Integer, halves going to the even number. So l = 1, r = 4 gives 2.5, index
        ' 2, and l = 2, r = 5 gives 3.5, index 4. When l <= r the index always lies within l..r.
        p = iArray((l + r) / 2)
        ' The loop ends once the cursors cross. Each round either crosses them or moves both by
        ' one, so it always terminates.
        Do Until i > j
            ' The i >= r test keeps the scan inside the range when no value from i upward reaches
            ' the pivot. Or evaluates both operands, and iArray(i) is still a valid element
            ' because i never passes r.
            Do Until iArray(i) >= p Or i >= r
                i = i + 1
            Loop

            ' This mirrors the left scan: j moves down past values above the pivot and stops at l
            ' at the latest.
            Do Until p >= iArray(j) Or j <= l
                j = j - 1
            Loop

            ' When i = j, a swap would only exchange a value with itself, so it is skipped.
            If i < j Then
                iTemp = iArray(i)
                iArray(i) = iArray(j)
                iArray(j) = iTemp
            End If

            ' Stepping both cursors past the pair just handled guarantees progress. Without this
            ' step, two values equal to the pivot would stop both scans on the same positions
            ' again and again.
            If i <= j Then
                i = i + 1
                j = j - 1
            End If
        Loop

        ' ... Recursion
        If l < j Then
            ' l and r are ByRef parameters but are only read, so handing this call's own cursors j
            ' and i to the recursive calls leaves them unchanged.
            QuickSortIntegers(iArray, l, j)
        End If

        If i < r Then
            QuickSortIntegers(iArray, i, r)
        End If
    End Sub
    ''' <summary>
    ''' Uses the same partition and recursion as QuickSortIntegers, for Long values. Only the
    ''' element and pivot types are wider; the cursors stay Integer, so positions are limited to the
    ''' Integer range.
    ''' </summary>
    Public Sub QuickSortInt64(ByRef iArray() As Long, ByRef l As Integer, ByRef r As Integer)

        Dim p As Long
        Dim iTemp As Long
        ' ... Partition
        Dim i As Integer
        Dim j As Integer

        i = l
        j = r
        ' The pivot value is copied into p before any swap, so later moves of the middle element
        ' do not change what the scans compare against.
        p = iArray((l + r) / 2)
        Do Until i > j
            Do Until iArray(i) >= p Or i >= r
                i = i + 1
            Loop

            Do Until p >= iArray(j) Or j <= l
                j = j - 1
            Loop

            If i < j Then
                iTemp = iArray(i)
                iArray(i) = iArray(j)
                iArray(j) = iTemp
            End If

            If i <= j Then
                i = i + 1
                j = j - 1
            End If
        Loop

        ' ... Recursion
        If l < j Then
            QuickSortInt64(iArray, l, j)
        End If

        If i < r Then
            QuickSortInt64(iArray, i, r)
        End If
    End Sub
    ''' <summary>
    ''' Sorts the entries iArray(l..r, iCol) ascending, moving down the first dimension while the
    ''' second index stays fixed. Only the cells of column iCol are swapped; the other columns of
    ''' those rows stay where they were, so rows are not kept together.
    ''' </summary>
    Public Sub QuickSortInt64InMatrixCol(ByRef iArray(,) As Long, ByRef iCol As Integer, ByRef l As Integer, ByRef r As Integer)

        Dim p As Long
        Dim iTemp As Long
        ' ... Partition
        Dim i As Integer
        Dim j As Integer

        i = l
        j = r
        ' The pivot comes from the middle row of the range in column iCol, with the same
        ' half-to-even rounding as in QuickSortIntegers.
        p = iArray((l + r) / 2, iCol)
        Do Until i > j
            Do Until iArray(i, iCol) >= p Or i >= r
                i = i + 1
            Loop

            Do Until p >= iArray(j, iCol) Or j <= l
                j = j - 1
            Loop

            If i < j Then
                iTemp = iArray(i, iCol)
                iArray(i, iCol) = iArray(j, iCol)
                iArray(j, iCol) = iTemp
            End If

            If i <= j Then
                i = i + 1
                j = j - 1
            End If
        Loop

        ' ... Recursion
        If l < j Then
            QuickSortInt64InMatrixCol(iArray, iCol, l, j)
        End If

        If i < r Then
            QuickSortInt64InMatrixCol(iArray, iCol, i, r)
        End If
    End Sub
    ''' <summary>
    ''' This is the Integer twin of QuickSortInt64InMatrixCol and swaps only single cells. For rows
    ''' 1..3 holding 9, 2, 5 in column iCol, that column becomes 2, 5, 9 while every other column
    ''' keeps its values.
    ''' </summary>
    Public Sub QuickSortIntegersInMatrixColumn(ByRef iArray(,) As Integer, ByRef iCol As Integer, ByRef l As Integer, ByRef r As Integer)

        Dim p As Integer
        Dim iTemp As Integer
        ' ... Partition
        Dim i As Integer
        Dim j As Integer

        i = l
        j = r
        p = iArray((l + r) / 2, iCol)
        Do Until i > j
            Do Until iArray(i, iCol) >= p Or i >= r
                i = i + 1
            Loop

            Do Until p >= iArray(j, iCol) Or j <= l
                j = j - 1
            Loop

            If i < j Then
                iTemp = iArray(i, iCol)
                iArray(i, iCol) = iArray(j, iCol)
                iArray(j, iCol) = iTemp
            End If

            If i <= j Then
                i = i + 1
                j = j - 1
            End If
        Loop

        ' ... Recursion
        If l < j Then
            QuickSortIntegersInMatrixColumn(iArray, iCol, l, j)
        End If

        If i < r Then
            QuickSortIntegersInMatrixColumn(iArray, iCol, i, r)
        End If
    End Sub
    ''' <summary>
    ''' Sorts the entries iArray(iRow, l..r) along the second dimension, leaving all other rows
    ''' untouched. Here l and r are column positions, not row numbers.
    ''' </summary>
    Public Sub QuickSortIntegersInMatrixRow(ByRef iArray(,) As Integer, ByRef iRow As Integer, ByRef l As Integer, ByRef r As Integer)

        Dim p As Integer
        Dim iTemp As Integer
        ' ... Partition
        Dim i As Integer
        Dim j As Integer

        i = l
        j = r
        ' The pivot comes from the middle column of the range within row iRow.
        p = iArray(iRow, (l + r) / 2)
        Do Until i > j
            Do Until iArray(iRow, i) >= p Or i >= r
                i = i + 1
            Loop

            Do Until p >= iArray(iRow, j) Or j <= l
                j = j - 1
            Loop

            If i < j Then
                iTemp = iArray(iRow, i)
                iArray(iRow, i) = iArray(iRow, j)
                iArray(iRow, j) = iTemp
            End If

            If i <= j Then
                i = i + 1
                j = j - 1
            End If
        Loop

        ' ... Recursion
        If l < j Then
            QuickSortIntegersInMatrixRow(iArray, iRow, l, j)
        End If

        If i < r Then
            QuickSortIntegersInMatrixRow(iArray, iRow, i, r)
        End If
    End Sub
    ''' <summary>
    ''' This is the Long counterpart of QuickSortIntegersInMatrixRow. iRow stays fixed and only its
    ''' cells l..r are reordered.
    ''' </summary>
    Public Sub QuickSortInt64InMatrixRow(ByRef iArray(,) As Long, ByRef iRow As Integer, ByRef l As Integer, ByRef r As Integer)

        Dim p As Long
        Dim iTemp As Long
        ' ... Partition
        Dim i As Integer
        Dim j As Integer

        i = l
        j = r
        p = iArray(iRow, (l + r) / 2)
        Do Until i > j
            Do Until iArray(iRow, i) >= p Or i >= r
                i = i + 1
            Loop

            Do Until p >= iArray(iRow, j) Or j <= l
                j = j - 1
            Loop

            If i < j Then
                iTemp = iArray(iRow, i)
                iArray(iRow, i) = iArray(iRow, j)
                iArray(iRow, j) = iTemp
            End If

            If i <= j Then
                i = i + 1
                j = j - 1
            End If
        Loop

        ' ... Recursion
        If l < j Then
            QuickSortInt64InMatrixRow(iArray, iRow, l, j)
        End If

        If i < r Then
            QuickSortInt64InMatrixRow(iArray, iRow, i, r)
        End If
    End Sub
    ''' <summary>
    ''' Sorts fArray(l..r) ascending with the same scan-and-swap scheme as QuickSortIntegers. A NaN
    ''' never satisfies the &gt;= tests, so the scans pass over it and stop only at the range
    ''' bounds.
    ''' </summary>
    Public Sub QuickSortDouble(ByRef fArray() As Double, ByRef l As Integer, ByRef r As Integer)

        Dim p As Double
        Dim fTemp As Double
        ' ... Partition
        Dim i As Integer
        Dim j As Integer

        i = l
        j = r
        p = fArray((l + r) / 2)
        Do Until i > j
            Do Until fArray(i) >= p Or i >= r
                i = i + 1
            Loop

            Do Until p >= fArray(j) Or j <= l
                j = j - 1
            Loop

            If i < j Then
                fTemp = fArray(i)
                fArray(i) = fArray(j)
                fArray(j) = fTemp
            End If

            If i <= j Then
                i = i + 1
                j = j - 1
            End If
        Loop

        ' ... Recursion
        If l < j Then
            QuickSortDouble(fArray, l, j)
        End If

        If i < r Then
            QuickSortDouble(fArray, i, r)
        End If
    End Sub
    ''' <summary>
    ''' Sorts sArray(l..r) ascending using StrComp, so the order follows vbCompareType.
    ''' CompareMethod.Binary compares character codes, putting "Zebra" before "apple";
    ''' CompareMethod.Text ignores case. The left scan stops when the value is not less than the
    ''' pivot, and the right scan stops when the pivot is not less than the value. The compare mode
    ''' is passed to both recursive calls, so the whole range is sorted under one ordering.
    ''' </summary>
    Public Sub QuickSortStrings(ByRef sArray() As String, ByRef l As Integer, ByRef r As Integer, Optional ByRef vbCompareType As Integer = CompareMethod.Binary)

        Dim p As String
        Dim sTemp As String
        Dim i As Integer
        Dim j As Integer

        i = l
        j = r
        p = sArray((l + r) / 2)
        Do Until i > j
            Do Until StrComp(sArray(i), p, vbCompareType) <> -1 Or i >= r
                i = i + 1
            Loop

            Do Until Not StrComp(p, sArray(j), vbCompareType) = -1 Or j <= l
                j = j - 1
            Loop

            If i < j Then
                sTemp = sArray(i)
                sArray(i) = sArray(j)
                sArray(j) = sTemp
            End If

            If i <= j Then
                i = i + 1
                j = j - 1
            End If
        Loop

        ' ... Recursion
        If l < j Then
            QuickSortStrings(sArray, l, j, vbCompareType)
        End If

        If i < r Then
            QuickSortStrings(sArray, i, r, vbCompareType)
        End If
    End Sub
    ''' <summary>
    ''' Sorts sArray(l..r) ascending and applies every swap to iArray too, so iArray(k) keeps
    ''' belonging to sArray(k); both arrays must cover l..r. StrComp is called without a compare
    ''' argument, so the file's Option Compare setting decides the order.
    ''' </summary>
    Public Sub QuickSortStringsWithNumbers(ByRef sArray() As String, ByRef iArray() As Integer, ByRef l As Integer, ByRef r As Integer)
        Dim p As String
        Dim sTemp As String
        Dim iTemp As Integer

        Dim i As Integer
        Dim j As Integer

        i = l
        j = r
        p = sArray((l + r) / 2)
        Do Until i > j
            Do Until StrComp(sArray(i), p) <> -1 Or i >= r
                i = i + 1
            Loop

            Do Until StrComp(p, sArray(j)) <> -1 Or j <= l
                j = j - 1
            Loop

            ' The string and its number are exchanged together. Swapping only one of them would
            ' detach the numbers from their strings.
            If i < j Then
                sTemp = sArray(i)
                iTemp = iArray(i)
                sArray(i) = sArray(j)
                iArray(i) = iArray(j)
                sArray(j) = sTemp
                iArray(j) = iTemp
            End If

            If i <= j Then
                i = i + 1
                j = j - 1
            End If
        Loop

        ' ... Recursion
        If l < j Then
            QuickSortStringsWithNumbers(sArray, iArray, l, j)
        End If

        If i < r Then
            QuickSortStringsWithNumbers(sArray, iArray, i, r)
        End If
    End Sub
    ''' <summary>
    ''' Sorts the index rather than the strings. Afterwards sArray(iIndexArray(l)),
    ''' sArray(iIndexArray(l + 1)) and so on are ascending, while sArray itself is untouched.
    ''' iIndexArray(l..r) must hold valid positions of sArray, normally l..r beforehand. Example:
    ''' sArray(1..3) = "pear", "apple", "fig" with index 1, 2, 3 ends with index 2, 3, 1.
    ''' </summary>
    Public Sub QuickSortStringsViaIndex(ByRef sArray() As String, ByRef iIndexArray() As Integer, ByRef l As Integer, ByRef r As Integer)
        Dim p As String
        Dim iTemp As Integer
        Dim i As Integer
        Dim j As Integer

        i = l
        j = r
        ' The pivot is looked up through the index at the middle slot, so it is a data value, not
        ' a position.
        p = sArray(iIndexArray((l + r) / 2))
        Do Until i > j
            Do Until StrComp(sArray(iIndexArray(i)), p) <> -1 Or i >= r
                i = i + 1
            Loop

            Do Until StrComp(p, sArray(iIndexArray(j))) <> -1 Or j <= l
                j = j - 1
            Loop

            If i < j Then
                iTemp = iIndexArray(i)
                iIndexArray(i) = iIndexArray(j)
                iIndexArray(j) = iTemp
            End If

            If i <= j Then
                i = i + 1
                j = j - 1
            End If
        Loop

        ' ... Recursion
        If l < j Then
            QuickSortStringsViaIndex(sArray, iIndexArray, l, j)
        End If

        If i < r Then
            QuickSortStringsViaIndex(sArray, iIndexArray, i, r)
        End If
    End Sub
    ''' <summary>
    ''' The key here is iArray; sArray only travels with it. The scans are reversed compared with
    ''' the ascending sorts: the left cursor skips values above the pivot and the right one skips
    ''' values below it. So iArray(l..r) ends in descending order, for example 3, 8, 5 becomes 8, 5,
    ''' 3, with the strings moved alongside.
    ''' </summary>
    Public Sub QuickSortNumbersWithStrings(ByRef sArray() As String, ByRef iArray() As Integer, ByRef l As Integer, ByRef r As Integer)

        Dim p As Integer
        Dim sTemp As String
        Dim iTemp As Integer

        Dim i As Integer
        Dim j As Integer

        i = l
        j = r
        p = iArray((l + r) / 2)

        Do Until i > j
            ' The left side collects the larger values: i moves on while iArray(i) is greater than
            ' p.
            Do Until iArray(i) <= p Or i >= r
                i = i + 1
            Loop

            Do Until p <= iArray(j) Or j <= l
                j = j - 1
            Loop

            If i < j Then
                sTemp = sArray(i)
                iTemp = iArray(i)
                sArray(i) = sArray(j)
                iArray(i) = iArray(j)
                sArray(j) = sTemp
                iArray(j) = iTemp
            End If

            If i <= j Then
                i = i + 1
                j = j - 1
            End If
        Loop

        ' ... Recursion
        If l < j Then
            QuickSortNumbersWithStrings(sArray, iArray, l, j)
        End If

        If i < r Then
            QuickSortNumbersWithStrings(sArray, iArray, i, r)
        End If
    End Sub
    ''' <summary>
    ''' Sorts rows l..r of three parallel arrays ascending by the tuple (main, second, third) and
    ''' moves all three together. A row counts as smaller when its main value is lower, or main is
    ''' equal and second is lower, or both are equal and third is lower. Example: (2,1,9), (1,5,0),
    ''' (2,1,3) become (1,5,0), (2,1,3), (2,1,9). Rows equal in all three keys stop both scans and
    ''' are simply exchanged.
    ''' </summary>
    Public Sub QuickSortIntegersWith2Integers(ByRef iMainArray() As Integer, ByRef iSecondArray() As Integer, ByRef iThirdArray() As Integer, ByRef l As Integer, ByRef r As Integer)
        Dim p As Integer
        Dim q As Integer
        Dim g As Integer

        Dim iTemp As Integer
        Dim iSecondTemp As Integer
        Dim iThirdTemp As Integer

        Dim i As Integer
        Dim j As Integer


        ' ... Partition

        i = l
        j = r
        ' All three pivot parts are read before the loop starts, because swaps may move the middle
        ' row's values elsewhere.
        q = iMainArray((l + r) / 2)
        p = iSecondArray((l + r) / 2)
        g = iThirdArray((l + r) / 2)
        Do Until i > j
            ' OrElse and AndAlso short-circuit, so a tie-break term is evaluated only when the
            ' earlier keys are equal. The whole test is combined with i < r, which keeps the scan
            ' inside the range.
            Do While (iMainArray(i) < q OrElse (iMainArray(i) = q AndAlso iSecondArray(i) < p) OrElse (iMainArray(i) = q AndAlso iSecondArray(i) = p AndAlso iThirdArray(i) < g)) And i < r
                i = i + 1
            Loop

            Do While (iMainArray(j) > q OrElse (iMainArray(j) = q AndAlso iSecondArray(j) > p) OrElse (iMainArray(j) = q AndAlso iSecondArray(j) = p AndAlso iThirdArray(j) > g)) And j > l
                j = j - 1
            Loop

            If i < j Then
                iThirdTemp = iThirdArray(i)
                iSecondTemp = iSecondArray(i)
                iTemp = iMainArray(i)
                iThirdArray(i) = iThirdArray(j)
                iSecondArray(i) = iSecondArray(j)
                iMainArray(i) = iMainArray(j)
                iThirdArray(j) = iThirdTemp
                iSecondArray(j) = iSecondTemp
                iMainArray(j) = iTemp
            End If

            If i <= j Then
                i = i + 1
                j = j - 1
            End If
        Loop

        ' ... Recursion
        If l < j Then
            QuickSortIntegersWith2Integers(iMainArray, iSecondArray, iThirdArray, l, j)
        End If

        If i < r Then
            QuickSortIntegersWith2Integers(iMainArray, iSecondArray, iThirdArray, i, r)
        End If

    End Sub
    ''' <summary>
    ''' Sorts rows l..r ascending by iMainArray and, within equal main values, by iSecondArray; both
    ''' arrays are swapped together. When iSecondArray holds each row's original position, as in
    ''' PrintStringFrequencyArrayLargestFirst and MakeRandomOrderedListOfNumbers, the pair acts as a
    ''' tie-break on position.
    ''' </summary>
    Public Sub QuickSortNumbersWithNumbers(ByRef iMainArray() As Integer, ByRef iSecondArray() As Integer, ByRef l As Integer, ByRef r As Integer)
        Dim p As Integer
        Dim q As Integer
        Dim iTemp As Integer
        Dim iSecondTemp As Integer

        Dim i As Integer
        Dim j As Integer


        ' ... Partition

        i = l
        j = r
        q = iMainArray((l + r) / 2)
        p = iSecondArray((l + r) / 2)
        Do Until i > j
            ' And and Or evaluate every operand here. Each index used is i, which stays within
            ' l..r, so the extra evaluation costs only time.
            Do While (iMainArray(i) < q Or (iMainArray(i) = q And iSecondArray(i) < p)) And i < r
                i = i + 1
            Loop

            Do While (iMainArray(j) > q Or (iMainArray(j) = q And iSecondArray(j) > p)) And j > l
                j = j - 1
            Loop

            If i < j Then
                iSecondTemp = iSecondArray(i)
                iTemp = iMainArray(i)
                iSecondArray(i) = iSecondArray(j)
                iMainArray(i) = iMainArray(j)
                iSecondArray(j) = iSecondTemp
                iMainArray(j) = iTemp
            End If

            If i <= j Then
                i = i + 1
                j = j - 1
            End If
        Loop

        ' ... Recursion
        If l < j Then
            QuickSortNumbersWithNumbers(iMainArray, iSecondArray, l, j)
        End If

        If i < r Then
            QuickSortNumbersWithNumbers(iMainArray, iSecondArray, i, r)
        End If

    End Sub
    ''' <summary>
    ''' Uses the same two-key ordering on (iMainArray, iSecondArray) as QuickSortNumbersWithNumbers.
    ''' iThirdArray is carried along as a payload and takes no part in comparisons, so rows with
    ''' equal first two keys keep their third values in no particular order.
    ''' </summary>
    Public Sub QuickSort2IntegersWithIntegers(ByRef iMainArray() As Integer, ByRef iSecondArray() As Integer, ByRef iThirdArray() As Integer, ByRef l As Integer, ByRef r As Integer)
        Dim p As Integer
        Dim q As Integer

        Dim iTemp As Integer
        Dim iSecondTemp As Integer
        Dim iThirdTemp As Integer

        Dim i As Integer
        Dim j As Integer


        ' ... Partition

        i = l
        j = r
        q = iMainArray((l + r) / 2)
        p = iSecondArray((l + r) / 2)
        Do Until i > j
            Do While (iMainArray(i) < q Or (iMainArray(i) = q And iSecondArray(i) < p)) And i < r
                i = i + 1
            Loop

            Do While (iMainArray(j) > q Or (iMainArray(j) = q And iSecondArray(j) > p)) And j > l
                j = j - 1
            Loop

            If i < j Then
                iThirdTemp = iThirdArray(i)
                iSecondTemp = iSecondArray(i)
                iTemp = iMainArray(i)
                iThirdArray(i) = iThirdArray(j)
                iSecondArray(i) = iSecondArray(j)
                iMainArray(i) = iMainArray(j)
                iThirdArray(j) = iThirdTemp
                iSecondArray(j) = iSecondTemp
                iMainArray(j) = iTemp
            End If

            If i <= j Then
                i = i + 1
                j = j - 1
            End If
        Loop

        ' ... Recursion
        If l < j Then
            QuickSort2IntegersWithIntegers(iMainArray, iSecondArray, iThirdArray, l, j)
        End If

        If i < r Then
            QuickSort2IntegersWithIntegers(iMainArray, iSecondArray, iThirdArray, i, r)
        End If

    End Sub
    ''' <summary>
    ''' Two-key Integer sort like QuickSort2IntegersWithIntegers, with the Double array fThirdArray
    ''' swapped alongside each row.
    ''' </summary>
    Public Sub QuickSort2IntegersWithDouble(ByRef iMainArray() As Integer, ByRef iSecondArray() As Integer, ByRef fThirdArray() As Double, ByRef l As Integer, ByRef r As Integer)
        Dim p As Integer
        Dim q As Integer
        Dim iTemp As Integer
        Dim iSecondTemp As Integer
        Dim fThirdTemp As Double

        Dim i As Integer
        Dim j As Integer


        ' ... Partition

        i = l
        j = r
        q = iMainArray((l + r) / 2)
        p = iSecondArray((l + r) / 2)
        Do Until i > j
            Do While (iMainArray(i) < q Or (iMainArray(i) = q And iSecondArray(i) < p)) And i < r
                i = i + 1
            Loop

            Do While (iMainArray(j) > q Or (iMainArray(j) = q And iSecondArray(j) > p)) And j > l
                j = j - 1
            Loop

            If i < j Then
                fThirdTemp = fThirdArray(i)
                iSecondTemp = iSecondArray(i)
                iTemp = iMainArray(i)
                fThirdArray(i) = fThirdArray(j)
                iSecondArray(i) = iSecondArray(j)
                iMainArray(i) = iMainArray(j)
                fThirdArray(j) = fThirdTemp
                iSecondArray(j) = iSecondTemp
                iMainArray(j) = iTemp
            End If

            If i <= j Then
                i = i + 1
                j = j - 1
            End If
        Loop

        ' ... Recursion
        If l < j Then
            QuickSort2IntegersWithDouble(iMainArray, iSecondArray, fThirdArray, l, j)
        End If

        If i < r Then
            QuickSort2IntegersWithDouble(iMainArray, iSecondArray, fThirdArray, i, r)
        End If

    End Sub
    ''' <summary>
    ''' This overload orders by the Integer iMainArray first and the Double fSecondArray second,
    ''' both ascending. Example: (1, 0.5), (1, 0.2), (0, 9.0) end as (0, 9.0), (1, 0.2), (1, 0.5).
    ''' </summary>
    Public Sub QuickSortNumbersWithNumbers(ByRef iMainArray() As Integer, ByRef fSecondArray() As Double, ByRef l As Integer, ByRef r As Integer)
        Dim p As Double
        Dim q As Integer
        Dim iTemp As Integer
        Dim fTemp As Double

        Dim i As Integer
        Dim j As Integer


        ' ... Partition

        i = l
        j = r
        q = iMainArray((l + r) / 2)
        p = fSecondArray((l + r) / 2)
        Do Until i > j
            Do While (iMainArray(i) < q Or (iMainArray(i) = q And fSecondArray(i) < p)) And i < r
                i = i + 1
            Loop

            Do While (iMainArray(j) > q Or (iMainArray(j) = q And fSecondArray(j) > p)) And j > l
                j = j - 1
            Loop

            If i < j Then
                fTemp = fSecondArray(i)
                iTemp = iMainArray(i)
                fSecondArray(i) = fSecondArray(j)
                iMainArray(i) = iMainArray(j)
                fSecondArray(j) = fTemp
                iMainArray(j) = iTemp
            End If

            If i <= j Then
                i = i + 1
                j = j - 1
            End If
        Loop

        ' ... Recursion
        If l < j Then
            QuickSortNumbersWithNumbers(iMainArray, fSecondArray, l, j)
        End If

        If i < r Then
            QuickSortNumbersWithNumbers(iMainArray, fSecondArray, i, r)
        End If

    End Sub
    ''' <summary>
    ''' This overload has a Single primary key and an Integer secondary key. Here p holds the
    ''' primary pivot and q the secondary one, the reverse of the Integer-first overloads. Exact
    ''' equality on the Single value decides when the secondary key is consulted.
    ''' </summary>
    Public Sub QuickSortNumbersWithNumbers(ByRef fMainArray() As Single, ByRef iSecondArray() As Integer, ByRef l As Integer, ByRef r As Integer)
        Dim p As Single
        Dim q As Integer
        Dim iTemp As Integer
        Dim fTemp As Single

        Dim i As Integer
        Dim j As Integer


        ' ... Partition

        i = l
        j = r
        p = fMainArray((l + r) / 2)
        q = iSecondArray((l + r) / 2)
        Do Until i > j
            Do While (fMainArray(i) < p Or (fMainArray(i) = p And iSecondArray(i) < q)) And i < r
                i = i + 1
            Loop

            Do While (fMainArray(j) > p Or (fMainArray(j) = p And iSecondArray(j) > q)) And j > l
                j = j - 1
            Loop

            If i < j Then
                iTemp = iSecondArray(i)
                fTemp = fMainArray(i)
                iSecondArray(i) = iSecondArray(j)
                fMainArray(i) = fMainArray(j)
                iSecondArray(j) = iTemp
                fMainArray(j) = fTemp
            End If

            If i <= j Then
                i = i + 1
                j = j - 1
            End If
        Loop

        ' ... Recursion
        If l < j Then
            QuickSortNumbersWithNumbers(fMainArray, iSecondArray, l, j)
        End If

        If i < r Then
            QuickSortNumbersWithNumbers(fMainArray, iSecondArray, i, r)
        End If

    End Sub
    ''' <summary>
    ''' Writes the strings with the highest frequencies first, each line headed by its frequency.
    ''' iFreq is reordered in place by the two-key sort; the strings stay put and are reached
    ''' through the position array that moves with it. Only positions 1..iLastElement are used.
    ''' PrintLine writes straight to iOutputFileNumber, so that number must already refer to an open
    ''' file.
    ''' </summary>
    Public Sub PrintStringFrequencyArrayLargestFirst(ByRef iOutputFileNumber As Integer, ByRef sArray() As String, ByRef iFreq() As Integer, ByRef iLastElement As Integer, Optional ByRef iMinFrequencyToPrint As Integer = 0)
        ' Assumes frequencies in an integer array and a parallel string array with the values in
        ' Prints tab  delimited out to a file
        'iOutputFileNumber is an integer that has not yet been used for a file name
        'iLastElement is the index of the last element of the array of numbers to be sorted

        Dim i As Integer
        Dim iPosition As Integer


        ' Dim with iLastElement gives slots 0..iLastElement; slot 0 stays zero and is never
        ' sorted.
        Dim iIndexSortOfFrequency(iLastElement) As Integer

        For i = 1 To iLastElement
            iIndexSortOfFrequency(i) = i
        Next i

        ' Sorting iFreq with the positions as second key puts frequencies in ascending order and,
        ' among equal frequencies, lower original positions first.
        QuickSortNumbersWithNumbers(iFreq, iIndexSortOfFrequency, 1, iLastElement)
        ' Walking from the end visits frequencies from the largest down, and equal frequencies
        ' from the highest original position down.
        For i = iLastElement To 1 Step -1
            iPosition = iIndexSortOfFrequency(i)
            ' The remaining entries can only be smaller, so the first frequency below the
            ' threshold ends the whole output. With the default of 0, every entry that is not
            ' negative is printed.
            If iFreq(i) < iMinFrequencyToPrint Then Exit Sub
            ' Format with an empty format string gives the plain text of the number.
            PrintLine(iOutputFileNumber, Format(iFreq(i), "") & ControlChars.Tab & sArray(iPosition))
        Next i

    End Sub
    ''' <summary>
    ''' Index sort for Integer data: reorders iIndexArray(l..r) so that iArray read through it is
    ''' ascending, without moving iArray. MakeIndexForInteger seeds the index with 1..iCount and
    ''' then calls this.
    ''' </summary>
    Public Sub QuickSortNumbersViaIndex(ByRef iArray() As Integer, ByRef iIndexArray() As Integer, ByRef l As Integer, ByRef r As Integer)

        Dim p As Integer
        Dim iTemp As Integer
        ' ... Partition
        Dim i As Integer
        Dim j As Integer

        i = l
        j = r
        ' The pivot is the data value at the middle index slot, read before any index entries are
        ' swapped.
        p = iArray(iIndexArray((l + r) / 2))
        Do Until i > j
            Do Until iArray(iIndexArray(i)) >= p Or i >= r
                i = i + 1
            Loop

            Do Until p >= iArray(iIndexArray(j)) Or j <= l
                j = j - 1
            Loop

            If i < j Then
                iTemp = iIndexArray(i)
                iIndexArray(i) = iIndexArray(j)
                iIndexArray(j) = iTemp
            End If

            If i <= j Then
                i = i + 1
                j = j - 1
            End If
        Loop

        ' ... Recursion
        If l < j Then
            QuickSortNumbersViaIndex(iArray, iIndexArray, l, j)
        End If

        If i < r Then
            QuickSortNumbersViaIndex(iArray, iIndexArray, i, r)
        End If
    End Sub
    ''' <summary>
    ''' Behaves the same as QuickSortNumbersViaIndex. Example: iArray(1..4) = 40, 10, 30, 20 with an
    ''' identity index ends with index 2, 4, 3, 1.
    ''' </summary>
    Public Sub QuickSortIntegersViaIndex(ByRef iArray() As Integer, ByRef iIndexArray() As Integer, ByRef l As Integer, ByRef r As Integer)

        Dim p As Integer
        Dim iTemp As Integer
        ' ... Partition
        Dim i As Integer
        Dim j As Integer

        i = l
        j = r
        p = iArray(iIndexArray((l + r) / 2))
        Do Until i > j
            Do Until iArray(iIndexArray(i)) >= p Or i >= r
                i = i + 1
            Loop

            Do Until p >= iArray(iIndexArray(j)) Or j <= l
                j = j - 1
            Loop

            If i < j Then
                iTemp = iIndexArray(i)
                iIndexArray(i) = iIndexArray(j)
                iIndexArray(j) = iTemp
            End If

            If i <= j Then
                i = i + 1
                j = j - 1
            End If
        Loop

        ' ... Recursion
        If l < j Then
            QuickSortIntegersViaIndex(iArray, iIndexArray, l, j)
        End If

        If i < r Then
            QuickSortIntegersViaIndex(iArray, iIndexArray, i, r)
        End If
    End Sub
    ''' <summary>
    ''' Descending index sort: the left scan skips values greater than the pivot and the right scan
    ''' skips values smaller than it, so iArray read through iIndexArray runs from largest to
    ''' smallest. With 40, 10, 30, 20 and an identity index the result is 1, 3, 4, 2.
    ''' </summary>
    Public Sub QuickSortIntegersDescendingViaIndex(ByRef iArray() As Integer, ByRef iIndexArray() As Integer, ByRef l As Integer, ByRef r As Integer)

        Dim p As Integer
        Dim iTemp As Integer
        ' ... Partition
        Dim i As Integer
        Dim j As Integer

        i = l
        j = r
        p = iArray(iIndexArray((l + r) / 2))
        Do Until i > j
            Do Until iArray(iIndexArray(i)) <= p Or i >= r
                i = i + 1
            Loop

            Do Until p <= iArray(iIndexArray(j)) Or j <= l
                j = j - 1
            Loop

            If i < j Then
                iTemp = iIndexArray(i)
                iIndexArray(i) = iIndexArray(j)
                iIndexArray(j) = iTemp
            End If

            If i <= j Then
                i = i + 1
                j = j - 1
            End If
        Loop

        ' ... Recursion
        If l < j Then
            QuickSortIntegersDescendingViaIndex(iArray, iIndexArray, l, j)
        End If

        If i < r Then
            QuickSortIntegersDescendingViaIndex(iArray, iIndexArray, i, r)
        End If
    End Sub
    ''' <summary>
    ''' Ascending index sort over Long values. The index and the cursors stay Integer; only the data
    ''' type is wider.
    ''' </summary>
    Public Sub QuickSortLongViaIndex(ByRef iArray() As Long, ByRef iIndexArray() As Integer, ByRef l As Integer, ByRef r As Integer)

        Dim p As Long
        Dim iTemp As Integer
        ' ... Partition
        Dim i As Integer
        Dim j As Integer

        i = l
        j = r
        p = iArray(iIndexArray((l + r) / 2))
        Do Until i > j
            Do Until iArray(iIndexArray(i)) >= p Or i >= r
                i = i + 1
            Loop

            Do Until p >= iArray(iIndexArray(j)) Or j <= l
                j = j - 1
            Loop

            If i < j Then
                iTemp = iIndexArray(i)
                iIndexArray(i) = iIndexArray(j)
                iIndexArray(j) = iTemp
            End If

            If i <= j Then
                i = i + 1
                j = j - 1
            End If
        Loop

        ' ... Recursion
        If l < j Then
            QuickSortLongViaIndex(iArray, iIndexArray, l, j)
        End If

        If i < r Then
            QuickSortLongViaIndex(iArray, iIndexArray, i, r)
        End If
    End Sub
    ''' <summary>
    ''' Ascending index sort over ULong values. The comparisons are unsigned, so values above the
    ''' Long range still order correctly, with 2^63 after 2^63 - 1.
    ''' </summary>
    Public Sub QuickSortUInt64ViaIndex(ByRef uiArray() As ULong, ByRef iIndexArray() As Integer, ByRef l As Integer, ByRef r As Integer)

        Dim uiPivot As ULong
        Dim iTemp As Integer
        ' ... Partition
        Dim i As Integer
        Dim j As Integer

        i = l
        j = r
        uiPivot = uiArray(iIndexArray((l + r) / 2))
        Do Until i > j
            Do Until uiArray(iIndexArray(i)) >= uiPivot Or i >= r
                i = i + 1
            Loop

            Do Until uiPivot >= uiArray(iIndexArray(j)) Or j <= l
                j = j - 1
            Loop

            If i < j Then
                iTemp = iIndexArray(i)
                iIndexArray(i) = iIndexArray(j)
                iIndexArray(j) = iTemp
            End If

            If i <= j Then
                i = i + 1
                j = j - 1
            End If
        Loop

        ' ... Recursion
        If l < j Then
            QuickSortUInt64ViaIndex(uiArray, iIndexArray, l, j)
        End If

        If i < r Then
            QuickSortUInt64ViaIndex(uiArray, iIndexArray, i, r)
        End If
    End Sub
    ''' <summary>
    ''' ReDim replaces whatever iIndexArray held with a fresh array of slots 0..r+1. Only l..r are
    ''' set to their own positions before QuickSort2IntegersViaIndex orders them by iArray1, then
    ''' iArray2. Slots below l stay zero, and neither data array is moved.
    ''' </summary>
    Public Sub MakeIndexFor2NumbersSorted(ByRef iArray1() As Integer, ByRef iArray2() As Integer, ByRef iIndexArray() As Integer, ByRef l As Integer, ByRef r As Integer)
        ' Just like a normal quick sort on one number, except it uses a key, and creates it before sorting.
        ReDim iIndexArray(r + 1)
        Dim i As Integer
        For i = l To r
            iIndexArray(i) = i
        Next
        QuickSort2IntegersViaIndex(iArray1, iArray2, iIndexArray, l, r)
    End Sub
    ''' <summary>
    ''' Index sort by two string keys: rows are ordered by sArray1 and, where sArray1 is equal, by
    ''' sArray2. The string operators follow the file's Option Compare setting. Only
    ''' iIndexArray(l..r) is permuted, which lets IndexedSort2StringsAndWrite later write whole
    ''' lines in key order.
    ''' </summary>
    Public Sub QuickSort2StringsViaIndex(ByRef sArray1() As String, ByRef sArray2() As String, ByRef iIndexArray() As Integer, ByRef l As Integer, ByRef r As Integer)
        Dim ps1 As String
        Dim ps2 As String
        Dim iTemp As Integer
        Dim i As Integer
        Dim j As Integer

        i = l
        j = r
        ' Both pivot keys come from the same middle row, read through the index.
        ps1 = sArray1(iIndexArray((l + r) / 2))
        ps2 = sArray2(iIndexArray((l + r) / 2))
        Do Until i > j
            Do While (sArray1(iIndexArray(i)) < ps1) Or (sArray1(iIndexArray(i)) = ps1 And sArray2(iIndexArray(i)) < ps2) And i < r
                i = i + 1
            Loop

            Do While (sArray1(iIndexArray(j)) > ps1) Or (sArray1(iIndexArray(j)) = ps1 And sArray2(iIndexArray(j)) > ps2) And j > l
                j = j - 1
            Loop

            If i < j Then
                iTemp = iIndexArray(i)
                iIndexArray(i) = iIndexArray(j)
                iIndexArray(j) = iTemp
            End If

            If i <= j Then
                i = i + 1
                j = j - 1
            End If
        Loop

        ' ... Recursion
        If l < j Then
            QuickSort2StringsViaIndex(sArray1, sArray2, iIndexArray, l, j)
        End If

        If i < r Then
            QuickSort2StringsViaIndex(sArray1, sArray2, iIndexArray, i, r)
        End If
    End Sub
    ''' <summary>
    ''' Index sort keyed first on the string array and then on the Long array, both ascending;
    ''' IndexedSortStringLongAndWrite uses it for the text-then-number file sort. Example: ("b", 2),
    ''' ("a", 9), ("b", 1) end as ("a", 9), ("b", 1), ("b", 2).
    ''' </summary>
    Public Sub QuickSortStringWithLongViaIndex(ByRef sArray1() As String, ByRef iArray2() As Long, ByRef iIndexArray() As Integer, ByRef l As Integer, ByRef r As Integer)
        Dim ps1 As String
        Dim ps2 As Long
        Dim iTemp As Integer
        Dim i As Integer
        Dim j As Integer

        i = l
        j = r
        ps1 = sArray1(iIndexArray((l + r) / 2))
        ps2 = iArray2(iIndexArray((l + r) / 2))
        Do Until i > j
            Do While (sArray1(iIndexArray(i)) < ps1) Or (sArray1(iIndexArray(i)) = ps1 And iArray2(iIndexArray(i)) < ps2) And i < r
                i = i + 1
            Loop

            Do While (sArray1(iIndexArray(j)) > ps1) Or (sArray1(iIndexArray(j)) = ps1 And iArray2(iIndexArray(j)) > ps2) And j > l
                j = j - 1
            Loop

            If i < j Then
                iTemp = iIndexArray(i)
                iIndexArray(i) = iIndexArray(j)
                iIndexArray(j) = iTemp
            End If

            If i <= j Then
                i = i + 1
                j = j - 1
            End If
        Loop

        ' ... Recursion
        If l < j Then
            QuickSortStringWithLongViaIndex(sArray1, iArray2, iIndexArray, l, j)
        End If

        If i < r Then
            QuickSortStringWithLongViaIndex(sArray1, iArray2, iIndexArray, i, r)
        End If
    End Sub
    ''' <summary>
    ''' Uses the same two-key index ordering with a Date as the second key, so rows with equal
    ''' strings come out from the earliest date to the latest.
    ''' </summary>
    Public Sub QuickSortStringWithDateViaIndex(ByRef sArray1() As String, ByRef dArray2() As Date, ByRef iIndexArray() As Integer, ByRef l As Integer, ByRef r As Integer)
        Dim ps1 As String
        Dim ps2 As Date
        Dim iTemp As Integer
        Dim i As Integer
        Dim j As Integer

        i = l
        j = r
        ps1 = sArray1(iIndexArray((l + r) / 2))
        ps2 = dArray2(iIndexArray((l + r) / 2))
        Do Until i > j
            Do While (sArray1(iIndexArray(i)) < ps1) Or (sArray1(iIndexArray(i)) = ps1 And dArray2(iIndexArray(i)) < ps2) And i < r
                i = i + 1
            Loop

            Do While (sArray1(iIndexArray(j)) > ps1) Or (sArray1(iIndexArray(j)) = ps1 And dArray2(iIndexArray(j)) > ps2) And j > l
                j = j - 1
            Loop

            If i < j Then
                iTemp = iIndexArray(i)
                iIndexArray(i) = iIndexArray(j)
                iIndexArray(j) = iTemp
            End If

            If i <= j Then
                i = i + 1
                j = j - 1
            End If
        Loop

        ' ... Recursion
        If l < j Then
            QuickSortStringWithDateViaIndex(sArray1, dArray2, iIndexArray, l, j)
        End If

        If i < r Then
            QuickSortStringWithDateViaIndex(sArray1, dArray2, iIndexArray, i, r)
        End If
    End Sub
    ''' <summary>
    ''' Two-key index sort on (string, Integer), ascending on both; the data arrays are only read.
    ''' ips2 holds the middle row's Integer key.
    ''' </summary>
    Public Sub QuickSortStringsWithNumbersViaIndex(ByRef sArray1() As String, ByRef iArray2() As Integer, ByRef iIndexArray() As Integer, ByRef l As Integer, ByRef r As Integer)
        Dim ps1 As String
        Dim ips2 As Integer
        Dim iTemp As Integer
        Dim i As Integer
        Dim j As Integer

        i = l
        j = r
        ps1 = sArray1(iIndexArray((l + r) / 2))
        ips2 = iArray2(iIndexArray((l + r) / 2))
        Do Until i > j
            Do While (sArray1(iIndexArray(i)) < ps1) Or (sArray1(iIndexArray(i)) = ps1 And iArray2(iIndexArray(i)) < ips2) And i < r
                i = i + 1
            Loop

            Do While (sArray1(iIndexArray(j)) > ps1) Or (sArray1(iIndexArray(j)) = ps1 And iArray2(iIndexArray(j)) > ips2) And j > l
                j = j - 1
            Loop

            If i < j Then
                iTemp = iIndexArray(i)
                iIndexArray(i) = iIndexArray(j)
                iIndexArray(j) = iTemp
            End If

            If i <= j Then
                i = i + 1
                j = j - 1
            End If
        Loop

        ' ... Recursion
        If l < j Then
            QuickSortStringsWithNumbersViaIndex(sArray1, iArray2, iIndexArray, l, j)
        End If

        If i < r Then
            QuickSortStringsWithNumbersViaIndex(sArray1, iArray2, iIndexArray, i, r)
        End If
    End Sub
    ''' <summary>
    ''' Index sort keyed on the Integer array first and the string array second, so rows with the
    ''' same number are placed in string order. Example: (2, "b"), (1, "z"), (2, "a") end as (1,
    ''' "z"), (2, "a"), (2, "b").
    ''' </summary>
    Public Sub QuickSortNumbersWithStringsViaIndex(ByRef iArray1() As Integer, ByRef sArray2() As String, ByRef iIndexArray() As Integer, ByRef l As Integer, ByRef r As Integer)
        Dim ips1 As Integer
        Dim ps2 As String
        Dim iTemp As Integer
        Dim i As Integer
        Dim j As Integer

        i = l
        j = r
        ips1 = iArray1(iIndexArray((l + r) / 2))
        ps2 = sArray2(iIndexArray((l + r) / 2))
        Do Until i > j
            Do While (iArray1(iIndexArray(i)) < ips1) Or (iArray1(iIndexArray(i)) = ips1 And sArray2(iIndexArray(i)) < ps2) And i < r
                i = i + 1
            Loop

            Do While (iArray1(iIndexArray(j)) > ips1) Or (iArray1(iIndexArray(j)) = ips1 And sArray2(iIndexArray(j)) > ps2) And j > l
                j = j - 1
            Loop

            If i < j Then
                iTemp = iIndexArray(i)
                iIndexArray(i) = iIndexArray(j)
                iIndexArray(j) = iTemp
            End If

            If i <= j Then
                i = i + 1
                j = j - 1
            End If
        Loop

        ' ... Recursion
        If l < j Then
            QuickSortNumbersWithStringsViaIndex(iArray1, sArray2, iIndexArray, l, j)
        End If

        If i < r Then
            QuickSortNumbersWithStringsViaIndex(iArray1, sArray2, iIndexArray, i, r)
        End If
    End Sub
    ''' <summary>
    ''' This two-key Integer index sort uses the same comparisons as QuickSort2IntegersViaIndex;
    ''' only the variable names differ.
    ''' </summary>
    Public Sub QuickSortNumbersWithNumbersViaIndex(ByRef iArray1() As Integer, ByRef iArray2() As Integer, ByRef iIndexArray() As Integer, ByRef l As Integer, ByRef r As Integer)
        Dim ips1 As Integer
        Dim ips2 As Integer
        Dim iTemp As Integer
        Dim i As Integer
        Dim j As Integer

        i = l
        j = r
        ips1 = iArray1(iIndexArray((l + r) / 2))
        ips2 = iArray2(iIndexArray((l + r) / 2))
        Do Until i > j
            Do While (iArray1(iIndexArray(i)) < ips1) Or (iArray1(iIndexArray(i)) = ips1 And iArray2(iIndexArray(i)) < ips2) And i < r
                i = i + 1
            Loop

            Do While (iArray1(iIndexArray(j)) > ips1) Or (iArray1(iIndexArray(j)) = ips1 And iArray2(iIndexArray(j)) > ips2) And j > l
                j = j - 1
            Loop

            If i < j Then
                iTemp = iIndexArray(i)
                iIndexArray(i) = iIndexArray(j)
                iIndexArray(j) = iTemp
            End If

            If i <= j Then
                i = i + 1
                j = j - 1
            End If
        Loop

        ' ... Recursion
        If l < j Then
            QuickSortNumbersWithNumbersViaIndex(iArray1, iArray2, iIndexArray, l, j)
        End If

        If i < r Then
            QuickSortNumbersWithNumbersViaIndex(iArray1, iArray2, iIndexArray, i, r)
        End If
    End Sub
    ''' <summary>
    ''' Index sort by an Integer key and then a Date key, both ascending.
    ''' </summary>
    Public Sub QuickSortIntegerWithDateViaIndex(ByRef iArray1() As Integer, ByRef dArray2() As Date, ByRef iIndexArray() As Integer, ByRef l As Integer, ByRef r As Integer)
        Dim ips1 As Integer
        Dim ps2 As Date
        Dim iTemp As Integer
        Dim i As Integer
        Dim j As Integer

        i = l
        j = r
        ips1 = iArray1(iIndexArray((l + r) / 2))
        ps2 = dArray2(iIndexArray((l + r) / 2))
        Do Until i > j
            Do While (iArray1(iIndexArray(i)) < ips1) Or (iArray1(iIndexArray(i)) = ips1 And dArray2(iIndexArray(i)) < ps2) And i < r
                i = i + 1
            Loop

            Do While (iArray1(iIndexArray(j)) > ips1) Or (iArray1(iIndexArray(j)) = ips1 And dArray2(iIndexArray(j)) > ps2) And j > l
                j = j - 1
            Loop

            If i < j Then
                iTemp = iIndexArray(i)
                iIndexArray(i) = iIndexArray(j)
                iIndexArray(j) = iTemp
            End If

            If i <= j Then
                i = i + 1
                j = j - 1
            End If
        Loop

        ' ... Recursion
        If l < j Then
            QuickSortIntegerWithDateViaIndex(iArray1, dArray2, iIndexArray, l, j)
        End If

        If i < r Then
            QuickSortIntegerWithDateViaIndex(iArray1, dArray2, iIndexArray, i, r)
        End If
    End Sub
    ''' <summary>
    ''' Index sort on four keys in order: iArray1, iArray2, sArray3, then iArray4, each ascending.
    ''' The data position a cursor points at is looked up once and kept in
    ''' iOriginalPositionInSortArraysI or iOriginalPositionInSortArraysJ. It is refreshed after
    ''' every step, so the comparisons do not index through iIndexArray each time.
    ''' </summary>
    Public Sub QuickSortIntIntStringIntViaIndex(ByRef iArray1() As Integer, ByRef iArray2() As Integer, ByRef sArray3() As String, ByRef iArray4() As Integer, ByRef iIndexArray() As Integer, ByRef l As Integer, ByRef r As Integer)
        Dim ips1 As Integer
        Dim ips2 As Integer
        Dim ips3 As String
        Dim iOriginalPositionInSortArrays3 As Integer

        Dim iTemp As Integer
        Dim i As Integer
        Dim j As Integer
        Dim iOriginalPositionInSortArraysI As Integer
        Dim iOriginalPositionInSortArraysJ As Integer

        i = l
        j = r
        ' This variable first holds the middle row's data position, which is used to read the
        ' first three pivot keys.
        iOriginalPositionInSortArrays3 = iIndexArray((l + r) / 2)
        ips1 = iArray1(iOriginalPositionInSortArrays3)
        ips2 = iArray2(iOriginalPositionInSortArrays3)
        ips3 = sArray3(iOriginalPositionInSortArrays3)
        ' The same variable is then reused for the fourth pivot key. This must come after the
        ' three reads above, because they need the row position it held.
        iOriginalPositionInSortArrays3 = iArray4(iOriginalPositionInSortArrays3)
        Do Until i > j
            ' The cached position is reloaded at the start of each round, because the previous
            ' round's swap and cursor steps changed both i and iIndexArray(i).
            iOriginalPositionInSortArraysI = iIndexArray(i)

            Do While (iArray1(iOriginalPositionInSortArraysI) < ips1) Or (iArray1(iOriginalPositionInSortArraysI) = ips1 And iArray2(iOriginalPositionInSortArraysI) < ips2) Or (iArray1(iOriginalPositionInSortArraysI) = ips1 And iArray2(iOriginalPositionInSortArraysI) = ips2 And sArray3(iOriginalPositionInSortArraysI) < ips3) Or (iArray1(iOriginalPositionInSortArraysI) = ips1 And iArray2(iOriginalPositionInSortArraysI) = ips2 And sArray3(iOriginalPositionInSortArraysI) = ips3 And iArray4(iOriginalPositionInSortArraysI) < iOriginalPositionInSortArrays3) And i < r
                i = i + 1
                ' This keeps the cache in step with the new i before the condition is tested
                ' again.
                iOriginalPositionInSortArraysI = iIndexArray(i)
            Loop
            iOriginalPositionInSortArraysJ = iIndexArray(j)
            Do While (iArray1(iOriginalPositionInSortArraysJ) > ips1) Or (iArray1(iOriginalPositionInSortArraysJ) = ips1 And iArray2(iOriginalPositionInSortArraysJ) > ips2) Or (iArray1(iOriginalPositionInSortArraysJ) = ips1 And iArray2(iOriginalPositionInSortArraysJ) = ips2 And sArray3(iOriginalPositionInSortArraysJ) > ips3) Or (iArray1(iOriginalPositionInSortArraysJ) = ips1 And iArray2(iOriginalPositionInSortArraysJ) = ips2 And sArray3(iOriginalPositionInSortArraysJ) = ips3 And iArray4(iOriginalPositionInSortArraysJ) > iOriginalPositionInSortArrays3) And j > l
                j = j - 1
                iOriginalPositionInSortArraysJ = iIndexArray(j)
            Loop

            If i < j Then
                iTemp = iIndexArray(i)
                iIndexArray(i) = iIndexArray(j)
                iIndexArray(j) = iTemp
            End If

            If i <= j Then
                i = i + 1
                j = j - 1
            End If
        Loop

        ' ... Recursion
        If l < j Then
            QuickSortIntIntStringIntViaIndex(iArray1, iArray2, sArray3, iArray4, iIndexArray, l, j)
        End If

        If i < r Then
            QuickSortIntIntStringIntViaIndex(iArray1, iArray2, sArray3, iArray4, iIndexArray, i, r)
        End If
    End Sub
    ''' <summary>
    ''' Two-key index sort on a pair of Double arrays, ascending on fArray1 and then on fArray2.
    ''' Exact equality on fArray1 decides whether fArray2 is consulted.
    ''' </summary>
    Public Sub QuickSort2DoubleViaIndex(ByRef fArray1() As Double, ByRef fArray2() As Double, ByRef iIndexArray() As Integer, ByRef l As Integer, ByRef r As Integer)

        Dim p1 As Double
        Dim p2 As Double
        Dim iTemp As Integer

        ' ... Partition
        Dim i As Integer
        Dim j As Integer

        i = l
        j = r
        p1 = fArray1(iIndexArray((l + r) / 2))
        p2 = fArray2(iIndexArray((l + r) / 2))
        Do Until i > j
            Do While fArray1(iIndexArray(i)) < p1 Or (fArray1(iIndexArray(i)) = p1 And fArray2(iIndexArray(i)) < p2) And i < r
                i = i + 1
            Loop

            Do While fArray1(iIndexArray(j)) > p1 Or (fArray1(iIndexArray(j)) = p1 And fArray2(iIndexArray(j)) > p2) And j > l
                j = j - 1
            Loop

            If i < j Then
                iTemp = iIndexArray(i)
                iIndexArray(i) = iIndexArray(j)
                iIndexArray(j) = iTemp
            End If

            If i <= j Then
                i = i + 1
                j = j - 1
            End If
        Loop

        ' ... Recursion
        If l < j Then
            QuickSort2DoubleViaIndex(fArray1, fArray2, iIndexArray, l, j)
        End If

        If i < r Then
            QuickSort2DoubleViaIndex(fArray1, fArray2, iIndexArray, i, r)
        End If
    End Sub
    ''' <summary>
    ''' Index sort on two Integer keys, ascending. MakeIndexFor2NumbersSorted,
    ''' Indexed2IntegersSortAndWrite and SortFile2IntegersAscendingBetweenTwoIntegerValues all use
    ''' it. Example: (3, 1), (1, 7), (3, 0) with identity index 1, 2, 3 end with index 2, 3, 1.
    ''' </summary>
    Public Sub QuickSort2IntegersViaIndex(ByRef iArray1() As Integer, ByRef iArray2() As Integer, ByRef iIndexArray() As Integer, ByRef l As Integer, ByRef r As Integer)

        Dim iP1 As Integer
        Dim iP2 As Integer
        Dim iTemp As Integer

        ' ... Partition
        Dim i As Integer
        Dim j As Integer

        i = l
        j = r
        iP1 = iArray1(iIndexArray((l + r) / 2))
        iP2 = iArray2(iIndexArray((l + r) / 2))
        Do Until i > j
            Do While iArray1(iIndexArray(i)) < iP1 Or (iArray1(iIndexArray(i)) = iP1 And iArray2(iIndexArray(i)) < iP2) And i < r
                i = i + 1
            Loop

            Do While iArray1(iIndexArray(j)) > iP1 Or (iArray1(iIndexArray(j)) = iP1 And iArray2(iIndexArray(j)) > iP2) And j > l
                j = j - 1
            Loop

            If i < j Then
                iTemp = iIndexArray(i)
                iIndexArray(i) = iIndexArray(j)
                iIndexArray(j) = iTemp
            End If

            If i <= j Then
                i = i + 1
                j = j - 1
            End If
        Loop

        ' ... Recursion
        If l < j Then
            QuickSort2IntegersViaIndex(iArray1, iArray2, iIndexArray, l, j)
        End If

        If i < r Then
            QuickSort2IntegersViaIndex(iArray1, iArray2, iIndexArray, i, r)
        End If
    End Sub
    ''' <summary>
    ''' Index sort on two string keys and an Integer key. It calls StrComp with CompareMethod.Binary
    ''' explicitly, so the order is by character code whatever the Option Compare setting: "B" sorts
    ''' before "a".
    ''' </summary>
    Public Sub QuickSort2Strings1IntegerViaIndex(ByRef sArray1() As String, ByRef sArray2() As String, ByRef iArray3() As Integer, ByRef iIndexArray() As Integer, ByRef l As Integer, ByRef r As Integer)
        Dim sP1 As String
        Dim sP2 As String
        Dim iP3 As Integer
        Dim iTemp As Integer
        Dim i As Integer
        Dim j As Integer

        i = l
        j = r
        sP1 = sArray1(iIndexArray((l + r) / 2))
        sP2 = sArray2(iIndexArray((l + r) / 2))
        iP3 = iArray3(iIndexArray((l + r) / 2))
        Do Until i > j
            ' StrComp returns -1, 0 or 1. The row is smaller when sArray1 is lower, or equal with
            ' sArray2 lower, or both equal with iArray3 lower.
            Do While StrComp(sArray1(iIndexArray(i)), sP1, CompareMethod.Binary) = -1 Or (StrComp(sArray1(iIndexArray(i)), sP1, CompareMethod.Binary) = 0 And (StrComp(sArray2(iIndexArray(i)), sP2, CompareMethod.Binary) = -1 Or (StrComp(sArray2(iIndexArray(i)), sP2, CompareMethod.Binary) = 0 And iArray3(iIndexArray(i)) < iP3))) And i < r
                i = i + 1
            Loop

            Do While StrComp(sArray1(iIndexArray(j)), sP1, CompareMethod.Binary) = 1 Or (StrComp(sArray1(iIndexArray(j)), sP1, CompareMethod.Binary) = 0 And (StrComp(sArray2(iIndexArray(j)), sP2, CompareMethod.Binary) = 1 Or (StrComp(sArray2(iIndexArray(j)), sP2, CompareMethod.Binary) = 0 And iArray3(iIndexArray(j)) > iP3))) And j > l
                j = j - 1
            Loop

            If i < j Then
                iTemp = iIndexArray(i)
                iIndexArray(i) = iIndexArray(j)
                iIndexArray(j) = iTemp
            End If

            If i <= j Then
                i = i + 1
                j = j - 1
            End If
        Loop

        ' ... Recursion
        If l < j Then
            QuickSort2Strings1IntegerViaIndex(sArray1, sArray2, iArray3, iIndexArray, l, j)
        End If

        If i < r Then
            QuickSort2Strings1IntegerViaIndex(sArray1, sArray2, iArray3, iIndexArray, i, r)
        End If
    End Sub
    ''' <summary>
    ''' Index sort on four keys, two Integers and then two strings. The tests are nested, so each
    ''' later key is checked only when all earlier ones are equal. iIndex plays the same role as
    ''' iIndexArray in the other index sorts.
    ''' </summary>
    Public Sub QuickSort2Integers2StringsViaIndex(ByRef iArray1() As Integer, ByRef iArray2() As Integer, ByRef sArray3() As String, ByRef sArray4() As String, ByRef iIndex() As Integer, ByRef l As Integer, ByRef r As Integer)
        Dim iP1 As Integer
        Dim iP2 As Integer
        Dim sP3 As String
        Dim sP4 As String
        Dim iTemp As Integer
        Dim i As Integer
        Dim j As Integer

        i = l
        j = r
        iP1 = iArray1(iIndex((l + r) / 2))
        iP2 = iArray2(iIndex((l + r) / 2))
        sP3 = sArray3(iIndex((l + r) / 2))
        sP4 = sArray4(iIndex((l + r) / 2))
        Do Until i > j
            Do While iArray1(iIndex(i)) < iP1 Or (iArray1(iIndex(i)) = iP1 And (iArray2(iIndex(i)) < iP2 Or (iArray2(iIndex(i)) = iP2 And (sArray3(iIndex(i)) < sP3 Or (sArray3(iIndex(i)) = sP3 And sArray4(iIndex(i)) < sP4))))) And i < r
                i = i + 1
            Loop

            Do While iArray1(iIndex(j)) > iP1 Or (iArray1(iIndex(j)) = iP1 And (iArray2(iIndex(j)) > iP2 Or (iArray2(iIndex(j)) = iP2 And (sArray3(iIndex(j)) > sP3 Or (sArray3(iIndex(j)) = sP3 And sArray4(iIndex(j)) > sP4))))) And j > l
                j = j - 1
            Loop

            If i < j Then
                iTemp = iIndex(i)
                iIndex(i) = iIndex(j)
                iIndex(j) = iTemp
            End If

            If i <= j Then
                i = i + 1
                j = j - 1
            End If
        Loop

        ' ... Recursion
        If l < j Then
            QuickSort2Integers2StringsViaIndex(iArray1, iArray2, sArray3, sArray4, iIndex, l, j)
        End If

        If i < r Then
            QuickSort2Integers2StringsViaIndex(iArray1, iArray2, sArray3, sArray4, iIndex, i, r)
        End If
    End Sub
    ''' <summary>
    ''' Uses the same nested four-key ordering, with three Integer keys before the string key.
    ''' </summary>
    Public Sub QuickSort3Integers1StringViaIndex(ByRef iArray1() As Integer, ByRef iArray2() As Integer, ByRef iArray3() As Integer, ByRef sArray4() As String, ByRef iIndex() As Integer, ByRef l As Integer, ByRef r As Integer)
        Dim iP1 As Integer
        Dim iP2 As Integer
        Dim iP3 As Integer
        Dim sP4 As String
        Dim iTemp As Integer
        Dim i As Integer
        Dim j As Integer

        i = l
        j = r
        iP1 = iArray1(iIndex((l + r) / 2))
        iP2 = iArray2(iIndex((l + r) / 2))
        iP3 = iArray3(iIndex((l + r) / 2))
        sP4 = sArray4(iIndex((l + r) / 2))
        Do Until i > j
            Do While iArray1(iIndex(i)) < iP1 Or (iArray1(iIndex(i)) = iP1 And (iArray2(iIndex(i)) < iP2 Or (iArray2(iIndex(i)) = iP2 And (iArray3(iIndex(i)) < iP3 Or (iArray3(iIndex(i)) = iP3 And sArray4(iIndex(i)) < sP4))))) And i < r
                i = i + 1
            Loop

            Do While iArray1(iIndex(j)) > iP1 Or (iArray1(iIndex(j)) = iP1 And (iArray2(iIndex(j)) > iP2 Or (iArray2(iIndex(j)) = iP2 And (iArray3(iIndex(j)) > iP3 Or (iArray3(iIndex(j)) = iP3 And sArray4(iIndex(j)) > sP4))))) And j > l
                j = j - 1
            Loop

            If i < j Then
                iTemp = iIndex(i)
                iIndex(i) = iIndex(j)
                iIndex(j) = iTemp
            End If

            If i <= j Then
                i = i + 1
                j = j - 1
            End If
        Loop

        ' ... Recursion
        If l < j Then
            QuickSort3Integers1StringViaIndex(iArray1, iArray2, iArray3, sArray4, iIndex, l, j)
        End If

        If i < r Then
            QuickSort3Integers1StringViaIndex(iArray1, iArray2, iArray3, sArray4, iIndex, i, r)
        End If
    End Sub
    ''' <summary>
    ''' Three-key index sort on iArray1, iArray2 and then sArray3, all ascending.
    ''' </summary>
    Public Sub QuickSort2Integers1StringViaIndex(ByRef iArray1() As Integer, ByRef iArray2() As Integer, ByRef sArray3() As String, ByRef iIndexArray() As Integer, ByRef l As Integer, ByRef r As Integer)
        Dim iP1 As Integer
        Dim iP2 As Integer
        Dim sP3 As String
        Dim iTemp As Integer
        Dim i As Integer
        Dim j As Integer

        i = l
        j = r
        iP1 = iArray1(iIndexArray((l + r) / 2))
        iP2 = iArray2(iIndexArray((l + r) / 2))
        sP3 = sArray3(iIndexArray((l + r) / 2))
        Do Until i > j
            Do While iArray1(iIndexArray(i)) < iP1 Or (iArray1(iIndexArray(i)) = iP1 And (iArray2(iIndexArray(i)) < iP2 Or (iArray2(iIndexArray(i)) = iP2 And sArray3(iIndexArray(i)) < sP3))) And i < r
                i = i + 1
            Loop

            Do While iArray1(iIndexArray(j)) > iP1 Or (iArray1(iIndexArray(j)) = iP1 And (iArray2(iIndexArray(j)) > iP2 Or (iArray2(iIndexArray(j)) = iP2 And sArray3(iIndexArray(j)) > sP3))) And j > l
                j = j - 1
            Loop

            If i < j Then
                iTemp = iIndexArray(i)
                iIndexArray(i) = iIndexArray(j)
                iIndexArray(j) = iTemp
            End If

            If i <= j Then
                i = i + 1
                j = j - 1
            End If
        Loop

        ' ... Recursion
        If l < j Then
            QuickSort2Integers1StringViaIndex(iArray1, iArray2, sArray3, iIndexArray, l, j)
        End If

        If i < r Then
            QuickSort2Integers1StringViaIndex(iArray1, iArray2, sArray3, iIndexArray, i, r)
        End If
    End Sub
    ''' <summary>
    ''' Three-key index sort on Integer arrays, ascending on each key in turn. Example: (1, 2, 9),
    ''' (1, 2, 3), (0, 5, 5) end in the order (0, 5, 5), (1, 2, 3), (1, 2, 9).
    ''' </summary>
    Public Sub QuickSort3IntegersViaIndex(ByRef iArray1() As Integer, ByRef iArray2() As Integer, ByRef iArray3() As Integer, ByRef iIndexArray() As Integer, ByRef l As Integer, ByRef r As Integer)
        Dim iP1 As Integer
        Dim iP2 As Integer
        Dim iP3 As Integer
        Dim iTemp As Integer
        Dim i As Integer
        Dim j As Integer

        i = l
        j = r
        iP1 = iArray1(iIndexArray((l + r) / 2))
        iP2 = iArray2(iIndexArray((l + r) / 2))
        iP3 = iArray3(iIndexArray((l + r) / 2))
        Do Until i > j
            Do While iArray1(iIndexArray(i)) < iP1 Or (iArray1(iIndexArray(i)) = iP1 And (iArray2(iIndexArray(i)) < iP2 Or (iArray2(iIndexArray(i)) = iP2 And iArray3(iIndexArray(i)) < iP3))) And i < r
                i = i + 1
            Loop

            Do While iArray1(iIndexArray(j)) > iP1 Or (iArray1(iIndexArray(j)) = iP1 And (iArray2(iIndexArray(j)) > iP2 Or (iArray2(iIndexArray(j)) = iP2 And iArray3(iIndexArray(j)) > iP3))) And j > l
                j = j - 1
            Loop

            If i < j Then
                iTemp = iIndexArray(i)
                iIndexArray(i) = iIndexArray(j)
                iIndexArray(j) = iTemp
            End If

            If i <= j Then
                i = i + 1
                j = j - 1
            End If
        Loop

        ' ... Recursion
        If l < j Then
            QuickSort3IntegersViaIndex(iArray1, iArray2, iArray3, iIndexArray, l, j)
        End If

        If i < r Then
            QuickSort3IntegersViaIndex(iArray1, iArray2, iArray3, iIndexArray, i, r)
        End If
    End Sub
    ''' <summary>
    ''' Descending index sort on Integer data with the same scans as
    ''' QuickSortIntegersDescendingViaIndex. AssignRanksToListOfNumbers uses it to put the largest
    ''' values first.
    ''' </summary>
    Public Sub QuickSortNumbersDescendingViaIndex(ByRef iArray() As Integer, ByRef iIndexArray() As Integer, ByRef l As Integer, ByRef r As Integer)

        Dim p As Integer
        Dim iTemp As Integer
        ' ... Partition
        Dim i As Integer
        Dim j As Integer

        i = l
        j = r
        p = iArray(iIndexArray((l + r) / 2))
        Do Until i > j
            Do Until iArray(iIndexArray(i)) <= p Or i >= r
                i = i + 1
            Loop

            Do Until p <= iArray(iIndexArray(j)) Or j <= l
                j = j - 1
            Loop

            If i < j Then
                iTemp = iIndexArray(i)
                iIndexArray(i) = iIndexArray(j)
                iIndexArray(j) = iTemp
            End If

            If i <= j Then
                i = i + 1
                j = j - 1
            End If
        Loop

        ' ... Recursion
        If l < j Then
            QuickSortNumbersDescendingViaIndex(iArray, iIndexArray, l, j)
        End If

        If i < r Then
            QuickSortNumbersDescendingViaIndex(iArray, iIndexArray, i, r)
        End If
    End Sub
    ''' <summary>
    ''' Double overload of the descending index sort; afterwards iIndexArray(l) points at the
    ''' largest fArray value in the range.
    ''' </summary>
    Public Sub QuickSortNumbersDescendingViaIndex(ByRef fArray() As Double, ByRef iIndexArray() As Integer, ByRef l As Integer, ByRef r As Integer)

        Dim p As Double
        Dim iTemp As Integer
        ' ... Partition
        Dim i As Integer
        Dim j As Integer

        i = l
        j = r
        p = fArray(iIndexArray((l + r) / 2))
        Do Until i > j
            Do Until fArray(iIndexArray(i)) <= p Or i >= r
                i = i + 1
            Loop

            Do Until p <= fArray(iIndexArray(j)) Or j <= l
                j = j - 1
            Loop

            If i < j Then
                iTemp = iIndexArray(i)
                iIndexArray(i) = iIndexArray(j)
                iIndexArray(j) = iTemp
            End If

            If i <= j Then
                i = i + 1
                j = j - 1
            End If
        Loop

        ' ... Recursion
        If l < j Then
            QuickSortNumbersDescendingViaIndex(fArray, iIndexArray, l, j)
        End If

        If i < r Then
            QuickSortNumbersDescendingViaIndex(fArray, iIndexArray, i, r)
        End If
    End Sub
    ''' <summary>
    ''' Builds the inverse of a 1-based permutation: if iPermutation(k) = m, then
    ''' iPermutationInverse(m) = k, so 3, 1, 2 gives 2, 3, 1. Afterwards every position is checked
    ''' to map back to itself. A mismatch means iPermutation was not a permutation of
    ''' 1..iTotalNumbers, and a message box reports it once.
    ''' </summary>
    Public Sub PermutationInverse(ByRef iPermutation() As Integer, ByRef iPermutationInverse() As Integer, ByRef iTotalNumbers As Integer)
        Dim i As Integer

        ' UBound raises an error when iPermutationInverse has never been dimensioned. Resume Next
        ' then leaves i at its initial 0, which forces the ReDim below.
        On Error Resume Next
        ' Check that there is enough room in iPermutationInverse to hold the output
        i = UBound(iPermutationInverse)
        On Error GoTo 0
        ' ReDim runs only when the array is too small, and it discards the old contents. A large
        ' enough array is reused, and only its slots 1..iTotalNumbers are written.
        If i < iTotalNumbers Then
            ReDim iPermutationInverse(iTotalNumbers)
        End If

        For i = 1 To iTotalNumbers
            ' Each value of iPermutation is used as a position, so it must lie within the bounds
            ' of iPermutationInverse.
            iPermutationInverse(iPermutation(i)) = i
        Next i

        For i = 1 To iTotalNumbers
            ' The check composes the permutation with its inverse and expects each i back.
            If iPermutation(iPermutationInverse(i)) <> i Then
                MsgBox("Caculation of Permutation inverse failed!")
                Exit For
            End If
        Next i
    End Sub
    ''' <summary>
    ''' Writes the inverse of iIndex over iLower..iUpper, so after an index sort iInvertedIndex(row)
    ''' gives the sorted position of that row. Example: index 2, 3, 1 at positions 1..3 gives
    ''' iInvertedIndex(2) = 1, (3) = 2, (1) = 3. Unlike PermutationInverse it neither sizes nor
    ''' checks the output, so iInvertedIndex must already cover every value stored in iIndex.
    ''' </summary>
    Public Sub InvertIndex(ByRef iIndex() As Integer, ByVal iLower As Integer, ByVal iUpper As Integer, ByRef iInvertedIndex() As Integer)
        ' iIndex is a list of positions for the first dimension of a list to reorder a set of parallel lists
        ' iLower and iUpper are the lowest and highest positions to be sorted and
        'It is currently assumed that iIndex is an array of integers
        Dim i As Integer

        For i = iLower To iUpper
            iInvertedIndex(iIndex(i)) = i
        Next i

    End Sub
    ''' <summary>
    ''' Ascending index sort over Single values; AssignRanksToListOfNumbers uses it on its rank
    ''' array.
    ''' </summary>
    Public Sub QuickSortSingleViaIndex(ByRef fArray() As Single, ByRef iIndexArray() As Integer, ByRef l As Integer, ByRef r As Integer)

        Dim p As Single
        Dim iTemp As Integer
        ' ... Partition
        Dim i As Integer
        Dim j As Integer

        i = l
        j = r
        p = fArray(iIndexArray((l + r) / 2))
        Do Until i > j
            Do Until fArray(iIndexArray(i)) >= p Or i >= r
                i = i + 1
            Loop

            Do Until p >= fArray(iIndexArray(j)) Or j <= l
                j = j - 1
            Loop

            If i < j Then
                iTemp = iIndexArray(i)
                iIndexArray(i) = iIndexArray(j)
                iIndexArray(j) = iTemp
            End If

            If i <= j Then
                i = i + 1
                j = j - 1
            End If
        Loop

        ' ... Recursion
        If l < j Then
            QuickSortSingleViaIndex(fArray, iIndexArray, l, j)
        End If

        If i < r Then
            QuickSortSingleViaIndex(fArray, iIndexArray, i, r)
        End If
    End Sub
    ''' <summary>
    ''' Ascending index sort over Date values, earliest first.
    ''' </summary>
    Public Sub QuickSortDateViaIndex(ByRef dArray() As Date, ByRef iIndexArray() As Integer, ByRef l As Integer, ByRef r As Integer)

        Dim p As Date
        Dim iTemp As Integer
        ' ... Partition
        Dim i As Integer
        Dim j As Integer

        i = l
        j = r
        p = dArray(iIndexArray((l + r) / 2))
        Do Until i > j
            Do Until (dArray(iIndexArray(i)) >= p) Or i >= r
                i = i + 1
            Loop

            Do Until p >= dArray(iIndexArray(j)) Or j <= l
                j = j - 1
            Loop

            If i < j Then
                iTemp = iIndexArray(i)
                iIndexArray(i) = iIndexArray(j)
                iIndexArray(j) = iTemp
            End If

            If i <= j Then
                i = i + 1
                j = j - 1
            End If
        Loop

        ' ... Recursion
        If l < j Then
            QuickSortDateViaIndex(dArray, iIndexArray, l, j)
        End If

        If i < r Then
            QuickSortDateViaIndex(dArray, iIndexArray, i, r)
        End If
    End Sub
    ''' <summary>
    ''' Ascending index sort over Double values with the common scan-and-swap scheme.
    ''' </summary>
    Public Sub QuickSortDoubleViaIndex(ByRef fArray() As Double, ByRef iIndexArray() As Integer, ByRef l As Integer, ByRef r As Integer)

        Dim p As Double
        Dim iTemp As Integer
        ' ... Partition
        Dim i As Integer
        Dim j As Integer

        i = l
        j = r
        p = fArray(iIndexArray((l + r) / 2))
        Do Until i > j
            Do Until fArray(iIndexArray(i)) >= p Or i >= r
                i = i + 1
            Loop

            Do Until p >= fArray(iIndexArray(j)) Or j <= l
                j = j - 1
            Loop

            If i < j Then
                iTemp = iIndexArray(i)
                iIndexArray(i) = iIndexArray(j)
                iIndexArray(j) = iTemp
            End If

            If i <= j Then
                i = i + 1
                j = j - 1
            End If
        Loop

        ' ... Recursion
        If l < j Then
            QuickSortDoubleViaIndex(fArray, iIndexArray, l, j)
        End If

        If i < r Then
            QuickSortDoubleViaIndex(fArray, iIndexArray, i, r)
        End If
    End Sub
    ''' <summary>
    ''' Descending index sort over Doubles with the same reversed scans as the Double overload of
    ''' QuickSortNumbersDescendingViaIndex.
    ''' </summary>
    Public Sub QuickSortDoubleViaIndexDescending(ByRef fArray() As Double, ByRef iIndexArray() As Integer, ByRef l As Integer, ByRef r As Integer)

        Dim p As Double
        Dim iTemp As Integer
        ' ... Partition
        Dim i As Integer
        Dim j As Integer

        i = l
        j = r
        p = fArray(iIndexArray((l + r) / 2))
        Do Until i > j
            Do Until fArray(iIndexArray(i)) <= p Or i >= r
                i = i + 1
            Loop

            Do Until p <= fArray(iIndexArray(j)) Or j <= l
                j = j - 1
            Loop

            If i < j Then
                iTemp = iIndexArray(i)
                iIndexArray(i) = iIndexArray(j)
                iIndexArray(j) = iTemp
            End If

            If i <= j Then
                i = i + 1
                j = j - 1
            End If
        Loop

        ' ... Recursion
        If l < j Then
            QuickSortDoubleViaIndexDescending(fArray, iIndexArray, l, j)
        End If

        If i < r Then
            QuickSortDoubleViaIndexDescending(fArray, iIndexArray, i, r)
        End If
    End Sub
    ''' <summary>
    ''' Index sort ascending on the Integer key but descending on the Double key within equal
    ''' integers. Example: (1, 0.2), (1, 0.9), (0, 0.1) end as (0, 0.1), (1, 0.9), (1, 0.2). The
    ''' SortFileIntegerAscendingDoubleDescending routines rely on this order.
    ''' </summary>
    Public Sub QuickSortIntegerAscendingDoubleDescendingViaIndex(ByRef iArray1() As Integer, ByRef fArray2() As Double, ByRef iIndexArray() As Integer, ByRef l As Integer, ByRef r As Integer)

        Dim fP2 As Double
        Dim iP1 As Integer
        Dim iTemp As Integer

        ' ... Partition
        Dim i As Integer
        Dim j As Integer

        i = l
        j = r
        iP1 = iArray1(iIndexArray((l + r) / 2))
        fP2 = fArray2(iIndexArray((l + r) / 2))
        Do Until i > j
            ' A row belongs on the left when its integer is smaller, or equal with a larger
            ' double.
            Do While iArray1(iIndexArray(i)) < iP1 Or (iArray1(iIndexArray(i)) = iP1 And fArray2(iIndexArray(i)) > fP2) And i < r
                i = i + 1
            Loop

            ' This test is written with the pivot first and mirrors the left one: a row belongs on
            ' the right when its integer is larger, or equal with a smaller double.
            Do While iP1 < iArray1(iIndexArray(j)) Or (iP1 = iArray1(iIndexArray(j)) And fP2 > fArray2(iIndexArray(j))) And j > l
                j = j - 1
            Loop

            If i < j Then
                iTemp = iIndexArray(i)
                iIndexArray(i) = iIndexArray(j)
                iIndexArray(j) = iTemp
            End If

            If i <= j Then
                i = i + 1
                j = j - 1
            End If
        Loop

        ' ... Recursion
        If l < j Then
            QuickSortIntegerAscendingDoubleDescendingViaIndex(iArray1, fArray2, iIndexArray, l, j)
        End If

        If i < r Then
            QuickSortIntegerAscendingDoubleDescendingViaIndex(iArray1, fArray2, iIndexArray, i, r)
        End If
    End Sub
    ''' <summary>
    ''' Lists the files matching a path pattern and returns their names in
    ''' sFileNameArray(1..iFileCount), sorted by character code. Dir is called twice: the first pass
    ''' only counts names so the array can be sized exactly, and the second fills it. Dir with a
    ''' pattern starts a new listing; Dir() continues it and returns an empty string when the
    ''' listing is done.
    ''' </summary>
    Public Sub MakeSortedFileList(ByRef sFileNameWithPattern As String, ByRef sFileNameArray() As String, ByRef iFileCount As Integer)
        Dim sNextFile As String
        Dim i As Integer

        iFileCount = 0
        sNextFile = Dir(sFileNameWithPattern, FileAttribute.Normal)
        Do Until sNextFile = ""
            iFileCount = iFileCount + 1
            sNextFile = Dir()
        Loop

        ' ReDim sizes the array to slots 0..iFileCount and clears it before the names go into
        ' slots 1..iFileCount.
        ReDim sFileNameArray(iFileCount)

        iFileCount = 0
        sNextFile = Dir(sFileNameWithPattern, FileAttribute.Normal)
        Do Until sNextFile = ""
            iFileCount = iFileCount + 1

            sFileNameArray(iFileCount) = sNextFile
            sNextFile = Dir()
        Loop

        ' With no matches, iFileCount is 0 and the call gets l = 1, r = 0. The pivot index 0.5
        ' rounds to 0, which exists; the cursors start crossed and no recursion follows, so the
        ' empty list comes back unchanged.
        QuickSortStrings(sFileNameArray, 1, iFileCount, vbBinaryCompare)
    End Sub
    ''' <summary>
    ''' Only non-empty lines are kept, in slots 1..iLineCount, and they are written back in StrComp
    ''' order. File numbers 1 and 2 are used directly, so neither may be open elsewhere while this
    ''' runs.
    ''' </summary>
    Public Sub ReadFileSortFileSaveFile(ByRef sInputFile As String, ByRef sOutputFile As String)
        ' Reads a whole file, sorts the lines, saves the output file
        ' Has room for 10000 lines
        Dim i As Integer
        Dim iLineCount As Integer
        Dim sLineRead As String
        Dim sOutputLines(10000) As String

        ' First read in input file
        FileOpen(1, sInputFile, OpenMode.Input)
        ' The Finally closes file 1 even when reading fails, which frees that file number.
        Try
        Do Until EOF(1)
            sLineRead = LineInput(1)
            If sLineRead <> "" Then
                iLineCount = iLineCount + 1
                sOutputLines(iLineCount) = sLineRead
            End If

        Loop

        Finally
            FileClose(1)
        End Try
        ' Sort lines
        QuickSortStrings(sOutputLines, 1, iLineCount)

        FileOpen(2, sOutputFile, OpenMode.Output)
        For i = 1 To iLineCount
            PrintLine(2, sOutputLines(i))
        Next i

        FileClose(2)

    End Sub
    ''' <summary>
    ''' Loads two columns of a tab-delimited file into sCol1 and sCol2 from slot 1, then leaves
    ''' iCol1Index ordering the rows by sCol1. iCol1 and iCol2 are zero-based positions in the split
    ''' array. iMax is the caller's current array size; the arrays are replaced only when too small,
    ''' and iMax then reports the new size. On return iCount is the number of accepted rows.
    ''' </summary>
    Public Sub LoadAndIndexedSortStringsWithStrings(ByRef sFile As String, ByVal iCol1 As Integer, ByVal iCol2 As Integer, ByVal bHeaderLine As Boolean, ByRef sCol1() As String, ByRef sCol2() As String, ByRef iCol1Index() As Integer, ByRef iCount As Integer, ByRef iMax As Integer)
        ' Counts the lines in the file, creates or expends the arrays, loads up the entries for two parallel arrays of the baove with iCol1 and iCol2 from a tab delimited file
        ' Sets it up for quick sort via index and then does the sort.
        Dim sNextLine As String
        Dim iMaxCol As Integer

        ' Read file
        iCount = i_CountLinesInFile(sFile, False)
        ' Application.DoEvents lets the user interface process pending messages between the line
        ' count and the load.
        Application.DoEvents()
        ' A file with no lines, or with only its header, leaves iCount at 0 and the arrays
        ' untouched.
        If iCount = 0 Or (iCount = 1 And bHeaderLine) Then
            iCount = 0
            Exit Sub
        End If

        ' Deal with arrays
        If iMax < iCount Then
            ' Leaves one spare slot above iCount; ReDim discards any previous contents of all
            ' three arrays.
            iMax = iCount + 1
            ReDim sCol1(iMax), sCol2(iMax), iCol1Index(iMax)
        End If
        iCount = 0

        ' Read in values
        Dim sFields() As String

        iMaxCol = System.Math.Max(iCol1, iCol2)
        Dim SR As New System.IO.StreamReader(sFile)
        sNextLine = SR.ReadLine
        If bHeaderLine AndAlso sNextLine IsNot Nothing Then
            sNextLine = SR.ReadLine ' skip header line
        End If
        Do While Not sNextLine Is Nothing
            sFields = sNextLine.Split(ControlChars.Tab)
            ' Lines with too few fields to reach both columns are skipped and do not take a slot.
            If UBound(sFields) >= iMaxCol Then
                ' Accept it
                iCount = iCount + 1
                sCol1(iCount) = sFields(iCol1)
                sCol2(iCount) = sFields(iCol2)
                iCol1Index(iCount) = iCount
            End If
            sNextLine = SR.ReadLine
        Loop
        SR.Close()

        ' Now ready to sort
        QuickSortStringsViaIndex(sCol1, iCol1Index, 1, iCount)

    End Sub
    ''' <summary>
    ''' Returns -1, the Integer value of True, when iArray(l..r) never decreases, and 0 at the first
    ''' drop. Equal neighbours count as ascending, and a range of one element gives -1.
    ''' </summary>
    Public Function i_ArrayIsInAscendingOrder(ByRef iArray() As Integer, ByRef l As Integer, ByRef r As Integer) As Integer
        Dim i As Integer

        For i = l + 1 To r
            If iArray(i - 1) > iArray(i) Then
                i_ArrayIsInAscendingOrder = 0
                Exit Function
            End If
        Next i
        i_ArrayIsInAscendingOrder = -1
    End Function
    ''' <summary>
    ''' Binary search in sSortedArray, which must be sorted in StrComp's order. Lower and Upper
    ''' bracket the search, and each probe moves one of them to the middle until they are adjacent;
    ''' then both ends are checked directly. Returns the matching position or -1. Example: searching
    ''' "fig" in "apple", "fig", "kiwi", "pear" at 1..4 probes 2.5, rounded to 2, and matches at
    ''' once.
    ''' </summary>
    Public Function i_FastFindStringInSortedList(ByRef sToMatch As String, ByRef sSortedArray() As String, ByRef l As Integer, ByRef r As Integer) As Integer
        ' Warning - assumes that the array is unique - if multiple entries, will not necessarily find all of them

        'Assume in sorted order
        'b_SortList will sort a string list into sorted order.

        Dim i As Integer
        Dim Lower As Integer
        Dim Upper As Integer

        Lower = l
        Upper = r
        ' The loop can stop with two candidates left unchecked; the tests below cover them, which
        ' also handles ranges of one or two elements.
        Do While Upper - Lower > 1
            i = (Lower + Upper) / 2
            Select Case StrComp(sToMatch, sSortedArray(i))
                Case 1
                    Lower = i
                Case -1
                    Upper = i
                Case 0
                    i_FastFindStringInSortedList = i
                    Exit Function
            End Select
        Loop

        ' Lower is tested first, so when both ends match, the lower position is returned.
        If sToMatch = sSortedArray(Lower) Then
            i_FastFindStringInSortedList = Lower
        Else
            If sToMatch = sSortedArray(Upper) Then
                i_FastFindStringInSortedList = Upper
            Else
                i_FastFindStringInSortedList = -1
            End If
        End If
    End Function
    ''' <summary>
    ''' Binary search over a Long array sorted ascending, with the same bracketing as
    ''' i_FastFindStringInSortedList. The sign of the difference between the target and the probed
    ''' value decides which end moves. Returns the position or -1.
    ''' </summary>
    Public Function i_FastFindInt64InSortedList(ByRef iNumberToMatch As Long, ByRef iSortedArray() As Long, ByRef l As Integer, ByRef r As Integer) As Integer
        'Assume in sorted order
        'b_SortList will sort a string list into sorted order.

        Dim i As Integer
        Dim Lower As Integer
        Dim Upper As Integer

        Dim iMatch As Long

        Lower = l
        Upper = r
        Do While Upper - Lower > 1
            i = (Lower + Upper) / 2
            iMatch = iNumberToMatch - iSortedArray(i)
            If iMatch = 0 Then
                i_FastFindInt64InSortedList = i
                Exit Function
            ElseIf iMatch > 0 Then
                Lower = i
            ElseIf iMatch < 0 Then
                Upper = i
            End If
        Loop

        If iNumberToMatch = iSortedArray(Lower) Then
            i_FastFindInt64InSortedList = Lower
        Else
            If iNumberToMatch = iSortedArray(Upper) Then
                i_FastFindInt64InSortedList = Upper
            Else
                i_FastFindInt64InSortedList = -1
            End If
        End If
    End Function
    ''' <summary>
    ''' Binary search through a sorted index: the probe at sorted position i reads
    ''' sUnsortedArray(iSortedIndex(i)). The result is a position in the index, not in
    ''' sUnsortedArray, so callers check for -1 and then read iSortedIndex(result) to reach the row.
    ''' It matches the order that QuickSortStringsViaIndex produces, as used by ReadLookupTable.
    ''' </summary>
    Public Function i_FastFindStringInIndexSortedList(ByRef sStringToMatch As String, ByRef sUnsortedArray() As String, ByRef iSortedIndex() As Integer, ByRef l As Integer, ByRef r As Integer) As Integer
        'Assume in sorted order
        'b_SortList will sort a string list into sorted order.

        Dim i As Integer
        Dim Lower As Integer
        Dim Upper As Integer

        Lower = l
        Upper = r
        Do While Upper - Lower > 1
            i = (Lower + Upper) / 2
            Select Case StrComp(sStringToMatch, sUnsortedArray(iSortedIndex(i)))
                Case 1
                    Lower = i
                Case -1
                    Upper = i
                Case 0
                    i_FastFindStringInIndexSortedList = i
                    Exit Function
            End Select
        Loop

        If sStringToMatch = sUnsortedArray(iSortedIndex(Lower)) Then
            i_FastFindStringInIndexSortedList = Lower
        Else
            If sStringToMatch = sUnsortedArray(iSortedIndex(Upper)) Then
                i_FastFindStringInIndexSortedList = Upper
            Else
                i_FastFindStringInIndexSortedList = -1
            End If
        End If
    End Function
    ''' <summary>
    ''' Integer version of the index search. Example: values 40, 10, 30, 20 with index 2, 4, 3, 1
    ''' over 1..4, searching for 30. Probe 2 (2.5 rounded) reads 20, so Lower becomes 2; probe 3
    ''' reads 30 and returns 3, and iSortedIndex(3) = 3 is the row.
    ''' </summary>
    Public Function i_FastFindIntegerInIndexSortedList(ByRef iNumberToMatch As Integer, ByRef iUnsortedArray() As Integer, ByRef iSortedIndex() As Integer, ByRef l As Integer, ByRef r As Integer) As Integer
        'Assume in sorted order
        'b_SortList will sort a string list into sorted order.

        Dim i As Integer
        Dim Lower As Integer
        Dim Upper As Integer

        Dim i2 As Integer

        Lower = l
        Upper = r
        Do While Upper - Lower > 1
            i = (Lower + Upper) / 2
            i2 = iNumberToMatch - iUnsortedArray(iSortedIndex(i))
            If i2 > 0 Then
                Lower = i
            ElseIf i2 < 0 Then
                Upper = i
            ElseIf i2 = 0 Then
                i_FastFindIntegerInIndexSortedList = i
                Exit Function
            End If
        Loop

        If iNumberToMatch = iUnsortedArray(iSortedIndex(Lower)) Then
            i_FastFindIntegerInIndexSortedList = Lower
        Else
            If iNumberToMatch = iUnsortedArray(iSortedIndex(Upper)) Then
                i_FastFindIntegerInIndexSortedList = Upper
            Else
                i_FastFindIntegerInIndexSortedList = -1
            End If
        End If
    End Function
    ''' <summary>
    ''' Runs the same search as i_FastFindStringInIndexSortedList but never returns -1; without an
    ''' exact hit it returns Upper. When the key lies strictly between the first and last strings of
    ''' the range, that is the sorted position of the first string greater than the key. Searching
    ''' "c" among "a", "b", "d", "e" returns 3.
    ''' </summary>
    Public Function i_FastFindStringInIndexSortedListClosestMatch(ByRef sStringToMatch As String, ByRef sUnsortedArray() As String, ByRef iSortedIndex() As Integer, ByRef l As Integer, ByRef r As Integer) As Integer
        'Results return the position of the closest match in a LexicoGraphic order

        'Assume in sorted order
        'b_SortList will sort a string list into sorted order.

        Dim i As Integer
        Dim Lower As Integer
        Dim Upper As Integer

        Lower = l
        Upper = r
        Do While Upper - Lower > 1
            i = (Lower + Upper) / 2
            Select Case StrComp(sStringToMatch, sUnsortedArray(iSortedIndex(i)))
                Case 1
                    Lower = i
                Case -1
                    Upper = i
                Case 0
                    i_FastFindStringInIndexSortedListClosestMatch = i
                    Exit Function
            End Select
        Loop

        If sStringToMatch = sUnsortedArray(iSortedIndex(Lower)) Then
            i_FastFindStringInIndexSortedListClosestMatch = Lower
        Else
            i_FastFindStringInIndexSortedListClosestMatch = Upper
        End If
    End Function
    ''' <summary>
    ''' Gives each element of iArray(l..r) a rank in fRanks, the largest value getting rank l, the
    ''' next l + 1 and so on. Tied values share the mean of the ranks they cover. Example with l =
    ''' 1: 10, 20, 20, 5 get ranks 3, 1.5, 1.5, 4. iArray is only read; all reordering happens in
    ''' rankArrayToSort.
    ''' </summary>
    Public Sub AssignRanksToListOfNumbers(ByRef iArray() As Integer, ByRef fRanks() As Single, ByRef l As Integer, ByRef r As Integer)
        Dim rankArrayToSort() As Integer
        'fRanks is a passed array that assigns a rank to every element
        ' iArray is an array of numbers that is not re-ordered by AssignRanksToListOfNumbers.
        Dim i As Integer
        Dim j As Integer

        Dim bCounting As Boolean
        Dim iFirstTieValue As Integer
        Dim fRunningTotal As Single

        ' Both arrays are recreated, so any earlier contents of fRanks are lost and positions
        ' below l stay 0.
        ReDim rankArrayToSort(r)
        ReDim fRanks(r)
        ' Create list that will be sorted inside the sort routine
        For i = l To r
            rankArrayToSort(i) = i
        Next i

        ' First sort the values in descending order with their index so that  the list's band about the middle
        QuickSortNumbersDescendingViaIndex(iArray, rankArrayToSort, l, r)

        ' Populate the ranks with the rankings from the centre out
        For i = l To r
            ' fRanks is written at the element's own position, so fRanks(k) is element k's place
            ' in the descending order.
            fRanks(rankArrayToSort(i)) = i
            ' Create list that will be sorted inside the sort routine
            rankArrayToSort(i) = i
        Next i

        ' Then sort the rankings (with thier index) into ascending order (of the index) so that the array is sort of in balance about the middle again
        QuickSortSingleViaIndex(fRanks, rankArrayToSort, l, r)

        ' Now deal with ties by averaging the ranks
        ' Will do a bubble and look for change in the original index (Against the rank) until you have found two, then keep going until you find a new value
        For i = l To r - 1
            ' After the second sort, neighbouring entries of rankArrayToSort are elements with
            ' adjacent ranks, so equal values sit next to each other and form runs.
            If iArray(rankArrayToSort(i)) = iArray(rankArrayToSort(i + 1)) Then
                ' This element is the same as the next one - enter bubble and look for change in the original list of numbers while counting!
                ' Leading edge set
                If bCounting Then
                    'continuing
                    fRunningTotal = fRunningTotal + fRanks(rankArrayToSort(i))
                Else
                    ' starting to count
                    bCounting = True
                    ' iFirstTieValue marks where the run starts in rank order, and the running
                    ' total already includes this first element.
                    iFirstTieValue = i
                    fRunningTotal = fRanks(rankArrayToSort(i))
                End If
            Else
                ' This element is not the same as the next one.
                If bCounting Then
                    ' it is the end of a run so calculate average rank
                    fRunningTotal = fRunningTotal + fRanks(rankArrayToSort(i))
                    ' The run covers positions iFirstTieValue..i, which is i - iFirstTieValue + 1
                    ' elements; for ranks 1 and 2 the mean is 1.5.
                    fRunningTotal = fRunningTotal / (i - iFirstTieValue + 1)
                    For j = iFirstTieValue To i
                        fRanks(rankArrayToSort(j)) = fRunningTotal
                    Next j
                    bCounting = False

                Else
                    ' nothing happening, move on
                End If
            End If
        Next i

        ' Deal with last possible run of identical numbers
        If bCounting Then
            ' A run that reaches r never meets a differing neighbour inside the loop, so it is
            ' averaged here, with element r added to the total.
            fRunningTotal = fRunningTotal + fRanks(rankArrayToSort(r))
            fRunningTotal = fRunningTotal / (r - iFirstTieValue + 1)
            For j = iFirstTieValue To r
                fRanks(rankArrayToSort(j)) = fRunningTotal
            Next j

        End If


    End Sub
    ''' <summary>
    ''' Sorts rows l..r by iMainArray alone, ascending, and moves iSecondArray and iThirdArray with
    ''' each swap. Rows with equal main values come out in no defined order;
    ''' QuickSortIntegersWith2Integers is the variant whose other arrays break ties.
    ''' </summary>
    Public Sub QuickSortNumbersWith2NumbersAscending(ByRef iMainArray() As Integer, ByRef iSecondArray() As Integer, ByRef iThirdArray() As Integer, ByRef l As Integer, ByRef r As Integer)
        Dim p As Integer
        Dim i3 As Integer
        Dim i2 As Integer

        Dim iTemp As Integer
        Dim iSecondTemp As Integer
        Dim iThirdTemp As Integer

        Dim i As Integer
        Dim j As Integer


        ' ... Partition

        i = l
        j = r
        p = iMainArray((l + r) / 2)
        Do Until i > j
            ' The scans use strict comparisons, so both stop on values equal to the pivot and
            ' those get swapped across. This keeps long runs of equal keys from leaving one side
            ' empty.
            Do While (iMainArray(i) < p) And i < r
                i = i + 1
            Loop

            Do While (p < iMainArray(j)) And j > l
                j = j - 1
            Loop

            If i < j Then
                iSecondTemp = iSecondArray(i)
                iThirdTemp = iThirdArray(i)
                iTemp = iMainArray(i)
                iSecondArray(i) = iSecondArray(j)
                iThirdArray(i) = iThirdArray(j)
                iMainArray(i) = iMainArray(j)
                iSecondArray(j) = iSecondTemp
                iThirdArray(j) = iThirdTemp
                iMainArray(j) = iTemp
            End If

            If i <= j Then
                i = i + 1
                j = j - 1
            End If
        Loop

        ' ... Recursion
        If l < j Then
            QuickSortNumbersWith2NumbersAscending(iMainArray, iSecondArray, iThirdArray, l, j)
        End If

        If i < r Then
            QuickSortNumbersWith2NumbersAscending(iMainArray, iSecondArray, iThirdArray, i, r)
        End If

    End Sub
    ''' <summary>
    ''' Overload with a Single third array. The ordering is the same single-key ascending sort by
    ''' iMainArray, with iSecondArray and fThirdArray swapped alongside.
    ''' </summary>
    Public Sub QuickSortNumbersWith2NumbersAscending(ByRef iMainArray() As Integer, ByRef iSecondArray() As Integer, ByRef fThirdArray() As Single, ByRef l As Integer, ByRef r As Integer)
        Dim p As Integer
        Dim i2 As Integer

        Dim iTemp As Integer
        Dim iSecondTemp As Integer
        Dim fThirdTemp As Single

        Dim i As Integer
        Dim j As Integer


        ' ... Partition

        i = l
        j = r
        p = iMainArray((l + r) / 2)
        Do Until i > j
            Do While (iMainArray(i) < p) And i < r
                i = i + 1
            Loop

            Do While (p < iMainArray(j)) And j > l
                j = j - 1
            Loop

            If i < j Then
                iSecondTemp = iSecondArray(i)
                fThirdTemp = fThirdArray(i)
                iTemp = iMainArray(i)
                iSecondArray(i) = iSecondArray(j)
                fThirdArray(i) = fThirdArray(j)
                iMainArray(i) = iMainArray(j)
                iSecondArray(j) = iSecondTemp
                fThirdArray(j) = fThirdTemp
                iMainArray(j) = iTemp
            End If

            If i <= j Then
                i = i + 1
                j = j - 1
            End If
        Loop

        ' ... Recursion
        If l < j Then
            QuickSortNumbersWith2NumbersAscending(iMainArray, iSecondArray, fThirdArray, l, j)
        End If

        If i < r Then
            QuickSortNumbersWith2NumbersAscending(iMainArray, iSecondArray, fThirdArray, i, r)
        End If

    End Sub
    ''' <summary>
    ''' Boolean counterpart of i_ArrayIsInAscendingOrder: returns True when no element of
    ''' iArray(l..r) is greater than the one after it.
    ''' </summary>
    Public Function b_ListIsSortedAscending(ByRef iArray() As Integer, ByRef l As Integer, ByRef r As Integer) As Boolean
        Dim i As Integer
        For i = l To r - 1
            If iArray(i) > iArray(i + 1) Then
                b_ListIsSortedAscending = False
                Exit Function
            End If
        Next
        b_ListIsSortedAscending = True
    End Function
    ''' <summary>
    ''' Builds a random order of 1..iTotalNumbers by giving each number a random key and sorting the
    ''' numbers by that key. The keys are whole numbers 0..99999. Numbers that draw the same key
    ''' come out in increasing order, because the two-key sort uses the number itself as the
    ''' tie-break.
    ''' </summary>
    Public Sub MakeRandomOrderedListOfNumbers(ByRef iRandomOrderNumberList() As Integer, ByVal iTotalNumbers As Integer)
        ' Makes a list of integers from 1 to iTotalNumbers in a random order in iRandomOrder Number list.
        Dim i As Integer
        Dim iRandomForSorting() As Integer

        ReDim iRandomOrderNumberList(iTotalNumbers)
        ReDim iRandomForSorting(iTotalNumbers)
        ' Randomize seeds Rnd from the system timer, so separate runs give different orders.
        Randomize()
        For i = 1 To iTotalNumbers
            iRandomForSorting(i) = Int(Rnd() * 100000)
            iRandomOrderNumberList(i) = i
        Next i

        QuickSortNumbersWithNumbers(iRandomForSorting, iRandomOrderNumberList, 1, iTotalNumbers)
    End Sub
    ''' <summary>
    ''' iIndex must already have room for slots 1..iCount, because it is not resized here.
    ''' Afterwards iDataForSorting(iIndex(1)) is the smallest value, and the data array itself keeps
    ''' its order.
    ''' </summary>
    Public Sub MakeIndexForInteger(ByRef iDataForSorting() As Integer, ByRef iIndex() As Integer, ByVal iCount As Integer)
        ' iDataForSorting is to the integers to be sorted
        ' iIndex prvides the sorted order end result
        ' iCount is the number of values in iDataForSotrting

        ' It initially fills iIndex with integers from 1 to iCount
        Dim i As Integer

        For i = 1 To iCount
            iIndex(i) = i
        Next i

        QuickSortNumbersViaIndex(iDataForSorting, iIndex, 1, iCount)


    End Sub
    ''' <summary>
    ''' Sorts the lines of a tab-delimited file by one text column and then one numeric column, both
    ''' given 1-based, and writes them to sOutputFile. Blank lines and lines lacking either column
    ''' are dropped. A header line, when present, is copied to the output first and never sorted.
    ''' Descending output is the ascending order written backwards, so both keys come out
    ''' descending.
    ''' </summary>
    Public Sub SortFileOnColumnsTextInteger(ByRef sInputFile As String, ByVal iColSortFirst As Integer, ByVal iColSortSecond As Integer, ByVal bContainsHeader As Boolean, ByVal bSortAscending As Boolean, ByRef sOutputFile As String)
        Dim i As Integer
        Dim iColMax As Integer
        Dim iL As Integer
        Dim iLineCount As Integer
        Dim iTotalLines As Integer

        Dim sAllLines() As String
        Dim sSortColumn() As String
        Dim iSortColumn() As Long
        Dim iIndex() As Integer

        Dim sNextLine As String
        Dim sFields() As String

        ' Allocates one slot more than the counted lines, since data goes into slots 1..iL and
        ' slot 0 stays empty.
        iTotalLines = i_CountLinesInFile(sInputFile, False) + 1
        ' The caller's 1-based column numbers become positions in the split array. iColMax is the
        ' larger of the two, and a line is used only if it has a field at that position.
        iColSortFirst = iColSortFirst - 1
        iColSortSecond = iColSortSecond - 1
        If iColSortSecond > iColSortFirst Then
            iColMax = iColSortSecond
        Else
            iColMax = iColSortFirst
        End If

        ' Bring generic file into parallel arrays in memory
        ReDim sAllLines(iTotalLines)
        ReDim sSortColumn(iTotalLines)
        ReDim iSortColumn(iTotalLines)

        ReDim iIndex(iTotalLines)
        Dim SR As New System.IO.StreamReader(sInputFile)
        ' The output is opened before reading so the header can be written straight through, ahead
        ' of the sorted lines.
        Dim SW As New System.IO.StreamWriter(sOutputFile)
        sNextLine = SR.ReadLine()
        If sNextLine IsNot Nothing Then
            If bContainsHeader Then
                SW.WriteLine(sNextLine)
                sNextLine = SR.ReadLine()
            End If
        End If
        Do Until sNextLine Is Nothing
            If sNextLine <> "" Then
                sFields = sNextLine.Split(ControlChars.Tab)
                If UBound(sFields) >= iColMax Then
                    ' can use this one
                    iL = iL + 1
                    sAllLines(iL) = sNextLine
                    sSortColumn(iL) = sFields(iColSortFirst)
                    ' Val reads the leading number of the field and gives 0 when there is none:
                    ' "42abc" gives 42 and "n/a" gives 0.
                    iSortColumn(iL) = Val(sFields(iColSortSecond))
                    iIndex(iL) = iL
                End If
            End If
            sNextLine = SR.ReadLine
        Loop
        SR.Close()

        ' Sort iIndex(), ascending to order the sort by primary, secondary
        ' Make index
        IndexedSortStringLongAndWrite(sAllLines, sSortColumn, iSortColumn, iIndex, iL, bSortAscending, SW)
        SW.Close()
    End Sub
    ''' <summary>
    ''' Sorts a tab-delimited file by two numeric columns (1-based) with all lines held in memory.
    ''' If the arrays cannot be allocated, an ascending request falls back to
    ''' SortFile2IntegersAscending_LargeFile, passing the columns already converted to 0-based
    ''' positions. A descending request is refused with a message.
    ''' </summary>
    Public Sub SortFileOnColumns2Integers(ByRef sInputFile As String, ByVal iColSortFirst As Integer, ByVal iColSortSecond As Integer, ByVal bContainsHeader As Boolean, ByVal bSortAscending As Boolean, ByRef sOutputFile As String)
        Dim iColMax As Integer
        Dim iL As Integer
        Dim iLineCount As Integer
        Dim iTotalLines As Integer

        Dim sAllLines() As String
        Dim iSortColumn1() As Integer
        Dim iSortColumn2() As Integer
        Dim iIndex() As Integer

        Dim sNextLine As String
        Dim sFields() As String

        iTotalLines = i_CountLinesInFile(sInputFile, False) + 1
        iColSortFirst = iColSortFirst - 1
        iColSortSecond = iColSortSecond - 1
        If iColSortSecond > iColSortFirst Then
            iColMax = iColSortSecond
        Else
            iColMax = iColSortFirst
        End If

        ' Bring generic file into parallel arrays in memory
        Try
            ' The four ReDims sit inside the Try, so an allocation failure for a huge file lands
            ' in the Catch below.
            ReDim sAllLines(iTotalLines)
            ReDim iSortColumn1(iTotalLines)
            ReDim iSortColumn2(iTotalLines)

            ReDim iIndex(iTotalLines)
        Catch Ex As Exception
            If bSortAscending Then
                SortFile2IntegersAscending_LargeFile(sInputFile, iColSortFirst, iColSortSecond, bContainsHeader, sOutputFile)
                Exit Sub
            Else
                MsgBox("File too long to sort descending: " & sInputFile & ControlChars.NewLine & Ex.Message)
                Exit Sub
            End If
        End Try

        Dim SR As New System.IO.StreamReader(sInputFile)
        Dim SW As New System.IO.StreamWriter(sOutputFile)
        ' The Finally closes both streams whatever happens while reading, sorting or writing.
        Try
        sNextLine = SR.ReadLine
        If sNextLine IsNot Nothing Then
            If bContainsHeader Then
                SW.WriteLine(sNextLine)
                sNextLine = SR.ReadLine
            End If
        End If

        Do Until sNextLine Is Nothing
            If sNextLine <> "" Then
                sFields = sNextLine.Split(ControlChars.Tab)
                If UBound(sFields) >= iColMax Then
                    ' can use this one
                    iL = iL + 1
                    sAllLines(iL) = sNextLine
                    iSortColumn1(iL) = Val(sFields(iColSortFirst))
                    iSortColumn2(iL) = Val(sFields(iColSortSecond))
                    iIndex(iL) = iL
                End If
            End If
            sNextLine = SR.ReadLine
        Loop
        SR.Close()

        ' Sort iIndex(), ascending to order the sort by primary, secondary
        ' Make index
        Indexed2IntegersSortAndWrite(sAllLines, iSortColumn1, iSortColumn2, iIndex, iL, bSortAscending, SW)
        Finally
            SR.Close()
            SW.Close()
        End Try
    End Sub
    ''' <summary>
    ''' Sorts the lines of a tab-delimited file by two text columns given 1-based, first column then
    ''' second, using the string operators of QuickSort2StringsViaIndex. Header, blank lines and
    ''' short lines are handled as in SortFileOnColumnsTextInteger.
    ''' </summary>
    Public Sub SortFileOnColumnsTextText(ByRef sInputFile As String, ByVal iColSortFirst As Integer, ByVal iColSortSecond As Integer, ByVal bContainsHeader As Boolean, ByVal bSortAscending As Boolean, ByRef sOutputFile As String)
        Dim i As Integer
        Dim iColMax As Integer
        Dim iL As Integer
        Dim iLineCount As Integer
        Dim iTotalLines As Integer

        Dim sAllLines() As String
        Dim sSortColumn1() As String
        Dim sSortColumn2() As String
        Dim iIndex() As Integer

        Dim sNextLine As String
        Dim sFields() As String

        iTotalLines = i_CountLinesInFile(sInputFile, False) + 1
        iColSortFirst = iColSortFirst - 1
        iColSortSecond = iColSortSecond - 1
        If iColSortSecond > iColSortFirst Then
            iColMax = iColSortSecond
        Else
            iColMax = iColSortFirst
        End If

        ' Bring generic file into parallel arrays in memory
        ReDim sAllLines(iTotalLines)
        ReDim sSortColumn1(iTotalLines)
        ReDim sSortColumn2(iTotalLines)

        ReDim iIndex(iTotalLines)
        Dim SR As New System.IO.StreamReader(sInputFile)
        Dim SW As New System.IO.StreamWriter(sOutputFile)
        sNextLine = SR.ReadLine

        If sNextLine IsNot Nothing Then
            If bContainsHeader Then
                SW.WriteLine(sNextLine)
                sNextLine = SR.ReadLine
            End If
        End If

        Do Until sNextLine Is Nothing
            If sNextLine <> "" Then
                sFields = sNextLine.Split(ControlChars.Tab)
                If UBound(sFields) >= iColMax Then
                    ' can use this one
                    iL = iL + 1
                    sAllLines(iL) = sNextLine
                    sSortColumn1(iL) = sFields(iColSortFirst)
                    sSortColumn2(iL) = sFields(iColSortSecond)
                    iIndex(iL) = iL
                End If
            End If
            sNextLine = SR.ReadLine
        Loop
        SR.Close()

        ' Sort iIndex(), ascending to order the sort by primary, secondary
        ' Make index
        IndexedSort2StringsAndWrite(sAllLines, sSortColumn1, sSortColumn2, iIndex, iL, bSortAscending, SW)
        SW.Close()
    End Sub
    ''' <summary>
    ''' Orders iIndex(1..iLineCount) by the two integer columns and writes sLines through it; the
    ''' index must already hold the row numbers 1..iLineCount. For descending output the same
    ''' ascending index is walked from the end, so rows tied on both keys also appear reversed.
    ''' </summary>
    Private Sub Indexed2IntegersSortAndWrite(ByRef sLines() As String, ByRef iFirstCol() As Integer, ByRef iSecondCol() As Integer, ByRef iIndex() As Integer, ByRef iLineCount As Integer, ByVal bSortAscending As Boolean, ByRef swOut As IO.StreamWriter)
        ' iCol1 and iCol2 are one indexed
        ' Make index
        Dim i As Integer

        'Make sure its ascending in 1) and 2)
        QuickSort2IntegersViaIndex(iFirstCol, iSecondCol, iIndex, 1, iLineCount)

        ' And then write it in the correct direction
        If bSortAscending Then
            For i = 1 To iLineCount
                swOut.WriteLine(sLines(iIndex(i)))
            Next
        Else
            For i = iLineCount To 1 Step -1
                swOut.WriteLine(sLines(iIndex(i)))
            Next
        End If
    End Sub
    ''' <summary>
    ''' Uses the same write pattern, keyed on a text column and then a Long column. The lines reach
    ''' the writer unchanged; only their order differs.
    ''' </summary>
    Private Sub IndexedSortStringLongAndWrite(ByRef sLines() As String, ByRef sFirstCol() As String, ByRef iSecondCol() As Long, ByRef iIndex() As Integer, ByRef iLineCount As Integer, ByVal bSortAscending As Boolean, ByRef swOut As IO.StreamWriter)
        ' Make index
        Dim i As Integer

        'Make sure its ascending in 1) and 2)
        QuickSortStringWithLongViaIndex(sFirstCol, iSecondCol, iIndex, 1, iLineCount)

        ' And then write it in the correct direction
        If bSortAscending Then
            For i = 1 To iLineCount
                swOut.WriteLine(sLines(iIndex(i)))
            Next
        Else
            For i = iLineCount To 1 Step -1
                swOut.WriteLine(sLines(iIndex(i)))
            Next
        End If
    End Sub
    ''' <summary>
    ''' Uses the same pattern keyed on two text columns. swOut is left open, and the caller closes
    ''' it after the sorted lines follow any header it already wrote.
    ''' </summary>
    Private Sub IndexedSort2StringsAndWrite(ByRef sLines() As String, ByRef sFirstCol() As String, ByRef sSecondCol() As String, ByRef iIndex() As Integer, ByRef iLineCount As Integer, ByVal bSortAscending As Boolean, ByRef swOut As IO.StreamWriter)
        ' iCol1 and iCol2 are one indexed
        ' Make index
        Dim i As Integer

        'Make sure its ascending in 1) and 2)
        QuickSort2StringsViaIndex(sFirstCol, sSecondCol, iIndex, 1, iLineCount)

        ' And then write it in the correct direction
        If bSortAscending Then
            For i = 1 To iLineCount
                swOut.WriteLine(sLines(iIndex(i)))
            Next
        Else
            For i = iLineCount To 1 Step -1
                swOut.WriteLine(sLines(iIndex(i)))
            Next
        End If
    End Sub
    ''' <summary>
    ''' Sorts a tab-delimited file by a single text column. Unlike the two-column sorters,
    ''' iColSortFirst is used as the split-array position as given, without subtracting 1, so 0
    ''' selects the first field.
    ''' </summary>
    Public Sub SortFileOnColumnsText(ByRef sInputFile As String, ByVal iColSortFirst As Integer, ByVal bContainsHeader As Boolean, ByVal bSortAscending As Boolean, ByRef sOutputFile As String)
        Dim i As Integer
        Dim iL As Integer
        Dim iTotalLines As Integer

        Dim sAllLines() As String
        Dim sSortColumn() As String
        Dim sIndexColumn() As String
        Dim iIndex() As Integer

        Dim sNextLine As String
        Dim sFields() As String
        Dim iMaxColumns As Integer

        iMaxColumns = -1
        iTotalLines = i_CountLinesInFile(sInputFile, False) + 1

        ReDim sAllLines(iTotalLines)
        ReDim sSortColumn(iTotalLines)
        ReDim iIndex(iTotalLines)
        Dim SR As New System.IO.StreamReader(sInputFile)
        Dim SW As New System.IO.StreamWriter(sOutputFile)
        sNextLine = SR.ReadLine
        If sNextLine IsNot Nothing Then
            If bContainsHeader Then
                SW.WriteLine(sNextLine)
                sNextLine = SR.ReadLine
            End If
        End If

        Do Until sNextLine Is Nothing
            If sNextLine <> "" Then
                sFields = sNextLine.Split(ControlChars.Tab)
                If UBound(sFields) >= iColSortFirst Then
                    ' can use this one
                    iL = iL + 1
                    sAllLines(iL) = sNextLine
                    sSortColumn(iL) = sFields(iColSortFirst)
                    iIndex(iL) = iL
                End If
            End If
            sNextLine = SR.ReadLine
        Loop
        SR.Close()

        ' Sort iIndex(), ascending to order the sort by primary, secondary
        ' Make index
        IndexedSortAndWrite(sAllLines, sSortColumn, iIndex, iL, bSortAscending, SW)
        SW.Close()
    End Sub
    ''' <summary>
    ''' Single-key version: orders iIndex by sFirstCol with QuickSortStringsViaIndex, so the order
    ''' follows StrComp under the file's compare setting. The lines are then written forward or
    ''' backward.
    ''' </summary>
    Private Sub IndexedSortAndWrite(ByRef sLines() As String, ByRef sFirstCol() As String, ByRef iIndex() As Integer, ByRef iLineCount As Integer, ByVal bSortAscending As Boolean, ByRef swOut As IO.StreamWriter)
        ' Make index
        Dim i As Integer

        QuickSortStringsViaIndex(sFirstCol, iIndex, 1, iLineCount)

        ' And then write it in the correct direction
        If bSortAscending Then
            For i = 1 To iLineCount
                swOut.WriteLine(sLines(iIndex(i)))
            Next
        Else
            For i = iLineCount To 1 Step -1
                swOut.WriteLine(sLines(iIndex(i)))
            Next
        End If
    End Sub
    ''' <summary>
    ''' Loads a key-value lookup from a tab-delimited file with a header row. Each later line that
    ''' has both columns adds a key and a value in slots 1..iKeyCount. Keys are sorted as strings
    ''' through iKeySortIndex, so numeric keys order by text, with "10" before "9".
    ''' i_FastFindStringInIndexSortedList finds keys in this same order.
    ''' </summary>
    Public Sub ReadLookupTable(ByRef sLookupFile As String, ByVal iLookupCol As Integer, ByVal iInsertCol As Integer, ByRef sKey() As String, ByRef sValue() As String, ByRef iKeySortIndex() As Integer, ByRef iKeyCount As Integer, ByRef sNewColHeader As String)

        ' the tab delimited loookup file sLookupFile has a lookup value (integer or int64) in column
        ' iLookupCol and the inserted col has other info (often entire text cell)
        ' The function creates three parallel arrays of size iKeyCount.
        ' The first (sKey) contains strings and is alphabetically sorted (using the functional call)
        ' The second (sValue)
        ' The third (iKeySortIndex) is quick sorted by the sKey array and contains an integer sequence array

        ' Get array size (assumed header row) and OK
        iKeyCount = 0
        Dim iMax As Integer
        Dim sNextLine As String
        Dim sFields() As String
        iMax = i_CountLinesInFile(sLookupFile, False)
        ' Fewer than two counted lines means at most a header, so nothing is loaded and iKeyCount
        ' stays 0.
        If iMax < 2 Then Exit Sub

        ' OK, create the arrays
        ReDim sKey(iMax)
        ReDim sValue(iMax)
        ReDim iKeySortIndex(iMax)

        ' Open the file, read it and fill the arrays
        Dim SR As New System.IO.StreamReader(sLookupFile)
        sNextLine = SR.ReadLine
        sFields = sNextLine.Split(ControlChars.Tab)
        ' The header line is not stored as a key; only its iInsertCol field is kept.
        sNewColHeader = sFields(iInsertCol)
        sNextLine = SR.ReadLine

        Do While Not sNextLine Is Nothing
            sFields = sNextLine.Split(ControlChars.Tab)
            ' A line is kept when it has both the lookup and the insert column.
            If UBound(sFields) >= System.Math.Max(iInsertCol, iLookupCol) Then
                ' can use this line
                iKeyCount = iKeyCount + 1
                sKey(iKeyCount) = sFields(iLookupCol)
                sValue(iKeyCount) = sFields(iInsertCol)
                iKeySortIndex(iKeyCount) = iKeyCount
            End If
            sNextLine = SR.ReadLine
        Loop
        SR.Close()

        ' Sort them
        QuickSortStringsViaIndex(sKey, iKeySortIndex, 1, iKeyCount)

    End Sub
    ''' <summary>
    ''' Rewrites a tab-delimited file sorted by an integer column ascending and, within each
    ''' integer, by a double column descending; columns are 0-based positions. The first line is
    ''' always treated as a header and written first. Lines that do not reach iDoubleCol stay in the
    ''' output with both keys at 0. If the arrays cannot be allocated, the chunked _LargeFile
    ''' version takes over.
    ''' </summary>
    Public Sub SortFileIntegerAscendingDoubleDescending(ByRef sSourceFile As String, ByVal iIntegerCol As Integer, ByVal iDoubleCol As Integer, ByRef sSaveFile As String)
        ' Sorts iIntegerCol in ascending order and iDoubleCol in descending order and then saves the file
        ' handels only files with up to 2,147,483,647 lines
        ' Cosorts only, doesn't change.
        ' if we were creating a file with merge sets we have already quick sorted the information, but have no index for it
        ' When we have index information, can use an index for the quick sort

        Dim iL As Integer
        Dim iMaxLines As Integer
        Dim iLineRead As Integer

        Dim sLineRead() As String
        Dim iIndex() As Integer
        Dim iIntegerCol1() As Integer
        Dim fColumn2() As Double

        ' Get array size for input file and OK
        iMaxLines = i_CountLinesInFile(sSourceFile, False)
        If iMaxLines < 2 Then
            ' no lines or a header line followed by no lines - don't sort, just copy
            System.IO.File.Copy(sSourceFile, sSaveFile)
            Exit Sub
        End If

        ' Create arrays
        Try
            ' The index and line arrays get one extra slot because the loop stores the final
            ' Nothing from ReadLine one position past the last line.
            ReDim iIndex(iMaxLines + 1)
            ReDim sLineRead(iMaxLines + 1)
            ReDim iIntegerCol1(iMaxLines)
            ReDim fColumn2(iMaxLines)
        Catch ex As Exception
            ' there isn't enough memory
            SortFileIntegerAscendingDoubleDescending_LargeFile(sSourceFile, iIntegerCol, iDoubleCol, sSaveFile)
            Exit Sub
        End Try

        ' Read in the lines and do some pre-processing of the two columns
        Dim sFields() As String
        Dim SR As New System.IO.StreamReader(sSourceFile)
        ' Slot 0 holds the header line, and data lines start at slot 1.
        sLineRead(iLineRead) = SR.ReadLine()
        iLineRead = iLineRead + 1
        sLineRead(iLineRead) = SR.ReadLine()
        iIndex(iLineRead) = iLineRead
        Do While Not sLineRead(iLineRead) Is Nothing
            sFields = sLineRead(iLineRead).Split(ControlChars.Tab)
            ' Every line gets an index entry, including lines whose keys stay at their default of
            ' 0.
            iIndex(iLineRead) = iLineRead
            If UBound(sFields) >= iDoubleCol Then
                ' OK, use this line and convert data in the relevant columns
                iIntegerCol1(iLineRead) = Val(sFields(iIntegerCol))
                fColumn2(iLineRead) = Val(sFields(iDoubleCol))

            End If

            ' Get next line
            iLineRead = iLineRead + 1
            sLineRead(iLineRead) = SR.ReadLine()
        Loop
        SR.Close()
        ' Steps back from the slot that received Nothing to the last real line.
        iLineRead = iLineRead - 1

        ' Sort the lines
        QuickSortIntegerAscendingDoubleDescendingViaIndex(iIntegerCol1, fColumn2, iIndex, 1, iLineRead)

        ' Save the lines
        Dim sw As New System.IO.StreamWriter(sSaveFile)
        ' First write the header
        sw.WriteLine(sLineRead(0))

        For iL = 1 To iLineRead
            sw.WriteLine(sLineRead(iIndex(iL)))
        Next
        sw.Close()
    End Sub
    ''' <summary>
    ''' Sorts a file too large for memory by two integer columns (0-based), ascending. A first pass
    ''' samples the first column, and the sorted samples yield iChunks - 1 break values that split
    ''' the integer range into iChunks ranges. For each range,
    ''' SortFile2IntegersAscendingBetweenTwoIntegerValues rereads the whole file, keeps the lines in
    ''' that range, sorts them and appends them to one output stream. The ranges therefore come out
    ''' in increasing order.
    ''' </summary>
    Public Sub SortFile2IntegersAscending_LargeFile(ByRef sSourceFile As String, ByVal iCol1 As Integer, ByVal iCol2 As Integer, ByVal bContainsHeader As Boolean, ByRef sSaveFile As String)
        ' Sorts iIntegerCol in ascending order and iInteger2Col in ascending order and then saves the file
        ' handels only files with up to 2,147,483,647 lines
        ' Cosorts only, doesn't change.
        ' if we were creating a file with merge sets we have already quick sorted the information, but have no index for it
        ' When we have index information, can use an index for the quick sort
        ' This cannot use an index as it copies out the file in chunks

        Dim iMaxLines As Integer
        ' Get array size for input file and OK
        iMaxLines = i_CountLinesInFile(sSourceFile, False)
        Application.DoEvents()
        Const MaxChunk As Integer = 100000000 ' number of lines to sort
        Dim iChunks As Integer
        ' Dividing by MaxChunk rounds half to even: 250,000,000 lines give 2.5, hence 2 chunks,
        ' and 350,000,000 give 4. Below 150,000,000 lines the result is 0 or 1 and becomes 1.
        iChunks = iMaxLines / MaxChunk
        If iChunks < 1 Then iChunks = 1
        If iMaxLines < 2 Then Exit Sub

        Dim iX() As Integer
        ' Every iChunks-th line is sampled, so about iMaxLines / iChunks samples fit; with one
        ' chunk, every line is sampled.
        ReDim iX(iMaxLines / iChunks + 1)
        Dim iBreaks(iChunks) As Integer
        Dim iL, m, i, j As Integer

        ' first read all of the values for column one which can then be sorted to give you the breaks
        Dim SR As New System.IO.StreamReader(sSourceFile)
        Dim sNextLine As String

        ' The first line is always skipped here as a header, whatever bContainsHeader says.
        sNextLine = SR.ReadLine
        If sNextLine IsNot Nothing Then
            ' ignore header - will need it for both
            sNextLine = SR.ReadLine
        End If
        m = 0
        j = 0

        Dim sFields() As String

        Do While Not sNextLine Is Nothing
            ' Read in value, store in X and chunk it up
            m = m + 1
            If m Mod iChunks = 0 Then
                j = j + 1
                sFields = sNextLine.Split(ControlChars.Tab)
                ' A line too short for the second column still advances j but leaves a sample of 0
                ' in that slot.
                If UBound(sFields) >= iCol2 Then iX(j) = Val(sFields(iCol1))

            End If
            sNextLine = SR.ReadLine
        Loop
        SR.Close()

        ' sort the chunked column one so you can chunk the file up into that many chunks
        Application.DoEvents()
        QuickSortIntegers(iX, 1, j)
        ' MinValue and MaxValue close the outer ranges, so every integer falls in some range.
        iBreaks(0) = Integer.MinValue
        For iL = 1 To iChunks - 1
            ' The breaks are evenly spaced samples in the sorted column. With j = 100 and iChunks
            ' = 4 they are iX(25), iX(50) and iX(75), plus the lowest and highest Integer values
            ' at the ends. j / iChunks * iL is a floating value rounded to an index.
            iBreaks(iL) = iX(j / iChunks * iL)
        Next
        iBreaks(iChunks) = Integer.MaxValue

        ' Sort each chunk that is new and then add the file
        For iL = 1 To iChunks
            ' Equal neighbouring breaks would make a range empty and mean one value fills more
            ' than a chunk's worth of samples; in that case a message is shown and nothing is
            ' written.
            If iBreaks(iL) = iBreaks(iL - 1) Then
                MsgBox("Can't sort " & sSourceFile & " - too many integer values of " & iBreaks(iL), , "SortFileIntegerAscendingDoubleDescending_LargeFile")
                Exit Sub
            End If
        Next

        ' OK, can do it
        Dim swOut As New System.IO.StreamWriter(sSaveFile)
        If iChunks > 1 Then
            ' Ranges are inclusive and do not overlap. The first covers MinValue to iBreaks(1) -
            ' 1, each middle one iBreaks(k - 1) to iBreaks(k) - 1, and the last iBreaks(iChunks -
            ' 1) to MaxValue. With three chunks and breaks 100 and 200: up to 99, 100 to 199, and
            ' 200 and above.
            SortFile2IntegersAscendingBetweenTwoIntegerValues(sSourceFile, iCol1, iCol2, iBreaks(0), iBreaks(1) - 1, bContainsHeader, swOut)
            Application.DoEvents()
        End If
        For iL = 2 To iChunks - 1
            SortFile2IntegersAscendingBetweenTwoIntegerValues(sSourceFile, iCol1, iCol2, iBreaks(iL - 1), iBreaks(iL) - 1, False, swOut)
            Application.DoEvents()
        Next
        ' The header belongs to the first range only, so this last call writes it only when there
        ' is a single range, which makes it also the first.
        SortFile2IntegersAscendingBetweenTwoIntegerValues(sSourceFile, iCol1, iCol2, iBreaks(iChunks - 1), iBreaks(iChunks), bContainsHeader And iChunks = 1, swOut)
        Application.DoEvents()
        swOut.Close()
    End Sub
    ''' <summary>
    ''' Reads the whole file, keeps only lines whose iCol1 value lies in iMinInteger..iMaxInteger,
    ''' sorts them by iCol1 then iCol2 and appends them to swOut, which the caller opens and closes.
    ''' The first line is taken as the header and written only when bWriteHeader is True.
    ''' </summary>
    Public Sub SortFile2IntegersAscendingBetweenTwoIntegerValues(ByRef sSourceFile As String, ByVal iCol1 As Integer, ByVal iCol2 As Integer, ByVal iMinInteger As Integer, ByVal iMaxInteger As Integer, ByVal bWriteHeader As Boolean, ByRef swOut As System.IO.StreamWriter)
        Dim iMax As Integer
        Dim iLineRead, iL As Integer
        Dim sLineRead() As String
        Dim iIndex() As Integer
        Dim iIntegerCol() As Integer
        Dim iSortCol() As Integer

        ' Get array size for input file and OK
        iMax = i_CountColIntegersBetweenTwoValues(sSourceFile, iCol1, iMinInteger, iMaxInteger) + 2
        ReDim iIndex(iMax)
        ReDim iIntegerCol(iMax)
        ReDim iSortCol(iMax)
        ReDim sLineRead(iMax)

        ' Read in the lines and do some pre-processing of the two columns
        Dim sFields() As String
        Dim SR As New System.IO.StreamReader(sSourceFile)
        sLineRead(0) = SR.ReadLine

        iLineRead = 1
        sLineRead(iLineRead) = SR.ReadLine()
        iIndex(iLineRead) = iLineRead
        Do While Not sLineRead(iLineRead) Is Nothing
            sFields = sLineRead(iLineRead).Split(ControlChars.Tab)
            iIndex(iLineRead) = iLineRead
            If UBound(sFields) >= iCol2 Then
                ' Check field in the correct bin and create two parallel arrays
                iIntegerCol(iLineRead) = Val(sFields(iCol1))
                ' A line outside the range, or one too short for iCol2, is undone by stepping
                ' iLineRead back, so the next ReadLine overwrites its slot. Example for range 0..9
                ' with first-column values 5, 50, 7: slot 1 keeps 5, and slot 2 takes 50, then 7.
                If iMinInteger <= iIntegerCol(iLineRead) And iIntegerCol(iLineRead) <= iMaxInteger Then
                    ' OK
                    iSortCol(iLineRead) = Val(sFields(iCol2))

                Else
                    ' don't add it
                    iLineRead = iLineRead - 1

                End If
            Else
                iLineRead = iLineRead - 1
            End If

            ' Get next line
            iLineRead = iLineRead + 1
            sLineRead(iLineRead) = SR.ReadLine()
        Loop
        SR.Close()

        ' Steps back from the Nothing slot to the last kept line.
        iLineRead = iLineRead - 1

        ' Sort the lines
        QuickSort2IntegersViaIndex(iIntegerCol, iSortCol, iIndex, 1, iLineRead)

        ' Save the lines
        ' First write the header
        If bWriteHeader Then swOut.WriteLine(sLineRead(0))

        For iL = 1 To iLineRead
            swOut.WriteLine(sLineRead(iIndex(iL)))
        Next
    End Sub
    ''' <summary>
    ''' Chunked version of SortFileIntegerAscendingDoubleDescending, with the same sampling and
    ''' break scheme as SortFile2IntegersAscending_LargeFile. Each range is sorted integer
    ''' ascending, double descending by
    ''' SortFileIntegerAscendingDoubleDescendingBetweenTwoIntegerValues. The header is written by
    ''' the first range call, which receives True, and by the last one only when it is the only
    ''' range.
    ''' </summary>
    Public Sub SortFileIntegerAscendingDoubleDescending_LargeFile(ByRef sSourceFile As String, ByVal iIntegerCol As Integer, ByVal iDoubleCol As Integer, ByRef sSaveFile As String)
        ' Sorts iIntegerCol in ascending order and iDoubleCol in descending order and then saves the file
        ' handels only files with up to 2,147,483,647 lines
        ' Cosorts only, doesn't change.
        ' if we were creating a file with merge sets we have already quick sorted the information, but have no index for it
        ' When we have index information, can use an index for the quick sort
        ' This cannot use an index as it copies out the file in chunks

        Dim iMaxLines As Integer

        ' Get array size for input file and OK
        iMaxLines = i_CountLinesInFile(sSourceFile, False)
        Application.DoEvents()
        Const MaxChunk As Integer = 100000000 ' number of lines to sort
        Dim iChunks As Integer
        iChunks = iMaxLines / MaxChunk
        If iChunks < 1 Then iChunks = 1
        If iMaxLines < 2 Then
            Exit Sub
        End If

        Dim iX() As Integer
        ReDim iX(iMaxLines / iChunks + 1)
        Dim iBreaks(iChunks) As Integer
        Dim iL, m, i, j As Integer


        ' first read all of the values for column one which can then be sorted to give you the breaks
        Dim SR As New System.IO.StreamReader(sSourceFile)
        Dim sNextLine As String

        sNextLine = SR.ReadLine
        If sNextLine IsNot Nothing Then
            ' ignore header - will need it for both
            sNextLine = SR.ReadLine
        End If

        m = 0
        j = 0

        Dim sFields() As String

        Do While Not sNextLine Is Nothing
            ' Read in value, store in X and chunk it up
            m = m + 1
            If m Mod iChunks = 0 Then
                j = j + 1
                sFields = sNextLine.Split(ControlChars.Tab)
                ' Samples are taken only from lines that reach the integer column; other lines
                ' leave 0 in their slot.
                If UBound(sFields) >= iIntegerCol Then iX(j) = Val(sFields(iIntegerCol))

            End If
            sNextLine = SR.ReadLine
        Loop
        SR.Close()

        ' sort the chunked column one so you can chunk the file up into that many chunks
        Application.DoEvents()
        QuickSortIntegers(iX, 1, j)
        iBreaks(0) = Integer.MinValue
        For iL = 1 To iChunks - 1
            ' The break positions match the two-integer version: j / iChunks * iL is rounded to an
            ' index into the sorted samples.
            iBreaks(iL) = iX(j / iChunks * iL)
        Next
        iBreaks(iChunks) = Integer.MaxValue

        ' Sort each chunk that is new and then add the file
        For iL = 1 To iChunks
            If iBreaks(iL) = iBreaks(iL - 1) Then
                MsgBox("Can't sort " & sSourceFile & " - too many integer values of " & iBreaks(iL), , "SortFileIntegerAscendingDoubleDescending_LargeFile")
                Exit Sub
            End If
        Next

        ' OK, can do it
        Dim swOut As New System.IO.StreamWriter(sSaveFile)
        If iChunks > 1 Then
            SortFileIntegerAscendingDoubleDescendingBetweenTwoIntegerValues(sSourceFile, iIntegerCol, iDoubleCol, iBreaks(0), iBreaks(1) - 1, True, swOut)
            Application.DoEvents()
        End If
        For iL = 2 To iChunks - 1
            SortFileIntegerAscendingDoubleDescendingBetweenTwoIntegerValues(sSourceFile, iIntegerCol, iDoubleCol, iBreaks(iL - 1), iBreaks(iL) - 1, False, swOut)
            Application.DoEvents()
        Next
        SortFileIntegerAscendingDoubleDescendingBetweenTwoIntegerValues(sSourceFile, iIntegerCol, iDoubleCol, iBreaks(iChunks - 1), iBreaks(iChunks), iChunks = 1, swOut)
        Application.DoEvents()
        swOut.Close()
    End Sub
    ''' <summary>
    ''' Range-restricted pass for the integer-ascending, double-descending file sort. Lines outside
    ''' iMinInteger..iMaxInteger, or too short for iDoubleCol, are dropped by reusing their slot.
    ''' The rest are sorted through QuickSortIntegerAscendingDoubleDescendingViaIndex and appended
    ''' to swOut.
    ''' </summary>
    Public Sub SortFileIntegerAscendingDoubleDescendingBetweenTwoIntegerValues(ByRef sSourceFile As String, ByVal iIntegerCol As Integer, ByVal iDoubleCol As Integer, ByVal iMinInteger As Integer, ByVal iMaxInteger As Integer, ByVal bWriteHeader As Boolean, ByRef swOut As System.IO.StreamWriter)
        Dim iMax, iL As Integer
        Dim iLineRead As Integer
        Dim sLineRead() As String
        Dim iIndex() As Integer
        Dim iIntegerCol1() As Integer
        Dim fColumn2() As Double

        ' Get array size for input file and OK
        iMax = i_CountColIntegersBetweenTwoValues(sSourceFile, iIntegerCol, iMinInteger, iMaxInteger) + 2
        ReDim iIndex(iMax)
        ReDim iIntegerCol1(iMax)
        ReDim sLineRead(iMax)
        ReDim fColumn2(iMax)

        ' Read in the lines and do some pre-processing of the two columns
        Dim sFields() As String
        Dim SR As New System.IO.StreamReader(sSourceFile)
        sLineRead(0) = SR.ReadLine

        iLineRead = 1
        sLineRead(iLineRead) = SR.ReadLine()
        iIndex(iLineRead) = iLineRead
        Do While Not sLineRead(iLineRead) Is Nothing
            sFields = sLineRead(iLineRead).Split(ControlChars.Tab)
            iIndex(iLineRead) = iLineRead
            If UBound(sFields) >= iDoubleCol Then
                ' Check field in the correct bin and create two parallel arrays
                iIntegerCol1(iLineRead) = Val(sFields(iIntegerCol))
                If iMinInteger <= iIntegerCol1(iLineRead) And iIntegerCol1(iLineRead) <= iMaxInteger Then
                    ' OK
                    fColumn2(iLineRead) = Val(sFields(iDoubleCol))

                Else
                    ' don't add it
                    iLineRead = iLineRead - 1

                End If
            Else
                iLineRead = iLineRead - 1
            End If

            ' Get next line
            iLineRead = iLineRead + 1
            sLineRead(iLineRead) = SR.ReadLine()
        Loop
        SR.Close()

        iLineRead = iLineRead - 1

        ' Sort the lines
        QuickSortIntegerAscendingDoubleDescendingViaIndex(iIntegerCol1, fColumn2, iIndex, 1, iLineRead)

        ' Save the lines
        ' First write the header
        If bWriteHeader Then swOut.WriteLine(sLineRead(0))

        For iL = 1 To iLineRead
            swOut.WriteLine(sLineRead(iIndex(iL)))
        Next

    End Sub
    ''' <summary>
    ''' Counts lines whose iIntegerCol field, read with Val, lies in iMinInteger..iMaxInteger
    ''' inclusive; lines too short for that column are not counted. The function name serves as the
    ''' running total, which starts at 0. By default the first line is skipped as a header, as in
    ''' the range passes that read it into slot 0.
    ''' </summary>
    Public Function i_CountColIntegersBetweenTwoValues(ByRef sSourceFile As String, ByVal iIntegerCol As Integer, ByVal iMinInteger As Integer, ByVal iMaxInteger As Integer, Optional ByVal bSkipHeader As Boolean = True) As Integer
        Dim iX As Integer
        Dim sFields() As String

        Dim SR As New System.IO.StreamReader(sSourceFile)
        Dim sNextLine As String

        sNextLine = SR.ReadLine
        If bSkipHeader Then
            If sNextLine IsNot Nothing Then
                ' ignore header - will need it for both
                sNextLine = SR.ReadLine
            End If
        End If

        Do While Not sNextLine Is Nothing
            sFields = sNextLine.Split(ControlChars.Tab)
            If UBound(sFields) >= iIntegerCol Then
                ' Val returns a Double, and assigning it to the Integer iX rounds half to even, so
                ' "7.5" counts as 8 and "6.5" as 6.
                iX = Val(sFields(iIntegerCol))
                If iMinInteger <= iX And iX <= iMaxInteger Then
                    i_CountColIntegersBetweenTwoValues = i_CountColIntegersBetweenTwoValues + 1
                End If
            End If
            sNextLine = SR.ReadLine
        Loop
        SR.Close()
    End Function

End Module
