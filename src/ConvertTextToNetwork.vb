''' <summary>
''' A form that turns a text file of columns into a network file. Clicking cmdMakeNetwork asks for
''' an input file, then an output name, then hands both to one of two builders. The
''' cosine-similarity checkbox picks the builder. The other checkboxes and the node and connection
''' column numbers are passed straight through. The button is disabled and a wait cursor is shown
''' while the build runs.
''' </summary>
Public Class ConvertTextToNetwork

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        Me.Close()
    End Sub

    Private Sub cmdMakeNetwork_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdMakeNetwork.Click
        Dim infilename As String
        Dim outfilename As String

        ofdOpenFileDialog.Title = "Select the text file containing the data"
        ' If either dialog is cancelled or returns an empty name, the handler ends without
        ' building anything.
        If ofdOpenFileDialog.ShowDialog <> Windows.Forms.DialogResult.Cancel Then
            If ofdOpenFileDialog.FileName <> "" Then
                infilename = ofdOpenFileDialog.FileName
                sfdSaveFileDialog.Title = "Enter a file name for the network file"
                ' The suggested output name depends on the mode: ".net" is appended for direct
                ' links, "indirect.net" otherwise.
                If optDirect.Checked = True Then
                    sfdSaveFileDialog.FileName = s_ChopFileNameExtension(infilename) & ".net"
                Else
                    sfdSaveFileDialog.FileName = s_ChopFileNameExtension(infilename) & "indirect.net"
                End If
                If sfdSaveFileDialog.ShowDialog <> Windows.Forms.DialogResult.Cancel Then
                    If sfdSaveFileDialog.FileName <> "" Then
                        outfilename = sfdSaveFileDialog.FileName
                        Me.Cursor = Windows.Forms.Cursors.WaitCursor
                        Me.cmdMakeNetwork.Enabled = False
                        ' DoEvents lets the cursor change and the disabled button repaint before
                        ' the synchronous build holds the UI thread.
                        System.Windows.Forms.Application.DoEvents()
                        ' Val reads only the leading number, so "3abc" gives 3 and non-numeric
                        ' text gives 0. The Double result is then converted to Integer.
                        Dim NodeCol As Integer = Val(txtNodeColumn.Text)
                        Dim ConCol As Integer = Val(txtConnectionColumn.Text)
                        If chkCalculateCosineSimilarityNetworks.Checked Then
                            ' The cosine path does not use the direct/indirect or arrow options.
                            MakeCosineSimilarityMatrix(infilename, NodeCol, ConCol, _
                                                        chkIgnore1stRow.Checked, _
                                                        chkCol3IsWeights.Checked, _
                                                        outfilename, Me)
                        Else
                            MakeNetworkFromTextColumns(infilename, NodeCol, ConCol, _
                                                chkIgnore1stRow.Checked, _
                                                optDirect.Checked, _
                                                chkDirectLinksAreArrows.Checked, _
                                                chkCol3IsWeights.Checked, _
                                                outfilename, Me, _
                                                Nothing, Nothing, Nothing, _
                                                Nothing, Nothing, Nothing, 0)
                        End If
                        Me.Cursor = Windows.Forms.Cursors.Default
                        Me.cmdMakeNetwork.Enabled = True
                        MsgBox("Finished!")
                    End If
                End If
            End If
        End If
    End Sub

    Private Sub ConvertTextToNetwork_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        ' Reading My.Forms.Search creates that form's default instance if it does not exist yet.
        Me.Icon = My.Forms.Search.Icon
    End Sub
End Class
