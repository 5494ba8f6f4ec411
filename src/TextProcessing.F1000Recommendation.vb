Imports VB = Microsoft.VisualBasic
Partial Module TextProcessing

    Private Function f_F1000ResearchRecommendation(ByRef sCompletion As String, ByRef sBeforeText As String, ByRef sAfterText As String) As Double
        ' A missing marker gives -1.
        If sCompletion.IndexOf(sBeforeText) < 0 Then
            Return -1
        End If
        Dim dReco As Double = -1
        If sAfterText <> "" Then
            ' Text other than these four phrases falls through to return -1.
            Select Case s_TextInMiddle(sCompletion, sBeforeText, sAfterText)
                Case "Approved"
                    Return 1
                Case "Approve with Reservations"
                    Return 0.5
                Case "Approved with Reservations"
                    Return 0.5
                Case "Not Approved"
                    Return 0
            End Select
        Else
            ' The reservations phrases are tested before plain "Approved", because "Approved" is a
            ' prefix of "Approved with Reservations" and would otherwise score 1.
            If sCompletion.IndexOf(sBeforeText & "Approved with Reservations") >= 0 Then
                Return 0.5
            ElseIf sCompletion.IndexOf(sBeforeText & "Approve with Reservations") >= 0 Then
                Return 0.5
            ElseIf sCompletion.IndexOf(sBeforeText & "Not Approved") >= 0 Then
                Return 0
            ElseIf sCompletion.IndexOf(sBeforeText & "Approved") >= 0 Then
                Return 1
            End If
        End If
        Return dReco
    End Function

End Module
