Option Strict Off
Option Explicit On

''' <summary>
''' Counting the distinct values of lists and arrays.
''' </summary>
Partial Module ArrayOperations

    ''' <summary>
    ''' Counts the distinct non-empty values in a separated list such as "Smith|Jones|Smith" (2).
    ''' Nothing or "" gives 0, and a list with no separator gives 1.
    ''' </summary>
    Public Function i_CountUniqueNonEmptyValuesInList(ByRef sList As String, ByRef sSeparator As String) As Integer
        If sList Is Nothing OrElse sList = "" Then Return 0
        If sList.IndexOf(sSeparator) < 0 Then Return 1
        Return i_CountUniqueNonEmptyValuesInZeroIndexedArray(Split(sList, sSeparator))
    End Function

    ''' <summary>
    ''' Counts the distinct values of the array that are not empty once trimmed.
    ''' </summary>
    Public Function i_CountUniqueNonEmptyValuesInZeroIndexedArray(ByRef sArray() As String) As Integer
        Dim hValues As New HashSet(Of String)
        For Each sValue As String In sArray
            If sValue IsNot Nothing AndAlso sValue.Trim <> "" Then hValues.Add(sValue.Trim)
        Next
        Return hValues.Count
    End Function

    ''' <summary>
    ''' After sArray has been sorted through iIndex between iFirst and iLast, counts each run of
    ''' equal values: the first element of a run (in sorted order) gets the run's length in iCount,
    ''' at its own array position, and the other elements of the run get 0. So iCount holds each
    ''' distinct value's frequency once.
    ''' </summary>
    Public Sub FrequencyOfStringsViaIndex(ByRef sArray() As String, ByRef iIndex() As Integer, ByVal iFirst As Integer, ByVal iLast As Integer, ByRef iCount() As Integer)
        Dim iRunStart As Integer = iFirst
        For i As Integer = iFirst To iLast
            If i > iFirst AndAlso sArray(iIndex(i)) = sArray(iIndex(iRunStart)) Then
                iCount(iIndex(iRunStart)) += 1
                iCount(iIndex(i)) = 0
            Else
                iRunStart = i
                iCount(iIndex(i)) = 1
            End If
        Next i
    End Sub

End Module
