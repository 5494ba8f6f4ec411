<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ConvertTextToNetwork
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

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents cmdMakeNetwork As System.Windows.Forms.Button
    Friend WithEvents cmdCancel As System.Windows.Forms.Button
    Friend WithEvents txtNodeColumn As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents optDirect As System.Windows.Forms.RadioButton
    Friend WithEvents optCoOutlinks As System.Windows.Forms.RadioButton
    Friend WithEvents sfdSaveFileDialog As System.Windows.Forms.SaveFileDialog
    Friend WithEvents ofdOpenFileDialog As System.Windows.Forms.OpenFileDialog
    Friend WithEvents chkIgnore1stRow As System.Windows.Forms.CheckBox
    Friend WithEvents txtConnectionColumn As System.Windows.Forms.TextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents chkCol3IsWeights As System.Windows.Forms.CheckBox
    Friend WithEvents chkCalculateCosineSimilarityNetworks As System.Windows.Forms.CheckBox
    Friend WithEvents chkDirectLinksAreArrows As System.Windows.Forms.CheckBox

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.cmdMakeNetwork = New System.Windows.Forms.Button()
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.txtNodeColumn = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.txtConnectionColumn = New System.Windows.Forms.TextBox()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.chkDirectLinksAreArrows = New System.Windows.Forms.CheckBox()
        Me.optCoOutlinks = New System.Windows.Forms.RadioButton()
        Me.optDirect = New System.Windows.Forms.RadioButton()
        Me.sfdSaveFileDialog = New System.Windows.Forms.SaveFileDialog()
        Me.ofdOpenFileDialog = New System.Windows.Forms.OpenFileDialog()
        Me.chkIgnore1stRow = New System.Windows.Forms.CheckBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.chkCol3IsWeights = New System.Windows.Forms.CheckBox()
        Me.chkCalculateCosineSimilarityNetworks = New System.Windows.Forms.CheckBox()
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        'cmdMakeNetwork
        '
        Me.cmdMakeNetwork.Location = New System.Drawing.Point(227, 411)
        Me.cmdMakeNetwork.Name = "cmdMakeNetwork"
        Me.cmdMakeNetwork.Size = New System.Drawing.Size(96, 40)
        Me.cmdMakeNetwork.TabIndex = 0
        Me.cmdMakeNetwork.Text = "Make Network"
        '
        'cmdCancel
        '
        Me.cmdCancel.Location = New System.Drawing.Point(51, 413)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(96, 40)
        Me.cmdCancel.TabIndex = 1
        Me.cmdCancel.Text = "Cancel"
        '
        'txtNodeColumn
        '
        Me.txtNodeColumn.Location = New System.Drawing.Point(264, 56)
        Me.txtNodeColumn.Name = "txtNodeColumn"
        Me.txtNodeColumn.Size = New System.Drawing.Size(32, 20)
        Me.txtNodeColumn.TabIndex = 2
        Me.txtNodeColumn.Text = "1"
        '
        'Label1
        '
        Me.Label1.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.Label1.Location = New System.Drawing.Point(80, 56)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(176, 16)
        Me.Label1.TabIndex = 3
        Me.Label1.Text = "Column containing node names"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'Label2
        '
        Me.Label2.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.Label2.Location = New System.Drawing.Point(48, 88)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(208, 16)
        Me.Label2.TabIndex = 5
        Me.Label2.Text = "Column containing data for connections"
        Me.Label2.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'txtConnectionColumn
        '
        Me.txtConnectionColumn.Location = New System.Drawing.Point(264, 88)
        Me.txtConnectionColumn.Name = "txtConnectionColumn"
        Me.txtConnectionColumn.Size = New System.Drawing.Size(32, 20)
        Me.txtConnectionColumn.TabIndex = 4
        Me.txtConnectionColumn.Text = "2"
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.chkDirectLinksAreArrows)
        Me.GroupBox1.Controls.Add(Me.optCoOutlinks)
        Me.GroupBox1.Controls.Add(Me.optDirect)
        Me.GroupBox1.Location = New System.Drawing.Point(8, 152)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(360, 112)
        Me.GroupBox1.TabIndex = 6
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Type of connection"
        '
        'chkDirectLinksAreArrows
        '
        Me.chkDirectLinksAreArrows.Checked = True
        Me.chkDirectLinksAreArrows.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkDirectLinksAreArrows.Location = New System.Drawing.Point(64, 48)
        Me.chkDirectLinksAreArrows.Name = "chkDirectLinksAreArrows"
        Me.chkDirectLinksAreArrows.Size = New System.Drawing.Size(248, 16)
        Me.chkDirectLinksAreArrows.TabIndex = 2
        Me.chkDirectLinksAreArrows.Text = "Direct links are arrows (uncheck for edges)"
        '
        'optCoOutlinks
        '
        Me.optCoOutlinks.Location = New System.Drawing.Point(8, 80)
        Me.optCoOutlinks.Name = "optCoOutlinks"
        Me.optCoOutlinks.Size = New System.Drawing.Size(344, 24)
        Me.optCoOutlinks.TabIndex = 1
        Me.optCoOutlinks.Text = "Indirect links (2nd column same for 1st column gets connection)"
        '
        'optDirect
        '
        Me.optDirect.Checked = True
        Me.optDirect.Location = New System.Drawing.Point(8, 24)
        Me.optDirect.Name = "optDirect"
        Me.optDirect.Size = New System.Drawing.Size(312, 16)
        Me.optDirect.TabIndex = 0
        Me.optDirect.TabStop = True
        Me.optDirect.Text = "Direct links (2nd column contains names from 1st column)"
        '
        'sfdSaveFileDialog
        '
        Me.sfdSaveFileDialog.DefaultExt = "txt"
        '
        'chkIgnore1stRow
        '
        Me.chkIgnore1stRow.Checked = True
        Me.chkIgnore1stRow.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkIgnore1stRow.Location = New System.Drawing.Point(64, 128)
        Me.chkIgnore1stRow.Name = "chkIgnore1stRow"
        Me.chkIgnore1stRow.Size = New System.Drawing.Size(176, 18)
        Me.chkIgnore1stRow.TabIndex = 7
        Me.chkIgnore1stRow.Text = "Ignore 1st Row - header row"
        '
        'Label3
        '
        Me.Label3.Location = New System.Drawing.Point(8, 8)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(200, 16)
        Me.Label3.TabIndex = 8
        Me.Label3.Text = "Node column is read for list of nodes"
        '
        'Label4
        '
        Me.Label4.Location = New System.Drawing.Point(8, 32)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(336, 16)
        Me.Label4.TabIndex = 9
        Me.Label4.Text = "Node-connection links are only used if Connection is in Node list."
        '
        'chkCol3IsWeights
        '
        Me.chkCol3IsWeights.AutoSize = True
        Me.chkCol3IsWeights.Location = New System.Drawing.Point(39, 282)
        Me.chkCol3IsWeights.Name = "chkCol3IsWeights"
        Me.chkCol3IsWeights.Size = New System.Drawing.Size(187, 17)
        Me.chkCol3IsWeights.TabIndex = 12
        Me.chkCol3IsWeights.Text = "The third column contains weights"
        Me.chkCol3IsWeights.UseVisualStyleBackColor = True
        '
        'chkCalculateCosineSimilarityNetworks
        '
        Me.chkCalculateCosineSimilarityNetworks.AutoSize = True
        Me.chkCalculateCosineSimilarityNetworks.Location = New System.Drawing.Point(39, 305)
        Me.chkCalculateCosineSimilarityNetworks.Name = "chkCalculateCosineSimilarityNetworks"
        Me.chkCalculateCosineSimilarityNetworks.Size = New System.Drawing.Size(191, 17)
        Me.chkCalculateCosineSimilarityNetworks.TabIndex = 13
        Me.chkCalculateCosineSimilarityNetworks.Text = "Calculate cosine similarity networks"
        Me.chkCalculateCosineSimilarityNetworks.UseVisualStyleBackColor = True
        '
        'ConvertTextToNetwork
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(376, 485)
        Me.Controls.Add(Me.chkCalculateCosineSimilarityNetworks)
        Me.Controls.Add(Me.chkCol3IsWeights)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.chkIgnore1stRow)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.txtConnectionColumn)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.txtNodeColumn)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdMakeNetwork)
        Me.Name = "ConvertTextToNetwork"
        Me.Text = "Convert Text To Network"
        Me.GroupBox1.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
