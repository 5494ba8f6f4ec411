<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class BingOptions
    Inherits System.Windows.Forms.Form
#Region "Windows Form Designer generated code "
    <System.Diagnostics.DebuggerNonUserCode()> Public Sub New()
        MyBase.New()
        'This call is required by the Windows Form Designer.
        InitializeComponent()
    End Sub
    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> Protected Overloads Overrides Sub Dispose(ByVal Disposing As Boolean)
        Try
            If Disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(Disposing)
        End Try
    End Sub
    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer
    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
		Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(BingOptions))
		Me.pnlSearchOptions = New System.Windows.Forms.Panel()
		Me.Label1 = New System.Windows.Forms.Label()
		Me.txtMaxSearches = New System.Windows.Forms.TextBox()
		Me.llblSearchMarketHelp = New System.Windows.Forms.LinkLabel()
		Me.lblSearchMarketInfo = New System.Windows.Forms.Label()
		Me.chkUseSearchMarkets = New System.Windows.Forms.CheckBox()
		Me.txtSearchMarkets = New System.Windows.Forms.TextBox()
		Me.chkGetAllMatchesForQueries = New System.Windows.Forms.CheckBox()
		Me.Label4 = New System.Windows.Forms.Label()
		Me.Label3 = New System.Windows.Forms.Label()
		Me.llblDisableQueryAlterations = New System.Windows.Forms.LinkLabel()
		Me.chkDisableQueryAlterations = New System.Windows.Forms.CheckBox()
		Me.llblDisableHostCollapsing = New System.Windows.Forms.LinkLabel()
		Me.chkDisableHostCollapsing = New System.Windows.Forms.CheckBox()
		Me.Label2 = New System.Windows.Forms.Label()
		Me.llblDisableLocationDetectionHelp = New System.Windows.Forms.LinkLabel()
		Me.chkDisableLocationDetection = New System.Windows.Forms.CheckBox()
		Me.llblRadiusHelp = New System.Windows.Forms.LinkLabel()
		Me.llblLongitudeHelp = New System.Windows.Forms.LinkLabel()
		Me.Label35 = New System.Windows.Forms.Label()
		Me.txtRadius = New System.Windows.Forms.TextBox()
		Me.cboWebFileTypes = New System.Windows.Forms.ComboBox()
		Me.llblWebFileTypeHelp = New System.Windows.Forms.LinkLabel()
		Me.Label34 = New System.Windows.Forms.Label()
		Me.llblSearchOptionsHelp = New System.Windows.Forms.LinkLabel()
		Me.llblLatitudesHelp = New System.Windows.Forms.LinkLabel()
		Me.llblAdultFilteringHelp = New System.Windows.Forms.LinkLabel()
		Me.llblLanguageLocation = New System.Windows.Forms.LinkLabel()
		Me.Label33 = New System.Windows.Forms.Label()
		Me.cmdSearchOptionsOK = New System.Windows.Forms.Button()
		Me.txtLongitude = New System.Windows.Forms.TextBox()
		Me.txtLatitude = New System.Windows.Forms.TextBox()
		Me.cboAdultFiltering = New System.Windows.Forms.ComboBox()
		Me.cboLanguageAndLocation = New System.Windows.Forms.ComboBox()
		Me.Label32 = New System.Windows.Forms.Label()
		Me.Label31 = New System.Windows.Forms.Label()
		Me.Label30 = New System.Windows.Forms.Label()
		Me.lblSearchMarkets = New System.Windows.Forms.Label()
		Me.Label5 = New System.Windows.Forms.Label()
		Me.pnlSearchOptions.SuspendLayout()
		Me.SuspendLayout()
		'
		'pnlSearchOptions
		'
		Me.pnlSearchOptions.Controls.Add(Me.Label1)
		Me.pnlSearchOptions.Controls.Add(Me.txtMaxSearches)
		Me.pnlSearchOptions.Controls.Add(Me.llblSearchMarketHelp)
		Me.pnlSearchOptions.Controls.Add(Me.lblSearchMarketInfo)
		Me.pnlSearchOptions.Controls.Add(Me.chkUseSearchMarkets)
		Me.pnlSearchOptions.Controls.Add(Me.txtSearchMarkets)
		Me.pnlSearchOptions.Controls.Add(Me.chkGetAllMatchesForQueries)
		Me.pnlSearchOptions.Controls.Add(Me.Label4)
		Me.pnlSearchOptions.Controls.Add(Me.Label3)
		Me.pnlSearchOptions.Controls.Add(Me.llblDisableQueryAlterations)
		Me.pnlSearchOptions.Controls.Add(Me.chkDisableQueryAlterations)
		Me.pnlSearchOptions.Controls.Add(Me.llblDisableHostCollapsing)
		Me.pnlSearchOptions.Controls.Add(Me.chkDisableHostCollapsing)
		Me.pnlSearchOptions.Controls.Add(Me.Label2)
		Me.pnlSearchOptions.Controls.Add(Me.llblDisableLocationDetectionHelp)
		Me.pnlSearchOptions.Controls.Add(Me.chkDisableLocationDetection)
		Me.pnlSearchOptions.Controls.Add(Me.llblRadiusHelp)
		Me.pnlSearchOptions.Controls.Add(Me.llblLongitudeHelp)
		Me.pnlSearchOptions.Controls.Add(Me.Label35)
		Me.pnlSearchOptions.Controls.Add(Me.txtRadius)
		Me.pnlSearchOptions.Controls.Add(Me.cboWebFileTypes)
		Me.pnlSearchOptions.Controls.Add(Me.llblWebFileTypeHelp)
		Me.pnlSearchOptions.Controls.Add(Me.Label34)
		Me.pnlSearchOptions.Controls.Add(Me.llblSearchOptionsHelp)
		Me.pnlSearchOptions.Controls.Add(Me.llblLatitudesHelp)
		Me.pnlSearchOptions.Controls.Add(Me.llblAdultFilteringHelp)
		Me.pnlSearchOptions.Controls.Add(Me.llblLanguageLocation)
		Me.pnlSearchOptions.Controls.Add(Me.Label33)
		Me.pnlSearchOptions.Controls.Add(Me.cmdSearchOptionsOK)
		Me.pnlSearchOptions.Controls.Add(Me.txtLongitude)
		Me.pnlSearchOptions.Controls.Add(Me.txtLatitude)
		Me.pnlSearchOptions.Controls.Add(Me.cboAdultFiltering)
		Me.pnlSearchOptions.Controls.Add(Me.cboLanguageAndLocation)
		Me.pnlSearchOptions.Controls.Add(Me.Label32)
		Me.pnlSearchOptions.Controls.Add(Me.Label31)
		Me.pnlSearchOptions.Controls.Add(Me.Label30)
		Me.pnlSearchOptions.Controls.Add(Me.lblSearchMarkets)
		Me.pnlSearchOptions.Controls.Add(Me.Label5)
		Me.pnlSearchOptions.Location = New System.Drawing.Point(12, 12)
		Me.pnlSearchOptions.Name = "pnlSearchOptions"
		Me.pnlSearchOptions.Size = New System.Drawing.Size(696, 496)
		Me.pnlSearchOptions.TabIndex = 11
		'
		'Label1
		'
		Me.Label1.AutoSize = True
		Me.Label1.Location = New System.Drawing.Point(182, 449)
		Me.Label1.Name = "Label1"
		Me.Label1.Size = New System.Drawing.Size(241, 26)
		Me.Label1.TabIndex = 42
		Me.Label1.Text = "Max searches - if this is increased then a new key" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "will be requested when out of sear" &
	"ches"
		'
		'txtMaxSearches
		'
		Me.txtMaxSearches.Location = New System.Drawing.Point(22, 449)
		Me.txtMaxSearches.Name = "txtMaxSearches"
		Me.txtMaxSearches.Size = New System.Drawing.Size(154, 20)
		Me.txtMaxSearches.TabIndex = 41
		'
		'llblSearchMarketHelp
		'
		Me.llblSearchMarketHelp.AutoSize = True
		Me.llblSearchMarketHelp.Location = New System.Drawing.Point(382, 267)
		Me.llblSearchMarketHelp.Name = "llblSearchMarketHelp"
		Me.llblSearchMarketHelp.Size = New System.Drawing.Size(119, 13)
		Me.llblSearchMarketHelp.TabIndex = 40
		Me.llblSearchMarketHelp.TabStop = True
		Me.llblSearchMarketHelp.Text = "Help on search markets"
		'
		'lblSearchMarketInfo
		'
		Me.lblSearchMarketInfo.AutoSize = True
		Me.lblSearchMarketInfo.Location = New System.Drawing.Point(382, 184)
		Me.lblSearchMarketInfo.Name = "lblSearchMarketInfo"
		Me.lblSearchMarketInfo.Size = New System.Drawing.Size(181, 65)
		Me.lblSearchMarketInfo.TabIndex = 38
		Me.lblSearchMarketInfo.Text = "Please delete any/all search markets" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "that you don't want to " &
	"use" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "from the list on the right." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Recom" &
	"mended number of search" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "markets to use: 3."
		Me.lblSearchMarketInfo.Visible = False
		'
		'chkUseSearchMarkets
		'
		Me.chkUseSearchMarkets.AutoSize = True
		Me.chkUseSearchMarkets.Location = New System.Drawing.Point(382, 15)
		Me.chkUseSearchMarkets.Name = "chkUseSearchMarkets"
		Me.chkUseSearchMarkets.Size = New System.Drawing.Size(301, 17)
		Me.chkUseSearchMarkets.TabIndex = 37
		Me.chkUseSearchMarkets.Text = "Run Queries Multiple Times With Different Search Markets"
		Me.chkUseSearchMarkets.UseVisualStyleBackColor = True
		'
		'txtSearchMarkets
		'
		Me.txtSearchMarkets.Location = New System.Drawing.Point(633, 106)
		Me.txtSearchMarkets.Multiline = True
		Me.txtSearchMarkets.Name = "txtSearchMarkets"
		Me.txtSearchMarkets.Size = New System.Drawing.Size(50, 231)
		Me.txtSearchMarkets.TabIndex = 36
		Me.txtSearchMarkets.Text = "en-AU" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "en-CA" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "en-GB" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "en-ID" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "en-IE" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "en-IN" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "en-MY" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "en-NZ" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "en-PH" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "en-SG" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "en-US" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "en-XA" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "en-ZA"
		Me.txtSearchMarkets.Visible = False
		'
		'chkGetAllMatchesForQueries
		'
		Me.chkGetAllMatchesForQueries.AutoSize = True
		Me.chkGetAllMatchesForQueries.Location = New System.Drawing.Point(22, 428)
		Me.chkGetAllMatchesForQueries.Name = "chkGetAllMatchesForQueries"
		Me.chkGetAllMatchesForQueries.Size = New System.Drawing.Size(248, 17)
		Me.chkGetAllMatchesForQueries.TabIndex = 35
		Me.chkGetAllMatchesForQueries.Text = "Get all matches for queries (rather than max 50)"
		Me.chkGetAllMatchesForQueries.UseVisualStyleBackColor = True
		'
		'Label4
		'
		Me.Label4.AutoSize = True
		Me.Label4.Location = New System.Drawing.Point(20, 371)
		Me.Label4.Name = "Label4"
		Me.Label4.Size = New System.Drawing.Size(382, 13)
		Me.Label4.TabIndex = 34
		Me.Label4.Text = "NB: If you select Disable Host Collapsing then you get 50 results MAX per query"
		'
		'Label3
		'
		Me.Label3.AutoSize = True
		Me.Label3.Location = New System.Drawing.Point(20, 283)
		Me.Label3.Name = "Label3"
		Me.Label3.Size = New System.Drawing.Size(243, 13)
		Me.Label3.TabIndex = 33
		Me.Label3.Text = "RADIUS NOT WORKING WHEN LAST TESTED"
		'
		'llblDisableQueryAlterations
		'
		Me.llblDisableQueryAlterations.AutoSize = True
		Me.llblDisableQueryAlterations.Location = New System.Drawing.Point(401, 404)
		Me.llblDisableQueryAlterations.Name = "llblDisableQueryAlterations"
		Me.llblDisableQueryAlterations.Size = New System.Drawing.Size(160, 13)
		Me.llblDisableQueryAlterations.TabIndex = 32
		Me.llblDisableQueryAlterations.TabStop = True
		Me.llblDisableQueryAlterations.Text = "Help on disable query alterations"
		'
		'chkDisableQueryAlterations
		'
		Me.chkDisableQueryAlterations.AutoSize = True
		Me.chkDisableQueryAlterations.Location = New System.Drawing.Point(21, 400)
		Me.chkDisableQueryAlterations.Name = "chkDisableQueryAlterations"
		Me.chkDisableQueryAlterations.Size = New System.Drawing.Size(365, 17)
		Me.chkDisableQueryAlterations.TabIndex = 31
		Me.chkDisableQueryAlterations.Text = "Disable query alterations = don't let Bing modify queries that seem wrong"
		Me.chkDisableQueryAlterations.UseVisualStyleBackColor = True
		'
		'llblDisableHostCollapsing
		'
		Me.llblDisableHostCollapsing.AutoSize = True
		Me.llblDisableHostCollapsing.Location = New System.Drawing.Point(408, 355)
		Me.llblDisableHostCollapsing.Name = "llblDisableHostCollapsing"
		Me.llblDisableHostCollapsing.Size = New System.Drawing.Size(153, 13)
		Me.llblDisableHostCollapsing.TabIndex = 30
		Me.llblDisableHostCollapsing.TabStop = True
		Me.llblDisableHostCollapsing.Text = "Help on disable host collapsing"
		'
		'chkDisableHostCollapsing
		'
		Me.chkDisableHostCollapsing.AutoSize = True
		Me.chkDisableHostCollapsing.Location = New System.Drawing.Point(21, 351)
		Me.chkDisableHostCollapsing.Name = "chkDisableHostCollapsing"
		Me.chkDisableHostCollapsing.Size = New System.Drawing.Size(352, 17)
		Me.chkDisableHostCollapsing.TabIndex = 29
		Me.chkDisableHostCollapsing.Text = "Disable host collapsing = allow multiple results from the same web site"
		Me.chkDisableHostCollapsing.UseVisualStyleBackColor = True
		'
		'Label2
		'
		Me.Label2.AutoSize = True
		Me.Label2.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Label2.Location = New System.Drawing.Point(18, 176)
		Me.Label2.Name = "Label2"
		Me.Label2.Size = New System.Drawing.Size(329, 24)
		Me.Label2.TabIndex = 28
		Me.Label2.Text = "Location to base search results on"
		'
		'llblDisableLocationDetectionHelp
		'
		Me.llblDisableLocationDetectionHelp.AutoSize = True
		Me.llblDisableLocationDetectionHelp.Location = New System.Drawing.Point(181, 140)
		Me.llblDisableLocationDetectionHelp.Name = "llblDisableLocationDetectionHelp"
		Me.llblDisableLocationDetectionHelp.Size = New System.Drawing.Size(152, 13)
		Me.llblDisableLocationDetectionHelp.TabIndex = 26
		Me.llblDisableLocationDetectionHelp.TabStop = True
		Me.llblDisableLocationDetectionHelp.Text = "Disable location detection help"
		'
		'chkDisableLocationDetection
		'
		Me.chkDisableLocationDetection.AutoSize = True
		Me.chkDisableLocationDetection.Location = New System.Drawing.Point(22, 139)
		Me.chkDisableLocationDetection.Name = "chkDisableLocationDetection"
		Me.chkDisableLocationDetection.Size = New System.Drawing.Size(154, 17)
		Me.chkDisableLocationDetection.TabIndex = 25
		Me.chkDisableLocationDetection.Text = "Disable Location Detection"
		Me.chkDisableLocationDetection.UseVisualStyleBackColor = True
		'
		'llblRadiusHelp
		'
		Me.llblRadiusHelp.AutoSize = True
		Me.llblRadiusHelp.Location = New System.Drawing.Point(162, 260)
		Me.llblRadiusHelp.Name = "llblRadiusHelp"
		Me.llblRadiusHelp.Size = New System.Drawing.Size(63, 13)
		Me.llblRadiusHelp.TabIndex = 24
		Me.llblRadiusHelp.TabStop = True
		Me.llblRadiusHelp.Text = "Radius help"
		Me.llblRadiusHelp.Visible = False
		'
		'llblLongitudeHelp
		'
		Me.llblLongitudeHelp.AutoSize = True
		Me.llblLongitudeHelp.Location = New System.Drawing.Point(162, 211)
		Me.llblLongitudeHelp.Name = "llblLongitudeHelp"
		Me.llblLongitudeHelp.Size = New System.Drawing.Size(77, 13)
		Me.llblLongitudeHelp.TabIndex = 23
		Me.llblLongitudeHelp.TabStop = True
		Me.llblLongitudeHelp.Text = "Longitude help"
		'
		'Label35
		'
		Me.Label35.AutoSize = True
		Me.Label35.Location = New System.Drawing.Point(97, 260)
		Me.Label35.Name = "Label35"
		Me.Label35.Size = New System.Drawing.Size(40, 13)
		Me.Label35.TabIndex = 22
		Me.Label35.Text = "Radius"
		Me.Label35.Visible = False
		'
		'txtRadius
		'
		Me.txtRadius.Location = New System.Drawing.Point(22, 260)
		Me.txtRadius.Name = "txtRadius"
		Me.txtRadius.Size = New System.Drawing.Size(69, 20)
		Me.txtRadius.TabIndex = 21
		Me.txtRadius.Visible = False
		'
		'cboWebFileTypes
		'
		Me.cboWebFileTypes.FormattingEnabled = True
		Me.cboWebFileTypes.Location = New System.Drawing.Point(22, 314)
		Me.cboWebFileTypes.Name = "cboWebFileTypes"
		Me.cboWebFileTypes.Size = New System.Drawing.Size(80, 21)
		Me.cboWebFileTypes.TabIndex = 20
		'
		'llblWebFileTypeHelp
		'
		Me.llblWebFileTypeHelp.AutoSize = True
		Me.llblWebFileTypeHelp.Location = New System.Drawing.Point(230, 317)
		Me.llblWebFileTypeHelp.Name = "llblWebFileTypeHelp"
		Me.llblWebFileTypeHelp.Size = New System.Drawing.Size(117, 13)
		Me.llblWebFileTypeHelp.TabIndex = 19
		Me.llblWebFileTypeHelp.TabStop = True
		Me.llblWebFileTypeHelp.Text = "Full list of web file types"
		'
		'Label34
		'
		Me.Label34.AutoSize = True
		Me.Label34.Location = New System.Drawing.Point(97, 208)
		Me.Label34.Name = "Label34"
		Me.Label34.Size = New System.Drawing.Size(54, 13)
		Me.Label34.TabIndex = 18
		Me.Label34.Text = "Longitude"
		'
		'llblSearchOptionsHelp
		'
		Me.llblSearchOptionsHelp.AutoSize = True
		Me.llblSearchOptionsHelp.Location = New System.Drawing.Point(162, 19)
		Me.llblSearchOptionsHelp.Name = "llblSearchOptionsHelp"
		Me.llblSearchOptionsHelp.Size = New System.Drawing.Size(101, 13)
		Me.llblSearchOptionsHelp.TabIndex = 16
		Me.llblSearchOptionsHelp.TabStop = True
		Me.llblSearchOptionsHelp.Text = "Search options help"
		Me.llblSearchOptionsHelp.Visible = False
		'
		'llblLatitudesHelp
		'
		Me.llblLatitudesHelp.AutoSize = True
		Me.llblLatitudesHelp.Location = New System.Drawing.Point(162, 234)
		Me.llblLatitudesHelp.Name = "llblLatitudesHelp"
		Me.llblLatitudesHelp.Size = New System.Drawing.Size(68, 13)
		Me.llblLatitudesHelp.TabIndex = 15
		Me.llblLatitudesHelp.TabStop = True
		Me.llblLatitudesHelp.Text = "Latitude help"
		'
		'llblAdultFilteringHelp
		'
		Me.llblAdultFilteringHelp.AutoSize = True
		Me.llblAdultFilteringHelp.Location = New System.Drawing.Point(243, 109)
		Me.llblAdultFilteringHelp.Name = "llblAdultFilteringHelp"
		Me.llblAdultFilteringHelp.Size = New System.Drawing.Size(90, 13)
		Me.llblAdultFilteringHelp.TabIndex = 14
		Me.llblAdultFilteringHelp.TabStop = True
		Me.llblAdultFilteringHelp.Text = "Adult filtering help"
		'
		'llblLanguageLocation
		'
		Me.llblLanguageLocation.AutoSize = True
		Me.llblLanguageLocation.Location = New System.Drawing.Point(166, 73)
		Me.llblLanguageLocation.Name = "llblLanguageLocation"
		Me.llblLanguageLocation.Size = New System.Drawing.Size(168, 13)
		Me.llblLanguageLocation.TabIndex = 13
		Me.llblLanguageLocation.TabStop = True
		Me.llblLanguageLocation.Text = "Full list of languages and locations"
		'
		'Label33
		'
		Me.Label33.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Label33.Location = New System.Drawing.Point(12, 11)
		Me.Label33.Name = "Label33"
		Me.Label33.Size = New System.Drawing.Size(144, 21)
		Me.Label33.TabIndex = 9
		Me.Label33.Text = "Search Options"
		'
		'cmdSearchOptionsOK
		'
		Me.cmdSearchOptionsOK.Location = New System.Drawing.Point(632, 449)
		Me.cmdSearchOptionsOK.Name = "cmdSearchOptionsOK"
		Me.cmdSearchOptionsOK.Size = New System.Drawing.Size(51, 34)
		Me.cmdSearchOptionsOK.TabIndex = 8
		Me.cmdSearchOptionsOK.Text = "OK"
		Me.cmdSearchOptionsOK.UseVisualStyleBackColor = True
		'
		'txtLongitude
		'
		Me.txtLongitude.Location = New System.Drawing.Point(22, 208)
		Me.txtLongitude.Name = "txtLongitude"
		Me.txtLongitude.Size = New System.Drawing.Size(69, 20)
		Me.txtLongitude.TabIndex = 7
		'
		'txtLatitude
		'
		Me.txtLatitude.Location = New System.Drawing.Point(22, 234)
		Me.txtLatitude.Name = "txtLatitude"
		Me.txtLatitude.Size = New System.Drawing.Size(69, 20)
		Me.txtLatitude.TabIndex = 6
		'
		'cboAdultFiltering
		'
		Me.cboAdultFiltering.FormattingEnabled = True
		Me.cboAdultFiltering.Location = New System.Drawing.Point(21, 103)
		Me.cboAdultFiltering.Name = "cboAdultFiltering"
		Me.cboAdultFiltering.Size = New System.Drawing.Size(80, 21)
		Me.cboAdultFiltering.TabIndex = 5
		'
		'cboLanguageAndLocation
		'
		Me.cboLanguageAndLocation.FormattingEnabled = True
		Me.cboLanguageAndLocation.Location = New System.Drawing.Point(22, 51)
		Me.cboLanguageAndLocation.Name = "cboLanguageAndLocation"
		Me.cboLanguageAndLocation.Size = New System.Drawing.Size(79, 21)
		Me.cboLanguageAndLocation.TabIndex = 4
		'
		'Label32
		'
		Me.Label32.AutoSize = True
		Me.Label32.Location = New System.Drawing.Point(108, 314)
		Me.Label32.Name = "Label32"
		Me.Label32.Size = New System.Drawing.Size(110, 13)
		Me.Label32.TabIndex = 3
		Me.Label32.Text = "Web File Type (if any)"
		'
		'Label31
		'
		Me.Label31.AutoSize = True
		Me.Label31.Location = New System.Drawing.Point(97, 234)
		Me.Label31.Name = "Label31"
		Me.Label31.Size = New System.Drawing.Size(45, 13)
		Me.Label31.TabIndex = 2
		Me.Label31.Text = "Latitude"
		'
		'Label30
		'
		Me.Label30.AutoSize = True
		Me.Label30.Location = New System.Drawing.Point(108, 106)
		Me.Label30.Name = "Label30"
		Me.Label30.Size = New System.Drawing.Size(131, 13)
		Me.Label30.TabIndex = 1
		Me.Label30.Text = "Adult content filtering level"
		'
		'lblSearchMarkets
		'
		Me.lblSearchMarkets.AutoSize = True
		Me.lblSearchMarkets.Location = New System.Drawing.Point(107, 47)
		Me.lblSearchMarkets.Name = "lblSearchMarkets"
		Me.lblSearchMarkets.Size = New System.Drawing.Size(204, 26)
		Me.lblSearchMarkets.TabIndex = 0
		Me.lblSearchMarkets.Text = "Language and location to base search on" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "(Market in Bing terminology)"
		'
		'Label5
		'
		Me.Label5.AutoSize = True
		Me.Label5.Location = New System.Drawing.Point(382, 43)
		Me.Label5.Name = "Label5"
		Me.Label5.Size = New System.Drawing.Size(301, 104)
		Me.Label5.TabIndex = 39
		Me.Label5.Text = resources.GetString("Label5.Text")
		'
		'BingOptions
		'
		Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
		Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
		Me.ClientSize = New System.Drawing.Size(719, 520)
		Me.Controls.Add(Me.pnlSearchOptions)
		Me.Name = "BingOptions"
		Me.Text = "Bing Search Options"
		Me.pnlSearchOptions.ResumeLayout(False)
		Me.pnlSearchOptions.PerformLayout()
		Me.ResumeLayout(False)

	End Sub
#End Region
    Friend WithEvents pnlSearchOptions As System.Windows.Forms.Panel
    Friend WithEvents llblDisableLocationDetectionHelp As System.Windows.Forms.LinkLabel
    Friend WithEvents chkDisableLocationDetection As System.Windows.Forms.CheckBox
    Friend WithEvents llblRadiusHelp As System.Windows.Forms.LinkLabel
    Friend WithEvents llblLongitudeHelp As System.Windows.Forms.LinkLabel
    Friend WithEvents Label35 As System.Windows.Forms.Label
    Friend WithEvents txtRadius As System.Windows.Forms.TextBox
    Friend WithEvents cboWebFileTypes As System.Windows.Forms.ComboBox
    Friend WithEvents llblWebFileTypeHelp As System.Windows.Forms.LinkLabel
    Friend WithEvents Label34 As System.Windows.Forms.Label
    Friend WithEvents llblSearchOptionsHelp As System.Windows.Forms.LinkLabel
    Friend WithEvents llblLatitudesHelp As System.Windows.Forms.LinkLabel
    Friend WithEvents llblAdultFilteringHelp As System.Windows.Forms.LinkLabel
    Friend WithEvents llblLanguageLocation As System.Windows.Forms.LinkLabel
    Friend WithEvents Label33 As System.Windows.Forms.Label
    Friend WithEvents cmdSearchOptionsOK As System.Windows.Forms.Button
    Friend WithEvents txtLongitude As System.Windows.Forms.TextBox
    Friend WithEvents txtLatitude As System.Windows.Forms.TextBox
    Friend WithEvents cboAdultFiltering As System.Windows.Forms.ComboBox
    Friend WithEvents cboLanguageAndLocation As System.Windows.Forms.ComboBox
    Friend WithEvents Label32 As System.Windows.Forms.Label
    Friend WithEvents Label31 As System.Windows.Forms.Label
    Friend WithEvents Label30 As System.Windows.Forms.Label
    Friend WithEvents lblSearchMarkets As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents chkDisableHostCollapsing As System.Windows.Forms.CheckBox
    Friend WithEvents llblDisableHostCollapsing As System.Windows.Forms.LinkLabel
    Friend WithEvents llblDisableQueryAlterations As System.Windows.Forms.LinkLabel
    Friend WithEvents chkDisableQueryAlterations As System.Windows.Forms.CheckBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents chkGetAllMatchesForQueries As System.Windows.Forms.CheckBox
    Friend WithEvents txtSearchMarkets As System.Windows.Forms.TextBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents lblSearchMarketInfo As System.Windows.Forms.Label
    Friend WithEvents chkUseSearchMarkets As System.Windows.Forms.CheckBox
    Friend WithEvents llblSearchMarketHelp As System.Windows.Forms.LinkLabel
    Friend WithEvents Label1 As Label
    Friend WithEvents txtMaxSearches As TextBox
End Class
