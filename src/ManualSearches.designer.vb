<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ManualSearches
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
        Me.cmdWebPage = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.txtURLBeforeQuery = New System.Windows.Forms.TextBox()
        Me.txtURLAfterQuery = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.txtSource = New System.Windows.Forms.TextBox()
        Me.txtTargetMain = New System.Windows.Forms.TextBox()
        Me.txtTargetList = New System.Windows.Forms.TextBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.txtIgnoreQuery = New System.Windows.Forms.TextBox()
        Me.cboSearchEngine = New System.Windows.Forms.ComboBox()
        Me.lblSearchEngine = New System.Windows.Forms.Label()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.txtTargetText = New System.Windows.Forms.TextBox()
        Me.cmdMakeSearchURLList = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'cmdWebPage
        '
        Me.cmdWebPage.Location = New System.Drawing.Point(721, 216)
        Me.cmdWebPage.Name = "cmdWebPage"
        Me.cmdWebPage.Size = New System.Drawing.Size(120, 55)
        Me.cmdWebPage.TabIndex = 0
        Me.cmdWebPage.Text = "Make Web Page"
        Me.cmdWebPage.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(63, 45)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(85, 13)
        Me.Label1.TabIndex = 1
        Me.Label1.Text = "URL up to query"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(63, 96)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(82, 13)
        Me.Label2.TabIndex = 2
        Me.Label2.Text = "URL after query"
        '
        'txtURLBeforeQuery
        '
        Me.txtURLBeforeQuery.Location = New System.Drawing.Point(175, 45)
        Me.txtURLBeforeQuery.Name = "txtURLBeforeQuery"
        Me.txtURLBeforeQuery.Size = New System.Drawing.Size(666, 20)
        Me.txtURLBeforeQuery.TabIndex = 3
        Me.txtURLBeforeQuery.Text = "http://scholar.google.co.uk/scholar?q="
        '
        'txtURLAfterQuery
        '
        Me.txtURLAfterQuery.Location = New System.Drawing.Point(175, 96)
        Me.txtURLAfterQuery.Name = "txtURLAfterQuery"
        Me.txtURLAfterQuery.Size = New System.Drawing.Size(666, 20)
        Me.txtURLAfterQuery.TabIndex = 4
        Me.txtURLAfterQuery.Text = "&hl=en&btnG=Search&as_sdt=1%2C5&as_sdtp=on"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(591, 15)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(250, 13)
        Me.Label3.TabIndex = 5
        Me.Label3.Text = "Add JavaScript For Autocount, or in browser control"
        Me.Label3.Visible = False
        '
        'txtSource
        '
        Me.txtSource.Location = New System.Drawing.Point(175, 177)
        Me.txtSource.Name = "txtSource"
        Me.txtSource.Size = New System.Drawing.Size(665, 20)
        Me.txtSource.TabIndex = 6
        '
        'txtTargetMain
        '
        Me.txtTargetMain.Location = New System.Drawing.Point(176, 216)
        Me.txtTargetMain.Name = "txtTargetMain"
        Me.txtTargetMain.Size = New System.Drawing.Size(530, 20)
        Me.txtTargetMain.TabIndex = 7
        '
        'txtTargetList
        '
        Me.txtTargetList.Location = New System.Drawing.Point(176, 251)
        Me.txtTargetList.Name = "txtTargetList"
        Me.txtTargetList.Size = New System.Drawing.Size(530, 20)
        Me.txtTargetList.TabIndex = 8
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(63, 177)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(106, 13)
        Me.Label4.TabIndex = 9
        Me.Label4.Text = "Source query text file"
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(63, 216)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(80, 13)
        Me.Label5.TabIndex = 10
        Me.Label5.Text = "Main web page"
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(63, 251)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(76, 13)
        Me.Label6.TabIndex = 11
        Me.Label6.Text = "List Web page"
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(34, 134)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(135, 13)
        Me.Label7.TabIndex = 12
        Me.Label7.Text = "Ignore all of query after text"
        '
        'txtIgnoreQuery
        '
        Me.txtIgnoreQuery.Location = New System.Drawing.Point(175, 127)
        Me.txtIgnoreQuery.Name = "txtIgnoreQuery"
        Me.txtIgnoreQuery.Size = New System.Drawing.Size(665, 20)
        Me.txtIgnoreQuery.TabIndex = 13
        Me.txtIgnoreQuery.Text = " Northwind"
        '
        'cboSearchEngine
        '
        Me.cboSearchEngine.FormattingEnabled = True
        Me.cboSearchEngine.Items.AddRange(New Object() {"Google", "Bing", "Yahoo", "Google Scholar", "Google Books", "Google Blogs", "Microsoft Academic"})
        Me.cboSearchEngine.Location = New System.Drawing.Point(175, 12)
        Me.cboSearchEngine.Name = "cboSearchEngine"
        Me.cboSearchEngine.Size = New System.Drawing.Size(406, 21)
        Me.cboSearchEngine.TabIndex = 14
        Me.cboSearchEngine.Text = "Google Scholar"
        '
        'lblSearchEngine
        '
        Me.lblSearchEngine.AutoSize = True
        Me.lblSearchEngine.Location = New System.Drawing.Point(71, 12)
        Me.lblSearchEngine.Name = "lblSearchEngine"
        Me.lblSearchEngine.Size = New System.Drawing.Size(77, 13)
        Me.lblSearchEngine.TabIndex = 15
        Me.lblSearchEngine.Text = "Search Engine"
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(63, 292)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(77, 13)
        Me.Label8.TabIndex = 17
        Me.Label8.Text = "Text file output"
        '
        'txtTargetText
        '
        Me.txtTargetText.Location = New System.Drawing.Point(176, 292)
        Me.txtTargetText.Name = "txtTargetText"
        Me.txtTargetText.Size = New System.Drawing.Size(530, 20)
        Me.txtTargetText.TabIndex = 16
        '
        'cmdMakeSearchURLList
        '
        Me.cmdMakeSearchURLList.Location = New System.Drawing.Point(719, 282)
        Me.cmdMakeSearchURLList.Name = "cmdMakeSearchURLList"
        Me.cmdMakeSearchURLList.Size = New System.Drawing.Size(121, 55)
        Me.cmdMakeSearchURLList.TabIndex = 18
        Me.cmdMakeSearchURLList.Text = "Make Search URL List for Web browser control"
        Me.cmdMakeSearchURLList.UseVisualStyleBackColor = True
        '
        'ManualSearches
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(916, 529)
        Me.Controls.Add(Me.cmdMakeSearchURLList)
        Me.Controls.Add(Me.Label8)
        Me.Controls.Add(Me.txtTargetText)
        Me.Controls.Add(Me.lblSearchEngine)
        Me.Controls.Add(Me.cboSearchEngine)
        Me.Controls.Add(Me.txtIgnoreQuery)
        Me.Controls.Add(Me.Label7)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.txtTargetList)
        Me.Controls.Add(Me.txtTargetMain)
        Me.Controls.Add(Me.txtSource)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.txtURLAfterQuery)
        Me.Controls.Add(Me.txtURLBeforeQuery)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.cmdWebPage)
        Me.Name = "ManualSearches"
        Me.Text = "Manual Searches"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents cmdWebPage As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents txtURLBeforeQuery As System.Windows.Forms.TextBox
    Friend WithEvents txtURLAfterQuery As System.Windows.Forms.TextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents txtSource As System.Windows.Forms.TextBox
    Friend WithEvents txtTargetMain As System.Windows.Forms.TextBox
    Friend WithEvents txtTargetList As System.Windows.Forms.TextBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents txtIgnoreQuery As System.Windows.Forms.TextBox
    Friend WithEvents cboSearchEngine As System.Windows.Forms.ComboBox
    Friend WithEvents lblSearchEngine As System.Windows.Forms.Label
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents txtTargetText As System.Windows.Forms.TextBox
    Friend WithEvents cmdMakeSearchURLList As System.Windows.Forms.Button
End Class
