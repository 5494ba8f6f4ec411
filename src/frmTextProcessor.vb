' Turns pasted prose into one sentence per line, keeping paragraphs apart with blank lines, then
' copies the result to the clipboard and clears the input box. Conversion runs from the button, or
' on Ctrl+V in the input box, where the clipboard text replaces the whole input instead of being
' inserted.
Imports System.ComponentModel
Imports System.Windows.Forms

Public Class frmTextProcessor
    Private Sub frmTextProcessor_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.Height = txtIn.Height + 80
        Me.Width = txtIn.Width + cmdConvert.Width + txtOut.Width + 60
    End Sub

    Private Sub ConvertTextBox()
        ' Abbreviations are rewritten before the sentence split below, so that a phrase such as
        ' "Fig. 2" is not broken after "Fig.".
        txtOut.Text = txtIn.Text.Replace(".g. ", ".g., ").Replace(".e. ", ".e., ").Replace("Fig. ", "Figure ").Replace(" fig. ", " figure ").Replace("Tab. ", "Table ").Replace("eq. ", "equation ").Replace("eqn. ", "equation ").Replace("Sec. ", "Sec ").Replace("et al. ", "et al ").Replace(" vs. ", " vs ").Replace(" w.r.t. ", " with respect to ")
        ' Existing breaks are doubled first so paragraphs end up as blank lines, e.g. "A.
        ' B.\r\nC." becomes "A.\r\nB.\r\n\r\nC.".
        txtOut.Text = txtOut.Text.Replace(vbCrLf, vbCrLf & vbCrLf).Replace(". ", "." & vbCrLf).Replace("? ", "?" & vbCrLf)
        ' Runs of four breaks are collapsed before runs of three, leaving a single blank line.
        txtOut.Text = txtOut.Text.Replace(vbCrLf & vbCrLf & vbCrLf & vbCrLf, vbCrLf & vbCrLf).Replace(vbCrLf & vbCrLf & vbCrLf, vbCrLf & vbCrLf)
        Application.DoEvents()

        txtOut.SelectionStart = 0
        txtOut.SelectionLength = txtOut.Text.Length
        My.Computer.Clipboard.SetText(txtOut.Text)
        txtIn.Text = ""
        Me.Text = "Copied to clipboard"
    End Sub

    Private Sub cmdConvert_Click(sender As Object, e As EventArgs) Handles cmdConvert.Click
        Call ConvertTextBox()
    End Sub

    Private Sub txtIn_TextChanged(sender As Object, e As EventArgs) Handles txtIn.TextChanged
    End Sub

    Private Sub txtIn_Validating(sender As Object, e As CancelEventArgs) Handles txtIn.Validating
    End Sub

    Private Sub txtIn_KeyPress(sender As Object, e As KeyPressEventArgs) Handles txtIn.KeyPress
        ' Ctrl+V arrives in KeyPress as character code 22.
        If Control.ModifierKeys = Keys.Control AndAlso Asc(e.KeyChar) = 22 Then
            ' ctrl-v
            If (Clipboard.GetDataObject.GetDataPresent(DataFormats.StringFormat)) Then
                txtIn.Text = Clipboard.GetDataObject.GetData(DataFormats.StringFormat)
                Call ConvertTextBox()
                e.Handled = True
            End If
        End If
    End Sub
End Class
