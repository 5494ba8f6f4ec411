''' <summary>
''' Appends an ID to a chain stored in an array, where each slot holds the next ID and zero ends the
''' chain.
''' </summary>
Module modLinkedList

    Public Sub UpdatePtrList(ByRef iPtrList() As Integer, ByRef iStartOfChain As Integer, ByRef iIDToAdd As Integer)
        If iPtrList(iStartOfChain) = 0 Then
            iPtrList(iStartOfChain) = iIDToAdd
        Else
            ' Follows one link; recursion depth equals the chain length.
            Call UpdatePtrList(iPtrList, iPtrList(iStartOfChain), iIDToAdd)
        End If
    End Sub

End Module
