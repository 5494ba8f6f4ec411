' Adds a Network menu to the form's main menu and handles its three items: opening a diagram
' window, comparing two .net network files into a text report, and merging several network files
' into one. The handlers share the form's open and save dialogs, so each one sets the filter,
' title and Multiselect before showing them. Cancelling any dialog ends the handler before
' NetworkAnalysis is called. AddNetworkMenu has to run before any item can be clicked.
Partial Public Class Search

    ''' <summary>
    ''' These are declared WithEvents, so assigning them in AddNetworkMenu is what connects the
    ''' Handles clauses below.
    ''' </summary>
    Friend WithEvents mnuNetwork As System.Windows.Forms.MenuItem
    Friend WithEvents mnuNetworkDiagram As System.Windows.Forms.MenuItem
    Friend WithEvents mnuCompareTwoNetworks As System.Windows.Forms.MenuItem
    Friend WithEvents mnuMergePajekNetworks As System.Windows.Forms.MenuItem

    ''' <summary>
    ''' Builds the menu of this part's jobs and adds it to the main menu.
    ''' </summary>
    Private Sub AddNetworkMenu()
        mnuNetwork = New System.Windows.Forms.MenuItem("&Network")
        mnuNetworkDiagram = New System.Windows.Forms.MenuItem("Open the network &diagram window")
        mnuCompareTwoNetworks = New System.Windows.Forms.MenuItem("&Compare two Pajek networks...")
        mnuMergePajekNetworks = New System.Windows.Forms.MenuItem("&Merge Pajek networks into one...")
        mnuNetwork.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {mnuNetworkDiagram, mnuCompareTwoNetworks, mnuMergePajekNetworks})
        ' The menu is added after the menus already on the main menu, so its position follows the
        ' order in which the Add...Menu routines are called.
        mnuMainMenu.MenuItems.Add(mnuNetwork)
    End Sub

    Private Sub mnuNetworkDiagram_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuNetworkDiagram.Click
        Dim frmNetwork As New Network
        frmNetwork.Show()
    End Sub

    Private Sub mnuCompareTwoNetworks_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuCompareTwoNetworks.Click
        Dim sPajek1 As String, sPajek2 As String, sOutputFile As String

        ' The open dialog is shared with other handlers, so its settings are set again on every
        ' use.
        ofdOpenFileDialog.Multiselect = False
        ofdOpenFileDialog.Filter = "Pajek networks (*.net)|*.net|All files (*.*)|*.*"
        ofdOpenFileDialog.Title = "Select the first Pajek network"
        If ofdOpenFileDialog.ShowDialog() <> DialogResult.OK Then Exit Sub
        sPajek1 = ofdOpenFileDialog.FileName
        ofdOpenFileDialog.Title = "Select the second Pajek network"
        If ofdOpenFileDialog.ShowDialog() <> DialogResult.OK Then Exit Sub
        sPajek2 = ofdOpenFileDialog.FileName
        sfdSaveFileDialog.Filter = "Text files (*.txt)|*.txt"
        sfdSaveFileDialog.Title = "Save the comparison of the two networks as"
        If sfdSaveFileDialog.ShowDialog() <> DialogResult.OK Then Exit Sub
        sOutputFile = sfdSaveFileDialog.FileName

        NetworkAnalysis.CompareTwoSmallNetworks(sPajek1, sPajek2, sOutputFile)
        MsgBox("Comparison of the two networks saved in " & sOutputFile)
    End Sub

    Private Sub mnuMergePajekNetworks_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuMergePajekNetworks.Click
        Dim sPajekFiles() As String, sMergedFile As String, iNodeSizeMethod As Integer, bAddArrowWidths As Boolean

        ofdOpenFileDialog.Multiselect = True
        ofdOpenFileDialog.Filter = "Pajek networks (*.net)|*.net|All files (*.*)|*.*"
        ofdOpenFileDialog.Title = "Select the Pajek networks to merge"
        ' In a single-line If, every statement after the colon belongs to Then. On cancel,
        ' Multiselect is reset before leaving, and the reset after FileNames does the same on the
        ' normal path.
        If ofdOpenFileDialog.ShowDialog() <> DialogResult.OK Then ofdOpenFileDialog.Multiselect = False : Exit Sub
        sPajekFiles = ofdOpenFileDialog.FileNames
        ofdOpenFileDialog.Multiselect = False
        ' Val turns an empty or non-numeric answer, including a cancelled box, into 0, which means
        ' the largest size. An answer of "2.6" becomes 3 through CInt. Numbers outside the listed
        ' codes are passed on unchanged.
        iNodeSizeMethod = CInt(Val(InputBox("How should the sizes of a node found in several networks be combined?" & vbCrLf & "0 = the largest, 1 = square root of the sum of squares, 2 = added, 5 = the number of networks holding it", "Merge Pajek networks", "2")))
        bAddArrowWidths = MsgBox("Add the widths of an arrow found in several networks? (No keeps the widest)", MsgBoxStyle.YesNo) = MsgBoxResult.Yes
        sfdSaveFileDialog.Filter = "Pajek networks (*.net)|*.net"
        sfdSaveFileDialog.Title = "Save the merged network as"
        If sfdSaveFileDialog.ShowDialog() <> DialogResult.OK Then Exit Sub
        sMergedFile = sfdSaveFileDialog.FileName

        ' The range 0 to UBound covers every selected file; three files give 0 to 2.
        NetworkAnalysis.MergeSetOfPajekNetworks(sPajekFiles, 0, UBound(sPajekFiles), iNodeSizeMethod, bAddArrowWidths, sMergedFile, Me)
        MsgBox(sPajekFiles.Length & " networks merged into " & sMergedFile)
    End Sub

End Class
