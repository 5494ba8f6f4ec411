Partial Class frmWizard
    Inherits System.Windows.Forms.Form

    Friend WithEvents optEntireURL As System.Windows.Forms.RadioButton
    Friend WithEvents optDomainAndDirectory As System.Windows.Forms.RadioButton
    Friend WithEvents lblDirectoryURLWarning As System.Windows.Forms.Label
    Friend WithEvents optCountDomainAndDirectory As System.Windows.Forms.RadioButton
    Friend WithEvents txtWindowsCogServeKey As System.Windows.Forms.TextBox
    Friend WithEvents lblCogServices As System.Windows.Forms.Label
    Friend WithEvents llblGetCognitiveKey As System.Windows.Forms.LinkLabel
    Friend WithEvents Label13 As System.Windows.Forms.Label
    Friend WithEvents chkUseGigablast As System.Windows.Forms.CheckBox
    Friend WithEvents cmdEnvAdvOptionsOK As System.Windows.Forms.Button
End Class
