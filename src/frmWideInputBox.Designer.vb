<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmWideInputBox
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
        Me.btnOK = New System.Windows.Forms.Button()
        Me.txtInput = New System.Windows.Forms.TextBox()
        Me.rtbMessage = New System.Windows.Forms.RichTextBox()
        Me.cmdEndProg = New System.Windows.Forms.Button()
        Me.cmdMinus1 = New System.Windows.Forms.Button()
        Me.cmdOne = New System.Windows.Forms.Button()
        Me.cmdTwo = New System.Windows.Forms.Button()
        Me.cmdThree = New System.Windows.Forms.Button()
        Me.cmdFour = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'btnOK
        '
        Me.btnOK.Location = New System.Drawing.Point(2542, 1158)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(162, 77)
        Me.btnOK.TabIndex = 0
        Me.btnOK.Text = "OK"
        Me.btnOK.UseVisualStyleBackColor = True
        '
        'txtInput
        '
        Me.txtInput.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtInput.Location = New System.Drawing.Point(29, 1177)
        Me.txtInput.Name = "txtInput"
        Me.txtInput.Size = New System.Drawing.Size(1549, 44)
        Me.txtInput.TabIndex = 2
        '
        'rtbMessage
        '
        Me.rtbMessage.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.rtbMessage.Location = New System.Drawing.Point(29, 12)
        Me.rtbMessage.Name = "rtbMessage"
        Me.rtbMessage.Size = New System.Drawing.Size(2675, 1140)
        Me.rtbMessage.TabIndex = 3
        Me.rtbMessage.Text = ""
        '
        'cmdEndProg
        '
        Me.cmdEndProg.Location = New System.Drawing.Point(1619, 1163)
        Me.cmdEndProg.Name = "cmdEndProg"
        Me.cmdEndProg.Size = New System.Drawing.Size(108, 77)
        Me.cmdEndProg.TabIndex = 4
        Me.cmdEndProg.Text = "End prog"
        Me.cmdEndProg.UseVisualStyleBackColor = True
        '
        'cmdMinus1
        '
        Me.cmdMinus1.Location = New System.Drawing.Point(1795, 1163)
        Me.cmdMinus1.Name = "cmdMinus1"
        Me.cmdMinus1.Size = New System.Drawing.Size(106, 77)
        Me.cmdMinus1.TabIndex = 5
        Me.cmdMinus1.Text = "-1"
        Me.cmdMinus1.UseVisualStyleBackColor = True
        '
        'cmdOne
        '
        Me.cmdOne.Location = New System.Drawing.Point(1963, 1163)
        Me.cmdOne.Name = "cmdOne"
        Me.cmdOne.Size = New System.Drawing.Size(106, 77)
        Me.cmdOne.TabIndex = 6
        Me.cmdOne.Text = "1"
        Me.cmdOne.UseVisualStyleBackColor = True
        '
        'cmdTwo
        '
        Me.cmdTwo.Location = New System.Drawing.Point(2103, 1163)
        Me.cmdTwo.Name = "cmdTwo"
        Me.cmdTwo.Size = New System.Drawing.Size(106, 77)
        Me.cmdTwo.TabIndex = 7
        Me.cmdTwo.Text = "2"
        Me.cmdTwo.UseVisualStyleBackColor = True
        '
        'cmdThree
        '
        Me.cmdThree.Location = New System.Drawing.Point(2248, 1163)
        Me.cmdThree.Name = "cmdThree"
        Me.cmdThree.Size = New System.Drawing.Size(106, 77)
        Me.cmdThree.TabIndex = 8
        Me.cmdThree.Text = "3"
        Me.cmdThree.UseVisualStyleBackColor = True
        '
        'cmdFour
        '
        Me.cmdFour.Location = New System.Drawing.Point(2387, 1163)
        Me.cmdFour.Name = "cmdFour"
        Me.cmdFour.Size = New System.Drawing.Size(106, 77)
        Me.cmdFour.TabIndex = 9
        Me.cmdFour.Text = "4"
        Me.cmdFour.UseVisualStyleBackColor = True
        '
        'frmWideInputBox
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(12.0!, 25.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(2733, 1247)
        Me.Controls.Add(Me.cmdFour)
        Me.Controls.Add(Me.cmdThree)
        Me.Controls.Add(Me.cmdTwo)
        Me.Controls.Add(Me.cmdOne)
        Me.Controls.Add(Me.cmdMinus1)
        Me.Controls.Add(Me.cmdEndProg)
        Me.Controls.Add(Me.rtbMessage)
        Me.Controls.Add(Me.txtInput)
        Me.Controls.Add(Me.btnOK)
        Me.Name = "frmWideInputBox"
        Me.Text = "zWideInputBox"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents txtInput As System.Windows.Forms.TextBox
    Friend WithEvents rtbMessage As System.Windows.Forms.RichTextBox
    Friend WithEvents cmdEndProg As System.Windows.Forms.Button
    Friend WithEvents cmdMinus1 As System.Windows.Forms.Button
    Friend WithEvents cmdOne As System.Windows.Forms.Button
    Friend WithEvents cmdTwo As System.Windows.Forms.Button
    Friend WithEvents cmdThree As System.Windows.Forms.Button
    Friend WithEvents cmdFour As System.Windows.Forms.Button
End Class
