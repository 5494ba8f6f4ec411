Module modFind
    ''' <summary>
    ''' Binary search over the inclusive range iLower to iUpper, which must be sorted ascending. If
    ''' the text occurs more than once, any one of its positions may be returned. An empty range
    ''' (iUpper &lt; iLower) returns -1.
    ''' </summary>
    Public Function i_FindStringPositionInSortedArray(ByRef sText As String, ByRef sArray() As String, ByVal iLower As Integer, ByVal iUpper As Integer) As Integer
        'This function locates sText in the sorted array given index
        'range, if it exists, else returns -1

        'Formatted function to perform the binary search in a quick
        'manner, rather than using the Array.BinarySearch method

        Dim iMiddle As Integer

        ' The range only narrows while the ends are more than two apart, so the middle is always
        ' strictly inside. At most three items are left for the linear scan below.
        Do While iUpper - iLower > 2

            ' "/" divides as Double and the result is rounded back to Integer, with halves going
            ' to even. For example, (3+6)/2 = 4.5 gives 4 and (4+7)/2 = 5.5 gives 6.
            iMiddle = (iLower + iUpper) / 2
            ' This must use the same string ordering the array was sorted with, or the search can
            ' discard the half that holds sText.
            If sText < sArray(iMiddle) Then
                iUpper = iMiddle
            Else
                ' iLower moves to iMiddle rather than iMiddle+1, so an equal item stays inside the
                ' range.
                iLower = iMiddle
            End If
        Loop


        For iMiddle = iLower To iUpper
            If (sArray(iMiddle) = sText) Then Return iMiddle
        Next

        Return -1

    End Function
    
    ''' <summary>
    ''' Same search as the string version, for ascending Integer arrays.
    ''' </summary>
    Public Function i_FindNumberPositionInSortedArray(ByRef iNumber As Integer, ByRef iArray() As Integer, ByVal iLower As Integer, ByVal iUpper As Integer) As Integer
        'This function locates iNumber in the sorted array given index
        'range, if it exists, else returns -1

        'Formatted function

        Dim iMiddle As Integer

        Do While iUpper - iLower > 2

            iMiddle = (iLower + iUpper) / 2
            If iNumber < iArray(iMiddle) Then
                iUpper = iMiddle
            Else
                iLower = iMiddle
            End If
        Loop

        For iMiddle = iLower To iUpper
            If (iArray(iMiddle) = iNumber) Then Return iMiddle
        Next

        Return -1

    End Function

    ''' <summary>
    ''' The first index is the row, so this searches down column iCol across rows iLower to iUpper.
    ''' </summary>
    Public Function i_FindInt64PositionInSortedMatrixCol(ByRef iNumber As Int64, ByRef iArray(,) As Int64, ByVal iCol As Integer, ByVal iLower As Integer, ByVal iUpper As Integer) As Integer
        'This function locates iNumber in the sorted col as given by iCol
        'in the matrix iArray given index
        'range, if it exists, else returns -1

        'Formatted function

        Dim iMiddle As Integer

        Do While iUpper - iLower > 2

            iMiddle = (iLower + iUpper) / 2
            If iNumber < iArray(iMiddle, iCol) Then
                iUpper = iMiddle
            Else
                iLower = iMiddle
            End If
        Loop

        For iMiddle = iLower To iUpper
            If (iArray(iMiddle, iCol) = iNumber) Then Return iMiddle
        Next

        Return -1

    End Function

    Public Function i_FindIntegerPositionInSortedMatrixCol(ByRef iNumber As Integer, ByRef iArray(,) As Integer, ByVal iCol As Integer, ByVal iLower As Integer, ByVal iUpper As Integer) As Integer
        'This function locates iNumber in the sorted col as given by iCol
        'in the matrix iArray given index
        'range, if it exists, else returns -1

        'Formatted function

        Dim iMiddle As Integer

        Do While iUpper - iLower > 2

            iMiddle = (iLower + iUpper) / 2
            If iNumber < iArray(iMiddle, iCol) Then
                iUpper = iMiddle
            Else
                iLower = iMiddle
            End If
        Loop

        For iMiddle = iLower To iUpper
            If (iArray(iMiddle, iCol) = iNumber) Then Return iMiddle
        Next

        Return -1

    End Function

    ''' <summary>
    ''' This searches along row iRow across columns iLower to iUpper.
    ''' </summary>
    Public Function i_FindIntegerPositionInSortedMatrixRow(ByRef iNumber As Integer, ByRef iArray(,) As Integer, ByVal iRow As Integer, ByVal iLower As Integer, ByVal iUpper As Integer) As Integer
        'This function locates iNumber in the sorted row as given by iRow
        'in the matrix iArray given index
        'range, if it exists, else returns -1

        'Formatted function

        Dim iMiddle As Integer

        Do While iUpper - iLower > 2

            iMiddle = (iLower + iUpper) / 2
            If iNumber < iArray(iRow, iMiddle) Then
                iUpper = iMiddle
            Else
                iLower = iMiddle
            End If
        Loop

        For iMiddle = iLower To iUpper
            If (iArray(iRow, iMiddle) = iNumber) Then Return iMiddle
        Next

        Return -1

    End Function

    Public Function i_FindInt64PositionInSortedMatrixRow(ByRef iNumber As Int64, ByRef iArray(,) As Int64, ByVal iRow As Integer, ByVal iLower As Integer, ByVal iUpper As Integer) As Integer
        'This function locates iNumber in the sorted row as given by iRow
        'in the matrix iArray given index
        'range, if it exists, else returns -1

        'Formatted function

        Dim iMiddle As Integer

        Do While iUpper - iLower > 2

            iMiddle = (iLower + iUpper) / 2
            If iNumber < iArray(iRow, iMiddle) Then
                iUpper = iMiddle
            Else
                iLower = iMiddle
            End If
        Loop

        For iMiddle = iLower To iUpper
            If (iArray(iRow, iMiddle) = iNumber) Then Return iMiddle
        Next

        Return -1

    End Function

    ''' <summary>
    ''' For {2,5,9} at 0..2, searching 6 returns 1, searching 1 returns -1 (iLower-1), and searching
    ''' 10 returns 2 (iUpper).
    ''' </summary>
    Public Function i_FindLowerBoundNumberPositionInSortedArray(ByRef iNumber As Integer, ByRef iArray() As Integer, ByVal iLower As Integer, ByVal iUpper As Integer) As Integer
        'This function locates iNumber in the sorted array given index
        'range, if it exists, else returns the inclusive lower bound or
        'if the number at iLower is greater than the value being searched for
        ' then returns iLower -1

        'Formatted function
        Dim iMiddle As Integer

        Do While iUpper - iLower > 2

            iMiddle = (iLower + iUpper) / 2
            If iNumber < iArray(iMiddle) Then
                iUpper = iMiddle
            Else
                iLower = iMiddle
            End If
        Loop


        For iMiddle = iLower To iUpper
            If (iArray(iMiddle) = iNumber) Then Return iMiddle
            ' The scan runs in ascending order, so the first larger item means the target lies
            ' just before it.
            If iArray(iMiddle) > iNumber Then Return (iMiddle - 1)
        Next

        Return iUpper

    End Function

    ''' <summary>
    ''' The array must be sorted descending, so the comparison is reversed compared with the
    ''' ascending search.
    ''' </summary>
    Public Function i_FindNumberPositionInReverseSortedArray(ByRef iNumber As Integer, ByRef iArray() As Integer, ByVal iLower As Integer, ByVal iUpper As Integer) As Integer
        'This function locates iNumber in the reverse sorted array given index
        'range, if it exists, else returns -1

        'Formatted function

        Dim iMiddle As Integer

        Do While iUpper - iLower > 2

            iMiddle = (iLower + iUpper) / 2
            If iNumber > iArray(iMiddle) Then
                iUpper = iMiddle
            Else
                iLower = iMiddle
            End If
        Loop


        For iMiddle = iLower To iUpper
            If (iArray(iMiddle) = iNumber) Then Return iMiddle
        Next

        Return -1

    End Function

    ''' <summary>
    ''' -1 and 0 match the numeric values of True and False in VB. sArray is late bound, so any
    ''' indexable collection of strings works.
    ''' </summary>
    Public Function i_FindIfAnyArrayStringsAreSubstringOfGivenString(ByRef sText As String, ByRef sArray As Object, ByVal iLower As Integer, ByVal iUpper As Integer) As Integer
        'This function checks whether any of the strings in sArray with index
        'from iLower to iUpper occurs in sText.
        'If a string was found, it returns -1 else if not found, returns 0

        Dim i As Integer

        For i = iLower To iUpper
            If InStr(sText, sArray(i)) > 0 Then Return -1 'Found
        Next

        Return 0

    End Function

    Public Function i_FindNumberPositionInSortedArrayViaIndex_BROKEN(ByRef iNumber As Integer, ByRef iArray() As Integer, ByRef iArrayIndex() As Integer, ByVal iLower As Integer, ByVal iUpper As Integer) As Integer
        'This function locates iNumber in the array sorted via iArrayIndex given index
        'range, if it exists, else returns -1

        'Formatted function to perform the binary search in a quick
        'manner, rather than using the Array.BinarySearch method

        Dim iMiddle As Integer

        Do While iUpper - iLower > 2

            iMiddle = (iLower + iUpper) / 2
            If iNumber < iArray(iArrayIndex(iMiddle)) Then
                iUpper = iMiddle
            Else
                iLower = iMiddle
            End If
        Loop

        For iMiddle = iLower To iUpper
            If (iArray(iArrayIndex(iMiddle)) = iNumber) Then Return iMiddle
        Next

        Return -1

    End Function

    ''' <summary>
    ''' Ties keep the earliest index because the comparison is strictly greater. A NaN never
    ''' replaces the current maximum, although one at iFirst is kept.
    ''' </summary>
    Public Function i_FindLargestNumberInArray(ByRef fNumber() As Double, ByVal iFirst As Integer, ByVal iLast As Integer) As Integer
        'This function return the index of the largest number between iFirst and iLast inclusive
        'else returns -1

        'Formatted function
        Dim i As Integer
        Dim iIndex As Integer
        Dim fMax As Double

        ' These checks return before any array access for an empty range or a negative start.
        If iFirst > iLast Then Return -1
        If iFirst < 0 Then Return -1
        If iFirst = iLast Then Return iFirst

        iIndex = iFirst
        fMax = fNumber(iFirst)

        For i = iFirst + 1 To iLast
            If fNumber(i) > fMax Then
                iIndex = i
                fMax = fNumber(i)
            End If
        Next

        Return iIndex

    End Function

End Module
