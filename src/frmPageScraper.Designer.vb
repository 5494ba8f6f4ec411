<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmPageScraper
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    Private components As System.ComponentModel.IContainer

    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents ofdOneSearchPage As System.Windows.Forms.OpenFileDialog
    Friend WithEvents sfdResultsFile As System.Windows.Forms.SaveFileDialog
    Friend WithEvents cboSearchEngine As System.Windows.Forms.ComboBox
    Friend WithEvents txtBefore1 As System.Windows.Forms.TextBox
    Friend WithEvents txtBefore2 As System.Windows.Forms.TextBox
    Friend WithEvents txtBefore3 As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents txtBeforeFirstResult2 As System.Windows.Forms.TextBox
    Friend WithEvents txtBeforeFirstResult1 As System.Windows.Forms.TextBox
    Friend WithEvents txtStartQuery As System.Windows.Forms.TextBox
    Friend WithEvents txtEndQuery As System.Windows.Forms.TextBox
    Friend WithEvents txtBeforeQuery As System.Windows.Forms.TextBox
    Friend WithEvents txtBeforeFirstResult3 As System.Windows.Forms.TextBox
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents Label12 As System.Windows.Forms.Label
    Friend WithEvents Label13 As System.Windows.Forms.Label
    Friend WithEvents txtBeforeURLStart3 As System.Windows.Forms.TextBox
    Friend WithEvents txtBeforeURLStart2 As System.Windows.Forms.TextBox
    Friend WithEvents txtBeforeURLStart1 As System.Windows.Forms.TextBox
    Friend WithEvents txtURLStart As System.Windows.Forms.TextBox
    Friend WithEvents txtURLEnd As System.Windows.Forms.TextBox
    Friend WithEvents txtBeforeSnippetStart1 As System.Windows.Forms.TextBox
    Friend WithEvents txtBeforeSnippetStart2 As System.Windows.Forms.TextBox
    Friend WithEvents txtBeforeSnippetStart3 As System.Windows.Forms.TextBox
    Friend WithEvents txtSnippetStart As System.Windows.Forms.TextBox
    Friend WithEvents txtSnippetEnd As System.Windows.Forms.TextBox
    Friend WithEvents chkExtractURLBeforeSnippet As System.Windows.Forms.CheckBox
    Friend WithEvents mnuFile As System.Windows.Forms.MenuItem
    Friend WithEvents mnuExit As System.Windows.Forms.MenuItem
    Friend WithEvents mnuMergeFilesWithName As System.Windows.Forms.MenuItem
    Friend WithEvents mnuMergeAllFiles As System.Windows.Forms.MenuItem
    Friend WithEvents mnuProcessAllSearchEngineHTMLFilesInFolder As System.Windows.Forms.MenuItem
    Friend WithEvents mnuMainMenu As System.Windows.Forms.MainMenu
    Friend WithEvents ofdOpenTextFile As System.Windows.Forms.OpenFileDialog

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.ofdOneSearchPage = New System.Windows.Forms.OpenFileDialog()
        Me.sfdResultsFile = New System.Windows.Forms.SaveFileDialog()
        Me.cboSearchEngine = New System.Windows.Forms.ComboBox()
        Me.txtBefore1 = New System.Windows.Forms.TextBox()
        Me.txtBefore2 = New System.Windows.Forms.TextBox()
        Me.txtBeforeFirstResult2 = New System.Windows.Forms.TextBox()
        Me.txtBeforeFirstResult1 = New System.Windows.Forms.TextBox()
        Me.txtBefore3 = New System.Windows.Forms.TextBox()
        Me.txtStartQuery = New System.Windows.Forms.TextBox()
        Me.txtBeforeURLStart3 = New System.Windows.Forms.TextBox()
        Me.txtEndQuery = New System.Windows.Forms.TextBox()
        Me.txtBeforeQuery = New System.Windows.Forms.TextBox()
        Me.txtBeforeURLStart2 = New System.Windows.Forms.TextBox()
        Me.txtBeforeURLStart1 = New System.Windows.Forms.TextBox()
        Me.txtURLStart = New System.Windows.Forms.TextBox()
        Me.txtBeforeFirstResult3 = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.txtURLEnd = New System.Windows.Forms.TextBox()
        Me.txtBeforeSnippetStart1 = New System.Windows.Forms.TextBox()
        Me.txtBeforeSnippetStart2 = New System.Windows.Forms.TextBox()
        Me.txtBeforeSnippetStart3 = New System.Windows.Forms.TextBox()
        Me.txtSnippetStart = New System.Windows.Forms.TextBox()
        Me.txtSnippetEnd = New System.Windows.Forms.TextBox()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.Label12 = New System.Windows.Forms.Label()
        Me.Label13 = New System.Windows.Forms.Label()
        Me.chkExtractURLBeforeSnippet = New System.Windows.Forms.CheckBox()
        Me.mnuMainMenu = New System.Windows.Forms.MainMenu()
        Me.mnuFile = New System.Windows.Forms.MenuItem()
        Me.mnuMergeFilesWithName = New System.Windows.Forms.MenuItem()
        Me.mnuMergeAllFiles = New System.Windows.Forms.MenuItem()
        Me.mnuExit = New System.Windows.Forms.MenuItem()
        Me.mnuProcessAllSearchEngineHTMLFilesInFolder = New System.Windows.Forms.MenuItem()
        Me.ofdOpenTextFile = New System.Windows.Forms.OpenFileDialog()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(16, 16)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(600, 24)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Processes a folder of saved search engine searches, extracting all results into a standard PelneRel file format"
        '
        'ofdOneSearchPage
        '
        Me.ofdOneSearchPage.Filter = "Web pages|*.htm"
        '
        'sfdResultsFile
        '
        Me.sfdResultsFile.Filter = "Text pages|*.txt"
        '
        'cboSearchEngine
        '
        Me.cboSearchEngine.Location = New System.Drawing.Point(744, 16)
        Me.cboSearchEngine.Name = "cboSearchEngine"
        Me.cboSearchEngine.Size = New System.Drawing.Size(224, 21)
        Me.cboSearchEngine.TabIndex = 1
        Me.cboSearchEngine.Text = "Select search engine here"
        '
        'txtBefore1
        '
        Me.txtBefore1.Location = New System.Drawing.Point(208, 88)
        Me.txtBefore1.Name = "txtBefore1"
        Me.txtBefore1.Size = New System.Drawing.Size(232, 20)
        Me.txtBefore1.TabIndex = 2
        Me.txtBefore1.Text = "b4 1"
        '
        'txtBefore2
        '
        Me.txtBefore2.Location = New System.Drawing.Point(448, 88)
        Me.txtBefore2.Name = "txtBefore2"
        Me.txtBefore2.Size = New System.Drawing.Size(232, 20)
        Me.txtBefore2.TabIndex = 3
        Me.txtBefore2.Text = "b4 2"
        '
        'txtBeforeFirstResult2
        '
        Me.txtBeforeFirstResult2.Location = New System.Drawing.Point(448, 232)
        Me.txtBeforeFirstResult2.Name = "txtBeforeFirstResult2"
        Me.txtBeforeFirstResult2.Size = New System.Drawing.Size(232, 20)
        Me.txtBeforeFirstResult2.TabIndex = 4
        Me.txtBeforeFirstResult2.Text = "txtBeforeFirstResult2"
        '
        'txtBeforeFirstResult1
        '
        Me.txtBeforeFirstResult1.Location = New System.Drawing.Point(208, 232)
        Me.txtBeforeFirstResult1.Name = "txtBeforeFirstResult1"
        Me.txtBeforeFirstResult1.Size = New System.Drawing.Size(232, 20)
        Me.txtBeforeFirstResult1.TabIndex = 5
        Me.txtBeforeFirstResult1.Text = "txtBeforeFirstResult1"
        '
        'txtBefore3
        '
        Me.txtBefore3.Location = New System.Drawing.Point(688, 88)
        Me.txtBefore3.Name = "txtBefore3"
        Me.txtBefore3.Size = New System.Drawing.Size(232, 20)
        Me.txtBefore3.TabIndex = 6
        Me.txtBefore3.Text = "b4 3"
        '
        'txtStartQuery
        '
        Me.txtStartQuery.Location = New System.Drawing.Point(208, 160)
        Me.txtStartQuery.Name = "txtStartQuery"
        Me.txtStartQuery.Size = New System.Drawing.Size(232, 20)
        Me.txtStartQuery.TabIndex = 7
        Me.txtStartQuery.Text = "StartQuery"
        '
        'txtBeforeURLStart3
        '
        Me.txtBeforeURLStart3.Location = New System.Drawing.Point(688, 392)
        Me.txtBeforeURLStart3.Name = "txtBeforeURLStart3"
        Me.txtBeforeURLStart3.Size = New System.Drawing.Size(232, 20)
        Me.txtBeforeURLStart3.TabIndex = 8
        Me.txtBeforeURLStart3.Text = "txtBeforeURLStart3"
        '
        'txtEndQuery
        '
        Me.txtEndQuery.Location = New System.Drawing.Point(208, 192)
        Me.txtEndQuery.Name = "txtEndQuery"
        Me.txtEndQuery.Size = New System.Drawing.Size(232, 20)
        Me.txtEndQuery.TabIndex = 9
        Me.txtEndQuery.Text = "EndQuery"
        '
        'txtBeforeQuery
        '
        Me.txtBeforeQuery.Location = New System.Drawing.Point(208, 128)
        Me.txtBeforeQuery.Name = "txtBeforeQuery"
        Me.txtBeforeQuery.Size = New System.Drawing.Size(232, 20)
        Me.txtBeforeQuery.TabIndex = 10
        Me.txtBeforeQuery.Text = "BeforeQuery"
        '
        'txtBeforeURLStart2
        '
        Me.txtBeforeURLStart2.Location = New System.Drawing.Point(448, 392)
        Me.txtBeforeURLStart2.Name = "txtBeforeURLStart2"
        Me.txtBeforeURLStart2.Size = New System.Drawing.Size(232, 20)
        Me.txtBeforeURLStart2.TabIndex = 11
        Me.txtBeforeURLStart2.Text = "txtBeforeURLStart2"
        '
        'txtBeforeURLStart1
        '
        Me.txtBeforeURLStart1.Location = New System.Drawing.Point(208, 392)
        Me.txtBeforeURLStart1.Name = "txtBeforeURLStart1"
        Me.txtBeforeURLStart1.Size = New System.Drawing.Size(232, 20)
        Me.txtBeforeURLStart1.TabIndex = 12
        Me.txtBeforeURLStart1.Text = "txtBeforeURLStart1"
        '
        'txtURLStart
        '
        Me.txtURLStart.Location = New System.Drawing.Point(208, 424)
        Me.txtURLStart.Name = "txtURLStart"
        Me.txtURLStart.Size = New System.Drawing.Size(232, 20)
        Me.txtURLStart.TabIndex = 13
        Me.txtURLStart.Text = "txtURLStart"
        '
        'txtBeforeFirstResult3
        '
        Me.txtBeforeFirstResult3.Location = New System.Drawing.Point(688, 232)
        Me.txtBeforeFirstResult3.Name = "txtBeforeFirstResult3"
        Me.txtBeforeFirstResult3.Size = New System.Drawing.Size(232, 20)
        Me.txtBeforeFirstResult3.TabIndex = 14
        Me.txtBeforeFirstResult3.Text = "txtBeforeFirstResult3"
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(24, 88)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(176, 24)
        Me.Label2.TabIndex = 15
        Me.Label2.Text = "Before starting"
        '
        'Label3
        '
        Me.Label3.Location = New System.Drawing.Point(24, 128)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(176, 24)
        Me.Label3.TabIndex = 16
        Me.Label3.Text = "before start of query term"
        '
        'Label4
        '
        Me.Label4.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label4.Location = New System.Drawing.Point(24, 56)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(176, 24)
        Me.Label4.TabIndex = 17
        Me.Label4.Text = "Text to scan for..."
        '
        'Label5
        '
        Me.Label5.Location = New System.Drawing.Point(24, 160)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(176, 24)
        Me.Label5.TabIndex = 18
        Me.Label5.Text = "start of query term"
        '
        'Label6
        '
        Me.Label6.Location = New System.Drawing.Point(24, 192)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(176, 24)
        Me.Label6.TabIndex = 19
        Me.Label6.Text = "end of query term"
        '
        'Label7
        '
        Me.Label7.Location = New System.Drawing.Point(24, 232)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(176, 24)
        Me.Label7.TabIndex = 20
        Me.Label7.Text = "before start of first result"
        '
        'Label8
        '
        Me.Label8.Location = New System.Drawing.Point(48, 392)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(152, 24)
        Me.Label8.TabIndex = 21
        Me.Label8.Text = "before start of URL"
        '
        'Label9
        '
        Me.Label9.Location = New System.Drawing.Point(48, 416)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(152, 24)
        Me.Label9.TabIndex = 22
        Me.Label9.Text = "start of URL"
        '
        'Label10
        '
        Me.Label10.Location = New System.Drawing.Point(48, 456)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(152, 24)
        Me.Label10.TabIndex = 23
        Me.Label10.Text = "end of URL"
        '
        'txtURLEnd
        '
        Me.txtURLEnd.Location = New System.Drawing.Point(208, 456)
        Me.txtURLEnd.Name = "txtURLEnd"
        Me.txtURLEnd.Size = New System.Drawing.Size(232, 20)
        Me.txtURLEnd.TabIndex = 24
        Me.txtURLEnd.Text = "txtURLEnd"
        '
        'txtBeforeSnippetStart1
        '
        Me.txtBeforeSnippetStart1.Location = New System.Drawing.Point(208, 296)
        Me.txtBeforeSnippetStart1.Name = "txtBeforeSnippetStart1"
        Me.txtBeforeSnippetStart1.Size = New System.Drawing.Size(232, 20)
        Me.txtBeforeSnippetStart1.TabIndex = 25
        Me.txtBeforeSnippetStart1.Text = "txtBeforeTextStart1"
        '
        'txtBeforeSnippetStart2
        '
        Me.txtBeforeSnippetStart2.Location = New System.Drawing.Point(448, 296)
        Me.txtBeforeSnippetStart2.Name = "txtBeforeSnippetStart2"
        Me.txtBeforeSnippetStart2.Size = New System.Drawing.Size(232, 20)
        Me.txtBeforeSnippetStart2.TabIndex = 26
        Me.txtBeforeSnippetStart2.Text = "txtBeforeTextStart2"
        '
        'txtBeforeSnippetStart3
        '
        Me.txtBeforeSnippetStart3.Location = New System.Drawing.Point(688, 296)
        Me.txtBeforeSnippetStart3.Name = "txtBeforeSnippetStart3"
        Me.txtBeforeSnippetStart3.Size = New System.Drawing.Size(232, 20)
        Me.txtBeforeSnippetStart3.TabIndex = 27
        Me.txtBeforeSnippetStart3.Text = "txtBeforeTextStart3"
        '
        'txtSnippetStart
        '
        Me.txtSnippetStart.Location = New System.Drawing.Point(208, 328)
        Me.txtSnippetStart.Name = "txtSnippetStart"
        Me.txtSnippetStart.Size = New System.Drawing.Size(232, 20)
        Me.txtSnippetStart.TabIndex = 28
        Me.txtSnippetStart.Text = "txtTextStart"
        '
        'txtSnippetEnd
        '
        Me.txtSnippetEnd.Location = New System.Drawing.Point(208, 360)
        Me.txtSnippetEnd.Name = "txtSnippetEnd"
        Me.txtSnippetEnd.Size = New System.Drawing.Size(232, 20)
        Me.txtSnippetEnd.TabIndex = 29
        Me.txtSnippetEnd.Text = "txtTextEnd"
        '
        'Label11
        '
        Me.Label11.Location = New System.Drawing.Point(48, 296)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(152, 24)
        Me.Label11.TabIndex = 31
        Me.Label11.Text = "before start of text"
        '
        'Label12
        '
        Me.Label12.Location = New System.Drawing.Point(48, 320)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(152, 24)
        Me.Label12.TabIndex = 32
        Me.Label12.Text = "start of text"
        '
        'Label13
        '
        Me.Label13.Location = New System.Drawing.Point(48, 360)
        Me.Label13.Name = "Label13"
        Me.Label13.Size = New System.Drawing.Size(152, 24)
        Me.Label13.TabIndex = 33
        Me.Label13.Text = "end of text"
        '
        'chkExtractURLBeforeSnippet
        '
        Me.chkExtractURLBeforeSnippet.Location = New System.Drawing.Point(208, 272)
        Me.chkExtractURLBeforeSnippet.Name = "chkExtractURLBeforeSnippet"
        Me.chkExtractURLBeforeSnippet.Size = New System.Drawing.Size(216, 16)
        Me.chkExtractURLBeforeSnippet.TabIndex = 36
        Me.chkExtractURLBeforeSnippet.Text = "Extract URL Before Snippet"
        '
        'mnuMainMenu
        '
        Me.mnuMainMenu.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mnuFile, Me.mnuProcessAllSearchEngineHTMLFilesInFolder})
        '
        'mnuFile
        '
        Me.mnuFile.Index = 0
        Me.mnuFile.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mnuMergeFilesWithName, Me.mnuMergeAllFiles, Me.mnuExit})
        Me.mnuFile.Text = "File"
        '
        'mnuMergeFilesWithName
        '
        Me.mnuMergeFilesWithName.Index = 0
        Me.mnuMergeFilesWithName.Text = "Merge All Text Files in Directory, incorporating file name in brackets at end of every line of each file"
        '
        'mnuMergeAllFiles
        '
        Me.mnuMergeAllFiles.Index = 1
        Me.mnuMergeAllFiles.Text = "Merge All Text Files in Directory"
        '
        'mnuExit
        '
        Me.mnuExit.Index = 2
        Me.mnuExit.Text = "Exit"
        '
        'mnuProcessAllSearchEngineHTMLFilesInFolder
        '
        Me.mnuProcessAllSearchEngineHTMLFilesInFolder.Index = 1
        Me.mnuProcessAllSearchEngineHTMLFilesInFolder.Text = "Process All HTML Files In Folder"
        '
        'ofdOpenTextFile
        '
        Me.ofdOpenTextFile.Filter = "Text pages|*.txt"
        '
        'frmPageScraper
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(1000, 582)
        Me.Controls.Add(Me.chkExtractURLBeforeSnippet)
        Me.Controls.Add(Me.Label13)
        Me.Controls.Add(Me.Label12)
        Me.Controls.Add(Me.Label11)
        Me.Controls.Add(Me.txtSnippetEnd)
        Me.Controls.Add(Me.txtSnippetStart)
        Me.Controls.Add(Me.txtBeforeSnippetStart3)
        Me.Controls.Add(Me.txtBeforeSnippetStart2)
        Me.Controls.Add(Me.txtBeforeSnippetStart1)
        Me.Controls.Add(Me.txtURLEnd)
        Me.Controls.Add(Me.Label10)
        Me.Controls.Add(Me.Label9)
        Me.Controls.Add(Me.Label8)
        Me.Controls.Add(Me.Label7)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.txtBeforeFirstResult3)
        Me.Controls.Add(Me.txtURLStart)
        Me.Controls.Add(Me.txtBeforeURLStart1)
        Me.Controls.Add(Me.txtBeforeURLStart2)
        Me.Controls.Add(Me.txtBeforeQuery)
        Me.Controls.Add(Me.txtEndQuery)
        Me.Controls.Add(Me.txtBeforeURLStart3)
        Me.Controls.Add(Me.txtStartQuery)
        Me.Controls.Add(Me.txtBefore3)
        Me.Controls.Add(Me.txtBeforeFirstResult1)
        Me.Controls.Add(Me.txtBeforeFirstResult2)
        Me.Controls.Add(Me.txtBefore2)
        Me.Controls.Add(Me.txtBefore1)
        Me.Controls.Add(Me.cboSearchEngine)
        Me.Controls.Add(Me.Label1)
        Me.Menu = Me.mnuMainMenu
        Me.Name = "frmPageScraper"
        Me.Text = "PageScraper"
        Me.ResumeLayout(False)

    End Sub
End Class
