''' <summary>
''' Options dialog whose OK button simply closes it, and whose max-results box warns when its value
''' exceeds 5000.
''' </summary>
Public Class frmMendeleyOptionsDialog

   Private Sub cmdOK_Click(sender As Object, e As EventArgs) Handles cmdOK.Click
      Close()
   End Sub

   Private Sub txtMaxResultsPerQuery_Validating(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles txtMaxResultsPerQuery.Validating
      ' Val reads only the leading number, so "6000x" still warns; e.Cancel is never set, so the
      ' entry is kept and focus moves on.
      If Val(txtMaxResultsPerQuery.Text) > 5000 Then
         MsgBox("Warning! More than 5000 is dangerous and may crash " & Application.ProductName)
      End If
   End Sub
End Class
