<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMozdehConversionOptions
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.lblFileColumnsInfo = New System.Windows.Forms.Label()
        Me.lblLabel = New System.Windows.Forms.Label()
        Me.lblYearCol = New System.Windows.Forms.Label()
        Me.lblTweetRetweetCol = New System.Windows.Forms.Label()
        Me.lblTitleCol = New System.Windows.Forms.Label()
        Me.lblTweetNameCol = New System.Windows.Forms.Label()
        Me.lblAuthorCol = New System.Windows.Forms.Label()
        Me.txtTweetLabelCol = New System.Windows.Forms.TextBox()
        Me.txtTweetTextCol = New System.Windows.Forms.TextBox()
        Me.txtTweetDateCol = New System.Windows.Forms.TextBox()
        Me.txtAuthorCol = New System.Windows.Forms.TextBox()
        Me.txtTweetNameCol = New System.Windows.Forms.TextBox()
        Me.txtTweetRetweetCol = New System.Windows.Forms.TextBox()
        Me.gpbxFiltering = New System.Windows.Forms.GroupBox()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.chkRemoveLinks = New System.Windows.Forms.CheckBox()
        Me.chkRemoveHashtags = New System.Windows.Forms.CheckBox()
        Me.optDontFilterTweets = New System.Windows.Forms.RadioButton()
        Me.chkRemoveAtNames = New System.Windows.Forms.CheckBox()
        Me.optFilterIdenticalTweetsFromSameTweeter = New System.Windows.Forms.RadioButton()
        Me.optFilterIdenticalTweets = New System.Windows.Forms.RadioButton()
        Me.chkTruncateQueriesAtFirstAmpersand = New System.Windows.Forms.CheckBox()
        Me.cmdOK = New System.Windows.Forms.Button()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.txtLastYear = New System.Windows.Forms.TextBox()
        Me.txtFirstYear = New System.Windows.Forms.TextBox()
        Me.chkFilterByYear = New System.Windows.Forms.CheckBox()
        Me.chkIgnoreTweetsWithDifferentLabel = New System.Windows.Forms.CheckBox()
        Me.txtLabelsToExtract = New System.Windows.Forms.TextBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.txtTweetersToExtract = New System.Windows.Forms.TextBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.cboDataType = New System.Windows.Forms.ComboBox()
        Me.cmdPatents = New System.Windows.Forms.Button()
        Me.cmdTwitterSettings = New System.Windows.Forms.Button()
        Me.txtExtraInfoCol1 = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.txtExtraInfoCol2 = New System.Windows.Forms.TextBox()
        Me.gpbxFiltering.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblFileColumnsInfo
        '
        Me.lblFileColumnsInfo.AutoSize = True
        Me.lblFileColumnsInfo.Location = New System.Drawing.Point(13, 9)
        Me.lblFileColumnsInfo.Name = "lblFileColumnsInfo"
        Me.lblFileColumnsInfo.Size = New System.Drawing.Size(48, 13)
        Me.lblFileColumnsInfo.TabIndex = 0
        Me.lblFileColumnsInfo.Text = "[Col info]"
        '
        'lblLabel
        '
        Me.lblLabel.AutoSize = True
        Me.lblLabel.Location = New System.Drawing.Point(48, 263)
        Me.lblLabel.Name = "lblLabel"
        Me.lblLabel.Size = New System.Drawing.Size(119, 13)
        Me.lblLabel.TabIndex = 1
        Me.lblLabel.Text = "Column containing label"
        '
        'lblYearCol
        '
        Me.lblYearCol.AutoSize = True
        Me.lblYearCol.Location = New System.Drawing.Point(48, 315)
        Me.lblYearCol.Name = "lblYearCol"
        Me.lblYearCol.Size = New System.Drawing.Size(166, 13)
        Me.lblYearCol.TabIndex = 2
        Me.lblYearCol.Text = "Column containing published date"
        '
        'lblTweetRetweetCol
        '
        Me.lblTweetRetweetCol.AutoSize = True
        Me.lblTweetRetweetCol.Location = New System.Drawing.Point(48, 394)
        Me.lblTweetRetweetCol.Name = "lblTweetRetweetCol"
        Me.lblTweetRetweetCol.Size = New System.Drawing.Size(296, 13)
        Me.lblTweetRetweetCol.TabIndex = 3
        Me.lblTweetRetweetCol.Text = "Column containing the number of retweets - set to -1 to ignore"
        '
        'lblTitleCol
        '
        Me.lblTitleCol.AutoSize = True
        Me.lblTitleCol.Location = New System.Drawing.Point(48, 341)
        Me.lblTitleCol.Name = "lblTitleCol"
        Me.lblTitleCol.Size = New System.Drawing.Size(139, 13)
        Me.lblTitleCol.TabIndex = 4
        Me.lblTitleCol.Text = "Column containing text (title)"
        '
        'lblTweetNameCol
        '
        Me.lblTweetNameCol.AutoSize = True
        Me.lblTweetNameCol.Location = New System.Drawing.Point(48, 367)
        Me.lblTweetNameCol.Name = "lblTweetNameCol"
        Me.lblTweetNameCol.Size = New System.Drawing.Size(142, 13)
        Me.lblTweetNameCol.TabIndex = 5
        Me.lblTweetNameCol.Text = "Column containing Author ID"
        '
        'lblAuthorCol
        '
        Me.lblAuthorCol.AutoSize = True
        Me.lblAuthorCol.Location = New System.Drawing.Point(48, 289)
        Me.lblAuthorCol.Name = "lblAuthorCol"
        Me.lblAuthorCol.Size = New System.Drawing.Size(127, 13)
        Me.lblAuthorCol.TabIndex = 9
        Me.lblAuthorCol.Text = "Column containing author"
        '
        'txtTweetLabelCol
        '
        Me.txtTweetLabelCol.Location = New System.Drawing.Point(12, 260)
        Me.txtTweetLabelCol.Name = "txtTweetLabelCol"
        Me.txtTweetLabelCol.Size = New System.Drawing.Size(30, 20)
        Me.txtTweetLabelCol.TabIndex = 10
        Me.txtTweetLabelCol.Text = "1"
        '
        'txtTweetTextCol
        '
        Me.txtTweetTextCol.Location = New System.Drawing.Point(12, 338)
        Me.txtTweetTextCol.Name = "txtTweetTextCol"
        Me.txtTweetTextCol.Size = New System.Drawing.Size(30, 20)
        Me.txtTweetTextCol.TabIndex = 11
        Me.txtTweetTextCol.Text = "4"
        '
        'txtTweetDateCol
        '
        Me.txtTweetDateCol.Location = New System.Drawing.Point(12, 312)
        Me.txtTweetDateCol.Name = "txtTweetDateCol"
        Me.txtTweetDateCol.Size = New System.Drawing.Size(30, 20)
        Me.txtTweetDateCol.TabIndex = 12
        Me.txtTweetDateCol.Text = "3"
        '
        'txtAuthorCol
        '
        Me.txtAuthorCol.Location = New System.Drawing.Point(12, 286)
        Me.txtAuthorCol.Name = "txtAuthorCol"
        Me.txtAuthorCol.Size = New System.Drawing.Size(30, 20)
        Me.txtAuthorCol.TabIndex = 13
        Me.txtAuthorCol.Text = "8"
        '
        'txtTweetNameCol
        '
        Me.txtTweetNameCol.Location = New System.Drawing.Point(12, 364)
        Me.txtTweetNameCol.Name = "txtTweetNameCol"
        Me.txtTweetNameCol.Size = New System.Drawing.Size(30, 20)
        Me.txtTweetNameCol.TabIndex = 15
        Me.txtTweetNameCol.Text = "9"
        '
        'txtTweetRetweetCol
        '
        Me.txtTweetRetweetCol.Location = New System.Drawing.Point(12, 391)
        Me.txtTweetRetweetCol.Name = "txtTweetRetweetCol"
        Me.txtTweetRetweetCol.Size = New System.Drawing.Size(30, 20)
        Me.txtTweetRetweetCol.TabIndex = 19
        Me.txtTweetRetweetCol.Text = "11"
        '
        'gpbxFiltering
        '
        Me.gpbxFiltering.Controls.Add(Me.Label8)
        Me.gpbxFiltering.Controls.Add(Me.chkRemoveLinks)
        Me.gpbxFiltering.Controls.Add(Me.chkRemoveHashtags)
        Me.gpbxFiltering.Controls.Add(Me.optDontFilterTweets)
        Me.gpbxFiltering.Controls.Add(Me.chkRemoveAtNames)
        Me.gpbxFiltering.Controls.Add(Me.optFilterIdenticalTweetsFromSameTweeter)
        Me.gpbxFiltering.Controls.Add(Me.optFilterIdenticalTweets)
        Me.gpbxFiltering.Location = New System.Drawing.Point(3, 441)
        Me.gpbxFiltering.Name = "gpbxFiltering"
        Me.gpbxFiltering.Size = New System.Drawing.Size(386, 182)
        Me.gpbxFiltering.TabIndex = 20
        Me.gpbxFiltering.TabStop = False
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Label8.Location = New System.Drawing.Point(316, 122)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(43, 41)
        Me.Label8.TabIndex = 6
        Me.Label8.Text = "Anti-" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Spam" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "options"
        '
        'chkRemoveLinks
        '
        Me.chkRemoveLinks.AutoSize = True
        Me.chkRemoveLinks.Checked = True
        Me.chkRemoveLinks.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkRemoveLinks.Enabled = False
        Me.chkRemoveLinks.Location = New System.Drawing.Point(27, 154)
        Me.chkRemoveLinks.Name = "chkRemoveLinks"
        Me.chkRemoveLinks.Size = New System.Drawing.Size(257, 17)
        Me.chkRemoveLinks.TabIndex = 5
        Me.chkRemoveLinks.Text = "Remove all http:// links before duplicate checks."
        Me.chkRemoveLinks.UseVisualStyleBackColor = True
        '
        'chkRemoveHashtags
        '
        Me.chkRemoveHashtags.AutoSize = True
        Me.chkRemoveHashtags.Checked = True
        Me.chkRemoveHashtags.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkRemoveHashtags.Enabled = False
        Me.chkRemoveHashtags.Location = New System.Drawing.Point(27, 131)
        Me.chkRemoveHashtags.Name = "chkRemoveHashtags"
        Me.chkRemoveHashtags.Size = New System.Drawing.Size(252, 17)
        Me.chkRemoveHashtags.TabIndex = 4
        Me.chkRemoveHashtags.Text = "Remove all #hashtags before duplicate checks."
        Me.chkRemoveHashtags.UseVisualStyleBackColor = True
        '
        'optDontFilterTweets
        '
        Me.optDontFilterTweets.AutoSize = True
        Me.optDontFilterTweets.Location = New System.Drawing.Point(6, 15)
        Me.optDontFilterTweets.Name = "optDontFilterTweets"
        Me.optDontFilterTweets.Size = New System.Drawing.Size(110, 17)
        Me.optDontFilterTweets.TabIndex = 3
        Me.optDontFilterTweets.Text = "Don't filter Tweets"
        Me.optDontFilterTweets.UseVisualStyleBackColor = True
        '
        'chkRemoveAtNames
        '
        Me.chkRemoveAtNames.AutoSize = True
        Me.chkRemoveAtNames.Checked = True
        Me.chkRemoveAtNames.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkRemoveAtNames.Enabled = False
        Me.chkRemoveAtNames.Location = New System.Drawing.Point(27, 108)
        Me.chkRemoveAtNames.Name = "chkRemoveAtNames"
        Me.chkRemoveAtNames.Size = New System.Drawing.Size(274, 17)
        Me.chkRemoveAtNames.TabIndex = 2
        Me.chkRemoveAtNames.Text = "Remove all @name targets before duplicate checks."
        Me.chkRemoveAtNames.UseVisualStyleBackColor = True
        '
        'optFilterIdenticalTweetsFromSameTweeter
        '
        Me.optFilterIdenticalTweetsFromSameTweeter.AutoSize = True
        Me.optFilterIdenticalTweetsFromSameTweeter.Location = New System.Drawing.Point(6, 38)
        Me.optFilterIdenticalTweetsFromSameTweeter.Name = "optFilterIdenticalTweetsFromSameTweeter"
        Me.optFilterIdenticalTweetsFromSameTweeter.Size = New System.Drawing.Size(345, 30)
        Me.optFilterIdenticalTweetsFromSameTweeter.TabIndex = 1
        Me.optFilterIdenticalTweetsFromSameTweeter.Text = "Filter out duplicate posts with identical text AND from same user." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "This would include reposts. May crash" & _
    " the program for files > 100Mb"
        Me.optFilterIdenticalTweetsFromSameTweeter.UseVisualStyleBackColor = True
        '
        'optFilterIdenticalTweets
        '
        Me.optFilterIdenticalTweets.AutoSize = True
        Me.optFilterIdenticalTweets.Checked = True
        Me.optFilterIdenticalTweets.Location = New System.Drawing.Point(6, 72)
        Me.optFilterIdenticalTweets.Name = "optFilterIdenticalTweets"
        Me.optFilterIdenticalTweets.Size = New System.Drawing.Size(345, 30)
        Me.optFilterIdenticalTweets.TabIndex = 0
        Me.optFilterIdenticalTweets.TabStop = True
        Me.optFilterIdenticalTweets.Text = "Filter out duplicate posts with identical text." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "This would include reposts. May crash the" & _
    " program for files > 100Mb"
        Me.optFilterIdenticalTweets.UseVisualStyleBackColor = True
        '
        'chkTruncateQueriesAtFirstAmpersand
        '
        Me.chkTruncateQueriesAtFirstAmpersand.AutoSize = True
        Me.chkTruncateQueriesAtFirstAmpersand.Checked = True
        Me.chkTruncateQueriesAtFirstAmpersand.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkTruncateQueriesAtFirstAmpersand.Location = New System.Drawing.Point(398, 287)
        Me.chkTruncateQueriesAtFirstAmpersand.Name = "chkTruncateQueriesAtFirstAmpersand"
        Me.chkTruncateQueriesAtFirstAmpersand.Size = New System.Drawing.Size(289, 43)
        Me.chkTruncateQueriesAtFirstAmpersand.TabIndex = 21
        Me.chkTruncateQueriesAtFirstAmpersand.Text = "Truncate queries (labels) at the first Ampersand?" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "This removes location information. Uncheck this if" & _
    " you" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "have multiple geographic locations with the same query."
        Me.chkTruncateQueriesAtFirstAmpersand.UseVisualStyleBackColor = True
        '
        'cmdOK
        '
        Me.cmdOK.Location = New System.Drawing.Point(643, 578)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.Size = New System.Drawing.Size(72, 45)
        Me.cmdOK.TabIndex = 22
        Me.cmdOK.Text = "OK"
        Me.cmdOK.UseVisualStyleBackColor = True
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(663, 343)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(10, 13)
        Me.Label3.TabIndex = 23
        Me.Label3.Text = "-"
        '
        'txtLastYear
        '
        Me.txtLastYear.Enabled = False
        Me.txtLastYear.Location = New System.Drawing.Point(672, 339)
        Me.txtLastYear.Name = "txtLastYear"
        Me.txtLastYear.Size = New System.Drawing.Size(43, 20)
        Me.txtLastYear.TabIndex = 24
        Me.txtLastYear.Text = "2013"
        '
        'txtFirstYear
        '
        Me.txtFirstYear.Enabled = False
        Me.txtFirstYear.Location = New System.Drawing.Point(618, 339)
        Me.txtFirstYear.Name = "txtFirstYear"
        Me.txtFirstYear.Size = New System.Drawing.Size(39, 20)
        Me.txtFirstYear.TabIndex = 25
        Me.txtFirstYear.Text = "2008"
        '
        'chkFilterByYear
        '
        Me.chkFilterByYear.AutoSize = True
        Me.chkFilterByYear.Location = New System.Drawing.Point(398, 339)
        Me.chkFilterByYear.Name = "chkFilterByYear"
        Me.chkFilterByYear.Size = New System.Drawing.Size(194, 17)
        Me.chkFilterByYear.TabIndex = 26
        Me.chkFilterByYear.Text = "Only include items in this year range"
        Me.chkFilterByYear.UseVisualStyleBackColor = True
        '
        'chkIgnoreTweetsWithDifferentLabel
        '
        Me.chkIgnoreTweetsWithDifferentLabel.AutoSize = True
        Me.chkIgnoreTweetsWithDifferentLabel.Location = New System.Drawing.Point(398, 362)
        Me.chkIgnoreTweetsWithDifferentLabel.Name = "chkIgnoreTweetsWithDifferentLabel"
        Me.chkIgnoreTweetsWithDifferentLabel.Size = New System.Drawing.Size(259, 17)
        Me.chkIgnoreTweetsWithDifferentLabel.TabIndex = 33
        Me.chkIgnoreTweetsWithDifferentLabel.Text = "Ignore Retweets [For downloaded timeslines only]"
        Me.chkIgnoreTweetsWithDifferentLabel.UseVisualStyleBackColor = True
        '
        'txtLabelsToExtract
        '
        Me.txtLabelsToExtract.Location = New System.Drawing.Point(398, 430)
        Me.txtLabelsToExtract.Name = "txtLabelsToExtract"
        Me.txtLabelsToExtract.Size = New System.Drawing.Size(289, 20)
        Me.txtLabelsToExtract.TabIndex = 34
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(395, 388)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(264, 39)
        Me.Label5.TabIndex = 35
        Me.Label5.Text = "Label(s) of posts to extract (this includes exact queries)" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Separate multiple labels by | but avoid extra sp" & _
    "aces" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Leave blank to extract tweets from all labels"
        '
        'txtTweetersToExtract
        '
        Me.txtTweetersToExtract.Location = New System.Drawing.Point(398, 500)
        Me.txtTweetersToExtract.Name = "txtTweetersToExtract"
        Me.txtTweetersToExtract.Size = New System.Drawing.Size(289, 20)
        Me.txtTweetersToExtract.TabIndex = 36
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(395, 458)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(239, 39)
        Me.Label6.TabIndex = 37
        Me.Label6.Text = "Author name(s) of items to extract; @ are optional" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Separate multiple names by | but avoid all spaces" & _
    Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Leave blank to extract items from all authors"
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(395, 523)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(290, 26)
        Me.Label7.TabIndex = 38
        Me.Label7.Text = "Warning!" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "The above two options may slow down the conversion a lot."
        '
        'cboDataType
        '
        Me.cboDataType.FormattingEnabled = True
        Me.cboDataType.Location = New System.Drawing.Point(408, 583)
        Me.cboDataType.Name = "cboDataType"
        Me.cboDataType.Size = New System.Drawing.Size(210, 21)
        Me.cboDataType.TabIndex = 39
        '
        'cmdPatents
        '
        Me.cmdPatents.Location = New System.Drawing.Point(299, 263)
        Me.cmdPatents.Name = "cmdPatents"
        Me.cmdPatents.Size = New System.Drawing.Size(59, 39)
        Me.cmdPatents.TabIndex = 40
        Me.cmdPatents.Text = "Patent settings"
        Me.cmdPatents.UseVisualStyleBackColor = True
        '
        'cmdTwitterSettings
        '
        Me.cmdTwitterSettings.Location = New System.Drawing.Point(299, 308)
        Me.cmdTwitterSettings.Name = "cmdTwitterSettings"
        Me.cmdTwitterSettings.Size = New System.Drawing.Size(59, 39)
        Me.cmdTwitterSettings.TabIndex = 41
        Me.cmdTwitterSettings.Text = "Twitter settings"
        Me.cmdTwitterSettings.UseVisualStyleBackColor = True
        '
        'txtExtraInfoCol1
        '
        Me.txtExtraInfoCol1.Location = New System.Drawing.Point(12, 421)
        Me.txtExtraInfoCol1.Name = "txtExtraInfoCol1"
        Me.txtExtraInfoCol1.Size = New System.Drawing.Size(30, 20)
        Me.txtExtraInfoCol1.TabIndex = 43
        Me.txtExtraInfoCol1.Text = "-1"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(87, 424)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(244, 13)
        Me.Label1.TabIndex = 42
        Me.Label1.Text = "Columns with extra info to store - set to -1 to ignore"
        '
        'txtExtraInfoCol2
        '
        Me.txtExtraInfoCol2.Location = New System.Drawing.Point(48, 421)
        Me.txtExtraInfoCol2.Name = "txtExtraInfoCol2"
        Me.txtExtraInfoCol2.Size = New System.Drawing.Size(30, 20)
        Me.txtExtraInfoCol2.TabIndex = 45
        Me.txtExtraInfoCol2.Text = "-1"
        '
        'frmMozdehConversionOptions
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(727, 635)
        Me.Controls.Add(Me.txtExtraInfoCol2)
        Me.Controls.Add(Me.txtExtraInfoCol1)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.cmdTwitterSettings)
        Me.Controls.Add(Me.cmdPatents)
        Me.Controls.Add(Me.cboDataType)
        Me.Controls.Add(Me.Label7)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.txtTweetersToExtract)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.txtLabelsToExtract)
        Me.Controls.Add(Me.chkIgnoreTweetsWithDifferentLabel)
        Me.Controls.Add(Me.chkFilterByYear)
        Me.Controls.Add(Me.txtFirstYear)
        Me.Controls.Add(Me.txtLastYear)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.cmdOK)
        Me.Controls.Add(Me.chkTruncateQueriesAtFirstAmpersand)
        Me.Controls.Add(Me.gpbxFiltering)
        Me.Controls.Add(Me.txtTweetRetweetCol)
        Me.Controls.Add(Me.txtTweetNameCol)
        Me.Controls.Add(Me.txtAuthorCol)
        Me.Controls.Add(Me.txtTweetDateCol)
        Me.Controls.Add(Me.txtTweetTextCol)
        Me.Controls.Add(Me.txtTweetLabelCol)
        Me.Controls.Add(Me.lblAuthorCol)
        Me.Controls.Add(Me.lblTweetNameCol)
        Me.Controls.Add(Me.lblTitleCol)
        Me.Controls.Add(Me.lblTweetRetweetCol)
        Me.Controls.Add(Me.lblYearCol)
        Me.Controls.Add(Me.lblLabel)
        Me.Controls.Add(Me.lblFileColumnsInfo)
        Me.Name = "frmMozdehConversionOptions"
        Me.Text = "Mozdeh Conversion Options"
        Me.gpbxFiltering.ResumeLayout(False)
        Me.gpbxFiltering.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lblFileColumnsInfo As System.Windows.Forms.Label
    Friend WithEvents lblLabel As System.Windows.Forms.Label
    Friend WithEvents lblYearCol As System.Windows.Forms.Label
    Friend WithEvents lblTweetRetweetCol As System.Windows.Forms.Label
    Friend WithEvents lblTitleCol As System.Windows.Forms.Label
    Friend WithEvents lblTweetNameCol As System.Windows.Forms.Label
    Friend WithEvents lblAuthorCol As System.Windows.Forms.Label
    Friend WithEvents txtTweetLabelCol As System.Windows.Forms.TextBox
    Friend WithEvents txtTweetTextCol As System.Windows.Forms.TextBox
    Friend WithEvents txtTweetDateCol As System.Windows.Forms.TextBox
    Friend WithEvents txtAuthorCol As System.Windows.Forms.TextBox
    Friend WithEvents txtTweetNameCol As System.Windows.Forms.TextBox
    Friend WithEvents txtTweetRetweetCol As System.Windows.Forms.TextBox
    Friend WithEvents gpbxFiltering As System.Windows.Forms.GroupBox
    Friend WithEvents optFilterIdenticalTweetsFromSameTweeter As System.Windows.Forms.RadioButton
    Friend WithEvents optFilterIdenticalTweets As System.Windows.Forms.RadioButton
    Friend WithEvents chkTruncateQueriesAtFirstAmpersand As System.Windows.Forms.CheckBox
    Friend WithEvents optDontFilterTweets As System.Windows.Forms.RadioButton
    Friend WithEvents chkRemoveAtNames As System.Windows.Forms.CheckBox
    Friend WithEvents chkRemoveLinks As System.Windows.Forms.CheckBox
    Friend WithEvents chkRemoveHashtags As System.Windows.Forms.CheckBox
    Friend WithEvents cmdOK As System.Windows.Forms.Button
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents txtLastYear As System.Windows.Forms.TextBox
    Friend WithEvents txtFirstYear As System.Windows.Forms.TextBox
    Friend WithEvents chkFilterByYear As System.Windows.Forms.CheckBox
    Friend WithEvents chkIgnoreTweetsWithDifferentLabel As System.Windows.Forms.CheckBox
    Friend WithEvents txtLabelsToExtract As System.Windows.Forms.TextBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents txtTweetersToExtract As System.Windows.Forms.TextBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents Label8 As Label
    Friend WithEvents cboDataType As ComboBox
    Friend WithEvents cmdPatents As Button
    Friend WithEvents cmdTwitterSettings As Button
    Friend WithEvents txtExtraInfoCol1 As TextBox
    Friend WithEvents Label1 As Label
    Friend WithEvents txtExtraInfoCol2 As TextBox
End Class
