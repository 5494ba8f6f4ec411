<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMendeleyOptionsDialog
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
      Me.components = New System.ComponentModel.Container()
      Me.cmdOK = New System.Windows.Forms.Button()
      Me.txtQueryCol = New System.Windows.Forms.TextBox()
      Me.lblQueryCol = New System.Windows.Forms.Label()
      Me.txtSourceCol = New System.Windows.Forms.TextBox()
      Me.txtYearCol = New System.Windows.Forms.TextBox()
      Me.txtDoiCol = New System.Windows.Forms.TextBox()
      Me.txtScopusCol = New System.Windows.Forms.TextBox()
      Me.txtAuthorCol = New System.Windows.Forms.TextBox()
      Me.txtTitleCol = New System.Windows.Forms.TextBox()
      Me.txtMaxResultsPerQuery = New System.Windows.Forms.TextBox()
      Me.txtPubMedCol = New System.Windows.Forms.TextBox()
      Me.lblMaxResultsPerQuery = New System.Windows.Forms.Label()
      Me.lblPubMedCol = New System.Windows.Forms.Label()
      Me.Label4 = New System.Windows.Forms.Label()
      Me.lblScopusCol = New System.Windows.Forms.Label()
      Me.lblDoiCol = New System.Windows.Forms.Label()
      Me.lblYearCol = New System.Windows.Forms.Label()
      Me.lblSourceCol = New System.Windows.Forms.Label()
      Me.lblAuthorCol = New System.Windows.Forms.Label()
      Me.lblFileColumnsInfo = New System.Windows.Forms.Label()
      Me.tttToolTip = New System.Windows.Forms.ToolTip(Me.components)
      Me.Label10 = New System.Windows.Forms.Label()
      Me.Label11 = New System.Windows.Forms.Label()
      Me.Label12 = New System.Windows.Forms.Label()
      Me.chkDoiIsISBN = New System.Windows.Forms.CheckBox()
      Me.SuspendLayout()
      '
      'cmdOK
      '
      Me.cmdOK.Location = New System.Drawing.Point(1270, 794)
      Me.cmdOK.Margin = New System.Windows.Forms.Padding(6, 6, 6, 6)
      Me.cmdOK.Name = "cmdOK"
      Me.cmdOK.Size = New System.Drawing.Size(120, 102)
      Me.cmdOK.TabIndex = 0
      Me.cmdOK.Text = "OK"
      Me.cmdOK.UseVisualStyleBackColor = True
      '
      'txtQueryCol
      '
      Me.txtQueryCol.Location = New System.Drawing.Point(52, 352)
      Me.txtQueryCol.Margin = New System.Windows.Forms.Padding(6, 6, 6, 6)
      Me.txtQueryCol.Name = "txtQueryCol"
      Me.txtQueryCol.Size = New System.Drawing.Size(116, 31)
      Me.txtQueryCol.TabIndex = 1
      Me.txtQueryCol.Text = "1"
      '
      'lblQueryCol
      '
      Me.lblQueryCol.AutoSize = True
      Me.lblQueryCol.Location = New System.Drawing.Point(184, 365)
      Me.lblQueryCol.Margin = New System.Windows.Forms.Padding(6, 0, 6, 0)
      Me.lblQueryCol.Name = "lblQueryCol"
      Me.lblQueryCol.Size = New System.Drawing.Size(660, 25)
      Me.lblQueryCol.TabIndex = 2
      Me.lblQueryCol.Text = "Query column (0 to ignore). Only use for manual Mendeley queries. "
      '
      'txtSourceCol
      '
      Me.txtSourceCol.Location = New System.Drawing.Point(52, 502)
      Me.txtSourceCol.Margin = New System.Windows.Forms.Padding(6, 6, 6, 6)
      Me.txtSourceCol.Name = "txtSourceCol"
      Me.txtSourceCol.Size = New System.Drawing.Size(116, 31)
      Me.txtSourceCol.TabIndex = 3
      Me.txtSourceCol.Text = "1"
      '
      'txtYearCol
      '
      Me.txtYearCol.Location = New System.Drawing.Point(52, 552)
      Me.txtYearCol.Margin = New System.Windows.Forms.Padding(6, 6, 6, 6)
      Me.txtYearCol.Name = "txtYearCol"
      Me.txtYearCol.Size = New System.Drawing.Size(116, 31)
      Me.txtYearCol.TabIndex = 4
      Me.txtYearCol.Text = "1"
      '
      'txtDoiCol
      '
      Me.txtDoiCol.Location = New System.Drawing.Point(52, 602)
      Me.txtDoiCol.Margin = New System.Windows.Forms.Padding(6, 6, 6, 6)
      Me.txtDoiCol.Name = "txtDoiCol"
      Me.txtDoiCol.Size = New System.Drawing.Size(116, 31)
      Me.txtDoiCol.TabIndex = 5
      Me.txtDoiCol.Text = "1"
      '
      'txtScopusCol
      '
      Me.txtScopusCol.Location = New System.Drawing.Point(52, 652)
      Me.txtScopusCol.Margin = New System.Windows.Forms.Padding(6, 6, 6, 6)
      Me.txtScopusCol.Name = "txtScopusCol"
      Me.txtScopusCol.Size = New System.Drawing.Size(116, 31)
      Me.txtScopusCol.TabIndex = 6
      Me.txtScopusCol.Text = "1"
      '
      'txtAuthorCol
      '
      Me.txtAuthorCol.Location = New System.Drawing.Point(52, 402)
      Me.txtAuthorCol.Margin = New System.Windows.Forms.Padding(6, 6, 6, 6)
      Me.txtAuthorCol.Name = "txtAuthorCol"
      Me.txtAuthorCol.Size = New System.Drawing.Size(116, 31)
      Me.txtAuthorCol.TabIndex = 7
      Me.txtAuthorCol.Text = "1"
      '
      'txtTitleCol
      '
      Me.txtTitleCol.Location = New System.Drawing.Point(52, 452)
      Me.txtTitleCol.Margin = New System.Windows.Forms.Padding(6, 6, 6, 6)
      Me.txtTitleCol.Name = "txtTitleCol"
      Me.txtTitleCol.Size = New System.Drawing.Size(116, 31)
      Me.txtTitleCol.TabIndex = 8
      Me.txtTitleCol.Text = "1"
      '
      'txtMaxResultsPerQuery
      '
      Me.txtMaxResultsPerQuery.Location = New System.Drawing.Point(52, 752)
      Me.txtMaxResultsPerQuery.Margin = New System.Windows.Forms.Padding(6, 6, 6, 6)
      Me.txtMaxResultsPerQuery.Name = "txtMaxResultsPerQuery"
      Me.txtMaxResultsPerQuery.Size = New System.Drawing.Size(116, 31)
      Me.txtMaxResultsPerQuery.TabIndex = 9
      Me.txtMaxResultsPerQuery.Text = "10"
      Me.tttToolTip.SetToolTip(Me.txtMaxResultsPerQuery, " 0 or -1 indicates to get as many as possible but this is dangerous and may crash " & _
         "the program")
      '
      'txtPubMedCol
      '
      Me.txtPubMedCol.Location = New System.Drawing.Point(52, 702)
      Me.txtPubMedCol.Margin = New System.Windows.Forms.Padding(6, 6, 6, 6)
      Me.txtPubMedCol.Name = "txtPubMedCol"
      Me.txtPubMedCol.Size = New System.Drawing.Size(116, 31)
      Me.txtPubMedCol.TabIndex = 10
      Me.txtPubMedCol.Text = "1"
      '
      'lblMaxResultsPerQuery
      '
      Me.lblMaxResultsPerQuery.AutoSize = True
      Me.lblMaxResultsPerQuery.Location = New System.Drawing.Point(184, 758)
      Me.lblMaxResultsPerQuery.Margin = New System.Windows.Forms.Padding(6, 0, 6, 0)
      Me.lblMaxResultsPerQuery.Name = "lblMaxResultsPerQuery"
      Me.lblMaxResultsPerQuery.Size = New System.Drawing.Size(601, 25)
      Me.lblMaxResultsPerQuery.TabIndex = 12
      Me.lblMaxResultsPerQuery.Text = "Max results for each query in file (min: 1, max: 5000 normally)"
      '
      'lblPubMedCol
      '
      Me.lblPubMedCol.AutoSize = True
      Me.lblPubMedCol.Location = New System.Drawing.Point(184, 715)
      Me.lblPubMedCol.Margin = New System.Windows.Forms.Padding(6, 0, 6, 0)
      Me.lblPubMedCol.Name = "lblPubMedCol"
      Me.lblPubMedCol.Size = New System.Drawing.Size(315, 25)
      Me.lblPubMedCol.TabIndex = 13
      Me.lblPubMedCol.Text = "PubMed ID column (0 to ignore)"
      '
      'Label4
      '
      Me.Label4.AutoSize = True
      Me.Label4.Location = New System.Drawing.Point(184, 465)
      Me.Label4.Margin = New System.Windows.Forms.Padding(6, 0, 6, 0)
      Me.Label4.Name = "Label4"
      Me.Label4.Size = New System.Drawing.Size(288, 25)
      Me.Label4.TabIndex = 14
      Me.Label4.Text = "Title (TI) column (0 to ignore)"
      '
      'lblScopusCol
      '
      Me.lblScopusCol.AutoSize = True
      Me.lblScopusCol.Location = New System.Drawing.Point(184, 665)
      Me.lblScopusCol.Margin = New System.Windows.Forms.Padding(6, 0, 6, 0)
      Me.lblScopusCol.Name = "lblScopusCol"
      Me.lblScopusCol.Size = New System.Drawing.Size(508, 25)
      Me.lblScopusCol.TabIndex = 15
      Me.lblScopusCol.Text = "Scopus, WoS or Dimensions ID column (0 to ignore)"
      '
      'lblDoiCol
      '
      Me.lblDoiCol.AutoSize = True
      Me.lblDoiCol.Location = New System.Drawing.Point(184, 615)
      Me.lblDoiCol.Margin = New System.Windows.Forms.Padding(6, 0, 6, 0)
      Me.lblDoiCol.Name = "lblDoiCol"
      Me.lblDoiCol.Size = New System.Drawing.Size(285, 25)
      Me.lblDoiCol.TabIndex = 16
      Me.lblDoiCol.Text = "DOI (DI) column (0 to ignore)"
      '
      'lblYearCol
      '
      Me.lblYearCol.AutoSize = True
      Me.lblYearCol.Location = New System.Drawing.Point(184, 565)
      Me.lblYearCol.Margin = New System.Windows.Forms.Padding(6, 0, 6, 0)
      Me.lblYearCol.Name = "lblYearCol"
      Me.lblYearCol.Size = New System.Drawing.Size(460, 25)
      Me.lblYearCol.TabIndex = 17
      Me.lblYearCol.Text = "Publication year (PY)/date column (0 to ignore)"
      '
      'lblSourceCol
      '
      Me.lblSourceCol.AutoSize = True
      Me.lblSourceCol.Location = New System.Drawing.Point(184, 515)
      Me.lblSourceCol.Margin = New System.Windows.Forms.Padding(6, 0, 6, 0)
      Me.lblSourceCol.Name = "lblSourceCol"
      Me.lblSourceCol.Size = New System.Drawing.Size(621, 25)
      Me.lblSourceCol.TabIndex = 18
      Me.lblSourceCol.Text = "Source (SO) journal/conference/publication column (0 to ignore)"
      '
      'lblAuthorCol
      '
      Me.lblAuthorCol.AutoSize = True
      Me.lblAuthorCol.Location = New System.Drawing.Point(184, 415)
      Me.lblAuthorCol.Margin = New System.Windows.Forms.Padding(6, 0, 6, 0)
      Me.lblAuthorCol.Name = "lblAuthorCol"
      Me.lblAuthorCol.Size = New System.Drawing.Size(321, 25)
      Me.lblAuthorCol.TabIndex = 19
      Me.lblAuthorCol.Text = "Author (AU) column (0 to ignore)"
      '
      'lblFileColumnsInfo
      '
      Me.lblFileColumnsInfo.Location = New System.Drawing.Point(46, 17)
      Me.lblFileColumnsInfo.Margin = New System.Windows.Forms.Padding(6, 0, 6, 0)
      Me.lblFileColumnsInfo.Name = "lblFileColumnsInfo"
      Me.lblFileColumnsInfo.Size = New System.Drawing.Size(1406, 275)
      Me.lblFileColumnsInfo.TabIndex = 20
      Me.lblFileColumnsInfo.Text = "[Information about columns in file"
      '
      'Label10
      '
      Me.Label10.AutoSize = True
      Me.Label10.Location = New System.Drawing.Point(266, 312)
      Me.Label10.Margin = New System.Windows.Forms.Padding(6, 0, 6, 0)
      Me.Label10.Name = "Label10"
      Me.Label10.Size = New System.Drawing.Size(488, 25)
      Me.Label10.TabIndex = 21
      Me.Label10.Text = "Tip: Quotes are ignored in searches in the v1 API."
      '
      'Label11
      '
      Me.Label11.AutoSize = True
      Me.Label11.Location = New System.Drawing.Point(762, 312)
      Me.Label11.Margin = New System.Windows.Forms.Padding(6, 0, 6, 0)
      Me.Label11.Name = "Label11"
      Me.Label11.Size = New System.Drawing.Size(651, 25)
      Me.Label11.TabIndex = 22
      Me.Label11.Text = "Tip: Do not url encode any part of a query as it will generate errors."
      '
      'Label12
      '
      Me.Label12.AutoSize = True
      Me.Label12.Location = New System.Drawing.Point(730, 415)
      Me.Label12.Margin = New System.Windows.Forms.Padding(6, 0, 6, 0)
      Me.Label12.Name = "Label12"
      Me.Label12.Size = New System.Drawing.Size(678, 75)
      Me.Label12.TabIndex = 23
      Me.Label12.Text = "Examples of valid author name formats:" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Doe, J; Roe, R; Smith-Jones, A; Brown" & _
    ", B (WoS)" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Green, C.|White, D.|Black, E.|Gray, F.|Stone, G. (Scopus)"
      '
      'chkDoiIsISBN
      '
      Me.chkDoiIsISBN.AutoSize = True
      Me.chkDoiIsISBN.Location = New System.Drawing.Point(550, 611)
      Me.chkDoiIsISBN.Name = "chkDoiIsISBN"
      Me.chkDoiIsISBN.Size = New System.Drawing.Size(663, 29)
      Me.chkDoiIsISBN.TabIndex = 24
      Me.chkDoiIsISBN.Text = "The DOI column contains ISBNs not DOIs (e.g., 9783161484100)"
      Me.chkDoiIsISBN.UseVisualStyleBackColor = True
      '
      'frmMendeleyOptionsDialog
      '
      Me.AutoScaleDimensions = New System.Drawing.SizeF(12.0!, 25.0!)
      Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
      Me.ClientSize = New System.Drawing.Size(1476, 946)
      Me.Controls.Add(Me.chkDoiIsISBN)
      Me.Controls.Add(Me.Label12)
      Me.Controls.Add(Me.Label11)
      Me.Controls.Add(Me.Label10)
      Me.Controls.Add(Me.lblFileColumnsInfo)
      Me.Controls.Add(Me.lblAuthorCol)
      Me.Controls.Add(Me.lblSourceCol)
      Me.Controls.Add(Me.lblYearCol)
      Me.Controls.Add(Me.lblDoiCol)
      Me.Controls.Add(Me.lblScopusCol)
      Me.Controls.Add(Me.Label4)
      Me.Controls.Add(Me.lblPubMedCol)
      Me.Controls.Add(Me.lblMaxResultsPerQuery)
      Me.Controls.Add(Me.txtPubMedCol)
      Me.Controls.Add(Me.txtMaxResultsPerQuery)
      Me.Controls.Add(Me.txtTitleCol)
      Me.Controls.Add(Me.txtAuthorCol)
      Me.Controls.Add(Me.txtScopusCol)
      Me.Controls.Add(Me.txtDoiCol)
      Me.Controls.Add(Me.txtYearCol)
      Me.Controls.Add(Me.txtSourceCol)
      Me.Controls.Add(Me.lblQueryCol)
      Me.Controls.Add(Me.txtQueryCol)
      Me.Controls.Add(Me.cmdOK)
      Me.Margin = New System.Windows.Forms.Padding(6, 6, 6, 6)
      Me.Name = "frmMendeleyOptionsDialog"
      Me.Text = "Input file column information"
      Me.ResumeLayout(False)
      Me.PerformLayout()

   End Sub
   Friend WithEvents cmdOK As System.Windows.Forms.Button
   Friend WithEvents txtQueryCol As System.Windows.Forms.TextBox
   Friend WithEvents lblQueryCol As System.Windows.Forms.Label
   Friend WithEvents txtSourceCol As System.Windows.Forms.TextBox
   Friend WithEvents txtYearCol As System.Windows.Forms.TextBox
   Friend WithEvents txtDoiCol As System.Windows.Forms.TextBox
   Friend WithEvents txtScopusCol As System.Windows.Forms.TextBox
   Friend WithEvents txtAuthorCol As System.Windows.Forms.TextBox
   Friend WithEvents txtTitleCol As System.Windows.Forms.TextBox
   Friend WithEvents txtMaxResultsPerQuery As System.Windows.Forms.TextBox
   Friend WithEvents txtPubMedCol As System.Windows.Forms.TextBox
   Friend WithEvents lblMaxResultsPerQuery As System.Windows.Forms.Label
   Friend WithEvents lblPubMedCol As System.Windows.Forms.Label
   Friend WithEvents Label4 As System.Windows.Forms.Label
   Friend WithEvents lblScopusCol As System.Windows.Forms.Label
   Friend WithEvents lblDoiCol As System.Windows.Forms.Label
   Friend WithEvents lblYearCol As System.Windows.Forms.Label
   Friend WithEvents lblSourceCol As System.Windows.Forms.Label
   Friend WithEvents lblAuthorCol As System.Windows.Forms.Label
   Friend WithEvents lblFileColumnsInfo As System.Windows.Forms.Label
   Friend WithEvents tttToolTip As System.Windows.Forms.ToolTip
   Friend WithEvents Label10 As System.Windows.Forms.Label
   Friend WithEvents Label11 As System.Windows.Forms.Label
   Friend WithEvents Label12 As System.Windows.Forms.Label
   Friend WithEvents chkDoiIsISBN As System.Windows.Forms.CheckBox
End Class
