''' <summary>
''' Opens the dialog that turns a short results file of link searches into a Pajek network.
''' </summary>
Partial Public Class Search

    Private Sub mnuFrShortToPajek_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuFrShortToPajek.Click
        Dim frmToPajek As New frmShortResultsToPajek
        frmToPajek.ShowDialog(Me)
    End Sub

End Class
