<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMicrosoftAcademicOptions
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMicrosoftAcademicOptions))
        Me.chkGetAllPagesOfResults = New System.Windows.Forms.CheckBox()
        Me.txtMaxResultsPerPage = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.chkSaveMatchEvenIfFoundInPreviousQuery = New System.Windows.Forms.CheckBox()
        Me.chkSaveJson = New System.Windows.Forms.CheckBox()
        Me.chkFirstLineIsHeader = New System.Windows.Forms.CheckBox()
        Me.lblFileColumnsInfo = New System.Windows.Forms.Label()
        Me.lklQuerySyntaxHelp = New System.Windows.Forms.LinkLabel()
        Me.txtQueryCol = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.txtMaxPagesPerQuery = New System.Windows.Forms.TextBox()
        Me.cmdOK = New System.Windows.Forms.Button()
        Me.TextBox1 = New System.Windows.Forms.TextBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.lklAzureKey = New System.Windows.Forms.LinkLabel()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'chkGetAllPagesOfResults
        '
        Me.chkGetAllPagesOfResults.AutoSize = True
        Me.chkGetAllPagesOfResults.BackColor = System.Drawing.Color.Yellow
        Me.chkGetAllPagesOfResults.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkGetAllPagesOfResults.Location = New System.Drawing.Point(12, 187)
        Me.chkGetAllPagesOfResults.Name = "chkGetAllPagesOfResults"
        Me.chkGetAllPagesOfResults.Size = New System.Drawing.Size(543, 20)
        Me.chkGetAllPagesOfResults.TabIndex = 0
        Me.chkGetAllPagesOfResults.Text = "Get all pages of results - otherwise only the first page will be downloaded for e" &
    "ach query"
        Me.chkGetAllPagesOfResults.UseVisualStyleBackColor = False
        '
        'txtMaxResultsPerPage
        '
        Me.txtMaxResultsPerPage.Location = New System.Drawing.Point(12, 99)
        Me.txtMaxResultsPerPage.Name = "txtMaxResultsPerPage"
        Me.txtMaxResultsPerPage.Size = New System.Drawing.Size(45, 20)
        Me.txtMaxResultsPerPage.TabIndex = 1
        Me.txtMaxResultsPerPage.Text = "1000"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(63, 99)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(438, 13)
        Me.Label1.TabIndex = 2
        Me.Label1.Text = "Maximum number of papers to get per page of results (1000 is the maximum permitted" &
    " value)"
        '
        'chkSaveMatchEvenIfFoundInPreviousQuery
        '
        Me.chkSaveMatchEvenIfFoundInPreviousQuery.AutoSize = True
        Me.chkSaveMatchEvenIfFoundInPreviousQuery.Checked = True
        Me.chkSaveMatchEvenIfFoundInPreviousQuery.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkSaveMatchEvenIfFoundInPreviousQuery.Location = New System.Drawing.Point(12, 256)
        Me.chkSaveMatchEvenIfFoundInPreviousQuery.Name = "chkSaveMatchEvenIfFoundInPreviousQuery"
        Me.chkSaveMatchEvenIfFoundInPreviousQuery.Size = New System.Drawing.Size(678, 17)
        Me.chkSaveMatchEvenIfFoundInPreviousQuery.TabIndex = 3
        Me.chkSaveMatchEvenIfFoundInPreviousQuery.Text = "Save match even if found In previous query. Check this if you want to compare quer" &
    "ies rather than getting a complete overall set of results."
        Me.chkSaveMatchEvenIfFoundInPreviousQuery.UseVisualStyleBackColor = True
        '
        'chkSaveJson
        '
        Me.chkSaveJson.AutoSize = True
        Me.chkSaveJson.Checked = True
        Me.chkSaveJson.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkSaveJson.Location = New System.Drawing.Point(12, 233)
        Me.chkSaveJson.Name = "chkSaveJson"
        Me.chkSaveJson.Size = New System.Drawing.Size(410, 17)
        Me.chkSaveJson.TabIndex = 4
        Me.chkSaveJson.Text = "Save the raw Json data from Microsoft in a separate file (only for testing purpose" &
    "s)"
        Me.chkSaveJson.UseVisualStyleBackColor = True
        '
        'chkFirstLineIsHeader
        '
        Me.chkFirstLineIsHeader.AutoSize = True
        Me.chkFirstLineIsHeader.Checked = True
        Me.chkFirstLineIsHeader.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkFirstLineIsHeader.Location = New System.Drawing.Point(12, 210)
        Me.chkFirstLineIsHeader.Name = "chkFirstLineIsHeader"
        Me.chkFirstLineIsHeader.Size = New System.Drawing.Size(275, 17)
        Me.chkFirstLineIsHeader.TabIndex = 5
        Me.chkFirstLineIsHeader.Text = "Ignore the first line of the query file - it is a header line"
        Me.chkFirstLineIsHeader.UseVisualStyleBackColor = True
        '
        'lblFileColumnsInfo
        '
        Me.lblFileColumnsInfo.AutoSize = True
        Me.lblFileColumnsInfo.Location = New System.Drawing.Point(9, 542)
        Me.lblFileColumnsInfo.Name = "lblFileColumnsInfo"
        Me.lblFileColumnsInfo.Size = New System.Drawing.Size(48, 13)
        Me.lblFileColumnsInfo.TabIndex = 6
        Me.lblFileColumnsInfo.Text = "[first line]"
        '
        'lklQuerySyntaxHelp
        '
        Me.lklQuerySyntaxHelp.AutoSize = True
        Me.lklQuerySyntaxHelp.Location = New System.Drawing.Point(697, 79)
        Me.lklQuerySyntaxHelp.Name = "lklQuerySyntaxHelp"
        Me.lklQuerySyntaxHelp.Size = New System.Drawing.Size(95, 13)
        Me.lklQuerySyntaxHelp.TabIndex = 7
        Me.lklQuerySyntaxHelp.TabStop = True
        Me.lklQuerySyntaxHelp.Text = "Query Syntax Help"
        '
        'txtQueryCol
        '
        Me.txtQueryCol.Location = New System.Drawing.Point(12, 151)
        Me.txtQueryCol.Name = "txtQueryCol"
        Me.txtQueryCol.Size = New System.Drawing.Size(45, 20)
        Me.txtQueryCol.TabIndex = 8
        Me.txtQueryCol.Text = "1"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(63, 151)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(381, 13)
        Me.Label2.TabIndex = 9
        Me.Label2.Text = "Number of column containing query (1 if the query is the only thing on each line)"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Font = New System.Drawing.Font("Microsoft Sans Serif", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.Location = New System.Drawing.Point(9, 9)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(674, 36)
        Me.Label3.TabIndex = 10
        Me.Label3.Text = "The input file should be a plain text or tab delimited file of  Microsoft Academic" &
    " queries." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Each query returns batches of up to 1000 results per """ &
    "page"". Each ""page"" consumes one Azure query."
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(63, 125)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(690, 13)
        Me.Label4.TabIndex = 12
        Me.Label4.Text = "Maximum number of pages to get per query (no limit). This x the number of queries " &
    "in your file is the max. Microsoft Academic searches consumed."
        '
        'txtMaxPagesPerQuery
        '
        Me.txtMaxPagesPerQuery.Location = New System.Drawing.Point(12, 125)
        Me.txtMaxPagesPerQuery.Name = "txtMaxPagesPerQuery"
        Me.txtMaxPagesPerQuery.Size = New System.Drawing.Size(45, 20)
        Me.txtMaxPagesPerQuery.TabIndex = 11
        Me.txtMaxPagesPerQuery.Text = "100"
        '
        'cmdOK
        '
        Me.cmdOK.Location = New System.Drawing.Point(700, 287)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.Size = New System.Drawing.Size(60, 38)
        Me.cmdOK.TabIndex = 13
        Me.cmdOK.Text = "OK"
        Me.cmdOK.UseVisualStyleBackColor = True
        '
        'TextBox1
        '
        Me.TextBox1.Location = New System.Drawing.Point(12, 298)
        Me.TextBox1.Multiline = True
        Me.TextBox1.Name = "TextBox1"
        Me.TextBox1.Size = New System.Drawing.Size(516, 241)
        Me.TextBox1.TabIndex = 14
        Me.TextBox1.Text = resources.GetString("TextBox1.Text")
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label5.Location = New System.Drawing.Point(12, 282)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(266, 13)
        Me.Label5.TabIndex = 15
        Me.Label5.Text = "Examples of valid Microsoft Academic queries"
        '
        'lklAzureKey
        '
        Me.lklAzureKey.AutoSize = True
        Me.lklAzureKey.Location = New System.Drawing.Point(617, 340)
        Me.lklAzureKey.Name = "lklAzureKey"
        Me.lklAzureKey.Size = New System.Drawing.Size(204, 13)
        Me.lklAzureKey.TabIndex = 16
        Me.lklAzureKey.TabStop = True
        Me.lklAzureKey.Text = "Sign up for Microsoft Academic Azure key"
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(578, 372)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(259, 195)
        Me.Label6.TabIndex = 17
        Me.Label6.Text = resources.GetString("Label6.Text")
        '
        'frmMicrosoftAcademicOptions
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(862, 631)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.lklAzureKey)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.TextBox1)
        Me.Controls.Add(Me.cmdOK)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.txtMaxPagesPerQuery)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.txtQueryCol)
        Me.Controls.Add(Me.lklQuerySyntaxHelp)
        Me.Controls.Add(Me.lblFileColumnsInfo)
        Me.Controls.Add(Me.chkFirstLineIsHeader)
        Me.Controls.Add(Me.chkSaveJson)
        Me.Controls.Add(Me.chkSaveMatchEvenIfFoundInPreviousQuery)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.txtMaxResultsPerPage)
        Me.Controls.Add(Me.chkGetAllPagesOfResults)
        Me.Name = "frmMicrosoftAcademicOptions"
        Me.Text = "Microsoft Academic Search Options"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents chkGetAllPagesOfResults As CheckBox
    Friend WithEvents txtMaxResultsPerPage As TextBox
    Friend WithEvents Label1 As Label
    Friend WithEvents chkSaveMatchEvenIfFoundInPreviousQuery As CheckBox
    Friend WithEvents chkSaveJson As CheckBox
    Friend WithEvents chkFirstLineIsHeader As CheckBox
    Friend WithEvents lblFileColumnsInfo As Label
    Friend WithEvents lklQuerySyntaxHelp As LinkLabel
    Friend WithEvents txtQueryCol As TextBox
    Friend WithEvents Label2 As Label
    Friend WithEvents Label3 As Label
    Friend WithEvents Label4 As Label
    Friend WithEvents txtMaxPagesPerQuery As TextBox
    Friend WithEvents cmdOK As Button
    Friend WithEvents TextBox1 As TextBox
    Friend WithEvents Label5 As Label
    Friend WithEvents lklAzureKey As LinkLabel
    Friend WithEvents Label6 As Label
End Class
