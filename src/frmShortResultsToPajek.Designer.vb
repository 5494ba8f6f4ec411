<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmShortResultsToPajek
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
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents cmdOK As System.Windows.Forms.Button
    Friend WithEvents cmdCancel As System.Windows.Forms.Button
    Friend WithEvents ofdOpenFileDialog As System.Windows.Forms.OpenFileDialog

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents optScaleLog As System.Windows.Forms.RadioButton
    Friend WithEvents optScaleNone As System.Windows.Forms.RadioButton
    Friend WithEvents optScaleMax10 As System.Windows.Forms.RadioButton
    Friend WithEvents GroupBox3 As System.Windows.Forms.GroupBox
    Friend WithEvents optFormatCompact As System.Windows.Forms.RadioButton
    Friend WithEvents optFormatMatrix As System.Windows.Forms.RadioButton
    Friend WithEvents optDataHitCountEstimates As System.Windows.Forms.RadioButton
    Friend WithEvents optDataActualURLs As System.Windows.Forms.RadioButton
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmShortResultsToPajek))
        Me.Label1 = New System.Windows.Forms.Label()
        Me.cmdOK = New System.Windows.Forms.Button()
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.ofdOpenFileDialog = New System.Windows.Forms.OpenFileDialog()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.optScaleMax10 = New System.Windows.Forms.RadioButton()
        Me.optScaleNone = New System.Windows.Forms.RadioButton()
        Me.optScaleLog = New System.Windows.Forms.RadioButton()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.optDataActualURLs = New System.Windows.Forms.RadioButton()
        Me.optDataHitCountEstimates = New System.Windows.Forms.RadioButton()
        Me.GroupBox3 = New System.Windows.Forms.GroupBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.optFormatMatrix = New System.Windows.Forms.RadioButton()
        Me.optFormatCompact = New System.Windows.Forms.RadioButton()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.GroupBox1.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.GroupBox3.SuspendLayout()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(8, 8)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(512, 48)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Convert a ""short results"" file created by PelneRel for interlink or col" & _
            "link searches into a Pajek network file"
        '
        'cmdOK
        '
        Me.cmdOK.Location = New System.Drawing.Point(440, 496)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.Size = New System.Drawing.Size(80, 40)
        Me.cmdOK.TabIndex = 1
        Me.cmdOK.Text = "OK"
        '
        'cmdCancel
        '
        Me.cmdCancel.Location = New System.Drawing.Point(344, 496)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(80, 40)
        Me.cmdCancel.TabIndex = 2
        Me.cmdCancel.Text = "Cancel"
        '
        'ofdOpenFileDialog
        '
        Me.ofdOpenFileDialog.Filter = "Short results files (* short results.txt)|*.txt"
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.Label3)
        Me.GroupBox1.Controls.Add(Me.optScaleMax10)
        Me.GroupBox1.Controls.Add(Me.optScaleNone)
        Me.GroupBox1.Controls.Add(Me.optScaleLog)
        Me.GroupBox1.Location = New System.Drawing.Point(8, 56)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(520, 160)
        Me.GroupBox1.TabIndex = 3
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Scaling Numbers"
        '
        'Label3
        '
        Me.Label3.Location = New System.Drawing.Point(16, 24)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(456, 40)
        Me.Label3.TabIndex = 3
        Me.Label3.Text = resources.GetString("Label3.Text")
        '
        'optScaleMax10
        '
        Me.optScaleMax10.Checked = True
        Me.optScaleMax10.Location = New System.Drawing.Point(16, 104)
        Me.optScaleMax10.Name = "optScaleMax10"
        Me.optScaleMax10.Size = New System.Drawing.Size(432, 32)
        Me.optScaleMax10.TabIndex = 2
        Me.optScaleMax10.TabStop = True
        Me.optScaleMax10.Text = "Scale to a maximum of 10 for Pajek (standard option for creating a network) (reco" & _
            "mmended)"
        '
        'optScaleNone
        '
        Me.optScaleNone.Location = New System.Drawing.Point(16, 136)
        Me.optScaleNone.Name = "optScaleNone"
        Me.optScaleNone.Size = New System.Drawing.Size(464, 16)
        Me.optScaleNone.TabIndex = 1
        Me.optScaleNone.Text = "No scaling - use raw data (not recommended for Pajek or if there are a lot of link" & _
            "s)"
        '
        'optScaleLog
        '
        Me.optScaleLog.Location = New System.Drawing.Point(16, 80)
        Me.optScaleLog.Name = "optScaleLog"
        Me.optScaleLog.Size = New System.Drawing.Size(496, 24)
        Me.optScaleLog.TabIndex = 0
        Me.optScaleLog.Text = "Scale with logarithms (useful if the data includes some very small and some very b" & _
            "ig numbers)"
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.Label2)
        Me.GroupBox2.Controls.Add(Me.optDataActualURLs)
        Me.GroupBox2.Controls.Add(Me.optDataHitCountEstimates)
        Me.GroupBox2.Location = New System.Drawing.Point(8, 232)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(520, 120)
        Me.GroupBox2.TabIndex = 4
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Numbers to Use"
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(8, 24)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(440, 24)
        Me.Label2.TabIndex = 2
        Me.Label2.Text = "Each short results file contains two numbers for each search. Which one should be" & _
            " used for the network? "
        '
        'optDataActualURLs
        '
        Me.optDataActualURLs.Location = New System.Drawing.Point(16, 96)
        Me.optDataActualURLs.Name = "optDataActualURLs"
        Me.optDataActualURLs.Size = New System.Drawing.Size(248, 16)
        Me.optDataActualURLs.TabIndex = 1
        Me.optDataActualURLs.Text = "Actual number of URLs returned"
        '
        'optDataHitCountEstimates
        '
        Me.optDataHitCountEstimates.Checked = True
        Me.optDataHitCountEstimates.Location = New System.Drawing.Point(16, 56)
        Me.optDataHitCountEstimates.Name = "optDataHitCountEstimates"
        Me.optDataHitCountEstimates.Size = New System.Drawing.Size(360, 32)
        Me.optDataHitCountEstimates.TabIndex = 0
        Me.optDataHitCountEstimates.TabStop = True
        Me.optDataHitCountEstimates.Text = "Hit Count Estimates from initial page of results (first column in file) (recommen" & _
            "ded)"
        '
        'GroupBox3
        '
        Me.GroupBox3.Controls.Add(Me.Label4)
        Me.GroupBox3.Controls.Add(Me.optFormatMatrix)
        Me.GroupBox3.Controls.Add(Me.optFormatCompact)
        Me.GroupBox3.Location = New System.Drawing.Point(8, 360)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Size = New System.Drawing.Size(520, 128)
        Me.GroupBox3.TabIndex = 5
        Me.GroupBox3.TabStop = False
        Me.GroupBox3.Text = "File Format"
        '
        'Label4
        '
        Me.Label4.Location = New System.Drawing.Point(16, 24)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(464, 32)
        Me.Label4.TabIndex = 2
        Me.Label4.Text = "The internal structure of the network data saved can be a list or a matrix. The r" & _
            "esults are the same but list format is more efficient if there are  relatively " & _
            "few links between the sites."
        '
        'optFormatMatrix
        '
        Me.optFormatMatrix.Location = New System.Drawing.Point(16, 96)
        Me.optFormatMatrix.Name = "optFormatMatrix"
        Me.optFormatMatrix.Size = New System.Drawing.Size(368, 16)
        Me.optFormatMatrix.TabIndex = 1
        Me.optFormatMatrix.Text = "Internal matrix format - useful if a matrix is needed for other purposes"
        '
        'optFormatCompact
        '
        Me.optFormatCompact.Checked = True
        Me.optFormatCompact.Location = New System.Drawing.Point(16, 56)
        Me.optFormatCompact.Name = "optFormatCompact"
        Me.optFormatCompact.Size = New System.Drawing.Size(184, 32)
        Me.optFormatCompact.TabIndex = 0
        Me.optFormatCompact.TabStop = True
        Me.optFormatCompact.Text = "Internal list format (recommended)"
        '
        'Label5
        '
        Me.Label5.Location = New System.Drawing.Point(24, 496)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(304, 48)
        Me.Label5.TabIndex = 6
        Me.Label5.Text = "TIP: To view variable node and arrow widths in Pajek, use: Options|Mark vertices " & _
            "using| Real sizes + Options|Lines|Variable widths "
        '
        'frmShortResultsToPajek
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(536, 550)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.GroupBox3)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdOK)
        Me.Controls.Add(Me.Label1)
        Me.Name = "frmShortResultsToPajek"
        Me.Text = "Convert Short Results To A Network (Pajek)"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox3.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
End Class
