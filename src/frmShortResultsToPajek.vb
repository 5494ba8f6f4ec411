' Turns a chosen "short results" file of interlinking search output into a Pajek network file,
' then can open it in a Network window. The OK handler reads the option buttons and asks for the
' file. It then calls ConvertLinkORColinkShortResultsFileIntoPajekMatrix, which hands the
' conversion to Matrices and shows the result if the user agrees.
Option Explicit On
Option Strict On

Public Class frmShortResultsToPajek

    Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub


    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        Me.Close()
    End Sub

    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click

        ' The "no scaling" option's state is passed on as the bUseActualNumbers argument.
        Dim bUseDefaultScalingOf10 As Boolean = optScaleNone.Checked
        Dim bUseLogsForScaling As Boolean = optScaleLog.Checked
        Dim bSaveInCompactFormat As Boolean = optFormatCompact.Checked
        Dim bUseHitCountEstimates As Boolean = optDataHitCountEstimates.Checked

        ofdOpenFileDialog.Title = "Select a 'short results' file with the output of interlinking searches."
        If ofdOpenFileDialog.ShowDialog = System.Windows.Forms.DialogResult.OK AndAlso ofdOpenFileDialog.FileName <> "" Then
            Me.Cursor = Cursors.WaitCursor
            ' The Pajek path argument is omitted, and True makes the user confirm before the
            ' network is shown.
            ConvertLinkORColinkShortResultsFileIntoPajekMatrix(ofdOpenFileDialog.FileName, bUseLogsForScaling, bUseDefaultScalingOf10, bUseHitCountEstimates, , True, bSaveInCompactFormat)
            Me.Cursor = Cursors.Default
            Beep()
            Me.Close()
        Else
            ' Cancelling the dialog or choosing no file leaves this form open so the user can try
            ' again.
            MsgBox("A file containing a list of URLs is needed. Please try again.")
        End If


    End Sub


    Sub ConvertLinkORColinkShortResultsFileIntoPajekMatrix(ByRef sShortResults As String, ByVal bSaveLogData As Boolean, ByVal bUseActualNumbers As Boolean, ByRef bUseHitCountEstimate As Boolean, Optional ByRef sPajekFile As String = "", Optional ByVal bAskBeforeShowingFile As Boolean = True, Optional ByVal bCondensedMatrix As Boolean = True)

        ' sPajekFile is ByRef, so a caller passing a variable gets back the new file's path.
        sPajekFile = Matrices.s_ConvertLinkColinkShortResultsFileIntoPajekMatrix(sShortResults, bSaveLogData, bUseActualNumbers, bCondensedMatrix, bUseHitCountEstimate)

        'Ask if user Wants to load network into SocSciBot Tools Networks
        If Not bAskBeforeShowingFile OrElse MsgBox("View the new network in SocSciBot Tools Network now?" & vbCrLf & vbCrLf & sPajekFile, MsgBoxStyle.YesNoCancel) = MsgBoxResult.Yes Then
            ' Reached when no confirmation is required or the user answers Yes; No and Cancel both
            ' skip viewing.
            Dim nMatrix As New Network()
            nMatrix.sgPajekFileToLoad = sPajekFile
            nMatrix.WindowState = System.Windows.Forms.FormWindowState.Normal
            nMatrix.Show()
            ' Lets the newly shown window handle pending messages before the layout and stretch
            ' run on it.
            System.Windows.Forms.Application.DoEvents()
            nMatrix.RunFruchtermanReingoldLayoutOnCurrentGraph(False, False, True)
            nMatrix.StretchNetworkToFillScreen(0, 0, True)
            nMatrix.BringToFront()
        End If

    End Sub

End Class
