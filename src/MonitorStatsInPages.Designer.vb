Partial Class MonitorStatsInPages
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.mnuMainMenu = New System.Windows.Forms.MainMenu()
        Me.MenuItem1 = New System.Windows.Forms.MenuItem()
        Me.mnuOpenPageList = New System.Windows.Forms.MenuItem()
        Me.mnuSaveListOfPages = New System.Windows.Forms.MenuItem()
        Me.MenuItem3 = New System.Windows.Forms.MenuItem()
        Me.mnuExit = New System.Windows.Forms.MenuItem()
        Me.MenuItem2 = New System.Windows.Forms.MenuItem()
        Me.mnuMonitorNewPage = New System.Windows.Forms.MenuItem()
        Me.mnuNewYahoo = New System.Windows.Forms.MenuItem()
        Me.mnuNewBing = New System.Windows.Forms.MenuItem()
        Me.mnuNewYouTube = New System.Windows.Forms.MenuItem()
        Me.MenuItem5 = New System.Windows.Forms.MenuItem()
        Me.mnuNewFlickr = New System.Windows.Forms.MenuItem()
        Me.MenuItem6 = New System.Windows.Forms.MenuItem()
        Me.mnuChangeCurrentPageName = New System.Windows.Forms.MenuItem()
        Me.mnuDeletePage = New System.Windows.Forms.MenuItem()
        Me.MenuItem4 = New System.Windows.Forms.MenuItem()
        Me.mnuStartMonitoring = New System.Windows.Forms.MenuItem()
        Me.mnuStopMonitoring = New System.Windows.Forms.MenuItem()
        Me.MenuItem7 = New System.Windows.Forms.MenuItem()
        Me.mnuChangePause = New System.Windows.Forms.MenuItem()
        Me.ofdOpenFileDialog = New System.Windows.Forms.OpenFileDialog()
        Me.sfdSaveFileDialog = New System.Windows.Forms.SaveFileDialog()
        Me.fbdFolderBrowser = New System.Windows.Forms.FolderBrowserDialog()
        Me.pnlInfo = New System.Windows.Forms.Panel()
        Me.lblInfoAboutNonStandardPage = New System.Windows.Forms.Label()
        Me.lstErrorList = New System.Windows.Forms.ListBox()
        Me.lblURLorType = New System.Windows.Forms.Label()
        Me.txtURL = New System.Windows.Forms.TextBox()
        Me.cmdTestHTMLExtraction = New System.Windows.Forms.Button()
        Me.lblHTMLBeforeStats4 = New System.Windows.Forms.Label()
        Me.txtHtmlBeforeStat4 = New System.Windows.Forms.TextBox()
        Me.lblHTMLBeforeStats2 = New System.Windows.Forms.Label()
        Me.txtHtmlBeforeStat2 = New System.Windows.Forms.TextBox()
        Me.lblHTMLBeforeStats3 = New System.Windows.Forms.Label()
        Me.txtHtmlBeforeStat3 = New System.Windows.Forms.TextBox()
        Me.cmdSaveChanges = New System.Windows.Forms.Button()
        Me.lblHTMLAfterStats = New System.Windows.Forms.Label()
        Me.txtHtmlAfterStat = New System.Windows.Forms.TextBox()
        Me.lblHTMLBeforeStats1 = New System.Windows.Forms.Label()
        Me.txtHtmlBeforeStat1 = New System.Windows.Forms.TextBox()
        Me.clbPagesInSet = New System.Windows.Forms.CheckedListBox()
        Me.sbStatusBar = New System.Windows.Forms.StatusBar()
        Me.sbpMonitors = New System.Windows.Forms.StatusBarPanel()
        Me.sbpDelaySeconds = New System.Windows.Forms.StatusBarPanel()
        Me.sbpNextMonitor = New System.Windows.Forms.StatusBarPanel()
        Me.sbpInfo = New System.Windows.Forms.StatusBarPanel()
        Me.sbpFileName = New System.Windows.Forms.StatusBarPanel()
        Me.prgProgress = New System.Windows.Forms.ProgressBar()
        Me.ttToolTip = New System.Windows.Forms.ToolTip(Me.components)
        Me.MenuItem8 = New System.Windows.Forms.MenuItem()
        Me.mnuMergeResultsFiles = New System.Windows.Forms.MenuItem()
        Me.pnlInfo.SuspendLayout()
        CType(Me.sbpMonitors, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.sbpDelaySeconds, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.sbpNextMonitor, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.sbpInfo, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.sbpFileName, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'mnuMainMenu
        '
        Me.mnuMainMenu.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.MenuItem1, Me.MenuItem2, Me.MenuItem4, Me.MenuItem8})
        '
        'MenuItem1
        '
        Me.MenuItem1.Index = 0
        Me.MenuItem1.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mnuOpenPageList, Me.mnuSaveListOfPages, Me.MenuItem3, Me.mnuExit})
        Me.MenuItem1.Text = "File"
        '
        'mnuOpenPageList
        '
        Me.mnuOpenPageList.Index = 0
        Me.mnuOpenPageList.Text = "Open Saved List of Pages"
        '
        'mnuSaveListOfPages
        '
        Me.mnuSaveListOfPages.Index = 1
        Me.mnuSaveListOfPages.Text = "Save List of Pages"
        '
        'MenuItem3
        '
        Me.MenuItem3.Index = 2
        Me.MenuItem3.Text = "-"
        '
        'mnuExit
        '
        Me.mnuExit.Index = 3
        Me.mnuExit.Text = "Exit"
        '
        'MenuItem2
        '
        Me.MenuItem2.Index = 1
        Me.MenuItem2.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mnuMonitorNewPage, Me.mnuNewYahoo, Me.mnuNewBing, Me.mnuNewYouTube, Me.MenuItem5, Me.mnuNewFlickr, Me.MenuItem6, Me.mnuChangeCurrentPageName, Me.mnuDeletePage})
        Me.MenuItem2.Text = "Edit Pages"
        '
        'mnuMonitorNewPage
        '
        Me.mnuMonitorNewPage.Index = 0
        Me.mnuMonitorNewPage.Text = "New Web Page"
        '
        'mnuNewYahoo
        '
        Me.mnuNewYahoo.Index = 1
        Me.mnuNewYahoo.Text = "New Yahoo Query"
        '
        'mnuNewBing
        '
        Me.mnuNewBing.Index = 2
        Me.mnuNewBing.Text = "New Bing Query"
        '
        'mnuNewYouTube
        '
        Me.mnuNewYouTube.Index = 3
        Me.mnuNewYouTube.Text = "New YouTube Request"
        '
        'MenuItem5
        '
        Me.MenuItem5.Index = 4
        Me.MenuItem5.Text = "-"
        '
        'mnuNewFlickr
        '
        Me.mnuNewFlickr.Index = 5
        Me.mnuNewFlickr.Text = "New Flickr Request"
        '
        'MenuItem6
        '
        Me.MenuItem6.Index = 6
        Me.MenuItem6.Text = "-"
        '
        'mnuChangeCurrentPageName
        '
        Me.mnuChangeCurrentPageName.Index = 7
        Me.mnuChangeCurrentPageName.Text = "Change Current Page Name"
        '
        'mnuDeletePage
        '
        Me.mnuDeletePage.Index = 8
        Me.mnuDeletePage.Text = "Delete Page"
        '
        'MenuItem4
        '
        Me.MenuItem4.Index = 2
        Me.MenuItem4.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mnuStartMonitoring, Me.mnuStopMonitoring, Me.MenuItem7, Me.mnuChangePause})
        Me.MenuItem4.Text = "Monitoring"
        '
        'mnuStartMonitoring
        '
        Me.mnuStartMonitoring.Index = 0
        Me.mnuStartMonitoring.Text = "Start Monitoring"
        '
        'mnuStopMonitoring
        '
        Me.mnuStopMonitoring.Enabled = False
        Me.mnuStopMonitoring.Index = 1
        Me.mnuStopMonitoring.Text = "Stop Monitoring"
        '
        'MenuItem7
        '
        Me.MenuItem7.Index = 2
        Me.MenuItem7.Text = "-"
        '
        'mnuChangePause
        '
        Me.mnuChangePause.Index = 3
        Me.mnuChangePause.Text = "Change pause length"
        '
        'ofdOpenFileDialog
        '
        Me.ofdOpenFileDialog.Filter = "Text (*.txt)|*.txt"
        '
        'sfdSaveFileDialog
        '
        Me.sfdSaveFileDialog.DefaultExt = "txt"
        Me.sfdSaveFileDialog.Filter = "Text (*.txt)|*.txt"
        '
        'pnlInfo
        '
        Me.pnlInfo.Controls.Add(Me.lblInfoAboutNonStandardPage)
        Me.pnlInfo.Controls.Add(Me.lstErrorList)
        Me.pnlInfo.Controls.Add(Me.lblURLorType)
        Me.pnlInfo.Controls.Add(Me.txtURL)
        Me.pnlInfo.Controls.Add(Me.cmdTestHTMLExtraction)
        Me.pnlInfo.Controls.Add(Me.lblHTMLBeforeStats4)
        Me.pnlInfo.Controls.Add(Me.txtHtmlBeforeStat4)
        Me.pnlInfo.Controls.Add(Me.lblHTMLBeforeStats2)
        Me.pnlInfo.Controls.Add(Me.txtHtmlBeforeStat2)
        Me.pnlInfo.Controls.Add(Me.lblHTMLBeforeStats3)
        Me.pnlInfo.Controls.Add(Me.txtHtmlBeforeStat3)
        Me.pnlInfo.Controls.Add(Me.cmdSaveChanges)
        Me.pnlInfo.Controls.Add(Me.lblHTMLAfterStats)
        Me.pnlInfo.Controls.Add(Me.txtHtmlAfterStat)
        Me.pnlInfo.Controls.Add(Me.lblHTMLBeforeStats1)
        Me.pnlInfo.Controls.Add(Me.txtHtmlBeforeStat1)
        Me.pnlInfo.Controls.Add(Me.clbPagesInSet)
        Me.pnlInfo.Location = New System.Drawing.Point(8, 8)
        Me.pnlInfo.Name = "pnlInfo"
        Me.pnlInfo.Size = New System.Drawing.Size(936, 176)
        Me.pnlInfo.TabIndex = 15
        Me.pnlInfo.Visible = False
        '
        'lblInfoAboutNonStandardPage
        '
        Me.lblInfoAboutNonStandardPage.Location = New System.Drawing.Point(232, 8)
        Me.lblInfoAboutNonStandardPage.Name = "lblInfoAboutNonStandardPage"
        Me.lblInfoAboutNonStandardPage.Size = New System.Drawing.Size(48, 24)
        Me.lblInfoAboutNonStandardPage.TabIndex = 31
        Me.lblInfoAboutNonStandardPage.Visible = False
        '
        'lstErrorList
        '
        Me.lstErrorList.HorizontalScrollbar = True
        Me.lstErrorList.Location = New System.Drawing.Point(616, 40)
        Me.lstErrorList.Name = "lstErrorList"
        Me.lstErrorList.Size = New System.Drawing.Size(312, 121)
        Me.lstErrorList.TabIndex = 30
        '
        'lblURLorType
        '
        Me.lblURLorType.Location = New System.Drawing.Point(304, 16)
        Me.lblURLorType.Name = "lblURLorType"
        Me.lblURLorType.Size = New System.Drawing.Size(40, 24)
        Me.lblURLorType.TabIndex = 29
        Me.lblURLorType.Text = "URL"
        '
        'txtURL
        '
        Me.txtURL.Location = New System.Drawing.Point(344, 16)
        Me.txtURL.Name = "txtURL"
        Me.txtURL.Size = New System.Drawing.Size(584, 20)
        Me.txtURL.TabIndex = 28
        Me.txtURL.Text = "http://www.university.example/~staff/mycv.html"
        '
        'cmdTestHTMLExtraction
        '
        Me.cmdTestHTMLExtraction.Location = New System.Drawing.Point(16, 120)
        Me.cmdTestHTMLExtraction.Name = "cmdTestHTMLExtraction"
        Me.cmdTestHTMLExtraction.Size = New System.Drawing.Size(72, 48)
        Me.cmdTestHTMLExtraction.TabIndex = 27
        Me.cmdTestHTMLExtraction.Text = "Test HTML Extraction"
        '
        'lblHTMLBeforeStats4
        '
        Me.lblHTMLBeforeStats4.Location = New System.Drawing.Point(208, 112)
        Me.lblHTMLBeforeStats4.Name = "lblHTMLBeforeStats4"
        Me.lblHTMLBeforeStats4.Size = New System.Drawing.Size(128, 24)
        Me.lblHTMLBeforeStats4.TabIndex = 26
        Me.lblHTMLBeforeStats4.Text = "HTML Before Statistic 4"
        Me.lblHTMLBeforeStats4.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'txtHtmlBeforeStat4
        '
        Me.txtHtmlBeforeStat4.Location = New System.Drawing.Point(344, 112)
        Me.txtHtmlBeforeStat4.Name = "txtHtmlBeforeStat4"
        Me.txtHtmlBeforeStat4.Size = New System.Drawing.Size(264, 20)
        Me.txtHtmlBeforeStat4.TabIndex = 25
        Me.txtHtmlBeforeStat4.Text = ""
        '
        'lblHTMLBeforeStats2
        '
        Me.lblHTMLBeforeStats2.Location = New System.Drawing.Point(208, 64)
        Me.lblHTMLBeforeStats2.Name = "lblHTMLBeforeStats2"
        Me.lblHTMLBeforeStats2.Size = New System.Drawing.Size(128, 24)
        Me.lblHTMLBeforeStats2.TabIndex = 24
        Me.lblHTMLBeforeStats2.Text = "HTML Before Statistic 2"
        Me.lblHTMLBeforeStats2.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'txtHtmlBeforeStat2
        '
        Me.txtHtmlBeforeStat2.Location = New System.Drawing.Point(344, 64)
        Me.txtHtmlBeforeStat2.Name = "txtHtmlBeforeStat2"
        Me.txtHtmlBeforeStat2.Size = New System.Drawing.Size(264, 20)
        Me.txtHtmlBeforeStat2.TabIndex = 23
        Me.txtHtmlBeforeStat2.Text = ""
        '
        'lblHTMLBeforeStats3
        '
        Me.lblHTMLBeforeStats3.Location = New System.Drawing.Point(208, 88)
        Me.lblHTMLBeforeStats3.Name = "lblHTMLBeforeStats3"
        Me.lblHTMLBeforeStats3.Size = New System.Drawing.Size(128, 24)
        Me.lblHTMLBeforeStats3.TabIndex = 22
        Me.lblHTMLBeforeStats3.Text = "HTML Before Statistic 3"
        Me.lblHTMLBeforeStats3.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'txtHtmlBeforeStat3
        '
        Me.txtHtmlBeforeStat3.Location = New System.Drawing.Point(344, 88)
        Me.txtHtmlBeforeStat3.Name = "txtHtmlBeforeStat3"
        Me.txtHtmlBeforeStat3.Size = New System.Drawing.Size(264, 20)
        Me.txtHtmlBeforeStat3.TabIndex = 21
        Me.txtHtmlBeforeStat3.Text = ""
        '
        'cmdSaveChanges
        '
        Me.cmdSaveChanges.Location = New System.Drawing.Point(120, 120)
        Me.cmdSaveChanges.Name = "cmdSaveChanges"
        Me.cmdSaveChanges.Size = New System.Drawing.Size(88, 48)
        Me.cmdSaveChanges.TabIndex = 20
        Me.cmdSaveChanges.Text = "Save Changes"
        '
        'lblHTMLAfterStats
        '
        Me.lblHTMLAfterStats.Location = New System.Drawing.Point(216, 144)
        Me.lblHTMLAfterStats.Name = "lblHTMLAfterStats"
        Me.lblHTMLAfterStats.Size = New System.Drawing.Size(120, 24)
        Me.lblHTMLAfterStats.TabIndex = 19
        Me.lblHTMLAfterStats.Text = "HTML After Statistic"
        Me.lblHTMLAfterStats.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'txtHtmlAfterStat
        '
        Me.txtHtmlAfterStat.Location = New System.Drawing.Point(344, 144)
        Me.txtHtmlAfterStat.Name = "txtHtmlAfterStat"
        Me.txtHtmlAfterStat.Size = New System.Drawing.Size(264, 20)
        Me.txtHtmlAfterStat.TabIndex = 18
        Me.txtHtmlAfterStat.Text = ")"
        '
        'lblHTMLBeforeStats1
        '
        Me.lblHTMLBeforeStats1.Location = New System.Drawing.Point(208, 40)
        Me.lblHTMLBeforeStats1.Name = "lblHTMLBeforeStats1"
        Me.lblHTMLBeforeStats1.Size = New System.Drawing.Size(128, 24)
        Me.lblHTMLBeforeStats1.TabIndex = 17
        Me.lblHTMLBeforeStats1.Text = "HTML Before Statistic 1"
        Me.lblHTMLBeforeStats1.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'txtHtmlBeforeStat1
        '
        Me.txtHtmlBeforeStat1.Location = New System.Drawing.Point(344, 40)
        Me.txtHtmlBeforeStat1.Name = "txtHtmlBeforeStat1"
        Me.txtHtmlBeforeStat1.Size = New System.Drawing.Size(264, 20)
        Me.txtHtmlBeforeStat1.TabIndex = 16
        Me.txtHtmlBeforeStat1.Text = "J. &amp; Doe, S. ("
        '
        'clbPagesInSet
        '
        Me.clbPagesInSet.Location = New System.Drawing.Point(8, 16)
        Me.clbPagesInSet.Name = "clbPagesInSet"
        Me.clbPagesInSet.Size = New System.Drawing.Size(200, 94)
        Me.clbPagesInSet.TabIndex = 15
        '
        'sbStatusBar
        '
        Me.sbStatusBar.Location = New System.Drawing.Point(0, 614)
        Me.sbStatusBar.Name = "sbStatusBar"
        Me.sbStatusBar.Panels.AddRange(New System.Windows.Forms.StatusBarPanel() {Me.sbpMonitors, Me.sbpDelaySeconds, Me.sbpNextMonitor, Me.sbpInfo, Me.sbpFileName})
        Me.sbStatusBar.ShowPanels = True
        Me.sbStatusBar.Size = New System.Drawing.Size(960, 16)
        Me.sbStatusBar.TabIndex = 16
        '
        'sbpMonitors
        '
        Me.sbpMonitors.MinWidth = 50
        Me.sbpMonitors.Text = "Updates so far = 0"
        Me.sbpMonitors.Width = 120
        '
        'sbpDelaySeconds
        '
        Me.sbpDelaySeconds.Text = "Delay seconds"
        Me.sbpDelaySeconds.Width = 140
        '
        'sbpNextMonitor
        '
        Me.sbpNextMonitor.Text = "Next update"
        Me.sbpNextMonitor.Width = 240
        '
        'sbpInfo
        '
        Me.sbpInfo.Text = "Info"
        '
        'sbpFileName
        '
        Me.sbpFileName.Text = "No list loaded"
        Me.sbpFileName.Width = 500
        '
        'prgProgress
        '
        Me.prgProgress.Location = New System.Drawing.Point(8, 584)
        Me.prgProgress.Name = "prgProgress"
        Me.prgProgress.Size = New System.Drawing.Size(960, 16)
        Me.prgProgress.TabIndex = 17
        Me.prgProgress.Visible = False
        '
        'MenuItem8
        '
        Me.MenuItem8.Index = 3
        Me.MenuItem8.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mnuMergeResultsFiles})
        Me.MenuItem8.Text = "Analysis"
        '
        'mnuMergeResultsFiles
        '
        Me.mnuMergeResultsFiles.Index = 0
        Me.mnuMergeResultsFiles.Text = "Merge all results files into a single combined set"
        '
        'frmMonitorStatsInPages
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(960, 630)
        Me.Controls.Add(Me.prgProgress)
        Me.Controls.Add(Me.sbStatusBar)
        Me.Controls.Add(Me.pnlInfo)
        Me.Menu = Me.mnuMainMenu
        Me.Name = "frmMonitorStatsInPages"
        Me.Text = "Monitor Stats In Pages - NOT CURRENTLY MONITORING"
        Me.pnlInfo.ResumeLayout(False)
        CType(Me.sbpMonitors, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.sbpDelaySeconds, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.sbpNextMonitor, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.sbpInfo, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.sbpFileName, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents mnuMainMenu As System.Windows.Forms.MainMenu
    Friend WithEvents MenuItem1 As System.Windows.Forms.MenuItem
    Friend WithEvents mnuExit As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem2 As System.Windows.Forms.MenuItem
    Friend WithEvents mnuMonitorNewPage As System.Windows.Forms.MenuItem
    Friend WithEvents mnuOpenPageList As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem3 As System.Windows.Forms.MenuItem
    Friend WithEvents ofdOpenFileDialog As System.Windows.Forms.OpenFileDialog
    Friend WithEvents sfdSaveFileDialog As System.Windows.Forms.SaveFileDialog
    Friend WithEvents MenuItem4 As System.Windows.Forms.MenuItem
    Friend WithEvents mnuStartMonitoring As System.Windows.Forms.MenuItem
    Friend WithEvents mnuChangeCurrentPageName As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem6 As System.Windows.Forms.MenuItem
    Friend WithEvents mnuSaveListOfPages As System.Windows.Forms.MenuItem
    Friend WithEvents fbdFolderBrowser As System.Windows.Forms.FolderBrowserDialog
    Friend WithEvents pnlInfo As System.Windows.Forms.Panel
    Friend WithEvents txtURL As System.Windows.Forms.TextBox
    Friend WithEvents cmdTestHTMLExtraction As System.Windows.Forms.Button
    Friend WithEvents txtHtmlBeforeStat4 As System.Windows.Forms.TextBox
    Friend WithEvents txtHtmlBeforeStat2 As System.Windows.Forms.TextBox
    Friend WithEvents txtHtmlBeforeStat3 As System.Windows.Forms.TextBox
    Friend WithEvents cmdSaveChanges As System.Windows.Forms.Button
    Friend WithEvents txtHtmlAfterStat As System.Windows.Forms.TextBox
    Friend WithEvents txtHtmlBeforeStat1 As System.Windows.Forms.TextBox
    Friend WithEvents clbPagesInSet As System.Windows.Forms.CheckedListBox
    Friend WithEvents sbStatusBar As System.Windows.Forms.StatusBar
    Friend WithEvents prgProgress As System.Windows.Forms.ProgressBar
    Friend WithEvents mnuStopMonitoring As System.Windows.Forms.MenuItem
    Friend WithEvents sbpMonitors As System.Windows.Forms.StatusBarPanel
    Friend WithEvents sbpDelaySeconds As System.Windows.Forms.StatusBarPanel
    Friend WithEvents sbpNextMonitor As System.Windows.Forms.StatusBarPanel
    Friend WithEvents sbpInfo As System.Windows.Forms.StatusBarPanel
    Friend WithEvents lstErrorList As System.Windows.Forms.ListBox
    Friend WithEvents ttToolTip As System.Windows.Forms.ToolTip
    Friend WithEvents mnuDeletePage As System.Windows.Forms.MenuItem
    Friend WithEvents lblInfoAboutNonStandardPage As System.Windows.Forms.Label
    Friend WithEvents mnuNewYahoo As System.Windows.Forms.MenuItem
    Friend WithEvents mnuNewBing As System.Windows.Forms.MenuItem
    Friend WithEvents mnuNewYouTube As System.Windows.Forms.MenuItem
    Friend WithEvents mnuNewFlickr As System.Windows.Forms.MenuItem
    Friend WithEvents lblURLorType As System.Windows.Forms.Label
    Friend WithEvents lblHTMLBeforeStats2 As System.Windows.Forms.Label
    Friend WithEvents lblHTMLBeforeStats3 As System.Windows.Forms.Label
    Friend WithEvents lblHTMLAfterStats As System.Windows.Forms.Label
    Friend WithEvents lblHTMLBeforeStats1 As System.Windows.Forms.Label
    Friend WithEvents lblHTMLBeforeStats4 As System.Windows.Forms.Label
    Friend WithEvents MenuItem5 As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem7 As System.Windows.Forms.MenuItem
    Friend WithEvents mnuChangePause As System.Windows.Forms.MenuItem
    Friend WithEvents sbpFileName As System.Windows.Forms.StatusBarPanel
    Friend WithEvents MenuItem8 As System.Windows.Forms.MenuItem
    Friend WithEvents mnuMergeResultsFiles As System.Windows.Forms.MenuItem
End Class
