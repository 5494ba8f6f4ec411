<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class Search
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents mnuMainMenu As System.Windows.Forms.MainMenu
    Friend WithEvents mnuFile As System.Windows.Forms.MenuItem
    Friend WithEvents mnuExit As System.Windows.Forms.MenuItem
    Friend WithEvents mnuSearchEngine As System.Windows.Forms.MenuItem
    Friend WithEvents mnuBing As System.Windows.Forms.MenuItem
    Friend WithEvents mnuGoogleCustomSearchAPI As System.Windows.Forms.MenuItem
    Friend WithEvents mnuGigablast As System.Windows.Forms.MenuItem
    Friend WithEvents mnuGetAllSearchMatches As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWizard As System.Windows.Forms.MenuItem
    Friend WithEvents sbrStatusBar As System.Windows.Forms.StatusBar
    Friend WithEvents progSearchProgressBar As System.Windows.Forms.ProgressBar
    Friend WithEvents sfdSaveFileDialog As System.Windows.Forms.SaveFileDialog
    Friend WithEvents ofdOpenFileDialog As System.Windows.Forms.OpenFileDialog
    Friend WithEvents lblInfo As System.Windows.Forms.Label
    Friend WithEvents gpbBingSearchOptions As System.Windows.Forms.GroupBox
    Friend WithEvents chkUseQuerySplitting As System.Windows.Forms.CheckBox
    Friend WithEvents cboQuerySplittingLevel As System.Windows.Forms.ComboBox
    Friend WithEvents lblMinQueryResultsToSplit As System.Windows.Forms.Label
    Friend WithEvents txtMinQueryResultsToSplit As System.Windows.Forms.TextBox
    Friend WithEvents chkTitleInQuotes As System.Windows.Forms.CheckBox
    Friend WithEvents lblMinTitleWordsToRunQuery As System.Windows.Forms.Label
    Friend WithEvents txtMinTitleWordsToRunQuery As System.Windows.Forms.TextBox
    Friend WithEvents gpbMendeleyOptions As System.Windows.Forms.GroupBox
    Friend WithEvents chkMendeleyUseAuthorLastNameOnly As System.Windows.Forms.CheckBox
    Friend WithEvents chkMendeleyIncludeSourceInQuery As System.Windows.Forms.CheckBox
    Friend WithEvents lblMaxAuthors As System.Windows.Forms.Label
    Friend WithEvents txtMaxAuthors As System.Windows.Forms.TextBox

    'NOTE: The following procedure is required by the Windows Form Designer
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.mnuMainMenu = New System.Windows.Forms.MainMenu(Me.components)
        Me.mnuFile = New System.Windows.Forms.MenuItem()
        Me.mnuWizard = New System.Windows.Forms.MenuItem()
        Me.mnuExit = New System.Windows.Forms.MenuItem()
        Me.mnuSearchEngine = New System.Windows.Forms.MenuItem()
        Me.mnuBing = New System.Windows.Forms.MenuItem()
        Me.mnuGoogleCustomSearchAPI = New System.Windows.Forms.MenuItem()
        Me.mnuGigablast = New System.Windows.Forms.MenuItem()
        Me.mnuGetAllSearchMatches = New System.Windows.Forms.MenuItem()
        Me.sbrStatusBar = New System.Windows.Forms.StatusBar()
        Me.progSearchProgressBar = New System.Windows.Forms.ProgressBar()
        Me.sfdSaveFileDialog = New System.Windows.Forms.SaveFileDialog()
        Me.ofdOpenFileDialog = New System.Windows.Forms.OpenFileDialog()
        Me.lblInfo = New System.Windows.Forms.Label()
        Me.gpbBingSearchOptions = New System.Windows.Forms.GroupBox()
        Me.chkUseQuerySplitting = New System.Windows.Forms.CheckBox()
        Me.cboQuerySplittingLevel = New System.Windows.Forms.ComboBox()
        Me.lblMinQueryResultsToSplit = New System.Windows.Forms.Label()
        Me.txtMinQueryResultsToSplit = New System.Windows.Forms.TextBox()
        Me.chkTitleInQuotes = New System.Windows.Forms.CheckBox()
        Me.lblMinTitleWordsToRunQuery = New System.Windows.Forms.Label()
        Me.txtMinTitleWordsToRunQuery = New System.Windows.Forms.TextBox()
        Me.gpbMendeleyOptions = New System.Windows.Forms.GroupBox()
        Me.chkMendeleyUseAuthorLastNameOnly = New System.Windows.Forms.CheckBox()
        Me.chkMendeleyIncludeSourceInQuery = New System.Windows.Forms.CheckBox()
        Me.lblMaxAuthors = New System.Windows.Forms.Label()
        Me.txtMaxAuthors = New System.Windows.Forms.TextBox()
        Me.gpbBingSearchOptions.SuspendLayout()
        Me.gpbMendeleyOptions.SuspendLayout()
        Me.SuspendLayout()
        '
        'mnuMainMenu
        '
        Me.mnuMainMenu.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mnuFile, Me.mnuSearchEngine})
        '
        'mnuFile
        '
        Me.mnuFile.Index = 0
        Me.mnuFile.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mnuWizard, Me.mnuExit})
        Me.mnuFile.Text = "&File"
        '
        'mnuWizard
        '
        Me.mnuWizard.Index = 0
        Me.mnuWizard.Text = "Open the &wizard"
        '
        'mnuExit
        '
        Me.mnuExit.Index = 1
        Me.mnuExit.Text = "E&xit"
        '
        'mnuSearchEngine
        '
        Me.mnuSearchEngine.Index = 1
        Me.mnuSearchEngine.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mnuBing, Me.mnuGoogleCustomSearchAPI, Me.mnuGigablast, Me.mnuGetAllSearchMatches})
        Me.mnuSearchEngine.Text = "Search &engine"
        '
        'mnuBing
        '
        Me.mnuBing.Checked = True
        Me.mnuBing.Index = 0
        Me.mnuBing.RadioCheck = True
        Me.mnuBing.Text = "Bing"
        '
        'mnuGoogleCustomSearchAPI
        '
        Me.mnuGoogleCustomSearchAPI.Index = 1
        Me.mnuGoogleCustomSearchAPI.RadioCheck = True
        Me.mnuGoogleCustomSearchAPI.Text = "Google Custom Search API"
        '
        'mnuGigablast
        '
        Me.mnuGigablast.Index = 2
        Me.mnuGigablast.RadioCheck = True
        Me.mnuGigablast.Text = "Gigablast"
        '
        'mnuGetAllSearchMatches
        '
        Me.mnuGetAllSearchMatches.Checked = True
        Me.mnuGetAllSearchMatches.Index = 3
        Me.mnuGetAllSearchMatches.Text = "Get all search matches (not just the first page)"
        '
        'sbrStatusBar
        '
        Me.sbrStatusBar.Location = New System.Drawing.Point(0, 339)
        Me.sbrStatusBar.Name = "sbrStatusBar"
        Me.sbrStatusBar.Size = New System.Drawing.Size(624, 22)
        Me.sbrStatusBar.TabIndex = 0
        Me.sbrStatusBar.Text = "Ready"
        '
        'progSearchProgressBar
        '
        Me.progSearchProgressBar.Location = New System.Drawing.Point(12, 310)
        Me.progSearchProgressBar.Name = "progSearchProgressBar"
        Me.progSearchProgressBar.Size = New System.Drawing.Size(600, 20)
        Me.progSearchProgressBar.TabIndex = 1
        Me.progSearchProgressBar.Visible = False
        '
        'sfdSaveFileDialog
        '
        Me.sfdSaveFileDialog.Filter = "Text files (*.txt)|*.txt|All files (*.*)|*.*"
        '
        'ofdOpenFileDialog
        '
        Me.ofdOpenFileDialog.Filter = "Text files (*.txt)|*.txt|All files (*.*)|*.*"
        '
        'lblInfo
        '
        Me.lblInfo.Location = New System.Drawing.Point(12, 9)
        Me.lblInfo.Name = "lblInfo"
        Me.lblInfo.Size = New System.Drawing.Size(600, 40)
        Me.lblInfo.TabIndex = 2
        Me.lblInfo.Text = "Choose a job from the menus, or open the wizard from the File menu."
        '
        'gpbBingSearchOptions
        '
        Me.gpbBingSearchOptions.Controls.Add(Me.chkUseQuerySplitting)
        Me.gpbBingSearchOptions.Controls.Add(Me.cboQuerySplittingLevel)
        Me.gpbBingSearchOptions.Controls.Add(Me.lblMinQueryResultsToSplit)
        Me.gpbBingSearchOptions.Controls.Add(Me.txtMinQueryResultsToSplit)
        Me.gpbBingSearchOptions.Controls.Add(Me.chkTitleInQuotes)
        Me.gpbBingSearchOptions.Controls.Add(Me.lblMinTitleWordsToRunQuery)
        Me.gpbBingSearchOptions.Controls.Add(Me.txtMinTitleWordsToRunQuery)
        Me.gpbBingSearchOptions.Location = New System.Drawing.Point(12, 56)
        Me.gpbBingSearchOptions.Name = "gpbBingSearchOptions"
        Me.gpbBingSearchOptions.Size = New System.Drawing.Size(600, 130)
        Me.gpbBingSearchOptions.TabIndex = 3
        Me.gpbBingSearchOptions.TabStop = False
        Me.gpbBingSearchOptions.Text = "Search options"
        '
        'chkUseQuerySplitting
        '
        Me.chkUseQuerySplitting.Location = New System.Drawing.Point(10, 20)
        Me.chkUseQuerySplitting.Name = "chkUseQuerySplitting"
        Me.chkUseQuerySplitting.Size = New System.Drawing.Size(250, 24)
        Me.chkUseQuerySplitting.TabIndex = 0
        Me.chkUseQuerySplitting.Text = "Use query splitting, to level"
        '
        'cboQuerySplittingLevel
        '
        Me.cboQuerySplittingLevel.FormattingEnabled = True
        Me.cboQuerySplittingLevel.Items.AddRange(New Object() {"1", "2", "3", "4", "5", "6", "7", "8", "9", "10"})
        Me.cboQuerySplittingLevel.Location = New System.Drawing.Point(270, 20)
        Me.cboQuerySplittingLevel.Name = "cboQuerySplittingLevel"
        Me.cboQuerySplittingLevel.Size = New System.Drawing.Size(60, 21)
        Me.cboQuerySplittingLevel.TabIndex = 1
        Me.cboQuerySplittingLevel.Text = "3"
        '
        'lblMinQueryResultsToSplit
        '
        Me.lblMinQueryResultsToSplit.Location = New System.Drawing.Point(10, 50)
        Me.lblMinQueryResultsToSplit.Name = "lblMinQueryResultsToSplit"
        Me.lblMinQueryResultsToSplit.Size = New System.Drawing.Size(250, 20)
        Me.lblMinQueryResultsToSplit.TabIndex = 2
        Me.lblMinQueryResultsToSplit.Text = "Minimum matches to split a query"
        '
        'txtMinQueryResultsToSplit
        '
        Me.txtMinQueryResultsToSplit.Location = New System.Drawing.Point(270, 50)
        Me.txtMinQueryResultsToSplit.Name = "txtMinQueryResultsToSplit"
        Me.txtMinQueryResultsToSplit.Size = New System.Drawing.Size(60, 20)
        Me.txtMinQueryResultsToSplit.TabIndex = 3
        Me.txtMinQueryResultsToSplit.Text = "900"
        '
        'chkTitleInQuotes
        '
        Me.chkTitleInQuotes.Checked = True
        Me.chkTitleInQuotes.Location = New System.Drawing.Point(10, 78)
        Me.chkTitleInQuotes.Name = "chkTitleInQuotes"
        Me.chkTitleInQuotes.Size = New System.Drawing.Size(250, 24)
        Me.chkTitleInQuotes.TabIndex = 4
        Me.chkTitleInQuotes.Text = "Put titles in quotes"
        '
        'lblMinTitleWordsToRunQuery
        '
        Me.lblMinTitleWordsToRunQuery.Location = New System.Drawing.Point(10, 104)
        Me.lblMinTitleWordsToRunQuery.Name = "lblMinTitleWordsToRunQuery"
        Me.lblMinTitleWordsToRunQuery.Size = New System.Drawing.Size(250, 20)
        Me.lblMinTitleWordsToRunQuery.TabIndex = 5
        Me.lblMinTitleWordsToRunQuery.Text = "Minimum title words to run a query"
        '
        'txtMinTitleWordsToRunQuery
        '
        Me.txtMinTitleWordsToRunQuery.Location = New System.Drawing.Point(270, 104)
        Me.txtMinTitleWordsToRunQuery.Name = "txtMinTitleWordsToRunQuery"
        Me.txtMinTitleWordsToRunQuery.Size = New System.Drawing.Size(60, 20)
        Me.txtMinTitleWordsToRunQuery.TabIndex = 6
        Me.txtMinTitleWordsToRunQuery.Text = "3"
        '
        'gpbMendeleyOptions
        '
        Me.gpbMendeleyOptions.Controls.Add(Me.chkMendeleyUseAuthorLastNameOnly)
        Me.gpbMendeleyOptions.Controls.Add(Me.chkMendeleyIncludeSourceInQuery)
        Me.gpbMendeleyOptions.Controls.Add(Me.lblMaxAuthors)
        Me.gpbMendeleyOptions.Controls.Add(Me.txtMaxAuthors)
        Me.gpbMendeleyOptions.Location = New System.Drawing.Point(12, 196)
        Me.gpbMendeleyOptions.Name = "gpbMendeleyOptions"
        Me.gpbMendeleyOptions.Size = New System.Drawing.Size(600, 104)
        Me.gpbMendeleyOptions.TabIndex = 4
        Me.gpbMendeleyOptions.TabStop = False
        Me.gpbMendeleyOptions.Text = "Mendeley query options"
        '
        'chkMendeleyUseAuthorLastNameOnly
        '
        Me.chkMendeleyUseAuthorLastNameOnly.Location = New System.Drawing.Point(10, 20)
        Me.chkMendeleyUseAuthorLastNameOnly.Name = "chkMendeleyUseAuthorLastNameOnly"
        Me.chkMendeleyUseAuthorLastNameOnly.Size = New System.Drawing.Size(300, 24)
        Me.chkMendeleyUseAuthorLastNameOnly.TabIndex = 0
        Me.chkMendeleyUseAuthorLastNameOnly.Text = "Use the authors' last names only"
        '
        'chkMendeleyIncludeSourceInQuery
        '
        Me.chkMendeleyIncludeSourceInQuery.Location = New System.Drawing.Point(10, 46)
        Me.chkMendeleyIncludeSourceInQuery.Name = "chkMendeleyIncludeSourceInQuery"
        Me.chkMendeleyIncludeSourceInQuery.Size = New System.Drawing.Size(300, 24)
        Me.chkMendeleyIncludeSourceInQuery.TabIndex = 1
        Me.chkMendeleyIncludeSourceInQuery.Text = "Include the source in the query"
        '
        'lblMaxAuthors
        '
        Me.lblMaxAuthors.Location = New System.Drawing.Point(10, 74)
        Me.lblMaxAuthors.Name = "lblMaxAuthors"
        Me.lblMaxAuthors.Size = New System.Drawing.Size(250, 20)
        Me.lblMaxAuthors.TabIndex = 2
        Me.lblMaxAuthors.Text = "Maximum authors in a query"
        '
        'txtMaxAuthors
        '
        Me.txtMaxAuthors.Location = New System.Drawing.Point(270, 74)
        Me.txtMaxAuthors.Name = "txtMaxAuthors"
        Me.txtMaxAuthors.Size = New System.Drawing.Size(60, 20)
        Me.txtMaxAuthors.TabIndex = 3
        Me.txtMaxAuthors.Text = "3"
        '
        'Search
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(624, 361)
        Me.Controls.Add(Me.gpbMendeleyOptions)
        Me.Controls.Add(Me.gpbBingSearchOptions)
        Me.Controls.Add(Me.lblInfo)
        Me.Controls.Add(Me.progSearchProgressBar)
        Me.Controls.Add(Me.sbrStatusBar)
        Me.Menu = Me.mnuMainMenu
        Me.Name = "Search"
        Me.Text = "Webometric searches and analyses"
        Me.gpbBingSearchOptions.ResumeLayout(False)
        Me.gpbBingSearchOptions.PerformLayout()
        Me.gpbMendeleyOptions.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class
