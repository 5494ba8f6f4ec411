' Holds the state of a drawn network inside a Windows Forms window: a graph name and default font,
' per-node attributes (position, selection, size, colours, labels, shape, font, pinning) and
' per-arrow attributes (end points, twin, displacement, width, colour, info), each kept in its own
' array. Private fields keep the mouse press and release points, the extent of what was drawn, the
' key's bounding box and the selected arrow. The remaining fields are the form's menus, dialogs,
' tabs, scroll bars and labels, declared WithEvents so handlers can attach to them with Handles
' clauses.
Imports System.Math

Imports System.Drawing.Drawing2D


Imports System.Xml.XPath

Partial Public Class Network
    Inherits System.Windows.Forms.Form

    'Default graph settings

    Public sgGraphName As String

    ''' <summary>
    ''' Reference-type fields such as this font and the string fields start as Nothing, so reading
    ''' one before it is assigned gives Nothing rather than a default font or text.
    ''' </summary>
    Public fntgDefaultFont As Font

    ''' <summary>
    ''' Each array field here is declared without bounds, so it is Nothing until given a size with
    ''' ReDim, while each count field is an Integer that starts at 0; indexing an array before any
    ''' ReDim throws, whatever the count says.
    ''' </summary>
    Public igNodeCount As Integer
    Public igNodeX() As Integer
    Public igNodeY() As Integer
    Public bgNodeSelected() As Boolean
    Public bgShowNodeName() As Boolean
    Public bgShowNodeInfo() As Boolean
    Public fgNodeSize() As Single
    Public igNodeBorderWidth() As Integer
    Public cgNodeFill() As Color
    Public cgNodeBoundary() As Color
    Public sgNodeName() As String
    Public sgNodeInfo() As String
    Public sgNodeShape() As String
    Public fngNodeFont() As Font
    Public bgPinNode() As Boolean

    Private igInformationalNodes As Integer
    Private igKeyMinX As Integer
    Private igKeyMinY As Integer
    Private igKeyMaxX As Integer
    Private igKeyMaxY As Integer

    Public igArrowCount As Integer
    Public igArrowSource() As Integer
    Public igArrowTarget() As Integer
    Public igArrowTwin() As Integer
    Public igArrowDisplaceX() As Integer
    Public igArrowDisplaceY() As Integer
    Public fgArrowWidth() As Single
    Public cgArrowColor() As Color
    Public sgArrowInfo() As String
    Public igArrowInfoSource() As Integer
    Public igArrowInfoTarget() As Integer
    ''' <summary>
    ''' igArrowInfoCount is a counter of its own, separate from igArrowCount, so the three arrow
    ''' info arrays can hold a different number of entries from the other arrow arrays.
    ''' </summary>
    Public igArrowInfoCount As Integer

    Public sgPajekFileToLoad As String

    ''' <summary>
    ''' In VB.NET one As clause after several names gives all of them that type, so both names on
    ''' this line and on each of the next three lines are Integer.
    ''' </summary>
    Private igMouseDownX, igMouseDownY As Integer
    Private igMouseUpX, igMouseUpY As Integer
    Private igMinDrawnX, igMaxDrawnX As Integer
    Private igMinDrawnY, igMaxDrawnY As Integer

    Private igSelectedArrow As Integer
    Private bgUseTitle As Boolean

    ''' <summary>
    ''' Any method that names a WithEvents field in a Handles clause receives that control's events,
    ''' and assigning a new control to the field moves those handlers from the old object to the new
    ''' one.
    ''' </summary>
    Friend WithEvents mnuSelectAllNodesLinkingToOrFromSelectedNode2 As System.Windows.Forms.MenuItem
    Friend WithEvents mnuKamadaKawai As System.Windows.Forms.MenuItem
    Friend WithEvents mnuSizeNodesProportionalToInlinks As System.Windows.Forms.MenuItem
    Friend WithEvents mnuSizeNodesProportionalToOutlinks As System.Windows.Forms.MenuItem
    Friend WithEvents mnuSizeNodesProportionalToTotalLinks As System.Windows.Forms.MenuItem
    Friend WithEvents mnuSelectAllSmallNodes As System.Windows.Forms.MenuItem
    Friend WithEvents mnuColourNodesBySiteName As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem50 As System.Windows.Forms.MenuItem
    Friend WithEvents mnuRenameAllNodes As System.Windows.Forms.MenuItem
    Friend WithEvents mnuShortenAcademicJournalNames As System.Windows.Forms.MenuItem
    Friend WithEvents mnuDrawBoxAroundKey As System.Windows.Forms.MenuItem
    ''' <summary>
    ''' Unlike the other controls this label is Private, so only code inside Network can reach it.
    ''' </summary>
    Private WithEvents lblNodeInfo As System.Windows.Forms.Label
    Private components As System.ComponentModel.IContainer
    Friend WithEvents mnuNetwork As System.Windows.Forms.MainMenu
    Friend WithEvents mnuFile As System.Windows.Forms.MenuItem
    Friend WithEvents mnuExit As System.Windows.Forms.MenuItem
    Friend WithEvents tctlTabs As System.Windows.Forms.TabControl
    Friend WithEvents mnuSaveGraph As System.Windows.Forms.MenuItem
    Friend WithEvents mnuSaveAsPajek As System.Windows.Forms.MenuItem
    Friend WithEvents mnuNodes As System.Windows.Forms.MenuItem
    Friend WithEvents mnuDrawArrowsOnLines As System.Windows.Forms.MenuItem
    Friend WithEvents mnuHideTab As System.Windows.Forms.MenuItem
    Friend WithEvents tabInfo As System.Windows.Forms.TabPage
    Friend WithEvents lblAbout As System.Windows.Forms.Label
    Friend WithEvents MenuItem3 As System.Windows.Forms.MenuItem
    Friend WithEvents mnuLoadSmallNetwork As System.Windows.Forms.MenuItem
    Friend WithEvents ttToolTip As System.Windows.Forms.ToolTip
    Friend WithEvents cmContextMenu As ContextMenu
    Friend WithEvents cdgColor As ColorDialog
    Friend WithEvents mnuChangeColour As MenuItem
    Friend WithEvents MenuItem4 As MenuItem
    Friend WithEvents mnuChangeDefaultFont As MenuItem
    Friend WithEvents fdgFont As FontDialog
    Friend WithEvents mnuChangeNodeFont As MenuItem
    Friend WithEvents mnuLoadRandomGraph As MenuItem
    Friend WithEvents mnuUseWhiteTextBackround As MenuItem
    Friend WithEvents MenuItem5 As MenuItem
    Friend WithEvents MenuItem6 As MenuItem
    Friend WithEvents ofdOpen As OpenFileDialog
    Friend WithEvents hsbNodeSize As HScrollBar
    Friend WithEvents Label1 As Label
    Friend WithEvents mnuSetMaximumNodeWidth As MenuItem
    Friend WithEvents hsbArrowWidth As HScrollBar
    Friend WithEvents Label2 As Label
    Friend WithEvents mnuLayout As MenuItem
    Friend WithEvents mnuFruchtermanReingoldLayout As MenuItem
    Friend WithEvents mnuPrint As MenuItem
    Friend WithEvents mnuRandomLayout As MenuItem
    Friend WithEvents mnuCircular As MenuItem
    Friend WithEvents MenuItem9 As MenuItem
    Friend WithEvents mnuLoadSmallishNetwork As MenuItem
    Friend WithEvents MenuItem10 As MenuItem
End Class
