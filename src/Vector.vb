Imports System.Math

''' <summary>
''' Dense vector held in fgVector(1..igVectorMaxElement); these methods never read element 0.
''' Length, maximum, weighted length and the sparse form are cached, and nothing clears them when
''' fgVector changes.
''' </summary>
Public Class Vector
    ''' <summary>
    ''' After writing to fgVector directly, call ResetCalculationVariables before reading lengths or
    ''' the maximum. Call MakeSparseVector again if the sparse form is wanted.
    ''' </summary>
    Public fgVector() As Double
    Public igVectorMaxElement As Integer

    Private fgVectorLength As Double
    Private bgLengthCalculated As Boolean = False
    Private fgElementValueMax As Double
    Private bgElementValueMaxCalculated As Boolean = False

    Private sgName As String

    ''' <summary>
    ''' Only the flags are cleared, so the next call recomputes. The sparse arrays stay allocated
    ''' but are ignored until MakeSparseVector sets the flag again.
    ''' </summary>
    Public Sub ResetCalculationVariables()
        bgSparseVectorMade = False
        bgLengthCalculated = False
        bgElementValueMaxCalculated = False
        bgWeightedLengthCalculated = False
    End Sub

    ''' <summary>
    ''' The default of -1 leaves fgVector unallocated, so Initialise must run before any other
    ''' method.
    ''' </summary>
    Public Sub New(Optional ByVal iVectorMaxElement As Integer = -1)
        If iVectorMaxElement >= 0 Then Call Initialise(iVectorMaxElement)
    End Sub

    Public Sub Initialise(ByVal iVectorMaxElement As Integer)
        ' ReDim drops any previous values and gives igVectorMaxElement + 1 zeroed slots.
        ReDim fgVector(iVectorMaxElement)
        igVectorMaxElement = iVectorMaxElement
    End Sub

    Private Sub CalculateMaxValue()
        Dim iElement As Integer

        bgElementValueMaxCalculated = True

        If bgSparseVectorMade Then
            If igSparseVectorElements = 0 Then
                fgElementValueMax = Double.MinValue
            Else
                fgElementValueMax = fgSparseVectorValue(1)
                For iElement = 2 To igSparseVectorElements
                    If fgElementValueMax < fgSparseVectorValue(iElement) Then fgElementValueMax = fgSparseVectorValue(iElement)
                Next
            End If
        Else
            ' With no elements the maximum is Double.MinValue. Zero entries take part, so a vector
            ' of -2, 0, -5 has maximum 0.
            If igVectorMaxElement = 0 Then
                fgElementValueMax = Double.MinValue
            Else
                fgElementValueMax = fgVector(1)
                For iElement = 2 To igVectorMaxElement
                    If fgElementValueMax < fgVector(iElement) Then fgElementValueMax = fgVector(iElement)
                Next
            End If
        End If
    End Sub

    Public Function f_ElementValueMax() As Double
        ' Computed once. Later changes to fgVector are not seen until ResetCalculationVariables.
        If Not bgElementValueMaxCalculated Then
            Call CalculateMaxValue()
        End If

        f_ElementValueMax = fgElementValueMax
    End Function

    '----------------------------------------------------------------------------------------
    'Sparse vector - if vector contains many repeated elements, the sparse vector is more efficient way of storing and working with it
    '----------------------------------------------------------------------------------------
    Private bgSparseVectorMade As Boolean = False

    ''' <summary>
    ''' Parallel 1-based arrays. igSparseVectorRow(k) is the index in fgVector of the k-th non-zero
    ''' entry, and fgSparseVectorValue(k) is its value.
    ''' </summary>
    Private igSparseVectorRow() As Integer
    Private igSparseVectorElements As Integer
    Private fgSparseVectorValue() As Double

    ''' <summary>
    ''' The first pass counts non-zero entries so the arrays can be sized exactly, and the second
    ''' pass fills them. For example, fgVector(1..5) = 0, 3, 0, 0, 7 gives rows 2, 5, values 3, 7
    ''' and igSparseVectorElements = 2.
    ''' </summary>
    Public Sub MakeSparseVector()
        Dim i As Integer

        'Count the number of non-zero elements
        igSparseVectorElements = 0
        For i = 1 To igVectorMaxElement
            If fgVector(i) <> 0 Then
                igSparseVectorElements += 1
            End If
        Next

        ' An all-zero vector allocates no arrays and does not set bgSparseVectorMade here.
        If igSparseVectorElements = 0 Then Exit Sub

        'Make sparse vector
        ReDim igSparseVectorRow(igSparseVectorElements)
        ReDim fgSparseVectorValue(igSparseVectorElements)
        ' Reused as the fill position; it ends equal to the count from the first pass.
        igSparseVectorElements = 0
        For i = 1 To igVectorMaxElement
            If fgVector(i) <> 0 Then
                igSparseVectorElements += 1
                igSparseVectorRow(igSparseVectorElements) = i
                fgSparseVectorValue(igSparseVectorElements) = fgVector(i)
            End If
        Next

        bgSparseVectorMade = True
    End Sub

    Public Sub CalculateLength()
        ' Once the sparse form exists, the length is taken over its values only, which are the
        ' non-zero entries of fgVector.
        If bgSparseVectorMade Then
            fgVectorLength = f_VectorLength(fgSparseVectorValue, 1, igSparseVectorElements)
        Else
            fgVectorLength = f_VectorLength(fgVector, 1, igVectorMaxElement)
        End If

        bgLengthCalculated = True
    End Sub

    Public Function f_Length() As Double
        If Not bgLengthCalculated Then
            Call CalculateLength()
        End If

        f_Length = fgVectorLength
    End Function

    '-------------------------------------------------------------------------------------------------------
    'Weighted version of the above. Vector cannot keep weighted length stored, as is independent of vector.
    '-------------------------------------------------------------------------------------------------------
    Private bgWeightedLengthCalculated As Boolean = False

    ''' <summary>
    ''' Keeps the first weighted length for this instance. Called with no weights, it returns the
    ''' stored value, which is 0 if nothing has been stored. Later calls with different weights
    ''' still return the first result until ResetCalculationVariables, so the same weights must be
    ''' used throughout.
    ''' </summary>
    Public Function f_WeightedLengthStatic(Optional ByRef fWeights() As Double = Nothing) As Double
        Static fWeightedLength As Double

        If fWeights Is Nothing Then Return fWeightedLength

        If bgWeightedLengthCalculated Then Return fWeightedLength

        fWeightedLength = Me.f_WeightedLength(fWeights)
        bgWeightedLengthCalculated = True
        Return fWeightedLength
    End Function

    ''' <summary>
    ''' Not cached; recomputed on every call.
    ''' </summary>
    Public Function f_WeightedLength(ByRef fWeights() As Double) As Double
        If bgSparseVectorMade Then
            Return f_SparseVectorWeightedLength(igSparseVectorRow, fgSparseVectorValue, fWeights, 1, igSparseVectorElements)
        Else
            Return f_VectorWeightedLength(fgVector, fWeights, 1, igVectorMaxElement)
        End If
    End Function

    '-----------------------------------------------------------------------------------------------------------------------
    'Scalar  products etc.
    '-----------------------------------------------------------------------------------------------------------------------
    Public Function f_CosineSimilarity(ByRef fVector1() As Double) As Double
        Dim fScalarProduct As Double

        ' Always uses the dense fgVector, so fVector1 needs at least igVectorMaxElement + 1
        ' entries.
        For iElement As Integer = 1 To igVectorMaxElement
            fScalarProduct += (fVector1(iElement) * fgVector(iElement))
        Next

        ' If either vector is all zero the product is 0, so returning here avoids dividing by a
        ' zero length.
        If fScalarProduct = 0 Then Return 0

        f_CosineSimilarity = fScalarProduct / (Me.f_Length() * f_VectorLength(fVector1, 1, igVectorMaxElement))
    End Function

    Public Function f_ScalarProductSparse(ByRef iVector1Row() As Integer, ByRef fVector1Value() As Double, ByVal iFirst As Integer, ByVal iLast As Integer) As Double
        'Return scalar product of sparse vector with non-sparse vector
        Dim iElement As Integer
        Dim fScalarProduct As Double

        ' Only the sparse entries iFirst..iLast contribute, and each row number must be a valid
        ' index into fgVector. For example, rows 2, 5 with values 3, 7, fgVector(2) = 2 and
        ' fgVector(5) = 1 give 3*2 + 7*1 = 13.
        For iElement = iFirst To iLast
            fScalarProduct += (fVector1Value(iElement) * fgVector(iVector1Row(iElement)))
        Next

        Return fScalarProduct
    End Function

    Public Function f_ScalarProductSparseDoubleWeighted(ByRef iVector1Row() As Integer, ByRef fVector1Value() As Double, ByVal iFirst As Integer, ByVal iLast As Integer, ByRef fNonSparseWeights() As Double) As Double
        'Return doubly weighted scalar product of sparse vector with non-sparse vector
        Dim iElement As Integer
        Dim fScalarProduct As Double

        For iElement = iFirst To iLast
            ' A term counts only when this vector's value and its weight are both positive, and
            ' the weight is squared. For example, sparse value 3, fgVector value 2 and weight 0.5
            ' give 3 * 2 * 0.25 = 1.5.
            If fgVector(iVector1Row(iElement)) > 0 AndAlso fNonSparseWeights(iVector1Row(iElement)) > 0 Then fScalarProduct += (fVector1Value(iElement) * fgVector(iVector1Row(iElement)) * Pow(fNonSparseWeights(iVector1Row(iElement)), 2))
        Next

        Return fScalarProduct
    End Function

    Public Function f_CosineSimilaritySparse(ByRef iVector1Row() As Integer, ByRef fVector1Value() As Double, ByVal iFirst As Integer, ByVal iLast As Integer) As Double
        'This returns the cosine similarity of a sparse vector with a non-sparse vector
        'separate function from above for efficiency, so only finds element with both vectors non-zero
        Dim iElement As Integer
        Dim fScalarProduct As Double
        Dim fLengthSquared As Double

        ' The sparse length comes from the same loop, so it covers only iFirst..iLast.
        For iElement = iFirst To iLast
            fScalarProduct += (fVector1Value(iElement) * fgVector(iVector1Row(iElement)))
            fLengthSquared += (fVector1Value(iElement) * fVector1Value(iElement))
        Next

        If fScalarProduct = 0 Then Return 0

        f_CosineSimilaritySparse = fScalarProduct / (Me.f_Length() * Sqrt(fLengthSquared))
    End Function

    Public Function b_SparseVectorHasAnyLargerValues(ByRef iVector1Row() As Integer, ByRef fVector1Value() As Double, ByVal iVector1First As Integer, ByVal iVector1Last As Integer) As Double
        'Test if there are any terms that are non-zero in both vectors where the sparse (journal specific) vector has a higher value than this vector (market estimate) - in this case doc can never be more journal relevant than more market relevant (there is something positive about it)
        'If there are none, this returns 0 (the sparse and non-sparse vector can be compared) if there are any larger, the output is the element number (negative to avoid confusion)
        'There are lots of terms where one vector is 0, so use separate loop to only find elements that are non-zero in both sparse and non-sparse vector

        For igVector1Element As Integer = iVector1First To iVector1Last
            ' Equal values pass. At the first larger sparse value a message box blocks and shows
            ' the position and both values, then -1 is returned whatever the position. A result of
            ' 0 means no value was larger.
            If fVector1Value(igVector1Element) > fgVector(iVector1Row(igVector1Element)) Then
                MsgBox("Error at journal/field term " & igVector1Element & vbCrLf & Format(fVector1Value(igVector1Element), "0.000") & vbCrLf & Format(fgVector(iVector1Row(igVector1Element)), "0.000"))
                Return -1
            End If
        Next

        Return 0
    End Function

    Public Function f_CosineSimilaritySparseWithSubtract(ByRef iVector1Row() As Integer, ByRef fVector1Value() As Double, ByVal iVector1First As Integer, ByVal iVector1Last As Integer, ByVal fFractionToSubtract As Double) As Double
        'This returns the cosine similarity of a sparse vector with a non-sparse vector but subtracting fFraction of part of this vector (market estimate) from the sparse vector before starting.
        'that means that the largest match is the sparse vector with no part removed (unless there are only smaller meanings in both vectors, giving a positive result)
        'So this function doesn't find negative aspects.
        'separate function from above for efficiency, so only finds element with both vectors non-zero

        Dim iElement As Integer
        Dim fScalarProduct As Double
        Dim fVector1Length As Double

        fVector1Length = f_VectorLength(fVector1Value, iVector1First, iVector1Last)

        ' Returns 0 before any division when the sparse vector has zero length.
        If fVector1Length = 0 Then Return 0

        'As sparse vector in equation, so like confusion (to avoid negative vector components subtracting). Measured the angle between the original sparse vector and the weighted version of the sparse vector - but direction remains most important (like the confused count).
        '(AB - f |b|^2)/(|A||B-fB|) here A is sparse vector, B is non-sparse vector, but careful with the separation from the method of calculating the length after the subtraction,
        'the vector has been separated into two parts -f B and (1-f)B. The methods work out its overall length from splitting it into the parts.
        fScalarProduct = f_ScalarProductSparse(iVector1Row, fVector1Value, iVector1First, iVector1Last)
        If fScalarProduct = 0 Then Return 0

        ' Here A is the sparse vector and B is this vector. The numerator is A.B - f|A|^2, i.e.
        ' A.(B - fA), and the denominator is |A| times the length from
        ' f_LengthSparseAfterSubtract. With f = 0 this reduces to A.B / (|A||B|).
        Return (fScalarProduct - fFractionToSubtract * fVector1Length * fVector1Length) / (fVector1Length * f_LengthSparseAfterSubtract(iVector1Row, fVector1Value, iVector1First, iVector1Last, fFractionToSubtract))
    End Function

    Public Sub ScalarProductSparseReportProductTerms(ByRef iVector1Row() As Integer, ByRef fVector1Value() As Double, ByVal iVector1First As Integer, ByVal iVector1Last As Integer, ByRef fVector1ValueProduct() As Double)
        'This function fills the output array for scalar products between vectors - it only adds entries to the array for terms that are non-zero in both the sparse and non-sparse vectors.
        Dim iElement As Integer

        ' The output array is reallocated only when it is missing or shorter than fVector1Value.
        ' ReDim drops its old contents, and because it is ByRef the caller gets the new array.
        ' Entries outside iVector1First..iVector1Last are not written.
        If fVector1ValueProduct Is Nothing OrElse UBound(fVector1ValueProduct) < UBound(fVector1Value) Then ReDim fVector1ValueProduct(UBound(fVector1Value))
        For iElement = iVector1First To iVector1Last
            fVector1ValueProduct(iElement) = fVector1Value(iElement) * fgVector(iVector1Row(iElement))
        Next
    End Sub

    ''' <summary>
    ''' Nothing for a Double is 0, so omitting fVector1WeightedLength or passing 0 makes it be
    ''' computed here. Because it is ByRef, the result is written back for the caller to reuse.
    ''' </summary>
    Public Function f_CosineSimilaritySparseWithSubtractWeighted(ByRef iVector1Row() As Integer, ByRef fVector1Value() As Double, ByVal iVector1First As Integer, ByVal iVector1Last As Integer, ByVal fFractionToSubtract As Double, ByRef fNonSparseWeights() As Double, Optional ByRef fVector1WeightedLength As Double = Nothing) As Double
        'This returns the cosine similarity of a sparse vector with the weighted version of another non-sparse vector but subtracting fFraction of the non-weighted version of this vector (market estimate) from the sparse vector before starting.

        Dim fScalarProduct As Double
        Dim fLengthAfterSubtraction As Double

        'Need to calculate the full weighted length of sparse vector (could do initially and pass in) so can check if all zero (then it is not an citation to an area of highly weighted terms)
        If fVector1WeightedLength = Nothing Then
            fVector1WeightedLength = f_SparseVectorWeightedLength(iVector1Row, fVector1Value, fNonSparseWeights, iVector1First, iVector1Last)
            ' This zero check runs only when the length is computed here; a non-zero value passed
            ' in skips it.
            If fVector1WeightedLength = 0 Then Return 0
        End If

        fScalarProduct = f_ScalarProductSparseDoubleWeighted(iVector1Row, fVector1Value, iVector1First, iVector1Last, fNonSparseWeights)
        If fScalarProduct = 0 Then Return 0

        '(AB - f |b|^2_w)/(|A|^2(|B|^2_w + f^2 |b|^2_w - 2f (Bb)_w) here A is (weighted) sparse vector (non weighted here), B is weighted version of estimated vector, b is non-sparse vector, but careful with the separation from the method of calculating the length after the subtraction, the vector has been separated into two parts -f B and (1-f)B. The methods work out its overall length from splitting it into the parts.
        fLengthAfterSubtraction = f_LengthSparseAfterSubtractWeighted(iVector1Row, fVector1Value, iVector1First, iVector1Last, fFractionToSubtract, fNonSparseWeights, fVector1WeightedLength)
        ' Same shape as the unweighted version, with the weighted sparse length in place of |A|.
        Return (fScalarProduct - fFractionToSubtract * fVector1WeightedLength ^ 2) / (fVector1WeightedLength * fLengthAfterSubtraction)
    End Function

    Public Function f_LengthSparseAfterSubtract(ByRef iVector1Row() As Integer, ByRef fVector1Value() As Double, ByVal iFirst As Integer, ByVal iLast As Integer, ByVal fFractionToSubtract As Double) As Double
        'This returns the length of a sparse vector and a non-sparse vector (like above function) but subtracting fFraction of the non-sparse vector from the sparse vector before calculation of length.
        'so only finds element with both vectors non-zero. This just stores the scalar product for speed, as it used as well.

        f_LengthSparseAfterSubtract = Sqrt(Pow(f_Length(), 2) + Pow(fFractionToSubtract, 2) * Pow(f_VectorLength(fVector1Value, iFirst, iLast), 2) - 2 * fFractionToSubtract * f_ScalarProductSparse(iVector1Row, fVector1Value, iFirst, iLast))
    End Function

    ''' <summary>
    ''' Relies on f_WeightedLengthStatic, so fNonSparseWeights must hold the same weights as the
    ''' first weighted-length call on this instance, until ResetCalculationVariables.
    ''' </summary>
    Public Function f_LengthSparseAfterSubtractWeighted(ByRef iVector1Row() As Integer, ByRef fVector1Value() As Double, ByVal iFirst As Integer, ByVal iLast As Integer, ByVal fFractionToSubtract As Double, ByRef fNonSparseWeights() As Double, Optional ByRef fVector1WeightedLength As Double = Nothing) As Double
        'This returns the length of a sparse vector and the weighted version of a non-sparse vector (like above function) but subtracting fFraction of the non-weighted version of the non-sparse vector from the sparse vector before calculation of length.
        '(only find terms with both along weighted vector). This calculates the weighted length of each sparse vector and keeps it for next calculation

        'If not assume that they are both zero, so no overlap
        If fVector1WeightedLength = Nothing Then fVector1WeightedLength = f_SparseVectorWeightedLength(iVector1Row, fVector1Value, fNonSparseWeights, iFirst, iLast)
        'sqrt(|B|^2_w + f^2 |b|^2_w - 2f (Bb)_w) here B is weighted version of estimated vector, b is non-sparse vector, but careful with the separation from the method of calculating the length after the subtraction, the vector has been separated into two parts -f B and (1-f)B. The methods work out its overall length from splitting it into the parts.
        f_LengthSparseAfterSubtractWeighted = Sqrt(Pow(f_WeightedLengthStatic(fNonSparseWeights), 2) + Pow(fFractionToSubtract, 2) * Pow(fVector1WeightedLength, 2) - 2 * fFractionToSubtract * f_ScalarProductSparseDoubleWeighted(iVector1Row, fVector1Value, iFirst, iLast, fNonSparseWeights))
    End Function

    Public Sub SetName(ByRef sName As String, Optional ByRef sOnlyKeepTextAfter As String = "")
        Dim iStartPos As Integer

        If sOnlyKeepTextAfter <> "" Then
            ' Keeps the text after the first occurrence only, so SetName("a/b/c", "/") gives
            ' "b/c". If the marker is absent, the whole name is kept.
            iStartPos = sName.IndexOf(sOnlyKeepTextAfter)
            If iStartPos >= 0 Then
                sgName = sName.Substring(iStartPos + sOnlyKeepTextAfter.Length)
            Else
                'Ignore passed in value
                sgName = sName
            End If
        Else
            sgName = sName
        End If
    End Sub
    Public Function Name() As String
        Name = sgName
    End Function

    ''' <summary>
    ''' Cached length, maximum and sparse values are not updated here. Call
    ''' ResetCalculationVariables, and MakeSparseVector again, if they were already in use.
    ''' </summary>
    Public Sub MultiplyByScalar(ByRef fScalar As Double)
        'This adjusts the weights in the vector

        For i As Integer = 1 To Me.igVectorMaxElement
            Me.fgVector(i) *= fScalar
        Next i
    End Sub
End Class
