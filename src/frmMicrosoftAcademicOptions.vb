''' <summary>
''' Options dialog whose link labels open web pages through one shared helper, and whose OK button
''' just closes the form without saving anything.
''' </summary>
Public Class frmMicrosoftAcademicOptions
    Private Sub lklQuerySyntaxHelp_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles lklQuerySyntaxHelp.LinkClicked

        ActivateLinkLabelLink(lklQuerySyntaxHelp, "https://docs.microsoft.com/en-us/azure/cognitive-services/academic-knowledge/evaluatemethod")

    End Sub
    ''' <summary>
    ''' The label is marked visited before the open is attempted, so it shows as visited even if the
    ''' open fails.
    ''' </summary>
    Private Sub ActivateLinkLabelLink(ByRef lklLinkLabel As LinkLabel, Optional ByRef sLink As String = "")
        lklLinkLabel.LinkVisited = True

        ' An empty sLink means the label's own text is treated as the target.
        If sLink <> "" Then
            Try
                ' A failure to start the link shows a message box instead of propagating the
                ' exception.
                System.Diagnostics.Process.Start(sLink)
            Catch ex As Exception
                MessageBox.Show("Unable to open link " & sLink)
            End Try

        Else
            Try
                System.Diagnostics.Process.Start(lklLinkLabel.Text)
            Catch ex As Exception
                MessageBox.Show("Unable to open link " & lklLinkLabel.Text)
            End Try
        End If

    End Sub

    Private Sub cmdOK_Click(sender As Object, e As EventArgs) Handles cmdOK.Click
        Me.Close()
    End Sub

    Private Sub lklAzureKey_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles lklAzureKey.LinkClicked
        ' An explicit target is passed, so the label's text is not used as the link.
        ActivateLinkLabelLink(lklAzureKey, "http://searcher.example/searcher/MicrosoftAcademicAzureSignup.html")
    End Sub
End Class
