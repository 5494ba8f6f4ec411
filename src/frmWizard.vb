' Declares the controls of a multi-step Windows Forms wizard. Its steps are panels that each pair
' a prompt label with radio-button choices and an OK button, alongside open, save and folder
' dialogs, a tooltip provider and text boxes for diagram sizes. Because the class is Partial,
' these declarations merge at compile time with any other frmWizard Partial declarations into one
' form type. Every control field is WithEvents, so methods can bind to its events through Handles
' clauses. The two strings at the end keep per-instance text across method calls.
Partial Public Class frmWizard

    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Public, so code outside the form can set or read it. It holds Nothing until a Search
    ''' instance is assigned, so any use before that meets Nothing.
    ''' </summary>
    Public fgClassicInterfaceForm As Search

#Region " Windows Form Designer generated code "

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' Friend makes these controls reachable from any code in the same assembly, not only from this
    ''' form.
    ''' </summary>
    Friend WithEvents pnlSelectReportType As System.Windows.Forms.Panel
    ''' <summary>
    ''' RadioButtons sharing one parent container are mutually exclusive, so each panel yields at
    ''' most one checked choice.
    ''' </summary>
    Friend WithEvents optCreateWIRE As System.Windows.Forms.RadioButton
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents optCreateNetworkDiagram As System.Windows.Forms.RadioButton
    Friend WithEvents optShowClassicInterface As System.Windows.Forms.RadioButton
    Friend WithEvents cmdStep1OK As System.Windows.Forms.Button
    Friend WithEvents optCreateLIRE As System.Windows.Forms.RadioButton
    Friend WithEvents Label2 As System.Windows.Forms.Label
    ''' <summary>
    ''' These dialogs have no place in the form's layout. After ShowDialog returns OK, the chosen
    ''' path is read from FileName or SelectedPath.
    ''' </summary>
    Friend WithEvents ofdOpenFile As System.Windows.Forms.OpenFileDialog
    Friend WithEvents sfdSaveFile As System.Windows.Forms.SaveFileDialog
    Friend WithEvents pnlWireTextEnter As System.Windows.Forms.Panel
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents cmdWireFileEnter As System.Windows.Forms.Button
    Friend WithEvents fbdFolderBrowser As System.Windows.Forms.FolderBrowserDialog
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents cmdDomainsURLsTitlesEnter As System.Windows.Forms.Button
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents pnlQuerySplitting As System.Windows.Forms.Panel
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents optUseLiveSearch As System.Windows.Forms.RadioButton
    Friend WithEvents optUseYahoo As System.Windows.Forms.RadioButton
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents optUseBothSearchEngines As System.Windows.Forms.RadioButton
    Friend WithEvents pnlSearchEngineChoice As System.Windows.Forms.Panel
    Friend WithEvents pnlDataType As System.Windows.Forms.Panel
    Friend WithEvents Label12 As System.Windows.Forms.Label
    Friend WithEvents optHitCountEstimates As System.Windows.Forms.RadioButton
    Friend WithEvents pnlDomainsURLsTitlesEnter As System.Windows.Forms.Panel
    Friend WithEvents cmdSearchEngineOK As System.Windows.Forms.Button
    Friend WithEvents cmdDataTypeOK As System.Windows.Forms.Button
    Friend WithEvents cmdQuerySplittingOK As System.Windows.Forms.Button
    Friend WithEvents pnlLinkSearchType As System.Windows.Forms.Panel
    Friend WithEvents Label14 As System.Windows.Forms.Label
    Friend WithEvents optTitleMentionSearches As System.Windows.Forms.RadioButton
    Friend WithEvents optURLCitationSearches As System.Windows.Forms.RadioButton
    Friend WithEvents cmdLinkSearchTypeOK As System.Windows.Forms.Button
    Friend WithEvents chkShowProfessionalAdvancedOptions As System.Windows.Forms.CheckBox
    Friend WithEvents chkShowAdvancedOptions As System.Windows.Forms.CheckBox
    ''' <summary>
    ''' A ToolTip shows help text only for controls given text through SetToolTip.
    ''' </summary>
    Friend WithEvents ttToolTipHelp As System.Windows.Forms.ToolTip
    Friend WithEvents pnlLinksOrColinks As System.Windows.Forms.Panel
    Friend WithEvents Label16 As System.Windows.Forms.Label
    Friend WithEvents optDirectLinks As System.Windows.Forms.RadioButton
    Friend WithEvents optCoInlinks As System.Windows.Forms.RadioButton
    Friend WithEvents cmdLinksOrColinks As System.Windows.Forms.Button
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents PictureBox2 As System.Windows.Forms.PictureBox
    Friend WithEvents PictureBox3 As System.Windows.Forms.PictureBox
    Friend WithEvents PictureBox4 As System.Windows.Forms.PictureBox
    Friend WithEvents lklHelpLabel As System.Windows.Forms.LinkLabel
    Friend WithEvents PictureBox5 As System.Windows.Forms.PictureBox
    Friend WithEvents optWebEnvironmentNetwork As System.Windows.Forms.RadioButton
    Friend WithEvents pnlEnvironmentOptions As System.Windows.Forms.Panel
    ''' <summary>
    ''' These TextBoxes give strings, so the node count, node size and line width must be parsed and
    ''' may be empty or non-numeric.
    ''' </summary>
    Friend WithEvents txtNodesForDiagram As System.Windows.Forms.TextBox
    Friend WithEvents lblHowManyNodes As System.Windows.Forms.Label
    Friend WithEvents Label17 As System.Windows.Forms.Label
    Friend WithEvents txtMaxNodeSize As System.Windows.Forms.TextBox
    Friend WithEvents Label18 As System.Windows.Forms.Label
    Friend WithEvents txtMaxLineWidth As System.Windows.Forms.TextBox
    Friend WithEvents Label19 As System.Windows.Forms.Label

#End Region

    ''' <summary>
    ''' A class-level Dim makes these fields Private to frmWizard. They start as Nothing, not an
    ''' empty string, until assigned.
    ''' </summary>
    Dim sgSaveNetworkFileName As String
    Dim sgMainURLForWen As String

End Class
