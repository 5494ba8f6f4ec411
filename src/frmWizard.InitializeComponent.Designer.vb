Partial Class frmWizard
    Inherits System.Windows.Forms.Form

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmWizard))
        Me.pnlSelectReportType = New System.Windows.Forms.Panel()
        Me.chkUseGigablast = New System.Windows.Forms.CheckBox()
        Me.llblGetCognitiveKey = New System.Windows.Forms.LinkLabel()
        Me.txtWindowsCogServeKey = New System.Windows.Forms.TextBox()
        Me.lblCogServices = New System.Windows.Forms.Label()
        Me.txtGoogleKey = New System.Windows.Forms.TextBox()
        Me.llblNetworkInfo = New System.Windows.Forms.LinkLabel()
        Me.llblLireInfo = New System.Windows.Forms.LinkLabel()
        Me.llblWIRE = New System.Windows.Forms.LinkLabel()
        Me.llblWEN = New System.Windows.Forms.LinkLabel()
        Me.PictureBox6 = New System.Windows.Forms.PictureBox()
        Me.optTextComentionDiagram = New System.Windows.Forms.RadioButton()
        Me.lklTermsOfUse = New System.Windows.Forms.LinkLabel()
        Me.Label26 = New System.Windows.Forms.Label()
        Me.optWebEnvironmentNetwork = New System.Windows.Forms.RadioButton()
        Me.PictureBox5 = New System.Windows.Forms.PictureBox()
        Me.lklHelpLabel = New System.Windows.Forms.LinkLabel()
        Me.PictureBox4 = New System.Windows.Forms.PictureBox()
        Me.PictureBox3 = New System.Windows.Forms.PictureBox()
        Me.PictureBox2 = New System.Windows.Forms.PictureBox()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.chkShowAdvancedOptions = New System.Windows.Forms.CheckBox()
        Me.chkShowProfessionalAdvancedOptions = New System.Windows.Forms.CheckBox()
        Me.cmdStep1OK = New System.Windows.Forms.Button()
        Me.optShowClassicInterface = New System.Windows.Forms.RadioButton()
        Me.optCreateNetworkDiagram = New System.Windows.Forms.RadioButton()
        Me.optCreateLIRE = New System.Windows.Forms.RadioButton()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.optCreateWIRE = New System.Windows.Forms.RadioButton()
        Me.lblGoogle = New System.Windows.Forms.Label()
        Me.llblGetGoogleKey = New System.Windows.Forms.LinkLabel()
        Me.pnlWireTextEnter = New System.Windows.Forms.Panel()
        Me.Label28 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.cmdWireFileEnter = New System.Windows.Forms.Button()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.ofdOpenFile = New System.Windows.Forms.OpenFileDialog()
        Me.sfdSaveFile = New System.Windows.Forms.SaveFileDialog()
        Me.fbdFolderBrowser = New System.Windows.Forms.FolderBrowserDialog()
        Me.pnlDomainsURLsTitlesEnter = New System.Windows.Forms.Panel()
        Me.Label25 = New System.Windows.Forms.Label()
        Me.Label24 = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.cmdDomainsURLsTitlesEnter = New System.Windows.Forms.Button()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.pnlQuerySplitting = New System.Windows.Forms.Panel()
        Me.cboQuerySplittingLevel = New System.Windows.Forms.ComboBox()
        Me.llblQuerySplittingHelp = New System.Windows.Forms.LinkLabel()
        Me.Label22 = New System.Windows.Forms.Label()
        Me.txtMinMatchesToSplit = New System.Windows.Forms.TextBox()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.cmdQuerySplittingOK = New System.Windows.Forms.Button()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.pnlSearchEngineChoice = New System.Windows.Forms.Panel()
        Me.cmdSearchEngineOK = New System.Windows.Forms.Button()
        Me.optUseBothSearchEngines = New System.Windows.Forms.RadioButton()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.optUseYahoo = New System.Windows.Forms.RadioButton()
        Me.optUseLiveSearch = New System.Windows.Forms.RadioButton()
        Me.pnlDataType = New System.Windows.Forms.Panel()
        Me.Label27 = New System.Windows.Forms.Label()
        Me.txtMinURLFreqToRemove = New System.Windows.Forms.TextBox()
        Me.Label15 = New System.Windows.Forms.Label()
        Me.gpxADM = New System.Windows.Forms.GroupBox()
        Me.optCountURLs1 = New System.Windows.Forms.RadioButton()
        Me.optCountDomainNames1 = New System.Windows.Forms.RadioButton()
        Me.optCountSites1 = New System.Windows.Forms.RadioButton()
        Me.optUseLongResults = New System.Windows.Forms.RadioButton()
        Me.Label13 = New System.Windows.Forms.Label()
        Me.cmdDataTypeOK = New System.Windows.Forms.Button()
        Me.optHitCountEstimates = New System.Windows.Forms.RadioButton()
        Me.Label12 = New System.Windows.Forms.Label()
        Me.pnlLinkSearchType = New System.Windows.Forms.Panel()
        Me.chkCheckLinksIndividually = New System.Windows.Forms.CheckBox()
        Me.llblWhatIsLinkedTitleMention = New System.Windows.Forms.LinkLabel()
        Me.lklblWhatIsTitleMention = New System.Windows.Forms.LinkLabel()
        Me.llblWhatIsURLCitation = New System.Windows.Forms.LinkLabel()
        Me.cmdLinkSearchTypeOK = New System.Windows.Forms.Button()
        Me.optLinkedTitleMentionSearches = New System.Windows.Forms.RadioButton()
        Me.optURLCitationSearches = New System.Windows.Forms.RadioButton()
        Me.optTitleMentionSearches = New System.Windows.Forms.RadioButton()
        Me.Label14 = New System.Windows.Forms.Label()
        Me.ttToolTipHelp = New System.Windows.Forms.ToolTip(Me.components)
        Me.optDirectLinks = New System.Windows.Forms.RadioButton()
        Me.optCoInlinks = New System.Windows.Forms.RadioButton()
        Me.chkIgnoreBigSites = New System.Windows.Forms.CheckBox()
        Me.cmdURLsAssociatedOK = New System.Windows.Forms.Button()
        Me.txtWenSitesIgnore = New System.Windows.Forms.TextBox()
        Me.pnlLinksOrColinks = New System.Windows.Forms.Panel()
        Me.cmdLinksOrColinks = New System.Windows.Forms.Button()
        Me.Label16 = New System.Windows.Forms.Label()
        Me.pnlEnvironmentOptions = New System.Windows.Forms.Panel()
        Me.chkExcludeBigSitesFromWENLinkTargets = New System.Windows.Forms.CheckBox()
        Me.txtBigSitesToExcludeFromWENLinkTargets = New System.Windows.Forms.TextBox()
        Me.Label30 = New System.Windows.Forms.Label()
        Me.cmdEnvAdvOptionsOK = New System.Windows.Forms.Button()
        Me.txtBigSiteMinInlinks = New System.Windows.Forms.TextBox()
        Me.chkOnlyOneURLPerDomain = New System.Windows.Forms.CheckBox()
        Me.Label20 = New System.Windows.Forms.Label()
        Me.txtMaxURLsToDownload = New System.Windows.Forms.TextBox()
        Me.gpADM = New System.Windows.Forms.GroupBox()
        Me.optCountDomainAndDirectory = New System.Windows.Forms.RadioButton()
        Me.optCountFullURLs = New System.Windows.Forms.RadioButton()
        Me.optCountSites = New System.Windows.Forms.RadioButton()
        Me.optCountDomainNames = New System.Windows.Forms.RadioButton()
        Me.cmdDiagramOptionsOK = New System.Windows.Forms.Button()
        Me.Label19 = New System.Windows.Forms.Label()
        Me.Label18 = New System.Windows.Forms.Label()
        Me.txtMaxLineWidth = New System.Windows.Forms.TextBox()
        Me.Label17 = New System.Windows.Forms.Label()
        Me.txtMaxNodeSize = New System.Windows.Forms.TextBox()
        Me.lblHowManyNodes = New System.Windows.Forms.Label()
        Me.txtNodesForDiagram = New System.Windows.Forms.TextBox()
        Me.cmdLireFileEnter = New System.Windows.Forms.Button()
        Me.pnlSiteOrDomain = New System.Windows.Forms.Panel()
        Me.lblDirectoryURLWarning = New System.Windows.Forms.Label()
        Me.optDomainAndDirectory = New System.Windows.Forms.RadioButton()
        Me.optEntireURL = New System.Windows.Forms.RadioButton()
        Me.optSite = New System.Windows.Forms.RadioButton()
        Me.optEntireDomain = New System.Windows.Forms.RadioButton()
        Me.Label21 = New System.Windows.Forms.Label()
        Me.pnlSearchMarkets = New System.Windows.Forms.Panel()
        Me.Label29 = New System.Windows.Forms.Label()
        Me.llblLanguageLocation = New System.Windows.Forms.LinkLabel()
        Me.lblSearchMarketInfo = New System.Windows.Forms.Label()
        Me.txtSearchMarkets = New System.Windows.Forms.TextBox()
        Me.chkUseSearchMarkets = New System.Windows.Forms.CheckBox()
        Me.cmdSearchMarketOK = New System.Windows.Forms.Button()
        Me.pnlSelectReportType.SuspendLayout()
        CType(Me.PictureBox6, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PictureBox5, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PictureBox4, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PictureBox3, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PictureBox2, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlWireTextEnter.SuspendLayout()
        Me.pnlDomainsURLsTitlesEnter.SuspendLayout()
        Me.pnlQuerySplitting.SuspendLayout()
        Me.pnlSearchEngineChoice.SuspendLayout()
        Me.pnlDataType.SuspendLayout()
        Me.gpxADM.SuspendLayout()
        Me.pnlLinkSearchType.SuspendLayout()
        Me.pnlLinksOrColinks.SuspendLayout()
        Me.pnlEnvironmentOptions.SuspendLayout()
        Me.gpADM.SuspendLayout()
        Me.pnlSiteOrDomain.SuspendLayout()
        Me.pnlSearchMarkets.SuspendLayout()
        Me.SuspendLayout()
        '
        'pnlSelectReportType
        '
        Me.pnlSelectReportType.Controls.Add(Me.chkUseGigablast)
        Me.pnlSelectReportType.Controls.Add(Me.llblGetCognitiveKey)
        Me.pnlSelectReportType.Controls.Add(Me.txtWindowsCogServeKey)
        Me.pnlSelectReportType.Controls.Add(Me.lblCogServices)
        Me.pnlSelectReportType.Controls.Add(Me.txtGoogleKey)
        Me.pnlSelectReportType.Controls.Add(Me.llblNetworkInfo)
        Me.pnlSelectReportType.Controls.Add(Me.llblLireInfo)
        Me.pnlSelectReportType.Controls.Add(Me.llblWIRE)
        Me.pnlSelectReportType.Controls.Add(Me.llblWEN)
        Me.pnlSelectReportType.Controls.Add(Me.PictureBox6)
        Me.pnlSelectReportType.Controls.Add(Me.optTextComentionDiagram)
        Me.pnlSelectReportType.Controls.Add(Me.lklTermsOfUse)
        Me.pnlSelectReportType.Controls.Add(Me.Label26)
        Me.pnlSelectReportType.Controls.Add(Me.optWebEnvironmentNetwork)
        Me.pnlSelectReportType.Controls.Add(Me.PictureBox5)
        Me.pnlSelectReportType.Controls.Add(Me.lklHelpLabel)
        Me.pnlSelectReportType.Controls.Add(Me.PictureBox4)
        Me.pnlSelectReportType.Controls.Add(Me.PictureBox3)
        Me.pnlSelectReportType.Controls.Add(Me.PictureBox2)
        Me.pnlSelectReportType.Controls.Add(Me.PictureBox1)
        Me.pnlSelectReportType.Controls.Add(Me.chkShowAdvancedOptions)
        Me.pnlSelectReportType.Controls.Add(Me.chkShowProfessionalAdvancedOptions)
        Me.pnlSelectReportType.Controls.Add(Me.cmdStep1OK)
        Me.pnlSelectReportType.Controls.Add(Me.optShowClassicInterface)
        Me.pnlSelectReportType.Controls.Add(Me.optCreateNetworkDiagram)
        Me.pnlSelectReportType.Controls.Add(Me.optCreateLIRE)
        Me.pnlSelectReportType.Controls.Add(Me.Label1)
        Me.pnlSelectReportType.Controls.Add(Me.optCreateWIRE)
        Me.pnlSelectReportType.Controls.Add(Me.lblGoogle)
        Me.pnlSelectReportType.Controls.Add(Me.llblGetGoogleKey)
        Me.pnlSelectReportType.Location = New System.Drawing.Point(16, 15)
        Me.pnlSelectReportType.Name = "pnlSelectReportType"
        Me.pnlSelectReportType.Size = New System.Drawing.Size(744, 1111)
        Me.pnlSelectReportType.TabIndex = 0
        '
        'chkUseGigablast
        '
        Me.chkUseGigablast.AutoSize = True
        Me.chkUseGigablast.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkUseGigablast.Location = New System.Drawing.Point(204, 851)
        Me.chkUseGigablast.Name = "chkUseGigablast"
        Me.chkUseGigablast.Size = New System.Drawing.Size(253, 41)
        Me.chkUseGigablast.TabIndex = 30
        Me.chkUseGigablast.Text = "Use GigaBlast"
        Me.chkUseGigablast.UseVisualStyleBackColor = True
        Me.chkUseGigablast.Visible = False
        '
        'llblGetCognitiveKey
        '
        Me.llblGetCognitiveKey.AutoSize = True
        Me.llblGetCognitiveKey.Location = New System.Drawing.Point(474, 768)
        Me.llblGetCognitiveKey.Name = "llblGetCognitiveKey"
        Me.llblGetCognitiveKey.Size = New System.Drawing.Size(138, 25)
        Me.llblGetCognitiveKey.TabIndex = 29
        Me.llblGetCognitiveKey.TabStop = True
        Me.llblGetCognitiveKey.Text = "Get Bing Key"
        '
        'txtWindowsCogServeKey
        '
        Me.txtWindowsCogServeKey.Location = New System.Drawing.Point(72, 798)
        Me.txtWindowsCogServeKey.Name = "txtWindowsCogServeKey"
        Me.txtWindowsCogServeKey.Size = New System.Drawing.Size(604, 31)
        Me.txtWindowsCogServeKey.TabIndex = 28
        Me.txtWindowsCogServeKey.Text = "[Enter Windows Cognitive Services Key to use Wizard or Bing]"
        '
        'lblCogServices
        '
        Me.lblCogServices.AutoSize = True
        Me.lblCogServices.Location = New System.Drawing.Point(74, 768)
        Me.lblCogServices.Name = "lblCogServices"
        Me.lblCogServices.Size = New System.Drawing.Size(248, 25)
        Me.lblCogServices.TabIndex = 27
        Me.lblCogServices.Text = "Bing Search APIs v7 key"
        '
        'txtGoogleKey
        '
        Me.txtGoogleKey.Location = New System.Drawing.Point(72, 714)
        Me.txtGoogleKey.Name = "txtGoogleKey"
        Me.txtGoogleKey.Size = New System.Drawing.Size(604, 31)
        Me.txtGoogleKey.TabIndex = 24
        Me.txtGoogleKey.Text = "[Enter Google key here to use Wizard or Bing]"
        '
        'llblNetworkInfo
        '
        Me.llblNetworkInfo.AutoSize = True
        Me.llblNetworkInfo.Location = New System.Drawing.Point(574, 377)
        Me.llblNetworkInfo.Name = "llblNetworkInfo"
        Me.llblNetworkInfo.Size = New System.Drawing.Size(131, 25)
        Me.llblNetworkInfo.TabIndex = 23
        Me.llblNetworkInfo.TabStop = True
        Me.llblNetworkInfo.Text = "Network Info"
        '
        'llblLireInfo
        '
        Me.llblLireInfo.AutoSize = True
        Me.llblLireInfo.Location = New System.Drawing.Point(616, 251)
        Me.llblLireInfo.Name = "llblLireInfo"
        Me.llblLireInfo.Size = New System.Drawing.Size(97, 25)
        Me.llblLireInfo.TabIndex = 22
        Me.llblLireInfo.TabStop = True
        Me.llblLireInfo.Text = "LIRe Info"
        '
        'llblWIRE
        '
        Me.llblWIRE.AutoSize = True
        Me.llblWIRE.Location = New System.Drawing.Point(606, 129)
        Me.llblWIRE.Name = "llblWIRE"
        Me.llblWIRE.Size = New System.Drawing.Size(105, 25)
        Me.llblWIRE.TabIndex = 21
        Me.llblWIRE.TabStop = True
        Me.llblWIRE.Text = "WIRe Info"
        '
        'llblWEN
        '
        Me.llblWEN.AutoSize = True
        Me.llblWEN.Location = New System.Drawing.Point(602, 548)
        Me.llblWEN.Name = "llblWEN"
        Me.llblWEN.Size = New System.Drawing.Size(102, 25)
        Me.llblWEN.TabIndex = 20
        Me.llblWEN.TabStop = True
        Me.llblWEN.Text = "WEN Info"
        '
        'PictureBox6
        '
        Me.PictureBox6.Image = CType(resources.GetObject("PictureBox6.Image"), System.Drawing.Image)
        Me.PictureBox6.Location = New System.Drawing.Point(24, 406)
        Me.PictureBox6.Name = "PictureBox6"
        Me.PictureBox6.Size = New System.Drawing.Size(80, 74)
        Me.PictureBox6.TabIndex = 19
        Me.PictureBox6.TabStop = False
        '
        'optTextComentionDiagram
        '
        Me.optTextComentionDiagram.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.optTextComentionDiagram.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.optTextComentionDiagram.Location = New System.Drawing.Point(120, 406)
        Me.optTextComentionDiagram.Name = "optTextComentionDiagram"
        Me.optTextComentionDiagram.Size = New System.Drawing.Size(608, 89)
        Me.optTextComentionDiagram.TabIndex = 18
        Me.optTextComentionDiagram.Text = "Text Network Diagram - co-mention connections between your queries"
        Me.ttToolTipHelp.SetToolTip(Me.optTextComentionDiagram, "This uses 20*(n*n-n)/2+20*n searches where n is number of lines of text")
        '
        'lklTermsOfUse
        '
        Me.lklTermsOfUse.AutoSize = True
        Me.lklTermsOfUse.Location = New System.Drawing.Point(92, 991)
        Me.lklTermsOfUse.Name = "lklTermsOfUse"
        Me.lklTermsOfUse.Size = New System.Drawing.Size(568, 25)
        Me.lklTermsOfUse.TabIndex = 17
        Me.lklTermsOfUse.TabStop = True
        Me.lklTermsOfUse.Text = "Conditions for using web searching in PelneRel"
        Me.lklTermsOfUse.Visible = False
        '
        'Label26
        '
        Me.Label26.AutoSize = True
        Me.Label26.Location = New System.Drawing.Point(18, 1021)
        Me.Label26.Name = "Label26"
        Me.Label26.Size = New System.Drawing.Size(709, 75)
        Me.Label26.TabIndex = 16
        Me.Label26.Text = "Use this program at your own risk. No liability accepted for any problems." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "For legal reasons, you may not modify and republish" & _
    " the results" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "of any searches and you must obey the above terms of use."
        '
        'optWebEnvironmentNetwork
        '
        Me.optWebEnvironmentNetwork.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.optWebEnvironmentNetwork.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.optWebEnvironmentNetwork.Location = New System.Drawing.Point(120, 498)
        Me.optWebEnvironmentNetwork.Name = "optWebEnvironmentNetwork"
        Me.optWebEnvironmentNetwork.Size = New System.Drawing.Size(608, 89)
        Me.optWebEnvironmentNetwork.TabIndex = 14
        Me.optWebEnvironmentNetwork.Text = "Web Environment Network - web sites connected to your web site"
        Me.ttToolTipHelp.SetToolTip(Me.optWebEnvironmentNetwork, "This uses up to 20 searches")
        '
        'PictureBox5
        '
        Me.PictureBox5.Image = CType(resources.GetObject("PictureBox5.Image"), System.Drawing.Image)
        Me.PictureBox5.Location = New System.Drawing.Point(24, 498)
        Me.PictureBox5.Name = "PictureBox5"
        Me.PictureBox5.Size = New System.Drawing.Size(80, 74)
        Me.PictureBox5.TabIndex = 13
        Me.PictureBox5.TabStop = False
        '
        'lklHelpLabel
        '
        Me.lklHelpLabel.Location = New System.Drawing.Point(166, 956)
        Me.lklHelpLabel.Name = "lklHelpLabel"
        Me.lklHelpLabel.Size = New System.Drawing.Size(352, 30)
        Me.lklHelpLabel.TabIndex = 12
        Me.lklHelpLabel.TabStop = True
        Me.lklHelpLabel.Text = "Online Help and Tutorials"
        Me.lklHelpLabel.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'PictureBox4
        '
        Me.PictureBox4.Image = CType(resources.GetObject("PictureBox4.Image"), System.Drawing.Image)
        Me.PictureBox4.Location = New System.Drawing.Point(24, 587)
        Me.PictureBox4.Name = "PictureBox4"
        Me.PictureBox4.Size = New System.Drawing.Size(80, 74)
        Me.PictureBox4.TabIndex = 11
        Me.PictureBox4.TabStop = False
        '
        'PictureBox3
        '
        Me.PictureBox3.Image = CType(resources.GetObject("PictureBox3.Image"), System.Drawing.Image)
        Me.PictureBox3.Location = New System.Drawing.Point(24, 281)
        Me.PictureBox3.Name = "PictureBox3"
        Me.PictureBox3.Size = New System.Drawing.Size(80, 73)
        Me.PictureBox3.TabIndex = 10
        Me.PictureBox3.TabStop = False
        '
        'PictureBox2
        '
        Me.PictureBox2.Image = CType(resources.GetObject("PictureBox2.Image"), System.Drawing.Image)
        Me.PictureBox2.Location = New System.Drawing.Point(32, 162)
        Me.PictureBox2.Name = "PictureBox2"
        Me.PictureBox2.Size = New System.Drawing.Size(80, 74)
        Me.PictureBox2.TabIndex = 9
        Me.PictureBox2.TabStop = False
        '
        'PictureBox1
        '
        Me.PictureBox1.Image = CType(resources.GetObject("PictureBox1.Image"), System.Drawing.Image)
        Me.PictureBox1.Location = New System.Drawing.Point(32, 74)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(80, 74)
        Me.PictureBox1.TabIndex = 8
        Me.PictureBox1.TabStop = False
        '
        'chkShowAdvancedOptions
        '
        Me.chkShowAdvancedOptions.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkShowAdvancedOptions.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.chkShowAdvancedOptions.Location = New System.Drawing.Point(32, 905)
        Me.chkShowAdvancedOptions.Name = "chkShowAdvancedOptions"
        Me.chkShowAdvancedOptions.Size = New System.Drawing.Size(564, 46)
        Me.chkShowAdvancedOptions.TabIndex = 7
        Me.chkShowAdvancedOptions.Text = "Show advanced options in wizard"
        Me.ttToolTipHelp.SetToolTip(Me.chkShowAdvancedOptions, "This gives extra options, such as title mention searches, linked title searches, " & _
        "search markets, query splitting, query modifications")
        '
        'chkShowProfessionalAdvancedOptions
        '
        Me.chkShowProfessionalAdvancedOptions.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkShowProfessionalAdvancedOptions.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.chkShowProfessionalAdvancedOptions.Location = New System.Drawing.Point(32, 847)
        Me.chkShowProfessionalAdvancedOptions.Name = "chkShowProfessionalAdvancedOptions"
        Me.chkShowProfessionalAdvancedOptions.Size = New System.Drawing.Size(626, 54)
        Me.chkShowProfessionalAdvancedOptions.TabIndex = 6
        Me.chkShowProfessionalAdvancedOptions.Text = "Show professional advanced options "
        Me.ttToolTipHelp.SetToolTip(Me.chkShowProfessionalAdvancedOptions, "This gives extra Wizard Dialog Boxes with Professional Advanced Options")
        Me.chkShowProfessionalAdvancedOptions.Visible = False
        '
        'cmdStep1OK
        '
        Me.cmdStep1OK.Location = New System.Drawing.Point(608, 925)
        Me.cmdStep1OK.Name = "cmdStep1OK"
        Me.cmdStep1OK.Size = New System.Drawing.Size(96, 59)
        Me.cmdStep1OK.TabIndex = 5
        Me.cmdStep1OK.Text = "OK"
        Me.ttToolTipHelp.SetToolTip(Me.cmdStep1OK, "Close the wizard at any time to revert to the classic interface")
        '
        'optShowClassicInterface
        '
        Me.optShowClassicInterface.Checked = True
        Me.optShowClassicInterface.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.optShowClassicInterface.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.optShowClassicInterface.Location = New System.Drawing.Point(120, 587)
        Me.optShowClassicInterface.Name = "optShowClassicInterface"
        Me.optShowClassicInterface.Size = New System.Drawing.Size(592, 74)
        Me.optShowClassicInterface.TabIndex = 4
        Me.optShowClassicInterface.TabStop = True
        Me.optShowClassicInterface.Text = "Classic interface - for anything else"
        '
        'optCreateNetworkDiagram
        '
        Me.optCreateNetworkDiagram.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.optCreateNetworkDiagram.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.optCreateNetworkDiagram.Location = New System.Drawing.Point(120, 281)
        Me.optCreateNetworkDiagram.Name = "optCreateNetworkDiagram"
        Me.optCreateNetworkDiagram.Size = New System.Drawing.Size(608, 120)
        Me.optCreateNetworkDiagram.TabIndex = 3
        Me.optCreateNetworkDiagram.Text = "Link Network Diagram - (URL citation/title mention/linked title) links between you" & _
    "r web sites"
        Me.ttToolTipHelp.SetToolTip(Me.optCreateNetworkDiagram, "This uses 20*(n*n-n)/2+20*n searches where n is number of URLs entered")
        '
        'optCreateLIRE
        '
        Me.optCreateLIRE.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.optCreateLIRE.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.optCreateLIRE.Location = New System.Drawing.Point(128, 162)
        Me.optCreateLIRE.Name = "optCreateLIRE"
        Me.optCreateLIRE.Size = New System.Drawing.Size(608, 120)
        Me.optCreateLIRE.TabIndex = 2
        Me.optCreateLIRE.Text = "Link Impact Report - (URL citation/title mention/linked title) links to your web " & _
    "sites or pages"
        Me.optCreateLIRE.TextAlign = System.Drawing.ContentAlignment.TopLeft
        Me.ttToolTipHelp.SetToolTip(Me.optCreateLIRE, "This uses 20*n searches where n is number of URLs entered")
        '
        'Label1
        '
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(8, 15)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(704, 44)
        Me.Label1.TabIndex = 1
        Me.Label1.Text = "Link Analysis Options - Click OK to Close"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'optCreateWIRE
        '
        Me.optCreateWIRE.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.optCreateWIRE.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.optCreateWIRE.Location = New System.Drawing.Point(128, 74)
        Me.optCreateWIRE.Name = "optCreateWIRE"
        Me.optCreateWIRE.Size = New System.Drawing.Size(608, 88)
        Me.optCreateWIRE.TabIndex = 0
        Me.optCreateWIRE.Text = "Web Impact Report - web mentions of one or more phrases or words"
        Me.ttToolTipHelp.SetToolTip(Me.optCreateWIRE, "This uses 20*n searches where n is number of lines of text")
        '
        'lblGoogle
        '
        Me.lblGoogle.AutoSize = True
        Me.lblGoogle.Location = New System.Drawing.Point(66, 685)
        Me.lblGoogle.Name = "lblGoogle"
        Me.lblGoogle.Size = New System.Drawing.Size(277, 25)
        Me.lblGoogle.TabIndex = 25
        Me.lblGoogle.Text = "Google Custom Search Key"
        '
        'llblGetGoogleKey
        '
        Me.llblGetGoogleKey.AutoSize = True
        Me.llblGetGoogleKey.Location = New System.Drawing.Point(474, 681)
        Me.llblGetGoogleKey.Name = "llblGetGoogleKey"
        Me.llblGetGoogleKey.Size = New System.Drawing.Size(164, 25)
        Me.llblGetGoogleKey.TabIndex = 26
        Me.llblGetGoogleKey.TabStop = True
        Me.llblGetGoogleKey.Text = "Get Google Key"
        '
        'pnlWireTextEnter
        '
        Me.pnlWireTextEnter.Controls.Add(Me.Label28)
        Me.pnlWireTextEnter.Controls.Add(Me.Label4)
        Me.pnlWireTextEnter.Controls.Add(Me.Label3)
        Me.pnlWireTextEnter.Controls.Add(Me.cmdWireFileEnter)
        Me.pnlWireTextEnter.Controls.Add(Me.Label2)
        Me.pnlWireTextEnter.Location = New System.Drawing.Point(784, 15)
        Me.pnlWireTextEnter.Name = "pnlWireTextEnter"
        Me.pnlWireTextEnter.Size = New System.Drawing.Size(766, 378)
        Me.pnlWireTextEnter.TabIndex = 1
        Me.pnlWireTextEnter.Visible = False
        '
        'Label28
        '
        Me.Label28.AutoSize = True
        Me.Label28.Location = New System.Drawing.Point(18, 330)
        Me.Label28.Name = "Label28"
        Me.Label28.Size = New System.Drawing.Size(382, 25)
        Me.Label28.TabIndex = 9
        Me.Label28.Text = "Save input file as UTF8 unless English"
        '
        'Label4
        '
        Me.Label4.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label4.Location = New System.Drawing.Point(16, 281)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(592, 44)
        Me.Label4.TabIndex = 8
        Me.Label4.Text = "Save the text file in a new empty folder."
        '
        'Label3
        '
        Me.Label3.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.Location = New System.Drawing.Point(16, 177)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(672, 74)
        Me.Label3.TabIndex = 7
        Me.Label3.Text = "Tip: Use Windows Notepad to create the file (Start | All Programs | Accessories | " & _
    "Notepad)"
        '
        'cmdWireFileEnter
        '
        Me.cmdWireFileEnter.Location = New System.Drawing.Point(656, 295)
        Me.cmdWireFileEnter.Name = "cmdWireFileEnter"
        Me.cmdWireFileEnter.Size = New System.Drawing.Size(96, 59)
        Me.cmdWireFileEnter.TabIndex = 6
        Me.cmdWireFileEnter.Text = "OK"
        '
        'Label2
        '
        Me.Label2.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.Location = New System.Drawing.Point(16, 15)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(720, 147)
        Me.Label2.TabIndex = 0
        Me.Label2.Text = "Create a text file with one keyword or document title per line. Enclose phrases i" & _
    "n quotes. These will be used for the search engine queries. Click OK to select f" & _
    "ile."
        '
        'ofdOpenFile
        '
        Me.ofdOpenFile.Filter = "Text (*.txt)|*.txt"
        '
        'sfdSaveFile
        '
        Me.sfdSaveFile.Filter = "Text (*.txt)|*.txt"
        '
        'pnlDomainsURLsTitlesEnter
        '
        Me.pnlDomainsURLsTitlesEnter.Controls.Add(Me.Label25)
        Me.pnlDomainsURLsTitlesEnter.Controls.Add(Me.Label24)
        Me.pnlDomainsURLsTitlesEnter.Controls.Add(Me.Label5)
        Me.pnlDomainsURLsTitlesEnter.Controls.Add(Me.Label6)
        Me.pnlDomainsURLsTitlesEnter.Controls.Add(Me.cmdDomainsURLsTitlesEnter)
        Me.pnlDomainsURLsTitlesEnter.Controls.Add(Me.Label7)
        Me.pnlDomainsURLsTitlesEnter.Location = New System.Drawing.Point(16, 1150)
        Me.pnlDomainsURLsTitlesEnter.Name = "pnlDomainsURLsTitlesEnter"
        Me.pnlDomainsURLsTitlesEnter.Size = New System.Drawing.Size(756, 595)
        Me.pnlDomainsURLsTitlesEnter.TabIndex = 2
        Me.pnlDomainsURLsTitlesEnter.Visible = False
        '
        'Label25
        '
        Me.Label25.AutoSize = True
        Me.Label25.Font = New System.Drawing.Font("Microsoft Sans Serif", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label25.Location = New System.Drawing.Point(66, 316)
        Me.Label25.Name = "Label25"
        Me.Label25.Size = New System.Drawing.Size(627, 108)
        Me.Label25.TabIndex = 14
        Me.Label25.Text = "PelneRel uses URL citations" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "for link searches rather than hyperlinks." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "T" & _
    "o use title mentions, see the classic interface."
        '
        'Label24
        '
        Me.Label24.AutoSize = True
        Me.Label24.Font = New System.Drawing.Font("Microsoft Sans Serif", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label24.Location = New System.Drawing.Point(66, 150)
        Me.Label24.Name = "Label24"
        Me.Label24.Size = New System.Drawing.Size(638, 144)
        Me.Label24.TabIndex = 13
        Me.Label24.Text = "Advanced:  For more search options, on each" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "line of the file include the name as well as URL:" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & """s" & _
    "ite name"" [tab] domain name or URL"
        '
        'Label5
        '
        Me.Label5.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label5.Location = New System.Drawing.Point(16, 528)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(592, 44)
        Me.Label5.TabIndex = 12
        Me.Label5.Text = "Save the text file in a new empty folder."
        '
        'Label6
        '
        Me.Label6.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label6.Location = New System.Drawing.Point(16, 434)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(688, 74)
        Me.Label6.TabIndex = 11
        Me.Label6.Text = "Tip: Use Windows Notepad to create the file (Start|All Programs|Accessories|Note" & _
    "pad)"
        '
        'cmdDomainsURLsTitlesEnter
        '
        Me.cmdDomainsURLsTitlesEnter.Location = New System.Drawing.Point(640, 513)
        Me.cmdDomainsURLsTitlesEnter.Name = "cmdDomainsURLsTitlesEnter"
        Me.cmdDomainsURLsTitlesEnter.Size = New System.Drawing.Size(96, 59)
        Me.cmdDomainsURLsTitlesEnter.TabIndex = 10
        Me.cmdDomainsURLsTitlesEnter.Text = "OK"
        '
        'Label7
        '
        Me.Label7.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label7.Location = New System.Drawing.Point(16, 15)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(704, 155)
        Me.Label7.TabIndex = 9
        Me.Label7.Text = "Create a text file with one domain name or URL per line. Exclude the initial ""www" & _
    "."" These are used to make the searches."
        '
        'pnlQuerySplitting
        '
        Me.pnlQuerySplitting.Controls.Add(Me.cboQuerySplittingLevel)
        Me.pnlQuerySplitting.Controls.Add(Me.llblQuerySplittingHelp)
        Me.pnlQuerySplitting.Controls.Add(Me.Label22)
        Me.pnlQuerySplitting.Controls.Add(Me.txtMinMatchesToSplit)
        Me.pnlQuerySplitting.Controls.Add(Me.Label9)
        Me.pnlQuerySplitting.Controls.Add(Me.cmdQuerySplittingOK)
        Me.pnlQuerySplitting.Controls.Add(Me.Label8)
        Me.pnlQuerySplitting.Controls.Add(Me.Label10)
        Me.pnlQuerySplitting.Location = New System.Drawing.Point(784, 718)
        Me.pnlQuerySplitting.Name = "pnlQuerySplitting"
        Me.pnlQuerySplitting.Size = New System.Drawing.Size(528, 585)
        Me.pnlQuerySplitting.TabIndex = 3
        Me.pnlQuerySplitting.Visible = False
        '
        'cboQuerySplittingLevel
        '
        Me.cboQuerySplittingLevel.FormattingEnabled = True
        Me.cboQuerySplittingLevel.Location = New System.Drawing.Point(426, 340)
        Me.cboQuerySplittingLevel.Name = "cboQuerySplittingLevel"
        Me.cboQuerySplittingLevel.Size = New System.Drawing.Size(86, 33)
        Me.cboQuerySplittingLevel.TabIndex = 13
        '
        'llblQuerySplittingHelp
        '
        Me.llblQuerySplittingHelp.AutoSize = True
        Me.llblQuerySplittingHelp.Location = New System.Drawing.Point(90, 515)
        Me.llblQuerySplittingHelp.Name = "llblQuerySplittingHelp"
        Me.llblQuerySplittingHelp.Size = New System.Drawing.Size(197, 25)
        Me.llblQuerySplittingHelp.TabIndex = 12
        Me.llblQuerySplittingHelp.TabStop = True
        Me.llblQuerySplittingHelp.Text = "Query splitting help"
        '
        'Label22
        '
        Me.Label22.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label22.Location = New System.Drawing.Point(16, 401)
        Me.Label22.Name = "Label22"
        Me.Label22.Size = New System.Drawing.Size(368, 88)
        Me.Label22.TabIndex = 11
        Me.Label22.Text = "Min. matches to split on  (don't change this)"
        '
        'txtMinMatchesToSplit
        '
        Me.txtMinMatchesToSplit.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtMinMatchesToSplit.Location = New System.Drawing.Point(416, 410)
        Me.txtMinMatchesToSplit.Name = "txtMinMatchesToSplit"
        Me.txtMinMatchesToSplit.Size = New System.Drawing.Size(96, 44)
        Me.txtMinMatchesToSplit.TabIndex = 10
        Me.txtMinMatchesToSplit.Text = "450"
        Me.ttToolTipHelp.SetToolTip(Me.txtMinMatchesToSplit, "The minimum number of pages returned by a search to trigger query splitting. Can'" & _
        "t be over 1000 as this is the search engine maximum.")
        '
        'Label9
        '
        Me.Label9.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label9.Location = New System.Drawing.Point(16, 345)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(306, 45)
        Me.Label9.TabIndex = 8
        Me.Label9.Text = "Query splitting level"
        '
        'cmdQuerySplittingOK
        '
        Me.cmdQuerySplittingOK.Location = New System.Drawing.Point(416, 497)
        Me.cmdQuerySplittingOK.Name = "cmdQuerySplittingOK"
        Me.cmdQuerySplittingOK.Size = New System.Drawing.Size(96, 59)
        Me.cmdQuerySplittingOK.TabIndex = 7
        Me.cmdQuerySplittingOK.Text = "OK"
        '
        'Label8
        '
        Me.Label8.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label8.Location = New System.Drawing.Point(16, 15)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(496, 74)
        Me.Label8.TabIndex = 0
        Me.Label8.Text = "To use query splitting, enter a level > 0"
        '
        'Label10
        '
        Me.Label10.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label10.Location = New System.Drawing.Point(16, 103)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(496, 240)
        Me.Label10.TabIndex = 9
        Me.Label10.Text = "Query splitting gives additional results above the maximum of about 1000 normally" & _
    " returned by search engines. Only use query splitting if it is strictly necessar" & _
    "y as it uses a lot of queries."
        '
        'pnlSearchEngineChoice
        '
        Me.pnlSearchEngineChoice.Controls.Add(Me.cmdSearchEngineOK)
        Me.pnlSearchEngineChoice.Controls.Add(Me.optUseBothSearchEngines)
        Me.pnlSearchEngineChoice.Controls.Add(Me.Label11)
        Me.pnlSearchEngineChoice.Controls.Add(Me.optUseYahoo)
        Me.pnlSearchEngineChoice.Controls.Add(Me.optUseLiveSearch)
        Me.pnlSearchEngineChoice.Location = New System.Drawing.Point(1562, 15)
        Me.pnlSearchEngineChoice.Name = "pnlSearchEngineChoice"
        Me.pnlSearchEngineChoice.Size = New System.Drawing.Size(402, 236)
        Me.pnlSearchEngineChoice.TabIndex = 4
        Me.pnlSearchEngineChoice.Visible = False
        '
        'cmdSearchEngineOK
        '
        Me.cmdSearchEngineOK.Location = New System.Drawing.Point(288, 162)
        Me.cmdSearchEngineOK.Name = "cmdSearchEngineOK"
        Me.cmdSearchEngineOK.Size = New System.Drawing.Size(96, 60)
        Me.cmdSearchEngineOK.TabIndex = 7
        Me.cmdSearchEngineOK.Text = "OK"
        '
        'optUseBothSearchEngines
        '
        Me.optUseBothSearchEngines.BackColor = System.Drawing.SystemColors.Control
        Me.optUseBothSearchEngines.Enabled = False
        Me.optUseBothSearchEngines.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.optUseBothSearchEngines.Location = New System.Drawing.Point(16, 65)
        Me.optUseBothSearchEngines.Name = "optUseBothSearchEngines"
        Me.optUseBothSearchEngines.Size = New System.Drawing.Size(368, 68)
        Me.optUseBothSearchEngines.TabIndex = 3
        Me.optUseBothSearchEngines.Text = "Both: combine results"
        Me.optUseBothSearchEngines.UseVisualStyleBackColor = False
        '
        'Label11
        '
        Me.Label11.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label11.Location = New System.Drawing.Point(16, 15)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(380, 44)
        Me.Label11.TabIndex = 2
        Me.Label11.Text = "Which search engine?"
        '
        'optUseYahoo
        '
        Me.optUseYahoo.Enabled = False
        Me.optUseYahoo.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.optUseYahoo.Location = New System.Drawing.Point(16, 168)
        Me.optUseYahoo.Name = "optUseYahoo"
        Me.optUseYahoo.Size = New System.Drawing.Size(240, 44)
        Me.optUseYahoo.TabIndex = 1
        Me.optUseYahoo.Text = "Yahoo!"
        '
        'optUseLiveSearch
        '
        Me.optUseLiveSearch.Checked = True
        Me.optUseLiveSearch.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.optUseLiveSearch.Location = New System.Drawing.Point(16, 124)
        Me.optUseLiveSearch.Name = "optUseLiveSearch"
        Me.optUseLiveSearch.Size = New System.Drawing.Size(256, 44)
        Me.optUseLiveSearch.TabIndex = 0
        Me.optUseLiveSearch.TabStop = True
        Me.optUseLiveSearch.Text = "Bing"
        '
        'pnlDataType
        '
        Me.pnlDataType.Controls.Add(Me.Label27)
        Me.pnlDataType.Controls.Add(Me.txtMinURLFreqToRemove)
        Me.pnlDataType.Controls.Add(Me.Label15)
        Me.pnlDataType.Controls.Add(Me.gpxADM)
        Me.pnlDataType.Controls.Add(Me.optUseLongResults)
        Me.pnlDataType.Controls.Add(Me.Label13)
        Me.pnlDataType.Controls.Add(Me.cmdDataTypeOK)
        Me.pnlDataType.Controls.Add(Me.optHitCountEstimates)
        Me.pnlDataType.Controls.Add(Me.Label12)
        Me.pnlDataType.Location = New System.Drawing.Point(2038, 1014)
        Me.pnlDataType.Name = "pnlDataType"
        Me.pnlDataType.Size = New System.Drawing.Size(656, 755)
        Me.pnlDataType.TabIndex = 5
        Me.pnlDataType.Visible = False
        '
        'Label27
        '
        Me.Label27.AutoSize = True
        Me.Label27.Location = New System.Drawing.Point(98, 384)
        Me.Label27.Name = "Label27"
        Me.Label27.Size = New System.Drawing.Size(501, 100)
        Me.Label27.TabIndex = 15
        Me.Label27.Text = "Remove URLs occuring at least this often in results" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "(for network diagrams only - set < 2 to" & _
    " ignore this)" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "This stops individual highly linking pages from" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "dominating the network."
        '
        'txtMinURLFreqToRemove
        '
        Me.txtMinURLFreqToRemove.Location = New System.Drawing.Point(32, 425)
        Me.txtMinURLFreqToRemove.Name = "txtMinURLFreqToRemove"
        Me.txtMinURLFreqToRemove.Size = New System.Drawing.Size(54, 31)
        Me.txtMinURLFreqToRemove.TabIndex = 14
        Me.txtMinURLFreqToRemove.Text = "5"
        '
        'Label15
        '
        Me.Label15.AutoSize = True
        Me.Label15.Location = New System.Drawing.Point(48, 679)
        Me.Label15.Name = "Label15"
        Me.Label15.Size = New System.Drawing.Size(265, 25)
        Me.Label15.TabIndex = 13
        Me.Label15.Text = "For network diagrams only"
        Me.Label15.Visible = False
        '
        'gpxADM
        '
        Me.gpxADM.Controls.Add(Me.optCountURLs1)
        Me.gpxADM.Controls.Add(Me.optCountDomainNames1)
        Me.gpxADM.Controls.Add(Me.optCountSites1)
        Me.gpxADM.Enabled = False
        Me.gpxADM.Location = New System.Drawing.Point(32, 484)
        Me.gpxADM.Name = "gpxADM"
        Me.gpxADM.Size = New System.Drawing.Size(558, 190)
        Me.gpxADM.TabIndex = 12
        Me.gpxADM.TabStop = False
        '
        'optCountURLs1
        '
        Me.optCountURLs1.Checked = True
        Me.optCountURLs1.Location = New System.Drawing.Point(28, 137)
        Me.optCountURLs1.Name = "optCountURLs1"
        Me.optCountURLs1.Size = New System.Drawing.Size(400, 29)
        Me.optCountURLs1.TabIndex = 4
        Me.optCountURLs1.TabStop = True
        Me.optCountURLs1.Text = "Count full URLs"
        '
        'optCountDomainNames1
        '
        Me.optCountDomainNames1.Location = New System.Drawing.Point(28, 89)
        Me.optCountDomainNames1.Name = "optCountDomainNames1"
        Me.optCountDomainNames1.Size = New System.Drawing.Size(432, 37)
        Me.optCountDomainNames1.TabIndex = 3
        Me.optCountDomainNames1.Text = "Domain names (e.g., www.bbc.co.uk)"
        '
        'optCountSites1
        '
        Me.optCountSites1.Location = New System.Drawing.Point(28, 18)
        Me.optCountSites1.Name = "optCountSites1"
        Me.optCountSites1.Size = New System.Drawing.Size(518, 89)
        Me.optCountSites1.TabIndex = 2
        Me.optCountSites1.Text = "Count web sites (e.g., bbc.co.uk rather than news.bbc.co.uk)"
        '
        'optUseLongResults
        '
        Me.optUseLongResults.AutoSize = True
        Me.optUseLongResults.Checked = True
        Me.optUseLongResults.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.optUseLongResults.Location = New System.Drawing.Point(32, 325)
        Me.optUseLongResults.Name = "optUseLongResults"
        Me.optUseLongResults.Size = New System.Drawing.Size(553, 41)
        Me.optUseLongResults.TabIndex = 11
        Me.optUseLongResults.TabStop = True
        Me.optUseLongResults.Text = "The complete list of matching URLs"
        Me.ttToolTipHelp.SetToolTip(Me.optUseLongResults, "i.e. use long results file -recommended for all purposes in case using linked men" & _
        "tions")
        Me.optUseLongResults.UseVisualStyleBackColor = True
        '
        'Label13
        '
        Me.Label13.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label13.Location = New System.Drawing.Point(16, 103)
        Me.Label13.Name = "Label13"
        Me.Label13.Size = New System.Drawing.Size(624, 141)
        Me.Label13.TabIndex = 9
        Me.Label13.Text = "Hit Count Estimates: as reported with the first results page." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Useful when >500 resu" & _
    "lts per query."
        Me.Label13.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.Label13.Visible = False
        '
        'cmdDataTypeOK
        '
        Me.cmdDataTypeOK.Location = New System.Drawing.Point(544, 679)
        Me.cmdDataTypeOK.Name = "cmdDataTypeOK"
        Me.cmdDataTypeOK.Size = New System.Drawing.Size(96, 59)
        Me.cmdDataTypeOK.TabIndex = 8
        Me.cmdDataTypeOK.Text = "OK"
        '
        'optHitCountEstimates
        '
        Me.optHitCountEstimates.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.optHitCountEstimates.Location = New System.Drawing.Point(32, 270)
        Me.optHitCountEstimates.Name = "optHitCountEstimates"
        Me.optHitCountEstimates.Size = New System.Drawing.Size(352, 44)
        Me.optHitCountEstimates.TabIndex = 1
        Me.optHitCountEstimates.Text = "Hit Count Estimates"
        '
        'Label12
        '
        Me.Label12.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label12.Location = New System.Drawing.Point(16, 15)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(624, 74)
        Me.Label12.TabIndex = 0
        Me.Label12.Text = "What kind of data would you like to use for the searches?"
        '
        'pnlLinkSearchType
        '
        Me.pnlLinkSearchType.Controls.Add(Me.chkCheckLinksIndividually)
        Me.pnlLinkSearchType.Controls.Add(Me.llblWhatIsLinkedTitleMention)
        Me.pnlLinkSearchType.Controls.Add(Me.lklblWhatIsTitleMention)
        Me.pnlLinkSearchType.Controls.Add(Me.llblWhatIsURLCitation)
        Me.pnlLinkSearchType.Controls.Add(Me.cmdLinkSearchTypeOK)
        Me.pnlLinkSearchType.Controls.Add(Me.optLinkedTitleMentionSearches)
        Me.pnlLinkSearchType.Controls.Add(Me.optURLCitationSearches)
        Me.pnlLinkSearchType.Controls.Add(Me.optTitleMentionSearches)
        Me.pnlLinkSearchType.Controls.Add(Me.Label14)
        Me.pnlLinkSearchType.Location = New System.Drawing.Point(2038, 498)
        Me.pnlLinkSearchType.Name = "pnlLinkSearchType"
        Me.pnlLinkSearchType.Size = New System.Drawing.Size(724, 504)
        Me.pnlLinkSearchType.TabIndex = 6
        '
        'chkCheckLinksIndividually
        '
        Me.chkCheckLinksIndividually.AutoSize = True
        Me.chkCheckLinksIndividually.Checked = True
        Me.chkCheckLinksIndividually.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkCheckLinksIndividually.Location = New System.Drawing.Point(32, 458)
        Me.chkCheckLinksIndividually.Name = "chkCheckLinksIndividually"
        Me.chkCheckLinksIndividually.Size = New System.Drawing.Size(525, 29)
        Me.chkCheckLinksIndividually.TabIndex = 12
        Me.chkCheckLinksIndividually.Text = "Check links individually rather than full-text search"
        Me.ttToolTipHelp.SetToolTip(Me.chkCheckLinksIndividually, "Uncheck this for more agressive link checking that will also find URL citations a" & _
        "nd exotic kinds of links but may give false matches for short link URLs")
        Me.chkCheckLinksIndividually.UseVisualStyleBackColor = True
        Me.chkCheckLinksIndividually.Visible = False
        '
        'llblWhatIsLinkedTitleMention
        '
        Me.llblWhatIsLinkedTitleMention.AutoSize = True
        Me.llblWhatIsLinkedTitleMention.Location = New System.Drawing.Point(292, 423)
        Me.llblWhatIsLinkedTitleMention.Name = "llblWhatIsLinkedTitleMention"
        Me.llblWhatIsLinkedTitleMention.Size = New System.Drawing.Size(299, 25)
        Me.llblWhatIsLinkedTitleMention.TabIndex = 11
        Me.llblWhatIsLinkedTitleMention.TabStop = True
        Me.llblWhatIsLinkedTitleMention.Text = "What is a linked title mention?"
        '
        'lklblWhatIsTitleMention
        '
        Me.lklblWhatIsTitleMention.AutoSize = True
        Me.lklblWhatIsTitleMention.Location = New System.Drawing.Point(448, 251)
        Me.lklblWhatIsTitleMention.Name = "lklblWhatIsTitleMention"
        Me.lklblWhatIsTitleMention.Size = New System.Drawing.Size(236, 25)
        Me.lklblWhatIsTitleMention.TabIndex = 10
        Me.lklblWhatIsTitleMention.TabStop = True
        Me.lklblWhatIsTitleMention.Text = "What is a title mention?"
        '
        'llblWhatIsURLCitation
        '
        Me.llblWhatIsURLCitation.AutoSize = True
        Me.llblWhatIsURLCitation.Location = New System.Drawing.Point(428, 129)
        Me.llblWhatIsURLCitation.Name = "llblWhatIsURLCitation"
        Me.llblWhatIsURLCitation.Size = New System.Drawing.Size(253, 25)
        Me.llblWhatIsURLCitation.TabIndex = 9
        Me.llblWhatIsURLCitation.TabStop = True
        Me.llblWhatIsURLCitation.Text = "What is an URL Citation?"
        '
        'cmdLinkSearchTypeOK
        '
        Me.cmdLinkSearchTypeOK.Location = New System.Drawing.Point(608, 428)
        Me.cmdLinkSearchTypeOK.Name = "cmdLinkSearchTypeOK"
        Me.cmdLinkSearchTypeOK.Size = New System.Drawing.Size(96, 59)
        Me.cmdLinkSearchTypeOK.TabIndex = 6
        Me.cmdLinkSearchTypeOK.Text = "OK"
        '
        'optLinkedTitleMentionSearches
        '
        Me.optLinkedTitleMentionSearches.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.optLinkedTitleMentionSearches.Location = New System.Drawing.Point(6, 284)
        Me.optLinkedTitleMentionSearches.Name = "optLinkedTitleMentionSearches"
        Me.optLinkedTitleMentionSearches.Size = New System.Drawing.Size(688, 148)
        Me.optLinkedTitleMentionSearches.TabIndex = 8
        Me.optLinkedTitleMentionSearches.Text = "Linked title mentions (mentions of the site title AND a hyperlink in the text of " & _
    "other web pages) - Google only"
        Me.ttToolTipHelp.SetToolTip(Me.optLinkedTitleMentionSearches, "Title mention queries are submitted to a search engine but results rejected if th" & _
        "e pages do not contain a link to the site URL")
        '
        'optURLCitationSearches
        '
        Me.optURLCitationSearches.Checked = True
        Me.optURLCitationSearches.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.optURLCitationSearches.Location = New System.Drawing.Point(16, 65)
        Me.optURLCitationSearches.Name = "optURLCitationSearches"
        Me.optURLCitationSearches.Size = New System.Drawing.Size(688, 88)
        Me.optURLCitationSearches.TabIndex = 7
        Me.optURLCitationSearches.TabStop = True
        Me.optURLCitationSearches.Text = "URL citations (mentions of URLs in the text of web pages)"
        '
        'optTitleMentionSearches
        '
        Me.optTitleMentionSearches.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.optTitleMentionSearches.Location = New System.Drawing.Point(16, 148)
        Me.optTitleMentionSearches.Name = "optTitleMentionSearches"
        Me.optTitleMentionSearches.Size = New System.Drawing.Size(688, 127)
        Me.optTitleMentionSearches.TabIndex = 1
        Me.optTitleMentionSearches.Text = "Title mentions (mentions of the site title in the text of other web pages) - Goog" & _
    "le only"
        '
        'Label14
        '
        Me.Label14.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label14.Location = New System.Drawing.Point(16, 15)
        Me.Label14.Name = "Label14"
        Me.Label14.Size = New System.Drawing.Size(432, 44)
        Me.Label14.TabIndex = 0
        Me.Label14.Text = "What type of link search?"
        '
        'optDirectLinks
        '
        Me.optDirectLinks.Checked = True
        Me.optDirectLinks.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.optDirectLinks.Location = New System.Drawing.Point(16, 150)
        Me.optDirectLinks.Name = "optDirectLinks"
        Me.optDirectLinks.Size = New System.Drawing.Size(586, 103)
        Me.optDirectLinks.TabIndex = 7
        Me.optDirectLinks.TabStop = True
        Me.optDirectLinks.Text = "Links *between* your set of web sites (direct links)"
        Me.ttToolTipHelp.SetToolTip(Me.optDirectLinks, "Choose if your set of web sites are likely to link to each other and this is the " & _
        "network you want to see.")
        '
        'optCoInlinks
        '
        Me.optCoInlinks.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.optCoInlinks.Location = New System.Drawing.Point(16, 59)
        Me.optCoInlinks.Name = "optCoInlinks"
        Me.optCoInlinks.Size = New System.Drawing.Size(570, 103)
        Me.optCoInlinks.TabIndex = 1
        Me.optCoInlinks.Text = "Links to pairs of web sites in your list from other web sites (co-inlinks)"
        Me.ttToolTipHelp.SetToolTip(Me.optCoInlinks, "Choose if you are interested in how the web sites relate to each other but they d" & _
        "on't interlink or you are not interested in links between the web sites.")
        '
        'chkIgnoreBigSites
        '
        Me.chkIgnoreBigSites.Location = New System.Drawing.Point(176, 620)
        Me.chkIgnoreBigSites.Name = "chkIgnoreBigSites"
        Me.chkIgnoreBigSites.Size = New System.Drawing.Size(320, 59)
        Me.chkIgnoreBigSites.TabIndex = 14
        Me.chkIgnoreBigSites.Text = "Ignore Big Sites (with this many inlinks) - No yahoo"
        Me.ttToolTipHelp.SetToolTip(Me.chkIgnoreBigSites, "Only do this for small or medium web sites - for big web sites will be ignored")
        Me.chkIgnoreBigSites.Visible = False
        '
        'cmdURLsAssociatedOK
        '
        Me.cmdURLsAssociatedOK.Location = New System.Drawing.Point(656, 391)
        Me.cmdURLsAssociatedOK.Name = "cmdURLsAssociatedOK"
        Me.cmdURLsAssociatedOK.Size = New System.Drawing.Size(96, 59)
        Me.cmdURLsAssociatedOK.TabIndex = 6
        Me.cmdURLsAssociatedOK.Text = "OK"
        Me.ttToolTipHelp.SetToolTip(Me.cmdURLsAssociatedOK, "Close the wizard at any time to revert to the classic interface")
        '
        'txtWenSitesIgnore
        '
        Me.txtWenSitesIgnore.Location = New System.Drawing.Point(16, 729)
        Me.txtWenSitesIgnore.Name = "txtWenSitesIgnore"
        Me.txtWenSitesIgnore.Size = New System.Drawing.Size(528, 31)
        Me.txtWenSitesIgnore.TabIndex = 16
        Me.ttToolTipHelp.SetToolTip(Me.txtWenSitesIgnore, "Pipe-separated list of link target domains to be excluded from WENs")
        '
        'pnlLinksOrColinks
        '
        Me.pnlLinksOrColinks.Controls.Add(Me.cmdLinksOrColinks)
        Me.pnlLinksOrColinks.Controls.Add(Me.optCoInlinks)
        Me.pnlLinksOrColinks.Controls.Add(Me.Label16)
        Me.pnlLinksOrColinks.Controls.Add(Me.optDirectLinks)
        Me.pnlLinksOrColinks.Location = New System.Drawing.Point(784, 404)
        Me.pnlLinksOrColinks.Name = "pnlLinksOrColinks"
        Me.pnlLinksOrColinks.Size = New System.Drawing.Size(608, 303)
        Me.pnlLinksOrColinks.TabIndex = 7
        '
        'cmdLinksOrColinks
        '
        Me.cmdLinksOrColinks.Location = New System.Drawing.Point(490, 227)
        Me.cmdLinksOrColinks.Name = "cmdLinksOrColinks"
        Me.cmdLinksOrColinks.Size = New System.Drawing.Size(96, 59)
        Me.cmdLinksOrColinks.TabIndex = 6
        Me.cmdLinksOrColinks.Text = "OK"
        '
        'Label16
        '
        Me.Label16.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label16.Location = New System.Drawing.Point(16, 15)
        Me.Label16.Name = "Label16"
        Me.Label16.Size = New System.Drawing.Size(464, 44)
        Me.Label16.TabIndex = 0
        Me.Label16.Text = "What type of link network?"
        '
        'pnlEnvironmentOptions
        '
        Me.pnlEnvironmentOptions.Controls.Add(Me.chkExcludeBigSitesFromWENLinkTargets)
        Me.pnlEnvironmentOptions.Controls.Add(Me.txtBigSitesToExcludeFromWENLinkTargets)
        Me.pnlEnvironmentOptions.Controls.Add(Me.Label30)
        Me.pnlEnvironmentOptions.Controls.Add(Me.txtWenSitesIgnore)
        Me.pnlEnvironmentOptions.Controls.Add(Me.cmdEnvAdvOptionsOK)
        Me.pnlEnvironmentOptions.Controls.Add(Me.chkIgnoreBigSites)
        Me.pnlEnvironmentOptions.Controls.Add(Me.txtBigSiteMinInlinks)
        Me.pnlEnvironmentOptions.Controls.Add(Me.chkOnlyOneURLPerDomain)
        Me.pnlEnvironmentOptions.Controls.Add(Me.Label20)
        Me.pnlEnvironmentOptions.Controls.Add(Me.txtMaxURLsToDownload)
        Me.pnlEnvironmentOptions.Controls.Add(Me.gpADM)
        Me.pnlEnvironmentOptions.Controls.Add(Me.cmdDiagramOptionsOK)
        Me.pnlEnvironmentOptions.Controls.Add(Me.Label19)
        Me.pnlEnvironmentOptions.Controls.Add(Me.Label18)
        Me.pnlEnvironmentOptions.Controls.Add(Me.txtMaxLineWidth)
        Me.pnlEnvironmentOptions.Controls.Add(Me.Label17)
        Me.pnlEnvironmentOptions.Controls.Add(Me.txtMaxNodeSize)
        Me.pnlEnvironmentOptions.Controls.Add(Me.lblHowManyNodes)
        Me.pnlEnvironmentOptions.Controls.Add(Me.txtNodesForDiagram)
        Me.pnlEnvironmentOptions.Location = New System.Drawing.Point(1440, 498)
        Me.pnlEnvironmentOptions.Name = "pnlEnvironmentOptions"
        Me.pnlEnvironmentOptions.Size = New System.Drawing.Size(566, 925)
        Me.pnlEnvironmentOptions.TabIndex = 8
        '
        'chkExcludeBigSitesFromWENLinkTargets
        '
        Me.chkExcludeBigSitesFromWENLinkTargets.AutoSize = True
        Me.chkExcludeBigSitesFromWENLinkTargets.Location = New System.Drawing.Point(24, 766)
        Me.chkExcludeBigSitesFromWENLinkTargets.Name = "chkExcludeBigSitesFromWENLinkTargets"
        Me.chkExcludeBigSitesFromWENLinkTargets.Size = New System.Drawing.Size(480, 29)
        Me.chkExcludeBigSitesFromWENLinkTargets.TabIndex = 19
        Me.chkExcludeBigSitesFromWENLinkTargets.Text = "Exclude these big sites from WEN link targets"
        Me.chkExcludeBigSitesFromWENLinkTargets.UseVisualStyleBackColor = True
        '
        'txtBigSitesToExcludeFromWENLinkTargets
        '
        Me.txtBigSitesToExcludeFromWENLinkTargets.Location = New System.Drawing.Point(24, 803)
        Me.txtBigSitesToExcludeFromWENLinkTargets.Name = "txtBigSitesToExcludeFromWENLinkTargets"
        Me.txtBigSitesToExcludeFromWENLinkTargets.Size = New System.Drawing.Size(520, 31)
        Me.txtBigSitesToExcludeFromWENLinkTargets.TabIndex = 18
        '
        'Label30
        '
        Me.Label30.AutoSize = True
        Me.Label30.Location = New System.Drawing.Point(18, 700)
        Me.Label30.Name = "Label30"
        Me.Label30.Size = New System.Drawing.Size(268, 25)
        Me.Label30.TabIndex = 17
        Me.Label30.Text = "Sites to exclude from WEN"
        '
        'cmdEnvAdvOptionsOK
        '
        Me.cmdEnvAdvOptionsOK.Location = New System.Drawing.Point(416, 851)
        Me.cmdEnvAdvOptionsOK.Name = "cmdEnvAdvOptionsOK"
        Me.cmdEnvAdvOptionsOK.Size = New System.Drawing.Size(128, 59)
        Me.cmdEnvAdvOptionsOK.TabIndex = 15
        Me.cmdEnvAdvOptionsOK.Text = "OK"
        '
        'txtBigSiteMinInlinks
        '
        Me.txtBigSiteMinInlinks.Location = New System.Drawing.Point(16, 635)
        Me.txtBigSiteMinInlinks.Name = "txtBigSiteMinInlinks"
        Me.txtBigSiteMinInlinks.Size = New System.Drawing.Size(128, 31)
        Me.txtBigSiteMinInlinks.TabIndex = 13
        Me.txtBigSiteMinInlinks.Text = "100000"
        Me.txtBigSiteMinInlinks.Visible = False
        '
        'chkOnlyOneURLPerDomain
        '
        Me.chkOnlyOneURLPerDomain.Checked = True
        Me.chkOnlyOneURLPerDomain.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkOnlyOneURLPerDomain.Location = New System.Drawing.Point(18, 565)
        Me.chkOnlyOneURLPerDomain.Name = "chkOnlyOneURLPerDomain"
        Me.chkOnlyOneURLPerDomain.Size = New System.Drawing.Size(464, 44)
        Me.chkOnlyOneURLPerDomain.TabIndex = 12
        Me.chkOnlyOneURLPerDomain.Text = "Only download one URL per domain"
        '
        'Label20
        '
        Me.Label20.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label20.Location = New System.Drawing.Point(160, 450)
        Me.Label20.Name = "Label20"
        Me.Label20.Size = New System.Drawing.Size(384, 146)
        Me.Label20.TabIndex = 11
        Me.Label20.Text = "Max. URLs to download to build diagram (leave blank to download all)"
        '
        'txtMaxURLsToDownload
        '
        Me.txtMaxURLsToDownload.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtMaxURLsToDownload.Location = New System.Drawing.Point(16, 484)
        Me.txtMaxURLsToDownload.Name = "txtMaxURLsToDownload"
        Me.txtMaxURLsToDownload.Size = New System.Drawing.Size(128, 44)
        Me.txtMaxURLsToDownload.TabIndex = 10
        '
        'gpADM
        '
        Me.gpADM.Controls.Add(Me.optCountDomainAndDirectory)
        Me.gpADM.Controls.Add(Me.optCountFullURLs)
        Me.gpADM.Controls.Add(Me.optCountSites)
        Me.gpADM.Controls.Add(Me.optCountDomainNames)
        Me.gpADM.Location = New System.Drawing.Point(16, 236)
        Me.gpADM.Name = "gpADM"
        Me.gpADM.Size = New System.Drawing.Size(528, 211)
        Me.gpADM.TabIndex = 8
        Me.gpADM.TabStop = False
        Me.gpADM.Text = "What to analyse"
        '
        'optCountDomainAndDirectory
        '
        Me.optCountDomainAndDirectory.AutoSize = True
        Me.optCountDomainAndDirectory.Location = New System.Drawing.Point(16, 127)
        Me.optCountDomainAndDirectory.Name = "optCountDomainAndDirectory"
        Me.optCountDomainAndDirectory.Size = New System.Drawing.Size(346, 29)
        Me.optCountDomainAndDirectory.TabIndex = 3
        Me.optCountDomainAndDirectory.TabStop = True
        Me.optCountDomainAndDirectory.Text = "Directory (e.g., bbc.co.uk/news)"
        Me.optCountDomainAndDirectory.UseVisualStyleBackColor = True
        '
        'optCountFullURLs
        '
        Me.optCountFullURLs.Location = New System.Drawing.Point(16, 170)
        Me.optCountFullURLs.Name = "optCountFullURLs"
        Me.optCountFullURLs.Size = New System.Drawing.Size(400, 39)
        Me.optCountFullURLs.TabIndex = 2
        Me.optCountFullURLs.Text = "Full URL"
        '
        'optCountSites
        '
        Me.optCountSites.Location = New System.Drawing.Point(16, 30)
        Me.optCountSites.Name = "optCountSites"
        Me.optCountSites.Size = New System.Drawing.Size(448, 59)
        Me.optCountSites.TabIndex = 1
        Me.optCountSites.Text = "Web sites (e.g., bbc.co.uk rather than news.bbc.co.uk)"
        '
        'optCountDomainNames
        '
        Me.optCountDomainNames.Checked = True
        Me.optCountDomainNames.Location = New System.Drawing.Point(16, 89)
        Me.optCountDomainNames.Name = "optCountDomainNames"
        Me.optCountDomainNames.Size = New System.Drawing.Size(432, 37)
        Me.optCountDomainNames.TabIndex = 0
        Me.optCountDomainNames.TabStop = True
        Me.optCountDomainNames.Text = "Domain names (e.g., www.bbc.co.uk)"
        '
        'cmdDiagramOptionsOK
        '
        Me.cmdDiagramOptionsOK.Location = New System.Drawing.Point(368, 458)
        Me.cmdDiagramOptionsOK.Name = "cmdDiagramOptionsOK"
        Me.cmdDiagramOptionsOK.Size = New System.Drawing.Size(96, 59)
        Me.cmdDiagramOptionsOK.TabIndex = 7
        Me.cmdDiagramOptionsOK.Text = "OK"
        '
        'Label19
        '
        Me.Label19.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label19.Location = New System.Drawing.Point(24, 15)
        Me.Label19.Name = "Label19"
        Me.Label19.Size = New System.Drawing.Size(528, 44)
        Me.Label19.TabIndex = 6
        Me.Label19.Text = "Web Environment Options"
        Me.Label19.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'Label18
        '
        Me.Label18.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label18.Location = New System.Drawing.Point(96, 177)
        Me.Label18.Name = "Label18"
        Me.Label18.Size = New System.Drawing.Size(304, 45)
        Me.Label18.TabIndex = 5
        Me.Label18.Text = "Maximum line width"
        '
        'txtMaxLineWidth
        '
        Me.txtMaxLineWidth.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtMaxLineWidth.Location = New System.Drawing.Point(16, 177)
        Me.txtMaxLineWidth.Name = "txtMaxLineWidth"
        Me.txtMaxLineWidth.Size = New System.Drawing.Size(64, 44)
        Me.txtMaxLineWidth.TabIndex = 4
        Me.txtMaxLineWidth.Text = "10"
        '
        'Label17
        '
        Me.Label17.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label17.Location = New System.Drawing.Point(96, 118)
        Me.Label17.Name = "Label17"
        Me.Label17.Size = New System.Drawing.Size(320, 44)
        Me.Label17.TabIndex = 3
        Me.Label17.Text = "Maximum node size"
        '
        'txtMaxNodeSize
        '
        Me.txtMaxNodeSize.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtMaxNodeSize.Location = New System.Drawing.Point(16, 118)
        Me.txtMaxNodeSize.Name = "txtMaxNodeSize"
        Me.txtMaxNodeSize.Size = New System.Drawing.Size(64, 44)
        Me.txtMaxNodeSize.TabIndex = 2
        Me.txtMaxNodeSize.Text = "10"
        '
        'lblHowManyNodes
        '
        Me.lblHowManyNodes.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblHowManyNodes.Location = New System.Drawing.Point(96, 59)
        Me.lblHowManyNodes.Name = "lblHowManyNodes"
        Me.lblHowManyNodes.Size = New System.Drawing.Size(448, 44)
        Me.lblHowManyNodes.TabIndex = 1
        Me.lblHowManyNodes.Text = "Maximum number of nodes"
        '
        'txtNodesForDiagram
        '
        Me.txtNodesForDiagram.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtNodesForDiagram.Location = New System.Drawing.Point(16, 59)
        Me.txtNodesForDiagram.Name = "txtNodesForDiagram"
        Me.txtNodesForDiagram.Size = New System.Drawing.Size(64, 44)
        Me.txtNodesForDiagram.TabIndex = 0
        Me.txtNodesForDiagram.Text = "50"
        '
        'cmdLireFileEnter
        '
        Me.cmdLireFileEnter.Location = New System.Drawing.Point(320, 278)
        Me.cmdLireFileEnter.Name = "cmdLireFileEnter"
        Me.cmdLireFileEnter.Size = New System.Drawing.Size(48, 32)
        Me.cmdLireFileEnter.TabIndex = 10
        Me.cmdLireFileEnter.Text = "OK"
        '
        'pnlSiteOrDomain
        '
        Me.pnlSiteOrDomain.Controls.Add(Me.lblDirectoryURLWarning)
        Me.pnlSiteOrDomain.Controls.Add(Me.optDomainAndDirectory)
        Me.pnlSiteOrDomain.Controls.Add(Me.optEntireURL)
        Me.pnlSiteOrDomain.Controls.Add(Me.cmdURLsAssociatedOK)
        Me.pnlSiteOrDomain.Controls.Add(Me.optSite)
        Me.pnlSiteOrDomain.Controls.Add(Me.optEntireDomain)
        Me.pnlSiteOrDomain.Controls.Add(Me.Label21)
        Me.pnlSiteOrDomain.Location = New System.Drawing.Point(1980, 15)
        Me.pnlSiteOrDomain.Name = "pnlSiteOrDomain"
        Me.pnlSiteOrDomain.Size = New System.Drawing.Size(782, 472)
        Me.pnlSiteOrDomain.TabIndex = 9
        '
        'lblDirectoryURLWarning
        '
        Me.lblDirectoryURLWarning.AutoSize = True
        Me.lblDirectoryURLWarning.BackColor = System.Drawing.Color.LightSalmon
        Me.lblDirectoryURLWarning.Font = New System.Drawing.Font("Microsoft Sans Serif", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblDirectoryURLWarning.Location = New System.Drawing.Point(16, 102)
        Me.lblDirectoryURLWarning.Name = "lblDirectoryURLWarning"
        Me.lblDirectoryURLWarning.Size = New System.Drawing.Size(753, 108)
        Me.lblDirectoryURLWarning.TabIndex = 9
        Me.lblDirectoryURLWarning.Text = "Multiple websites with the same domain name cause" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "false links in network diagrams - please check manuall" & _
    "y." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "The Directory ADM also does not work well."
        Me.lblDirectoryURLWarning.Visible = False
        '
        'optDomainAndDirectory
        '
        Me.optDomainAndDirectory.AutoSize = True
        Me.optDomainAndDirectory.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.optDomainAndDirectory.Location = New System.Drawing.Point(22, 244)
        Me.optDomainAndDirectory.Name = "optDomainAndDirectory"
        Me.optDomainAndDirectory.Size = New System.Drawing.Size(613, 41)
        Me.optDomainAndDirectory.TabIndex = 8
        Me.optDomainAndDirectory.Text = "Directory (e.g., news.bbc.co.uk/sports/) "
        Me.optDomainAndDirectory.UseVisualStyleBackColor = True
        '
        'optEntireURL
        '
        Me.optEntireURL.AutoSize = True
        Me.optEntireURL.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.optEntireURL.Location = New System.Drawing.Point(22, 192)
        Me.optEntireURL.Name = "optEntireURL"
        Me.optEntireURL.Size = New System.Drawing.Size(711, 41)
        Me.optEntireURL.TabIndex = 7
        Me.optEntireURL.TabStop = True
        Me.optEntireURL.Text = "Entire URL (e.g., news.bbc.co.uk/sports/1.htm)"
        Me.optEntireURL.UseVisualStyleBackColor = True
        '
        'optSite
        '
        Me.optSite.AutoSize = True
        Me.optSite.Checked = True
        Me.optSite.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.optSite.Location = New System.Drawing.Point(22, 377)
        Me.optSite.Name = "optSite"
        Me.optSite.Size = New System.Drawing.Size(429, 41)
        Me.optSite.TabIndex = 5
        Me.optSite.TabStop = True
        Me.optSite.Text = "Entire site (e.g., bbc.co.uk)"
        Me.optSite.UseVisualStyleBackColor = True
        '
        'optEntireDomain
        '
        Me.optEntireDomain.AutoSize = True
        Me.optEntireDomain.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.optEntireDomain.Location = New System.Drawing.Point(18, 299)
        Me.optEntireDomain.Name = "optEntireDomain"
        Me.optEntireDomain.Size = New System.Drawing.Size(749, 78)
        Me.optEntireDomain.TabIndex = 4
        Me.optEntireDomain.Text = "Entire domain (e.g., news.bbc.co.uk) - choose if" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & " data includes multiple subdomains" & _
    " of a large site"
        Me.optEntireDomain.UseVisualStyleBackColor = True
        '
        'Label21
        '
        Me.Label21.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label21.Location = New System.Drawing.Point(62, 18)
        Me.Label21.Name = "Label21"
        Me.Label21.Size = New System.Drawing.Size(652, 84)
        Me.Label21.TabIndex = 3
        Me.Label21.Text = "Which URLs should be associated with each web site?"
        Me.Label21.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'pnlSearchMarkets
        '
        Me.pnlSearchMarkets.Controls.Add(Me.Label29)
        Me.pnlSearchMarkets.Controls.Add(Me.llblLanguageLocation)
        Me.pnlSearchMarkets.Controls.Add(Me.lblSearchMarketInfo)
        Me.pnlSearchMarkets.Controls.Add(Me.txtSearchMarkets)
        Me.pnlSearchMarkets.Controls.Add(Me.chkUseSearchMarkets)
        Me.pnlSearchMarkets.Controls.Add(Me.cmdSearchMarketOK)
        Me.pnlSearchMarkets.Location = New System.Drawing.Point(780, 1314)
        Me.pnlSearchMarkets.Name = "pnlSearchMarkets"
        Me.pnlSearchMarkets.Size = New System.Drawing.Size(804, 480)
        Me.pnlSearchMarkets.TabIndex = 10
        '
        'Label29
        '
        Me.Label29.AutoSize = True
        Me.Label29.Location = New System.Drawing.Point(128, 83)
        Me.Label29.Name = "Label29"
        Me.Label29.Size = New System.Drawing.Size(617, 175)
        Me.Label29.TabIndex = 15
        Me.Label29.Text = resources.GetString("Label29.Text")
        '
        'llblLanguageLocation
        '
        Me.llblLanguageLocation.AutoSize = True
        Me.llblLanguageLocation.Location = New System.Drawing.Point(164, 410)
        Me.llblLanguageLocation.Name = "llblLanguageLocation"
        Me.llblLanguageLocation.Size = New System.Drawing.Size(344, 25)
        Me.llblLanguageLocation.TabIndex = 14
        Me.llblLanguageLocation.TabStop = True
        Me.llblLanguageLocation.Text = "Full list of languages and locations"
        Me.llblLanguageLocation.Visible = False
        '
        'lblSearchMarketInfo
        '
        Me.lblSearchMarketInfo.AutoSize = True
        Me.lblSearchMarketInfo.Location = New System.Drawing.Point(128, 288)
        Me.lblSearchMarketInfo.Name = "lblSearchMarketInfo"
        Me.lblSearchMarketInfo.Size = New System.Drawing.Size(622, 50)
        Me.lblSearchMarketInfo.TabIndex = 3
        Me.lblSearchMarketInfo.Text = "Please delete any/all search markets that you don't want to use." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Recommended number of search mark" & _
    "ets to use: 3."
        Me.lblSearchMarketInfo.Visible = False
        '
        'txtSearchMarkets
        '
        Me.txtSearchMarkets.Location = New System.Drawing.Point(16, 28)
        Me.txtSearchMarkets.Multiline = True
        Me.txtSearchMarkets.Name = "txtSearchMarkets"
        Me.txtSearchMarkets.Size = New System.Drawing.Size(100, 426)
        Me.txtSearchMarkets.TabIndex = 2
        Me.txtSearchMarkets.Text = "en-AU" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "en-CA" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "en-GB" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "en-ID" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "en-IE" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "en-IN" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "en-MY" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) &
    "en-NZ" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "en-PH" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "en-SG" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "en-US" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "en-XA" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "en-ZA"
        Me.txtSearchMarkets.Visible = False
        '
        'chkUseSearchMarkets
        '
        Me.chkUseSearchMarkets.AutoSize = True
        Me.chkUseSearchMarkets.Location = New System.Drawing.Point(128, 31)
        Me.chkUseSearchMarkets.Name = "chkUseSearchMarkets"
        Me.chkUseSearchMarkets.Size = New System.Drawing.Size(602, 29)
        Me.chkUseSearchMarkets.TabIndex = 1
        Me.chkUseSearchMarkets.Text = "Run Queries Multiple Times With Different Search Markets"
        Me.chkUseSearchMarkets.UseVisualStyleBackColor = True
        '
        'cmdSearchMarketOK
        '
        Me.cmdSearchMarketOK.Location = New System.Drawing.Point(678, 380)
        Me.cmdSearchMarketOK.Name = "cmdSearchMarketOK"
        Me.cmdSearchMarketOK.Size = New System.Drawing.Size(108, 83)
        Me.cmdSearchMarketOK.TabIndex = 0
        Me.cmdSearchMarketOK.Text = "OK"
        Me.cmdSearchMarketOK.UseVisualStyleBackColor = True
        '
        'frmWizard
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(10, 24)
        Me.ClientSize = New System.Drawing.Size(2128, 1291)
        Me.Controls.Add(Me.pnlSearchMarkets)
        Me.Controls.Add(Me.pnlSiteOrDomain)
        Me.Controls.Add(Me.pnlEnvironmentOptions)
        Me.Controls.Add(Me.pnlLinksOrColinks)
        Me.Controls.Add(Me.pnlLinkSearchType)
        Me.Controls.Add(Me.pnlDataType)
        Me.Controls.Add(Me.pnlSearchEngineChoice)
        Me.Controls.Add(Me.pnlQuerySplitting)
        Me.Controls.Add(Me.pnlDomainsURLsTitlesEnter)
        Me.Controls.Add(Me.pnlWireTextEnter)
        Me.Controls.Add(Me.pnlSelectReportType)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "frmWizard"
        Me.Text = "PelneRel - Wizard"
        Me.pnlSelectReportType.ResumeLayout(False)
        Me.pnlSelectReportType.PerformLayout()
        CType(Me.PictureBox6, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PictureBox5, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PictureBox4, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PictureBox3, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PictureBox2, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlWireTextEnter.ResumeLayout(False)
        Me.pnlWireTextEnter.PerformLayout()
        Me.pnlDomainsURLsTitlesEnter.ResumeLayout(False)
        Me.pnlDomainsURLsTitlesEnter.PerformLayout()
        Me.pnlQuerySplitting.ResumeLayout(False)
        Me.pnlQuerySplitting.PerformLayout()
        Me.pnlSearchEngineChoice.ResumeLayout(False)
        Me.pnlDataType.ResumeLayout(False)
        Me.pnlDataType.PerformLayout()
        Me.gpxADM.ResumeLayout(False)
        Me.pnlLinkSearchType.ResumeLayout(False)
        Me.pnlLinkSearchType.PerformLayout()
        Me.pnlLinksOrColinks.ResumeLayout(False)
        Me.pnlEnvironmentOptions.ResumeLayout(False)
        Me.pnlEnvironmentOptions.PerformLayout()
        Me.gpADM.ResumeLayout(False)
        Me.gpADM.PerformLayout()
        Me.pnlSiteOrDomain.ResumeLayout(False)
        Me.pnlSiteOrDomain.PerformLayout()
        Me.pnlSearchMarkets.ResumeLayout(False)
        Me.pnlSearchMarkets.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

End Class
