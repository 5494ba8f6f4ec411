Option Explicit On
Option Strict On

Partial Public Class Network
    Inherits System.Windows.Forms.Form

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Network))
        Me.mnuNetwork = New System.Windows.Forms.MainMenu(Me.components)
        Me.mnuFile = New System.Windows.Forms.MenuItem
        Me.mnuSaveAsPajek = New System.Windows.Forms.MenuItem
        Me.mnuSaveAsSocSciBotNetwork = New System.Windows.Forms.MenuItem
        Me.mnuSaveGraph = New System.Windows.Forms.MenuItem
        Me.MenuItem38 = New System.Windows.Forms.MenuItem
        Me.mnuExportNetworkToTextMatrix = New System.Windows.Forms.MenuItem
        Me.mnuSaveHTMLImageMap = New System.Windows.Forms.MenuItem
        Me.MenuItem27 = New System.Windows.Forms.MenuItem
        Me.mnuLoadPajekOrWebNetwork = New System.Windows.Forms.MenuItem
        Me.mnuAssumeSymmetricNetworkForArrowColours = New System.Windows.Forms.MenuItem
        Me.MenuItem3 = New System.Windows.Forms.MenuItem
        Me.mnuLoadSmallNetwork = New System.Windows.Forms.MenuItem
        Me.mnuLoadSmallishNetwork = New System.Windows.Forms.MenuItem
        Me.MenuItem10 = New System.Windows.Forms.MenuItem
        Me.mnuLoadRandomGraph = New System.Windows.Forms.MenuItem
        Me.MenuItem9 = New System.Windows.Forms.MenuItem
        Me.mnuStarGraph = New System.Windows.Forms.MenuItem
        Me.mnuLoadStarGraphExtra = New System.Windows.Forms.MenuItem
        Me.MenuItem4 = New System.Windows.Forms.MenuItem
        Me.mnuPrint = New System.Windows.Forms.MenuItem
        Me.mnuSetPrintingOffsets = New System.Windows.Forms.MenuItem
        Me.mnuChangePixelsPerInch = New System.Windows.Forms.MenuItem
        Me.MenuItem25 = New System.Windows.Forms.MenuItem
        Me.mnuExit = New System.Windows.Forms.MenuItem
        Me.mnuNodes = New System.Windows.Forms.MenuItem
        Me.mnuAddNewNode = New System.Windows.Forms.MenuItem
        Me.MenuItem37 = New System.Windows.Forms.MenuItem
        Me.mnuDrawNodeNames = New System.Windows.Forms.MenuItem
        Me.mnuNodesCanHaveDifferentSizes = New System.Windows.Forms.MenuItem
        Me.mnuShowExtraTextOnNodeClick = New System.Windows.Forms.MenuItem
        Me.mnuUseWhiteTextBackround = New System.Windows.Forms.MenuItem
        Me.MenuItem12 = New System.Windows.Forms.MenuItem
        Me.mnuNameNodesAlphabetically = New System.Windows.Forms.MenuItem
        Me.mnuChangeNodeNameColour = New System.Windows.Forms.MenuItem
        Me.mnuLabelSelectedNodesOnly = New System.Windows.Forms.MenuItem
        Me.mnuShowAllNodeNamesAndInfo = New System.Windows.Forms.MenuItem
        Me.MenuItem39 = New System.Windows.Forms.MenuItem
        Me.mnuColourAllNodesMatchingText = New System.Windows.Forms.MenuItem
        Me.mnuColourBordersOfAllNodesMatchingText = New System.Windows.Forms.MenuItem
        Me.mnuResizeBorderOfAllNodesMatchingText = New System.Windows.Forms.MenuItem
        Me.mnuColourNodesBySiteName = New System.Windows.Forms.MenuItem
        Me.MenuItem50 = New System.Windows.Forms.MenuItem
        Me.mnuMultiplyNodeWidths = New System.Windows.Forms.MenuItem
        Me.mnuSizeNodesProportionalToInlinks = New System.Windows.Forms.MenuItem
        Me.mnuSizeNodesProportionalToOutlinks = New System.Windows.Forms.MenuItem
        Me.mnuSizeNodesProportionalToTotalLinks = New System.Windows.Forms.MenuItem
        Me.MenuItem13 = New System.Windows.Forms.MenuItem
        Me.mnuAutoGetNodeNames = New System.Windows.Forms.MenuItem
        Me.MenuItem30 = New System.Windows.Forms.MenuItem
        Me.mnuGetLabelsForNodesFromWebPageTitles = New System.Windows.Forms.MenuItem
        Me.MenuItem5 = New System.Windows.Forms.MenuItem
        Me.mnuChangeDefaultFont = New System.Windows.Forms.MenuItem
        Me.mnuChangeAllNodeColours = New System.Windows.Forms.MenuItem
        Me.MenuItem6 = New System.Windows.Forms.MenuItem
        Me.mnuSetMaximumNodeWidth = New System.Windows.Forms.MenuItem
        Me.mnuHideNodes = New System.Windows.Forms.MenuItem
        Me.mnuNodeInfo = New System.Windows.Forms.MenuItem
        Me.mnuDrawNodeURLs = New System.Windows.Forms.MenuItem
        Me.MenuItem36 = New System.Windows.Forms.MenuItem
        Me.mnuChangeURLColour = New System.Windows.Forms.MenuItem
        Me.MenuItem44 = New System.Windows.Forms.MenuItem
        Me.mnuEstimateTLDsOfGenericNames = New System.Windows.Forms.MenuItem
        Me.mnuColourURLsByNameSiteOrTLD = New System.Windows.Forms.MenuItem
        Me.mnuColourURLsByTLD = New System.Windows.Forms.MenuItem
        Me.mnuReplaceURLsWithTLDs = New System.Windows.Forms.MenuItem
        Me.mnuReplaceTLDsWithCountryNames = New System.Windows.Forms.MenuItem
        Me.mnuRenameAllNodes = New System.Windows.Forms.MenuItem
        Me.mnuShortenAcademicJournalNames = New System.Windows.Forms.MenuItem
        Me.mnuArrows = New System.Windows.Forms.MenuItem
        Me.mnuAddNewArrow = New System.Windows.Forms.MenuItem
        Me.mnuRemoveArrow = New System.Windows.Forms.MenuItem
        Me.mnuRemoveSelfLinks = New System.Windows.Forms.MenuItem
        Me.mnuRemoveLinesNarrowerThanNumber = New System.Windows.Forms.MenuItem
        Me.MenuItem33 = New System.Windows.Forms.MenuItem
        Me.mnuDrawArrowsOnLines = New System.Windows.Forms.MenuItem
        Me.mnuArrowsHaveDifferentWidths = New System.Windows.Forms.MenuItem
        Me.mnuArrowsCanHaveDifferentColors = New System.Windows.Forms.MenuItem
        Me.mnuPreventArrowOverlap = New System.Windows.Forms.MenuItem
        Me.mnuShowInfoOnClickedArrows = New System.Windows.Forms.MenuItem
        Me.MenuItem17 = New System.Windows.Forms.MenuItem
        Me.mnuDivideArrowStrengthsByArrowCount = New System.Windows.Forms.MenuItem
        Me.mnuSetAllArrowStrengthsConstant = New System.Windows.Forms.MenuItem
        Me.mnuChangeArrowColour = New System.Windows.Forms.MenuItem
        Me.mnuMultiplyArrowWidths = New System.Windows.Forms.MenuItem
        Me.mnuHideArrows = New System.Windows.Forms.MenuItem
        Me.MenuItem2 = New System.Windows.Forms.MenuItem
        Me.mnuMakeSymmetricNetwork = New System.Windows.Forms.MenuItem
        Me.mnuKey = New System.Windows.Forms.MenuItem
        Me.mnuAddKey = New System.Windows.Forms.MenuItem
        Me.MenuItem34 = New System.Windows.Forms.MenuItem
        Me.mnuRemoveKey = New System.Windows.Forms.MenuItem
        Me.mnuMoveKey = New System.Windows.Forms.MenuItem
        Me.mnuChangeKeyNodeWidths = New System.Windows.Forms.MenuItem
        Me.mnuDrawBoxAroundKey = New System.Windows.Forms.MenuItem
        Me.mnuArrangeKeyInTwoColumns = New System.Windows.Forms.MenuItem
        Me.mnuAlignKeyElementsToFirstNodeX = New System.Windows.Forms.MenuItem
        Me.MenuItem40 = New System.Windows.Forms.MenuItem
        Me.mnuAddNewKeyEntry = New System.Windows.Forms.MenuItem
        Me.mnuEditKeyEntry = New System.Windows.Forms.MenuItem
        Me.MenuItem7 = New System.Windows.Forms.MenuItem
        Me.mnuKeyReplaceTLDsWithNames = New System.Windows.Forms.MenuItem
        Me.mnuLayout = New System.Windows.Forms.MenuItem
        Me.mnuFruchtermanReingoldLayout = New System.Windows.Forms.MenuItem
        Me.mnuKamadaKawai = New System.Windows.Forms.MenuItem
        Me.mnuFRDisconnectedNodesInCorner = New System.Windows.Forms.MenuItem
        Me.mnuPutNetworkInCircle = New System.Windows.Forms.MenuItem
        Me.mnuFruchtermanReingoldLayoutSelectedNodesOnly = New System.Windows.Forms.MenuItem
        Me.mnuFruchtermanReingoldLayoutMoveParentsOnly = New System.Windows.Forms.MenuItem
        Me.mnuHideChildNodeNameAndInfo = New System.Windows.Forms.MenuItem
        Me.mnuFRShowEachIteration = New System.Windows.Forms.MenuItem
        Me.MenuItem41 = New System.Windows.Forms.MenuItem
        Me.mnuFRVerbose = New System.Windows.Forms.MenuItem
        Me.MenuItem45 = New System.Windows.Forms.MenuItem
        Me.mnuRandomLayout = New System.Windows.Forms.MenuItem
        Me.mnuCircular = New System.Windows.Forms.MenuItem
        Me.mnuPutUnconnectedNodesInCorners = New System.Windows.Forms.MenuItem
        Me.MenuItem8 = New System.Windows.Forms.MenuItem
        Me.mnuMoveNetworkToTopLeftCorner = New System.Windows.Forms.MenuItem
        Me.mnuStretchNetworkToFillScreen = New System.Windows.Forms.MenuItem
        Me.mnuShowScreenAndNetworkDimensions2 = New System.Windows.Forms.MenuItem
        Me.MenuItem43 = New System.Windows.Forms.MenuItem
        Me.mnuShrinkLinesConnectingOthewiseIsolatedNodes = New System.Windows.Forms.MenuItem
        Me.mnuArrangeChildNodesEquallyAroundParentNodes = New System.Windows.Forms.MenuItem
        Me.MenuItem11 = New System.Windows.Forms.MenuItem
        Me.mnuHideTab = New System.Windows.Forms.MenuItem
        Me.mnuEdit = New System.Windows.Forms.MenuItem
        Me.mnuAddTitle = New System.Windows.Forms.MenuItem
        Me.MenuItem19 = New System.Windows.Forms.MenuItem
        Me.mnuSelectNodesMatchingText = New System.Windows.Forms.MenuItem
        Me.mnuSelectNodesMatchingLinesInFile = New System.Windows.Forms.MenuItem
        Me.mnuSelectAllNodesOfAColour = New System.Windows.Forms.MenuItem
        Me.mnuSelectNodesConnectedToOneOther = New System.Windows.Forms.MenuItem
        Me.mnuSelectUnselectedNodes = New System.Windows.Forms.MenuItem
        Me.mnuSelectAllParentNodesAndRandomNodeFromNodePairs = New System.Windows.Forms.MenuItem
        Me.mnuSelectParentNodes = New System.Windows.Forms.MenuItem
        Me.mnuSelectChildNodes = New System.Windows.Forms.MenuItem
        Me.mnuSelectAllDisconnectedNodes = New System.Windows.Forms.MenuItem
        Me.mnuSelectAllSmallNodes = New System.Windows.Forms.MenuItem
        Me.mnuSelectAllNodes = New System.Windows.Forms.MenuItem
        Me.mnuSelectNoNodes = New System.Windows.Forms.MenuItem
        Me.MenuItem48 = New System.Windows.Forms.MenuItem
        Me.mnuDeleteSelectedNodes2 = New System.Windows.Forms.MenuItem
        Me.mnuDeleteUnselectedNodes2 = New System.Windows.Forms.MenuItem
        Me.mnuSelectAllNodesLinkingToOrFromSelectedNode2 = New System.Windows.Forms.MenuItem
        Me.MenuItem22 = New System.Windows.Forms.MenuItem
        Me.mnuMergeAllSameColourNodes = New System.Windows.Forms.MenuItem
        Me.MenuItem32 = New System.Windows.Forms.MenuItem
        Me.mnuDeleteWholeNetwork = New System.Windows.Forms.MenuItem
        Me.mnuDeletePopularSearchEnginesStats = New System.Windows.Forms.MenuItem
        Me.mnuDeletePopularBlogsSocialNetworks = New System.Windows.Forms.MenuItem
        Me.mnuDeleteNewsSites = New System.Windows.Forms.MenuItem
        Me.mnuNamePopularSites = New System.Windows.Forms.MenuItem
        Me.mnuAllGraphTidying = New System.Windows.Forms.MenuItem
        Me.MenuItem46 = New System.Windows.Forms.MenuItem
        Me.mnuListNodesConnectedToOneNodeInFile = New System.Windows.Forms.MenuItem
        Me.mnuPartition = New System.Windows.Forms.MenuItem
        Me.mnuNewmanFullPartition = New System.Windows.Forms.MenuItem
        Me.mnuNewman2 = New System.Windows.Forms.MenuItem
        Me.mnuNewman4 = New System.Windows.Forms.MenuItem
        Me.mnuNewman8 = New System.Windows.Forms.MenuItem
        Me.mnuNewmanN = New System.Windows.Forms.MenuItem
        Me.mnuNewmanMax = New System.Windows.Forms.MenuItem
        Me.MenuItem24 = New System.Windows.Forms.MenuItem
        Me.mnuNewmanThreshold = New System.Windows.Forms.MenuItem
        Me.mnuColourNodesToOptimiseModularityOfNetwork = New System.Windows.Forms.MenuItem
        Me.MenuItem21 = New System.Windows.Forms.MenuItem
        Me.mnuColourConnectedNodesUndirected = New System.Windows.Forms.MenuItem
        Me.mnuColourDirectedComponents = New System.Windows.Forms.MenuItem
        Me.mnuColourBowTieModel = New System.Windows.Forms.MenuItem
        Me.MenuItem20 = New System.Windows.Forms.MenuItem
        Me.mnuLoadPajekPartition = New System.Windows.Forms.MenuItem
        Me.mnuStats = New System.Windows.Forms.MenuItem
        Me.mnuCalculateCentralitiesForLoadedNetwork = New System.Windows.Forms.MenuItem
        Me.MenuItem26 = New System.Windows.Forms.MenuItem
        Me.mnuCalculateCentralitiesForNetworkFromFile = New System.Windows.Forms.MenuItem
        Me.mnuCalculateCentralitiesForNetworksInFolder = New System.Windows.Forms.MenuItem
        Me.MenuItem31 = New System.Windows.Forms.MenuItem
        Me.mnuCalculateNetworkStatsForAllNetworksInFolder = New System.Windows.Forms.MenuItem
        Me.mnuCountArrowsWithinAndBetweenGroups = New System.Windows.Forms.MenuItem
        Me.mnuListTextForTwoNodes = New System.Windows.Forms.MenuItem
        Me.MenuItem42 = New System.Windows.Forms.MenuItem
        Me.mnuCalculateNetworkStress = New System.Windows.Forms.MenuItem
        Me.mnuCalculateMinimumNetworkStress = New System.Windows.Forms.MenuItem
        Me.mnuCalculateNetworkModularity = New System.Windows.Forms.MenuItem
        Me.mnuHelp = New System.Windows.Forms.MenuItem
        Me.mnuHelpQuick = New System.Windows.Forms.MenuItem
        Me.mnuOnlineHelpManual = New System.Windows.Forms.MenuItem
        Me.mnuHelpAbout = New System.Windows.Forms.MenuItem
        Me.tctlTabs = New System.Windows.Forms.TabControl
        Me.tabInfo = New System.Windows.Forms.TabPage
        Me.txtNodeInfoBox = New System.Windows.Forms.TextBox
        Me.lblNodeID = New System.Windows.Forms.Label
        Me.cmdChangeNodeProperties = New System.Windows.Forms.Button
        Me.txtNodeName = New System.Windows.Forms.TextBox
        Me.txtNodeURL = New System.Windows.Forms.TextBox
        Me.optStretchNodes = New System.Windows.Forms.RadioButton
        Me.optMoveNodes = New System.Windows.Forms.RadioButton
        Me.txtPixelsToMove = New System.Windows.Forms.TextBox
        Me.cmdDown = New System.Windows.Forms.Button
        Me.cmdLeft = New System.Windows.Forms.Button
        Me.cmdRight = New System.Windows.Forms.Button
        Me.cmdUp = New System.Windows.Forms.Button
        Me.lblLastAction = New System.Windows.Forms.Label
        Me.Label6 = New System.Windows.Forms.Label
        Me.hsbVerticalMargin = New System.Windows.Forms.HScrollBar
        Me.Label5 = New System.Windows.Forms.Label
        Me.hsbHorizontalMargin = New System.Windows.Forms.HScrollBar
        Me.Label2 = New System.Windows.Forms.Label
        Me.hsbArrowWidth = New System.Windows.Forms.HScrollBar
        Me.Label1 = New System.Windows.Forms.Label
        Me.hsbNodeSize = New System.Windows.Forms.HScrollBar
        Me.lblAbout = New System.Windows.Forms.Label
        Me.tabFruchtermanReingold = New System.Windows.Forms.TabPage
        Me.lblDistApart = New System.Windows.Forms.Label
        Me.chkUseArrowWidthsInFR = New System.Windows.Forms.CheckBox
        Me.txtFRvalue = New System.Windows.Forms.TextBox
        Me.Label7 = New System.Windows.Forms.Label
        Me.Label4 = New System.Windows.Forms.Label
        Me.hsbKModifier = New System.Windows.Forms.HScrollBar
        Me.Label3 = New System.Windows.Forms.Label
        Me.cdgColor = New System.Windows.Forms.ColorDialog
        Me.sfdSave = New System.Windows.Forms.SaveFileDialog
        Me.ttToolTip = New System.Windows.Forms.ToolTip(Me.components)
        Me.cmContextMenu = New System.Windows.Forms.ContextMenu
        Me.mnuChangeColour = New System.Windows.Forms.MenuItem
        Me.mnuChangeBorderColours = New System.Windows.Forms.MenuItem
        Me.mnuChangeNodeShape = New System.Windows.Forms.MenuItem
        Me.mnuChangeSizesOfSelectedNodes = New System.Windows.Forms.MenuItem
        Me.mnuChangeBorderWidthOfSelectedNodes = New System.Windows.Forms.MenuItem
        Me.mnuChangeNodeFont = New System.Windows.Forms.MenuItem
        Me.mnuRenameNode = New System.Windows.Forms.MenuItem
        Me.mnuGetNodeNameFromHomePage = New System.Windows.Forms.MenuItem
        Me.MenuItem28 = New System.Windows.Forms.MenuItem
        Me.mnuArrowChangeColour = New System.Windows.Forms.MenuItem
        Me.MenuItem35 = New System.Windows.Forms.MenuItem
        Me.mnuSetXCoord = New System.Windows.Forms.MenuItem
        Me.mnuSetNewYCoordSelectedNodes = New System.Windows.Forms.MenuItem
        Me.mnuMoveAllSelectedNodes = New System.Windows.Forms.MenuItem
        Me.mnuStretchSelectedNodes = New System.Windows.Forms.MenuItem
        Me.mnuChangeWidthOfArrowsBetweenSelectedNodes = New System.Windows.Forms.MenuItem
        Me.MenuItem14 = New System.Windows.Forms.MenuItem
        Me.mnuPinNode = New System.Windows.Forms.MenuItem
        Me.mnuUnpinNodes = New System.Windows.Forms.MenuItem
        Me.MenuItem16 = New System.Windows.Forms.MenuItem
        Me.mnuDeleteSelectedNodes = New System.Windows.Forms.MenuItem
        Me.mnuDeleteUnselectedNodes = New System.Windows.Forms.MenuItem
        Me.mnuMergeSelectedNodes = New System.Windows.Forms.MenuItem
        Me.MenuItem15 = New System.Windows.Forms.MenuItem
        Me.mnuSelectCommunityOfSelectedNode = New System.Windows.Forms.MenuItem
        Me.mnuSelectCommunityOfSelectedNodeSymmetric = New System.Windows.Forms.MenuItem
        Me.mnuSelectAllReachableNodes = New System.Windows.Forms.MenuItem
        Me.mnuSelectAllNodesLinkingToOrFromSelectedNode = New System.Windows.Forms.MenuItem
        Me.mnuSelectAllNodesWithSameColourAsSelectedNode = New System.Windows.Forms.MenuItem
        Me.MenuItem18 = New System.Windows.Forms.MenuItem
        Me.mnuVisitWebPageOfOneSelectedNode = New System.Windows.Forms.MenuItem
        Me.MenuItem23 = New System.Windows.Forms.MenuItem
        Me.mnuDownloadSelectedNode = New System.Windows.Forms.MenuItem
        Me.mnuDownloadSelectedNodes = New System.Windows.Forms.MenuItem
        Me.MenuItem1 = New System.Windows.Forms.MenuItem
        Me.mnuHideSelectedNodeNames = New System.Windows.Forms.MenuItem
        Me.mnuShowSelectedNodeNames = New System.Windows.Forms.MenuItem
        Me.mnuHideSelectedNodeURLs = New System.Windows.Forms.MenuItem
        Me.mnuShowSelectedNodeURLs = New System.Windows.Forms.MenuItem
        Me.MenuItem47 = New System.Windows.Forms.MenuItem
        Me.MenuItem49 = New System.Windows.Forms.MenuItem
        Me.fdgFont = New System.Windows.Forms.FontDialog
        Me.ofdOpen = New System.Windows.Forms.OpenFileDialog
        Me.Label8 = New System.Windows.Forms.Label
        Me.prgProgress = New System.Windows.Forms.ProgressBar
        Me.stbStatusBar = New System.Windows.Forms.StatusBar
        Me.sbpPanelMouseXY = New System.Windows.Forms.StatusBarPanel
        Me.sbpPrintDimensions = New System.Windows.Forms.StatusBarPanel
        Me.sbpInfo = New System.Windows.Forms.StatusBarPanel
        Me.txtNodeInfo = New System.Windows.Forms.TextBox
        Me.pdgPrint = New System.Windows.Forms.PrintDialog
        Me.prdPrintDocument = New System.Drawing.Printing.PrintDocument
        Me.fbdFolders = New System.Windows.Forms.FolderBrowserDialog
        Me.tctlTabs.SuspendLayout()
        Me.tabInfo.SuspendLayout()
        Me.tabFruchtermanReingold.SuspendLayout()
        CType(Me.sbpPanelMouseXY, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.sbpPrintDimensions, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.sbpInfo, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'mnuNetwork
        '
        Me.mnuNetwork.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mnuFile, Me.mnuNodes, Me.mnuNodeInfo, Me.mnuArrows, Me.mnuKey, Me.mnuLayout, Me.mnuEdit, Me.mnuPartition, Me.mnuStats, Me.mnuHelp})
        '
        'mnuFile
        '
        Me.mnuFile.Index = 0
        Me.mnuFile.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mnuSaveAsPajek, Me.mnuSaveAsSocSciBotNetwork, Me.mnuSaveGraph, Me.MenuItem38, Me.mnuExportNetworkToTextMatrix, Me.mnuSaveHTMLImageMap, Me.MenuItem27, Me.mnuLoadPajekOrWebNetwork, Me.mnuAssumeSymmetricNetworkForArrowColours, Me.MenuItem3, Me.MenuItem4, Me.mnuPrint, Me.mnuSetPrintingOffsets, Me.mnuChangePixelsPerInch, Me.MenuItem25, Me.mnuExit})
        Me.mnuFile.Text = "File"
        '
        'mnuSaveAsPajek
        '
        Me.mnuSaveAsPajek.Index = 0
        Me.mnuSaveAsPajek.Text = "Save As"
        '
        'mnuSaveAsSocSciBotNetwork
        '
        Me.mnuSaveAsSocSciBotNetwork.Index = 1
        Me.mnuSaveAsSocSciBotNetwork.Text = "Save as Web Network file"
        Me.mnuSaveAsSocSciBotNetwork.Visible = False
        '
        'mnuSaveGraph
        '
        Me.mnuSaveGraph.Enabled = False
        Me.mnuSaveGraph.Index = 2
        Me.mnuSaveGraph.Text = "Save Graph"
        '
        'MenuItem38
        '
        Me.MenuItem38.Index = 3
        Me.MenuItem38.Text = "-"
        '
        'mnuExportNetworkToTextMatrix
        '
        Me.mnuExportNetworkToTextMatrix.Index = 4
        Me.mnuExportNetworkToTextMatrix.Text = "Export to Matrix"
        '
        'mnuSaveHTMLImageMap
        '
        Me.mnuSaveHTMLImageMap.Index = 5
        Me.mnuSaveHTMLImageMap.Text = "Export to HTML ImageMap - Make picture network.jpg at screen size"
        '
        'MenuItem27
        '
        Me.MenuItem27.Index = 6
        Me.MenuItem27.Text = "-"
        '
        'mnuLoadPajekOrWebNetwork
        '
        Me.mnuLoadPajekOrWebNetwork.Index = 7
        Me.mnuLoadPajekOrWebNetwork.Text = "Load (Pajek Graph or Web Network From File)"
        '
        'mnuAssumeSymmetricNetworkForArrowColours
        '
        Me.mnuAssumeSymmetricNetworkForArrowColours.Checked = True
        Me.mnuAssumeSymmetricNetworkForArrowColours.Index = 8
        Me.mnuAssumeSymmetricNetworkForArrowColours.Text = "When loading networks, assume symmetric for arrow colours"
        '
        'MenuItem3
        '
        Me.MenuItem3.Index = 9
        Me.MenuItem3.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mnuLoadSmallNetwork, Me.mnuLoadSmallishNetwork, Me.MenuItem10, Me.mnuLoadRandomGraph, Me.MenuItem9, Me.mnuStarGraph, Me.mnuLoadStarGraphExtra})
        Me.MenuItem3.Text = "Load Test Data"
        '
        'mnuLoadSmallNetwork
        '
        Me.mnuLoadSmallNetwork.Index = 0
        Me.mnuLoadSmallNetwork.Text = "Small Test Network"
        '
        'mnuLoadSmallishNetwork
        '
        Me.mnuLoadSmallishNetwork.Index = 1
        Me.mnuLoadSmallishNetwork.Text = "Smallish Network"
        '
        'MenuItem10
        '
        Me.MenuItem10.Index = 2
        Me.MenuItem10.Text = "-"
        '
        'mnuLoadRandomGraph
        '
        Me.mnuLoadRandomGraph.Index = 3
        Me.mnuLoadRandomGraph.Text = "Random Graph"
        '
        'MenuItem9
        '
        Me.MenuItem9.Index = 4
        Me.MenuItem9.Text = "-"
        '
        'mnuStarGraph
        '
        Me.mnuStarGraph.Index = 5
        Me.mnuStarGraph.Text = "Star graph"
        '
        'mnuLoadStarGraphExtra
        '
        Me.mnuLoadStarGraphExtra.Index = 6
        Me.mnuLoadStarGraphExtra.Text = "Star graph extra"
        '
        'MenuItem4
        '
        Me.MenuItem4.Index = 10
        Me.MenuItem4.Text = "-"
        '
        'mnuPrint
        '
        Me.mnuPrint.Index = 11
        Me.mnuPrint.Text = "Print (status bar has print dimensions; use printer driver Advanced tab to set pa" & _
            "per dimensions)"
        '
        'mnuSetPrintingOffsets
        '
        Me.mnuSetPrintingOffsets.Index = 12
        Me.mnuSetPrintingOffsets.Text = "Set printing offsets"
        '
        'mnuChangePixelsPerInch
        '
        Me.mnuChangePixelsPerInch.Index = 13
        Me.mnuChangePixelsPerInch.Text = "Change number of pixels per inch printing dimensions information"
        '
        'MenuItem25
        '
        Me.MenuItem25.Index = 14
        Me.MenuItem25.Text = "-"
        '
        'mnuExit
        '
        Me.mnuExit.Index = 15
        Me.mnuExit.Text = "Exit"
        '
        'mnuNodes
        '
        Me.mnuNodes.Index = 1
        Me.mnuNodes.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mnuAddNewNode, Me.MenuItem37, Me.mnuDrawNodeNames, Me.mnuNodesCanHaveDifferentSizes, Me.mnuShowExtraTextOnNodeClick, Me.mnuUseWhiteTextBackround, Me.MenuItem12, Me.mnuNameNodesAlphabetically, Me.mnuChangeNodeNameColour, Me.mnuLabelSelectedNodesOnly, Me.mnuShowAllNodeNamesAndInfo, Me.MenuItem39, Me.mnuColourAllNodesMatchingText, Me.mnuColourBordersOfAllNodesMatchingText, Me.mnuResizeBorderOfAllNodesMatchingText, Me.mnuColourNodesBySiteName, Me.MenuItem50, Me.mnuMultiplyNodeWidths, Me.mnuSizeNodesProportionalToInlinks, Me.mnuSizeNodesProportionalToOutlinks, Me.mnuSizeNodesProportionalToTotalLinks, Me.MenuItem13, Me.mnuAutoGetNodeNames, Me.MenuItem30, Me.mnuGetLabelsForNodesFromWebPageTitles, Me.MenuItem5, Me.mnuChangeDefaultFont, Me.mnuChangeAllNodeColours, Me.MenuItem6, Me.mnuSetMaximumNodeWidth, Me.mnuHideNodes})
        Me.mnuNodes.Text = "Nodes"
        '
        'mnuAddNewNode
        '
        Me.mnuAddNewNode.Index = 0
        Me.mnuAddNewNode.Text = "Add New Node"
        '
        'MenuItem37
        '
        Me.MenuItem37.Index = 1
        Me.MenuItem37.Text = "-"
        '
        'mnuDrawNodeNames
        '
        Me.mnuDrawNodeNames.Checked = True
        Me.mnuDrawNodeNames.Index = 2
        Me.mnuDrawNodeNames.Text = "Draw Node Names"
        '
        'mnuNodesCanHaveDifferentSizes
        '
        Me.mnuNodesCanHaveDifferentSizes.Checked = True
        Me.mnuNodesCanHaveDifferentSizes.Index = 3
        Me.mnuNodesCanHaveDifferentSizes.Text = "Nodes can have different sizes"
        '
        'mnuShowExtraTextOnNodeClick
        '
        Me.mnuShowExtraTextOnNodeClick.Checked = True
        Me.mnuShowExtraTextOnNodeClick.Index = 4
        Me.mnuShowExtraTextOnNodeClick.Text = "Show extra text about arrows, if available, when clicking nodes"
        '
        'mnuUseWhiteTextBackround
        '
        Me.mnuUseWhiteTextBackround.Index = 5
        Me.mnuUseWhiteTextBackround.Text = "Use White Text Backround for labels"
        '
        'MenuItem12
        '
        Me.MenuItem12.Index = 6
        Me.MenuItem12.Text = "-"
        '
        'mnuNameNodesAlphabetically
        '
        Me.mnuNameNodesAlphabetically.Index = 7
        Me.mnuNameNodesAlphabetically.Text = "Name all nodes alphabetically (for anonymity)"
        '
        'mnuChangeNodeNameColour
        '
        Me.mnuChangeNodeNameColour.Index = 8
        Me.mnuChangeNodeNameColour.Text = "Change default node name colour"
        '
        'mnuLabelSelectedNodesOnly
        '
        Me.mnuLabelSelectedNodesOnly.Index = 9
        Me.mnuLabelSelectedNodesOnly.Text = "Draw selected node labels only"
        '
        'mnuShowAllNodeNamesAndInfo
        '
        Me.mnuShowAllNodeNamesAndInfo.Index = 10
        Me.mnuShowAllNodeNamesAndInfo.Text = "Show all node names and info"
        '
        'MenuItem39
        '
        Me.MenuItem39.Index = 11
        Me.MenuItem39.Text = "-"
        '
        'mnuColourAllNodesMatchingText
        '
        Me.mnuColourAllNodesMatchingText.Index = 12
        Me.mnuColourAllNodesMatchingText.Text = "Colour nodes with descriptions matching text (e.g. web site domain name)"
        '
        'mnuColourBordersOfAllNodesMatchingText
        '
        Me.mnuColourBordersOfAllNodesMatchingText.Index = 13
        Me.mnuColourBordersOfAllNodesMatchingText.Text = "Colour borders of nodes with descriptions matching text (e.g. web site domain nam" & _
            "e)"
        '
        'mnuResizeBorderOfAllNodesMatchingText
        '
        Me.mnuResizeBorderOfAllNodesMatchingText.Index = 14
        Me.mnuResizeBorderOfAllNodesMatchingText.Text = "Resize borders of nodes wth descriptions matching text (e.g. web site domain name" & _
            ")"
        '
        'mnuColourNodesBySiteName
        '
        Me.mnuColourNodesBySiteName.Index = 15
        Me.mnuColourNodesBySiteName.Text = "Colour nodes automatically by site name"
        '
        'MenuItem50
        '
        Me.MenuItem50.Index = 16
        Me.MenuItem50.Text = "-"
        '
        'mnuMultiplyNodeWidths
        '
        Me.mnuMultiplyNodeWidths.Index = 17
        Me.mnuMultiplyNodeWidths.Text = "Multiply all node sizes by a constant"
        '
        'mnuSizeNodesProportionalToInlinks
        '
        Me.mnuSizeNodesProportionalToInlinks.Index = 18
        Me.mnuSizeNodesProportionalToInlinks.Text = "Size nodes proportional to inlinks"
        '
        'mnuSizeNodesProportionalToOutlinks
        '
        Me.mnuSizeNodesProportionalToOutlinks.Index = 19
        Me.mnuSizeNodesProportionalToOutlinks.Text = "Size nodes proportional to outlinks"
        '
        'mnuSizeNodesProportionalToTotalLinks
        '
        Me.mnuSizeNodesProportionalToTotalLinks.Index = 20
        Me.mnuSizeNodesProportionalToTotalLinks.Text = "Size nodes proportional to inlinks + outlinks"
        '
        'MenuItem13
        '
        Me.MenuItem13.Index = 21
        Me.MenuItem13.Text = "-"
        '
        'mnuAutoGetNodeNames
        '
        Me.mnuAutoGetNodeNames.Index = 22
        Me.mnuAutoGetNodeNames.Text = "Automatically get names for web pages without stored names when network initialy " & _
            "loaded"
        '
        'MenuItem30
        '
        Me.MenuItem30.Index = 23
        Me.MenuItem30.Text = "-"
        '
        'mnuGetLabelsForNodesFromWebPageTitles
        '
        Me.mnuGetLabelsForNodesFromWebPageTitles.Index = 24
        Me.mnuGetLabelsForNodesFromWebPageTitles.Text = "Get names now for all nodes from web page titles (Unnamed nodes only)"
        '
        'MenuItem5
        '
        Me.MenuItem5.Index = 25
        Me.MenuItem5.Text = "-"
        '
        'mnuChangeDefaultFont
        '
        Me.mnuChangeDefaultFont.Index = 26
        Me.mnuChangeDefaultFont.Text = "Change the Default Font (not saved with Network)"
        '
        'mnuChangeAllNodeColours
        '
        Me.mnuChangeAllNodeColours.Index = 27
        Me.mnuChangeAllNodeColours.Text = "Change All Node Colours"
        '
        'MenuItem6
        '
        Me.MenuItem6.Index = 28
        Me.MenuItem6.Text = "-"
        '
        'mnuSetMaximumNodeWidth
        '
        Me.mnuSetMaximumNodeWidth.Index = 29
        Me.mnuSetMaximumNodeWidth.Text = "Set Maximum Node Width"
        '
        'mnuHideNodes
        '
        Me.mnuHideNodes.Index = 30
        Me.mnuHideNodes.Text = "Hide Nodes"
        '
        'mnuNodeInfo
        '
        Me.mnuNodeInfo.Index = 2
        Me.mnuNodeInfo.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mnuDrawNodeURLs, Me.MenuItem36, Me.mnuChangeURLColour, Me.MenuItem44, Me.mnuEstimateTLDsOfGenericNames, Me.mnuColourURLsByNameSiteOrTLD, Me.mnuColourURLsByTLD, Me.mnuReplaceURLsWithTLDs, Me.mnuReplaceTLDsWithCountryNames, Me.mnuRenameAllNodes, Me.mnuShortenAcademicJournalNames})
        Me.mnuNodeInfo.Text = "Node Info"
        '
        'mnuDrawNodeURLs
        '
        Me.mnuDrawNodeURLs.Checked = True
        Me.mnuDrawNodeURLs.Index = 0
        Me.mnuDrawNodeURLs.Text = "Draw Node Info/URL"
        '
        'MenuItem36
        '
        Me.MenuItem36.Index = 1
        Me.MenuItem36.Text = "-"
        '
        'mnuChangeURLColour
        '
        Me.mnuChangeURLColour.Index = 2
        Me.mnuChangeURLColour.Text = "Change default Info/URL colour"
        '
        'MenuItem44
        '
        Me.MenuItem44.Index = 3
        Me.MenuItem44.Text = "-"
        '
        'mnuEstimateTLDsOfGenericNames
        '
        Me.mnuEstimateTLDsOfGenericNames.Index = 4
        Me.mnuEstimateTLDsOfGenericNames.Text = "Estimate TLDs of Generic URLs by string matching for geographic names"
        '
        'mnuColourURLsByNameSiteOrTLD
        '
        Me.mnuColourURLsByNameSiteOrTLD.Index = 5
        Me.mnuColourURLsByNameSiteOrTLD.Text = "Colour Nodes by Domain Name, Site, STLD or TLD"
        '
        'mnuColourURLsByTLD
        '
        Me.mnuColourURLsByTLD.Index = 6
        Me.mnuColourURLsByTLD.Text = "Colour Nodes By URL TLD"
        Me.mnuColourURLsByTLD.Visible = False
        '
        'mnuReplaceURLsWithTLDs
        '
        Me.mnuReplaceURLsWithTLDs.Index = 7
        Me.mnuReplaceURLsWithTLDs.Text = "Replace URLs with  by Domain Name, Site, STLD or TLD"
        '
        'mnuReplaceTLDsWithCountryNames
        '
        Me.mnuReplaceTLDsWithCountryNames.Index = 8
        Me.mnuReplaceTLDsWithCountryNames.Text = "Replace TLDs with Country names (when known)"
        '
        'mnuRenameAllNodes
        '
        Me.mnuRenameAllNodes.Index = 9
        Me.mnuRenameAllNodes.Text = "Rename all nodes with find/replace"
        '
        'mnuShortenAcademicJournalNames
        '
        Me.mnuShortenAcademicJournalNames.Index = 10
        Me.mnuShortenAcademicJournalNames.Text = "Rename all node names to abbreviate and shorten academic journal names"
        '
        'mnuArrows
        '
        Me.mnuArrows.Index = 3
        Me.mnuArrows.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mnuAddNewArrow, Me.mnuRemoveArrow, Me.mnuRemoveSelfLinks, Me.mnuRemoveLinesNarrowerThanNumber, Me.MenuItem33, Me.mnuDrawArrowsOnLines, Me.mnuArrowsHaveDifferentWidths, Me.mnuArrowsCanHaveDifferentColors, Me.mnuPreventArrowOverlap, Me.mnuShowInfoOnClickedArrows, Me.MenuItem17, Me.mnuDivideArrowStrengthsByArrowCount, Me.mnuSetAllArrowStrengthsConstant, Me.mnuChangeArrowColour, Me.mnuMultiplyArrowWidths, Me.mnuHideArrows, Me.MenuItem2, Me.mnuMakeSymmetricNetwork})
        Me.mnuArrows.Text = "Arrows"
        '
        'mnuAddNewArrow
        '
        Me.mnuAddNewArrow.Index = 0
        Me.mnuAddNewArrow.Text = "Add new arrow"
        '
        'mnuRemoveArrow
        '
        Me.mnuRemoveArrow.Index = 1
        Me.mnuRemoveArrow.Text = "Delete arrow"
        '
        'mnuRemoveSelfLinks
        '
        Me.mnuRemoveSelfLinks.Index = 2
        Me.mnuRemoveSelfLinks.Text = "Delete arrows with source = target (i.e., loops or self-links)"
        '
        'mnuRemoveLinesNarrowerThanNumber
        '
        Me.mnuRemoveLinesNarrowerThanNumber.Index = 3
        Me.mnuRemoveLinesNarrowerThanNumber.Text = "Delete arrows thinner than number"
        '
        'MenuItem33
        '
        Me.MenuItem33.Index = 4
        Me.MenuItem33.Text = "-"
        '
        'mnuDrawArrowsOnLines
        '
        Me.mnuDrawArrowsOnLines.Checked = True
        Me.mnuDrawArrowsOnLines.Index = 5
        Me.mnuDrawArrowsOnLines.Text = "Draw arrows on lines"
        '
        'mnuArrowsHaveDifferentWidths
        '
        Me.mnuArrowsHaveDifferentWidths.Checked = True
        Me.mnuArrowsHaveDifferentWidths.Index = 6
        Me.mnuArrowsHaveDifferentWidths.Text = "Arrows can have different widths"
        '
        'mnuArrowsCanHaveDifferentColors
        '
        Me.mnuArrowsCanHaveDifferentColors.Checked = True
        Me.mnuArrowsCanHaveDifferentColors.Index = 7
        Me.mnuArrowsCanHaveDifferentColors.Text = "Arrows can have different colors"
        '
        'mnuPreventArrowOverlap
        '
        Me.mnuPreventArrowOverlap.Index = 8
        Me.mnuPreventArrowOverlap.Text = "Displace arrows so they do not overlap"
        '
        'mnuShowInfoOnClickedArrows
        '
        Me.mnuShowInfoOnClickedArrows.Index = 9
        Me.mnuShowInfoOnClickedArrows.Text = "Show Info On Clicked Arrows"
        '
        'MenuItem17
        '
        Me.MenuItem17.Index = 10
        Me.MenuItem17.Text = "-"
        '
        'mnuDivideArrowStrengthsByArrowCount
        '
        Me.mnuDivideArrowStrengthsByArrowCount.Index = 11
        Me.mnuDivideArrowStrengthsByArrowCount.Text = "Normalise arrows: Divide all arrow strengths by the number of arrows from the sou" & _
            "rce node"
        '
        'mnuSetAllArrowStrengthsConstant
        '
        Me.mnuSetAllArrowStrengthsConstant.Index = 12
        Me.mnuSetAllArrowStrengthsConstant.Text = "Set all arrow strengths to constant"
        '
        'mnuChangeArrowColour
        '
        Me.mnuChangeArrowColour.Index = 13
        Me.mnuChangeArrowColour.Text = "Change the default arrow colour"
        '
        'mnuMultiplyArrowWidths
        '
        Me.mnuMultiplyArrowWidths.Index = 14
        Me.mnuMultiplyArrowWidths.Text = "Multiply all arrow widths by a constant"
        '
        'mnuHideArrows
        '
        Me.mnuHideArrows.Index = 15
        Me.mnuHideArrows.Text = "Hide arrows"
        '
        'MenuItem2
        '
        Me.MenuItem2.Index = 16
        Me.MenuItem2.Text = "-"
        '
        'mnuMakeSymmetricNetwork
        '
        Me.mnuMakeSymmetricNetwork.Index = 17
        Me.mnuMakeSymmetricNetwork.Text = "Make symmetric network (by adding arrows in opposite direction to all exisiting a" & _
            "rrows)"
        '
        'mnuKey
        '
        Me.mnuKey.Index = 4
        Me.mnuKey.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mnuAddKey, Me.MenuItem34, Me.mnuRemoveKey, Me.mnuMoveKey, Me.mnuChangeKeyNodeWidths, Me.mnuDrawBoxAroundKey, Me.mnuArrangeKeyInTwoColumns, Me.mnuAlignKeyElementsToFirstNodeX, Me.MenuItem40, Me.mnuAddNewKeyEntry, Me.mnuEditKeyEntry, Me.MenuItem7, Me.mnuKeyReplaceTLDsWithNames})
        Me.mnuKey.Text = "Key"
        '
        'mnuAddKey
        '
        Me.mnuAddKey.Index = 0
        Me.mnuAddKey.Text = "Add Key"
        '
        'MenuItem34
        '
        Me.MenuItem34.Index = 1
        Me.MenuItem34.Text = "-"
        '
        'mnuRemoveKey
        '
        Me.mnuRemoveKey.Index = 2
        Me.mnuRemoveKey.Text = "Remove Key"
        '
        'mnuMoveKey
        '
        Me.mnuMoveKey.Index = 3
        Me.mnuMoveKey.Text = "Move Key"
        '
        'mnuChangeKeyNodeWidths
        '
        Me.mnuChangeKeyNodeWidths.Index = 4
        Me.mnuChangeKeyNodeWidths.Text = "Change Key Node Widths"
        '
        'mnuDrawBoxAroundKey
        '
        Me.mnuDrawBoxAroundKey.Checked = True
        Me.mnuDrawBoxAroundKey.Index = 5
        Me.mnuDrawBoxAroundKey.Text = "Draw Box Around Key"
        '
        'mnuArrangeKeyInTwoColumns
        '
        Me.mnuArrangeKeyInTwoColumns.Index = 6
        Me.mnuArrangeKeyInTwoColumns.Text = "Arrange Key in n columns"
        '
        'mnuAlignKeyElementsToFirstNodeX
        '
        Me.mnuAlignKeyElementsToFirstNodeX.Index = 7
        Me.mnuAlignKeyElementsToFirstNodeX.Text = "Align Key Elements to First Node X Value"
        '
        'MenuItem40
        '
        Me.MenuItem40.Index = 8
        Me.MenuItem40.Text = "-"
        '
        'mnuAddNewKeyEntry
        '
        Me.mnuAddNewKeyEntry.Index = 9
        Me.mnuAddNewKeyEntry.Text = "Add New Key Entry"
        '
        'mnuEditKeyEntry
        '
        Me.mnuEditKeyEntry.Index = 10
        Me.mnuEditKeyEntry.Text = "Edit Key Entry"
        '
        'MenuItem7
        '
        Me.MenuItem7.Index = 11
        Me.MenuItem7.Text = "-"
        '
        'mnuKeyReplaceTLDsWithNames
        '
        Me.mnuKeyReplaceTLDsWithNames.Index = 12
        Me.mnuKeyReplaceTLDsWithNames.Text = "Replace TLDs with country names in Key"
        '
        'mnuLayout
        '
        Me.mnuLayout.Index = 5
        Me.mnuLayout.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mnuFruchtermanReingoldLayout, Me.mnuKamadaKawai, Me.mnuFRDisconnectedNodesInCorner, Me.mnuPutNetworkInCircle, Me.mnuFruchtermanReingoldLayoutSelectedNodesOnly, Me.mnuFruchtermanReingoldLayoutMoveParentsOnly, Me.mnuHideChildNodeNameAndInfo, Me.mnuFRShowEachIteration, Me.MenuItem41, Me.mnuFRVerbose, Me.MenuItem45, Me.mnuRandomLayout, Me.mnuCircular, Me.mnuPutUnconnectedNodesInCorners, Me.MenuItem8, Me.mnuMoveNetworkToTopLeftCorner, Me.mnuStretchNetworkToFillScreen, Me.mnuShowScreenAndNetworkDimensions2, Me.MenuItem43, Me.mnuShrinkLinesConnectingOthewiseIsolatedNodes, Me.mnuArrangeChildNodesEquallyAroundParentNodes, Me.MenuItem11, Me.mnuHideTab})
        Me.mnuLayout.Text = "Layout"
        '
        'mnuFruchtermanReingoldLayout
        '
        Me.mnuFruchtermanReingoldLayout.Index = 0
        Me.mnuFruchtermanReingoldLayout.Text = "Automatic - Fruchterman Reingold algorithm [see F-R tab for extra options]"
        '
        'mnuKamadaKawai
        '
        Me.mnuKamadaKawai.Index = 1
        Me.mnuKamadaKawai.Text = "Automatic - Kamada Kawai algorithm"
        '
        'mnuFRDisconnectedNodesInCorner
        '
        Me.mnuFRDisconnectedNodesInCorner.Checked = True
        Me.mnuFRDisconnectedNodesInCorner.Index = 2
        Me.mnuFRDisconnectedNodesInCorner.Text = " - put disconnected nodes in corners"
        '
        'mnuPutNetworkInCircle
        '
        Me.mnuPutNetworkInCircle.Checked = True
        Me.mnuPutNetworkInCircle.Index = 3
        Me.mnuPutNetworkInCircle.Text = "- Put network in circle [rather than filling the whole screen rectangle]"
        '
        'mnuFruchtermanReingoldLayoutSelectedNodesOnly
        '
        Me.mnuFruchtermanReingoldLayoutSelectedNodesOnly.Index = 4
        Me.mnuFruchtermanReingoldLayoutSelectedNodesOnly.Text = " - only re-arrange selected nodes"
        '
        'mnuFruchtermanReingoldLayoutMoveParentsOnly
        '
        Me.mnuFruchtermanReingoldLayoutMoveParentsOnly.Index = 5
        Me.mnuFruchtermanReingoldLayoutMoveParentsOnly.Text = "- use parent/child variant (main nodes are arranged, child nodes cluster around m" & _
            "ain nodes)"
        '
        'mnuHideChildNodeNameAndInfo
        '
        Me.mnuHideChildNodeNameAndInfo.Index = 6
        Me.mnuHideChildNodeNameAndInfo.Text = "- hide child node name and info"
        '
        'mnuFRShowEachIteration
        '
        Me.mnuFRShowEachIteration.Index = 7
        Me.mnuFRShowEachIteration.Text = "- show each iteration"
        '
        'MenuItem41
        '
        Me.MenuItem41.Index = 8
        Me.MenuItem41.Text = "-"
        '
        'mnuFRVerbose
        '
        Me.mnuFRVerbose.Index = 9
        Me.mnuFRVerbose.Text = "Comment on all stages beyond the basic Fruchterman Reingold algorithm"
        '
        'MenuItem45
        '
        Me.MenuItem45.Index = 10
        Me.MenuItem45.Text = "-"
        '
        'mnuRandomLayout
        '
        Me.mnuRandomLayout.Index = 11
        Me.mnuRandomLayout.Text = "Random"
        '
        'mnuCircular
        '
        Me.mnuCircular.Index = 12
        Me.mnuCircular.Text = "Circular"
        '
        'mnuPutUnconnectedNodesInCorners
        '
        Me.mnuPutUnconnectedNodesInCorners.Index = 13
        Me.mnuPutUnconnectedNodesInCorners.Text = "Put disconnected Nodes In Corners"
        '
        'MenuItem8
        '
        Me.MenuItem8.Index = 14
        Me.MenuItem8.Text = "-"
        '
        'mnuMoveNetworkToTopLeftCorner
        '
        Me.mnuMoveNetworkToTopLeftCorner.Index = 15
        Me.mnuMoveNetworkToTopLeftCorner.Text = "Move Network To Top Left Corner (ignores margins)"
        '
        'mnuStretchNetworkToFillScreen
        '
        Me.mnuStretchNetworkToFillScreen.Index = 16
        Me.mnuStretchNetworkToFillScreen.Text = "Stretch Network To Fill Screen (ignores margins)"
        '
        'mnuShowScreenAndNetworkDimensions2
        '
        Me.mnuShowScreenAndNetworkDimensions2.Index = 17
        Me.mnuShowScreenAndNetworkDimensions2.Text = "Show Screen and Network Dimensions 2"
        Me.mnuShowScreenAndNetworkDimensions2.Visible = False
        '
        'MenuItem43
        '
        Me.MenuItem43.Index = 18
        Me.MenuItem43.Text = "-"
        '
        'mnuShrinkLinesConnectingOthewiseIsolatedNodes
        '
        Me.mnuShrinkLinesConnectingOthewiseIsolatedNodes.Index = 19
        Me.mnuShrinkLinesConnectingOthewiseIsolatedNodes.Text = "Shrink lines connecting otherwise isolated nodes"
        '
        'mnuArrangeChildNodesEquallyAroundParentNodes
        '
        Me.mnuArrangeChildNodesEquallyAroundParentNodes.Index = 20
        Me.mnuArrangeChildNodesEquallyAroundParentNodes.Text = "Arrange child nodes equally around parent nodes"
        '
        'MenuItem11
        '
        Me.MenuItem11.Index = 21
        Me.MenuItem11.Text = "-"
        '
        'mnuHideTab
        '
        Me.mnuHideTab.Index = 22
        Me.mnuHideTab.Text = "Hide Tab"
        '
        'mnuEdit
        '
        Me.mnuEdit.Index = 6
        Me.mnuEdit.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mnuAddTitle, Me.MenuItem19, Me.mnuSelectNodesMatchingText, Me.mnuSelectNodesMatchingLinesInFile, Me.mnuSelectAllNodesOfAColour, Me.mnuSelectNodesConnectedToOneOther, Me.mnuSelectUnselectedNodes, Me.mnuSelectAllParentNodesAndRandomNodeFromNodePairs, Me.mnuSelectParentNodes, Me.mnuSelectChildNodes, Me.mnuSelectAllDisconnectedNodes, Me.mnuSelectAllSmallNodes, Me.mnuSelectAllNodes, Me.mnuSelectNoNodes, Me.MenuItem48, Me.mnuDeleteSelectedNodes2, Me.mnuDeleteUnselectedNodes2, Me.mnuSelectAllNodesLinkingToOrFromSelectedNode2, Me.MenuItem22, Me.mnuMergeAllSameColourNodes, Me.MenuItem32, Me.mnuDeleteWholeNetwork, Me.mnuDeletePopularSearchEnginesStats, Me.mnuDeletePopularBlogsSocialNetworks, Me.mnuDeleteNewsSites, Me.mnuNamePopularSites, Me.mnuAllGraphTidying, Me.MenuItem46, Me.mnuListNodesConnectedToOneNodeInFile})
        Me.mnuEdit.Text = "Edit"
        '
        'mnuAddTitle
        '
        Me.mnuAddTitle.Index = 0
        Me.mnuAddTitle.Text = "Add Title"
        '
        'MenuItem19
        '
        Me.MenuItem19.Index = 1
        Me.MenuItem19.Text = "-"
        '
        'mnuSelectNodesMatchingText
        '
        Me.mnuSelectNodesMatchingText.Index = 2
        Me.mnuSelectNodesMatchingText.Text = "Select All Nodes With Descriptions Matching Text"
        '
        'mnuSelectNodesMatchingLinesInFile
        '
        Me.mnuSelectNodesMatchingLinesInFile.Index = 3
        Me.mnuSelectNodesMatchingLinesInFile.Text = "Select All Nodes With Descriptions Matching Any Line in File"
        '
        'mnuSelectAllNodesOfAColour
        '
        Me.mnuSelectAllNodesOfAColour.Index = 4
        Me.mnuSelectAllNodesOfAColour.Text = "Select All Nodes of a Given Colour"
        '
        'mnuSelectNodesConnectedToOneOther
        '
        Me.mnuSelectNodesConnectedToOneOther.Index = 5
        Me.mnuSelectNodesConnectedToOneOther.Text = "Select all nodes connected to exactly one other node"
        '
        'mnuSelectUnselectedNodes
        '
        Me.mnuSelectUnselectedNodes.Index = 6
        Me.mnuSelectUnselectedNodes.Text = "Select unselected nodes"
        '
        'mnuSelectAllParentNodesAndRandomNodeFromNodePairs
        '
        Me.mnuSelectAllParentNodesAndRandomNodeFromNodePairs.Index = 7
        Me.mnuSelectAllParentNodesAndRandomNodeFromNodePairs.Text = "Select all parent nodes and random node from node pairs"
        '
        'mnuSelectParentNodes
        '
        Me.mnuSelectParentNodes.Index = 8
        Me.mnuSelectParentNodes.Text = "Select all parent nodes"
        '
        'mnuSelectChildNodes
        '
        Me.mnuSelectChildNodes.Index = 9
        Me.mnuSelectChildNodes.Text = "Select all child nodes"
        '
        'mnuSelectAllDisconnectedNodes
        '
        Me.mnuSelectAllDisconnectedNodes.Index = 10
        Me.mnuSelectAllDisconnectedNodes.Text = "Select all disconnected nodes"
        '
        'mnuSelectAllSmallNodes
        '
        Me.mnuSelectAllSmallNodes.Index = 11
        Me.mnuSelectAllSmallNodes.Text = "Select all nodes smaller than a given value"
        '
        'mnuSelectAllNodes
        '
        Me.mnuSelectAllNodes.Index = 12
        Me.mnuSelectAllNodes.Text = "Select all nodes"
        '
        'mnuSelectNoNodes
        '
        Me.mnuSelectNoNodes.Index = 13
        Me.mnuSelectNoNodes.Text = "Unselect all nodes"
        '
        'MenuItem48
        '
        Me.MenuItem48.Index = 14
        Me.MenuItem48.Text = "-"
        '
        'mnuDeleteSelectedNodes2
        '
        Me.mnuDeleteSelectedNodes2.Index = 15
        Me.mnuDeleteSelectedNodes2.Text = "Delete selected nodes"
        '
        'mnuDeleteUnselectedNodes2
        '
        Me.mnuDeleteUnselectedNodes2.Index = 16
        Me.mnuDeleteUnselectedNodes2.Text = "Delete unselected nodes"
        '
        'mnuSelectAllNodesLinkingToOrFromSelectedNode2
        '
        Me.mnuSelectAllNodesLinkingToOrFromSelectedNode2.Index = 17
        Me.mnuSelectAllNodesLinkingToOrFromSelectedNode2.Text = "Select all nodes that selected node links to or that link to the selected node"
        '
        'MenuItem22
        '
        Me.MenuItem22.Index = 18
        Me.MenuItem22.Text = "-"
        '
        'mnuMergeAllSameColourNodes
        '
        Me.mnuMergeAllSameColourNodes.Index = 19
        Me.mnuMergeAllSameColourNodes.Text = "Merge all groups of nodes with the same colour and border colour [adds arrow widt" & _
            "hs]"
        '
        'MenuItem32
        '
        Me.MenuItem32.Index = 20
        Me.MenuItem32.Text = "-"
        '
        'mnuDeleteWholeNetwork
        '
        Me.mnuDeleteWholeNetwork.Index = 21
        Me.mnuDeleteWholeNetwork.Text = "Delete whole network"
        '
        'mnuDeletePopularSearchEnginesStats
        '
        Me.mnuDeletePopularSearchEnginesStats.Index = 22
        Me.mnuDeletePopularSearchEnginesStats.Text = "Delete recognised search engines, stats sites"
        '
        'mnuDeletePopularBlogsSocialNetworks
        '
        Me.mnuDeletePopularBlogsSocialNetworks.Index = 23
        Me.mnuDeletePopularBlogsSocialNetworks.Text = "Delete popular blog social network sites"
        '
        'mnuDeleteNewsSites
        '
        Me.mnuDeleteNewsSites.Index = 24
        Me.mnuDeleteNewsSites.Text = "Delete popular news sites"
        '
        'mnuNamePopularSites
        '
        Me.mnuNamePopularSites.Index = 25
        Me.mnuNamePopularSites.Text = "Name popular sites"
        '
        'mnuAllGraphTidying
        '
        Me.mnuAllGraphTidying.Index = 26
        Me.mnuAllGraphTidying.Text = "All of the above in this section"
        '
        'MenuItem46
        '
        Me.MenuItem46.Index = 27
        Me.MenuItem46.Text = "-"
        '
        'mnuListNodesConnectedToOneNodeInFile
        '
        Me.mnuListNodesConnectedToOneNodeInFile.Index = 28
        Me.mnuListNodesConnectedToOneNodeInFile.Text = "[Offline] Make new network from nodes connected to selected node in file"
        '
        'mnuPartition
        '
        Me.mnuPartition.Index = 7
        Me.mnuPartition.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mnuNewmanFullPartition, Me.mnuColourNodesToOptimiseModularityOfNetwork, Me.MenuItem21, Me.mnuColourConnectedNodesUndirected, Me.mnuColourDirectedComponents, Me.mnuColourBowTieModel, Me.MenuItem20, Me.mnuLoadPajekPartition})
        Me.mnuPartition.Text = "Partition"
        '
        'mnuNewmanFullPartition
        '
        Me.mnuNewmanFullPartition.Index = 0
        Me.mnuNewmanFullPartition.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mnuNewman2, Me.mnuNewman4, Me.mnuNewman8, Me.mnuNewmanN, Me.mnuNewmanMax, Me.MenuItem24, Me.mnuNewmanThreshold})
        Me.mnuNewmanFullPartition.Text = "Colour nodes by community (Newman 2006 community identification algorithm) -Slow " & _
            "for >50 nodes! Only for Sparse networks!"
        '
        'mnuNewman2
        '
        Me.mnuNewman2.Index = 0
        Me.mnuNewman2.Text = "2 communities"
        '
        'mnuNewman4
        '
        Me.mnuNewman4.Index = 1
        Me.mnuNewman4.Text = "4 or less communities"
        '
        'mnuNewman8
        '
        Me.mnuNewman8.Index = 2
        Me.mnuNewman8.Text = "8 or less communities"
        '
        'mnuNewmanN
        '
        Me.mnuNewmanN.Index = 3
        Me.mnuNewmanN.Text = "n or less communities"
        '
        'mnuNewmanMax
        '
        Me.mnuNewmanMax.Index = 4
        Me.mnuNewmanMax.Text = "As many communities as possible"
        '
        'MenuItem24
        '
        Me.MenuItem24.Index = 5
        Me.MenuItem24.Text = "-"
        '
        'mnuNewmanThreshold
        '
        Me.mnuNewmanThreshold.Index = 6
        Me.mnuNewmanThreshold.Text = "As many communities as possible, but setting threshold for community formation [" & _
            "may crash!]"
        '
        'mnuColourNodesToOptimiseModularityOfNetwork
        '
        Me.mnuColourNodesToOptimiseModularityOfNetwork.Index = 1
        Me.mnuColourNodesToOptimiseModularityOfNetwork.Text = "Colour Nodes to Optimise Modularity of Network (from the paper: ""Fast unfolding of" & _
            " communities in large networks"")"
        '
        'MenuItem21
        '
        Me.MenuItem21.Index = 2
        Me.MenuItem21.Text = "-"
        '
        'mnuColourConnectedNodesUndirected
        '
        Me.mnuColourConnectedNodesUndirected.Enabled = False
        Me.mnuColourConnectedNodesUndirected.Index = 3
        Me.mnuColourConnectedNodesUndirected.Text = "Colour Connected Nodes the Same (i.e. components of symmetric/undirected graph)"
        '
        'mnuColourDirectedComponents
        '
        Me.mnuColourDirectedComponents.Enabled = False
        Me.mnuColourDirectedComponents.Index = 4
        Me.mnuColourDirectedComponents.Text = "Colour Directed Components the Same"
        '
        'mnuColourBowTieModel
        '
        Me.mnuColourBowTieModel.Enabled = False
        Me.mnuColourBowTieModel.Index = 5
        Me.mnuColourBowTieModel.Text = "Colour Broder Bow-Tie Model"
        '
        'MenuItem20
        '
        Me.MenuItem20.Index = 6
        Me.MenuItem20.Text = "-"
        '
        'mnuLoadPajekPartition
        '
        Me.mnuLoadPajekPartition.Index = 7
        Me.mnuLoadPajekPartition.Text = "Load Pajek Partition file for Current Network (Nodes automatically coloured by pa" & _
            "rtition)"
        '
        'mnuStats
        '
        Me.mnuStats.Index = 8
        Me.mnuStats.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mnuCalculateCentralitiesForLoadedNetwork, Me.MenuItem26, Me.mnuCalculateCentralitiesForNetworkFromFile, Me.mnuCalculateCentralitiesForNetworksInFolder, Me.MenuItem31, Me.mnuCalculateNetworkStatsForAllNetworksInFolder, Me.mnuCountArrowsWithinAndBetweenGroups, Me.mnuListTextForTwoNodes, Me.MenuItem42, Me.mnuCalculateNetworkStress, Me.mnuCalculateMinimumNetworkStress, Me.mnuCalculateNetworkModularity})
        Me.mnuStats.Text = "Stats"
        '
        'mnuCalculateCentralitiesForLoadedNetwork
        '
        Me.mnuCalculateCentralitiesForLoadedNetwork.Index = 0
        Me.mnuCalculateCentralitiesForLoadedNetwork.Text = "Calculate node centrality statistics for loaded network"
        '
        'MenuItem26
        '
        Me.MenuItem26.Index = 1
        Me.MenuItem26.Text = "-"
        '
        'mnuCalculateCentralitiesForNetworkFromFile
        '
        Me.mnuCalculateCentralitiesForNetworkFromFile.Index = 2
        Me.mnuCalculateCentralitiesForNetworkFromFile.Text = "Calculate node centralities for network from file"
        '
        'mnuCalculateCentralitiesForNetworksInFolder
        '
        Me.mnuCalculateCentralitiesForNetworksInFolder.Index = 3
        Me.mnuCalculateCentralitiesForNetworksInFolder.Text = "Calculate node centralities for all networks in folder"
        '
        'MenuItem31
        '
        Me.MenuItem31.Index = 4
        Me.MenuItem31.Text = "-"
        '
        'mnuCalculateNetworkStatsForAllNetworksInFolder
        '
        Me.mnuCalculateNetworkStatsForAllNetworksInFolder.Index = 5
        Me.mnuCalculateNetworkStatsForAllNetworksInFolder.Text = "Calculate basic stats for all networks in folder (nodes, arrows, density)"
        '
        'mnuCountArrowsWithinAndBetweenGroups
        '
        Me.mnuCountArrowsWithinAndBetweenGroups.Index = 6
        Me.mnuCountArrowsWithinAndBetweenGroups.Text = "Count arrows within and between groups (nodes with same colour)"
        '
        'mnuListTextForTwoNodes
        '
        Me.mnuListTextForTwoNodes.Index = 7
        Me.mnuListTextForTwoNodes.Text = "List text associated with two nodes, if available (e.g., comments)"
        '
        'MenuItem42
        '
        Me.MenuItem42.Index = 8
        Me.MenuItem42.Text = "-"
        '
        'mnuCalculateNetworkStress
        '
        Me.mnuCalculateNetworkStress.Index = 9
        Me.mnuCalculateNetworkStress.Text = "Calculate nework stress (using F-R parameter)"
        '
        'mnuCalculateMinimumNetworkStress
        '
        Me.mnuCalculateMinimumNetworkStress.Index = 10
        Me.mnuCalculateMinimumNetworkStress.Text = "Calculate minimum network stress (using F-R parameter)"
        '
        'mnuCalculateNetworkModularity
        '
        Me.mnuCalculateNetworkModularity.Index = 11
        Me.mnuCalculateNetworkModularity.Text = "Calculate modularity of loaded network based on node colours as categories"
        '
        'mnuHelp
        '
        Me.mnuHelp.Index = 9
        Me.mnuHelp.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mnuHelpQuick, Me.mnuOnlineHelpManual, Me.mnuHelpAbout})
        Me.mnuHelp.Text = "Help"
        '
        'mnuHelpQuick
        '
        Me.mnuHelpQuick.Index = 0
        Me.mnuHelpQuick.Text = "Quick Help"
        '
        'mnuOnlineHelpManual
        '
        Me.mnuOnlineHelpManual.Index = 1
        Me.mnuOnlineHelpManual.Text = "Online Help Manual"
        '
        'mnuHelpAbout
        '
        Me.mnuHelpAbout.Index = 2
        Me.mnuHelpAbout.Text = "About"
        '
        'tctlTabs
        '
        Me.tctlTabs.Controls.Add(Me.tabInfo)
        Me.tctlTabs.Controls.Add(Me.tabFruchtermanReingold)
        Me.tctlTabs.Location = New System.Drawing.Point(0, 0)
        Me.tctlTabs.Name = "tctlTabs"
        Me.tctlTabs.SelectedIndex = 0
        Me.tctlTabs.Size = New System.Drawing.Size(436, 1388)
        Me.tctlTabs.TabIndex = 0
        '
        'tabInfo
        '
        Me.tabInfo.Controls.Add(Me.txtNodeInfoBox)
        Me.tabInfo.Controls.Add(Me.lblNodeID)
        Me.tabInfo.Controls.Add(Me.cmdChangeNodeProperties)
        Me.tabInfo.Controls.Add(Me.txtNodeName)
        Me.tabInfo.Controls.Add(Me.txtNodeURL)
        Me.tabInfo.Controls.Add(Me.optStretchNodes)
        Me.tabInfo.Controls.Add(Me.optMoveNodes)
        Me.tabInfo.Controls.Add(Me.txtPixelsToMove)
        Me.tabInfo.Controls.Add(Me.cmdDown)
        Me.tabInfo.Controls.Add(Me.cmdLeft)
        Me.tabInfo.Controls.Add(Me.cmdRight)
        Me.tabInfo.Controls.Add(Me.cmdUp)
        Me.tabInfo.Controls.Add(Me.lblLastAction)
        Me.tabInfo.Controls.Add(Me.Label6)
        Me.tabInfo.Controls.Add(Me.hsbVerticalMargin)
        Me.tabInfo.Controls.Add(Me.Label5)
        Me.tabInfo.Controls.Add(Me.hsbHorizontalMargin)
        Me.tabInfo.Controls.Add(Me.Label2)
        Me.tabInfo.Controls.Add(Me.hsbArrowWidth)
        Me.tabInfo.Controls.Add(Me.Label1)
        Me.tabInfo.Controls.Add(Me.hsbNodeSize)
        Me.tabInfo.Controls.Add(Me.lblAbout)
        Me.tabInfo.Location = New System.Drawing.Point(8, 39)
        Me.tabInfo.Name = "tabInfo"
        Me.tabInfo.Size = New System.Drawing.Size(420, 1341)
        Me.tabInfo.TabIndex = 0
        Me.tabInfo.Text = "Info"
        '
        'txtNodeInfoBox
        '
        Me.txtNodeInfoBox.BackColor = System.Drawing.SystemColors.ControlLight
        Me.txtNodeInfoBox.Location = New System.Drawing.Point(16, 271)
        Me.txtNodeInfoBox.Multiline = True
        Me.txtNodeInfoBox.Name = "txtNodeInfoBox"
        Me.txtNodeInfoBox.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtNodeInfoBox.Size = New System.Drawing.Size(368, 323)
        Me.txtNodeInfoBox.TabIndex = 24
        '
        'lblNodeID
        '
        Me.lblNodeID.Location = New System.Drawing.Point(32, 694)
        Me.lblNodeID.Name = "lblNodeID"
        Me.lblNodeID.Size = New System.Drawing.Size(64, 30)
        Me.lblNodeID.TabIndex = 23
        '
        'cmdChangeNodeProperties
        '
        Me.cmdChangeNodeProperties.Location = New System.Drawing.Point(96, 694)
        Me.cmdChangeNodeProperties.Name = "cmdChangeNodeProperties"
        Me.cmdChangeNodeProperties.Size = New System.Drawing.Size(288, 44)
        Me.cmdChangeNodeProperties.TabIndex = 22
        Me.cmdChangeNodeProperties.Text = "Change Node Properties"
        '
        'txtNodeName
        '
        Me.txtNodeName.Location = New System.Drawing.Point(16, 650)
        Me.txtNodeName.Name = "txtNodeName"
        Me.txtNodeName.Size = New System.Drawing.Size(352, 31)
        Me.txtNodeName.TabIndex = 21
        Me.ttToolTip.SetToolTip(Me.txtNodeName, "Node name")
        '
        'txtNodeURL
        '
        Me.txtNodeURL.Location = New System.Drawing.Point(16, 606)
        Me.txtNodeURL.Name = "txtNodeURL"
        Me.txtNodeURL.Size = New System.Drawing.Size(352, 31)
        Me.txtNodeURL.TabIndex = 20
        Me.ttToolTip.SetToolTip(Me.txtNodeURL, "Node URL")
        '
        'optStretchNodes
        '
        Me.optStretchNodes.Location = New System.Drawing.Point(16, 1255)
        Me.optStretchNodes.Name = "optStretchNodes"
        Me.optStretchNodes.Size = New System.Drawing.Size(192, 30)
        Me.optStretchNodes.TabIndex = 18
        Me.optStretchNodes.Text = "Stretch Nodes"
        '
        'optMoveNodes
        '
        Me.optMoveNodes.Checked = True
        Me.optMoveNodes.Location = New System.Drawing.Point(16, 1226)
        Me.optMoveNodes.Name = "optMoveNodes"
        Me.optMoveNodes.Size = New System.Drawing.Size(176, 29)
        Me.optMoveNodes.TabIndex = 17
        Me.optMoveNodes.TabStop = True
        Me.optMoveNodes.Text = "Move Nodes"
        '
        'txtPixelsToMove
        '
        Me.txtPixelsToMove.Location = New System.Drawing.Point(272, 1241)
        Me.txtPixelsToMove.Name = "txtPixelsToMove"
        Me.txtPixelsToMove.Size = New System.Drawing.Size(48, 31)
        Me.txtPixelsToMove.TabIndex = 16
        Me.txtPixelsToMove.Text = "2"
        Me.ttToolTip.SetToolTip(Me.txtPixelsToMove, "Number of pixels to move when arrow button clicked on.")
        '
        'cmdDown
        '
        Me.cmdDown.Location = New System.Drawing.Point(256, 1285)
        Me.cmdDown.Name = "cmdDown"
        Me.cmdDown.Size = New System.Drawing.Size(80, 44)
        Me.cmdDown.TabIndex = 14
        Me.cmdDown.Text = "\/"
        '
        'cmdLeft
        '
        Me.cmdLeft.Location = New System.Drawing.Point(208, 1226)
        Me.cmdLeft.Name = "cmdLeft"
        Me.cmdLeft.Size = New System.Drawing.Size(48, 59)
        Me.cmdLeft.TabIndex = 13
        Me.cmdLeft.Text = "<"
        '
        'cmdRight
        '
        Me.cmdRight.Location = New System.Drawing.Point(336, 1226)
        Me.cmdRight.Name = "cmdRight"
        Me.cmdRight.Size = New System.Drawing.Size(48, 59)
        Me.cmdRight.TabIndex = 12
        Me.cmdRight.Text = ">"
        '
        'cmdUp
        '
        Me.cmdUp.Location = New System.Drawing.Point(256, 1182)
        Me.cmdUp.Name = "cmdUp"
        Me.cmdUp.Size = New System.Drawing.Size(80, 44)
        Me.cmdUp.TabIndex = 11
        Me.cmdUp.Text = "/\"
        '
        'lblLastAction
        '
        Me.lblLastAction.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblLastAction.Location = New System.Drawing.Point(16, 753)
        Me.lblLastAction.Name = "lblLastAction"
        Me.lblLastAction.Size = New System.Drawing.Size(368, 104)
        Me.lblLastAction.TabIndex = 10
        Me.lblLastAction.Text = "Tip: Use the layout menu to rearrange the nodes; To edit multiple nodes, drag ove" & _
            "r all of them. Left-click to unselect."
        '
        'Label6
        '
        Me.Label6.Location = New System.Drawing.Point(0, 871)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(320, 30)
        Me.Label6.TabIndex = 9
        Me.Label6.Text = "Vertical Margin"
        '
        'hsbVerticalMargin
        '
        Me.hsbVerticalMargin.Location = New System.Drawing.Point(0, 901)
        Me.hsbVerticalMargin.Minimum = 1
        Me.hsbVerticalMargin.Name = "hsbVerticalMargin"
        Me.hsbVerticalMargin.Size = New System.Drawing.Size(400, 29)
        Me.hsbVerticalMargin.TabIndex = 8
        Me.hsbVerticalMargin.Value = 1
        '
        'Label5
        '
        Me.Label5.Location = New System.Drawing.Point(16, 945)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(320, 30)
        Me.Label5.TabIndex = 7
        Me.Label5.Text = "Horizontal Margin"
        '
        'hsbHorizontalMargin
        '
        Me.hsbHorizontalMargin.Location = New System.Drawing.Point(0, 975)
        Me.hsbHorizontalMargin.Minimum = 1
        Me.hsbHorizontalMargin.Name = "hsbHorizontalMargin"
        Me.hsbHorizontalMargin.Size = New System.Drawing.Size(400, 29)
        Me.hsbHorizontalMargin.TabIndex = 6
        Me.hsbHorizontalMargin.Value = 1
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(0, 1019)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(336, 30)
        Me.Label2.TabIndex = 5
        Me.Label2.Text = "Overall Arrow Width Scaling"
        '
        'hsbArrowWidth
        '
        Me.hsbArrowWidth.Location = New System.Drawing.Point(0, 1049)
        Me.hsbArrowWidth.Maximum = 500
        Me.hsbArrowWidth.Name = "hsbArrowWidth"
        Me.hsbArrowWidth.Size = New System.Drawing.Size(400, 29)
        Me.hsbArrowWidth.TabIndex = 4
        Me.hsbArrowWidth.Value = 10
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(16, 1108)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(336, 29)
        Me.Label1.TabIndex = 3
        Me.Label1.Text = "Overall Node Size Scaling"
        '
        'hsbNodeSize
        '
        Me.hsbNodeSize.Location = New System.Drawing.Point(0, 1137)
        Me.hsbNodeSize.Maximum = 200
        Me.hsbNodeSize.Name = "hsbNodeSize"
        Me.hsbNodeSize.Size = New System.Drawing.Size(400, 30)
        Me.hsbNodeSize.TabIndex = 2
        Me.hsbNodeSize.Value = 10
        '
        'lblAbout
        '
        Me.lblAbout.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblAbout.Location = New System.Drawing.Point(16, 30)
        Me.lblAbout.Name = "lblAbout"
        Me.lblAbout.Size = New System.Drawing.Size(368, 236)
        Me.lblAbout.TabIndex = 0
        Me.lblAbout.Text = "About Project"
        '
        'tabFruchtermanReingold
        '
        Me.tabFruchtermanReingold.Controls.Add(Me.lblDistApart)
        Me.tabFruchtermanReingold.Controls.Add(Me.chkUseArrowWidthsInFR)
        Me.tabFruchtermanReingold.Controls.Add(Me.txtFRvalue)
        Me.tabFruchtermanReingold.Controls.Add(Me.Label7)
        Me.tabFruchtermanReingold.Controls.Add(Me.Label4)
        Me.tabFruchtermanReingold.Controls.Add(Me.hsbKModifier)
        Me.tabFruchtermanReingold.Controls.Add(Me.Label3)
        Me.tabFruchtermanReingold.Location = New System.Drawing.Point(8, 39)
        Me.tabFruchtermanReingold.Name = "tabFruchtermanReingold"
        Me.tabFruchtermanReingold.Size = New System.Drawing.Size(420, 1341)
        Me.tabFruchtermanReingold.TabIndex = 1
        Me.tabFruchtermanReingold.Text = "F-R"
        '
        'lblDistApart
        '
        Me.lblDistApart.AutoSize = True
        Me.lblDistApart.Location = New System.Drawing.Point(36, 275)
        Me.lblDistApart.Name = "lblDistApart"
        Me.lblDistApart.Size = New System.Drawing.Size(19, 25)
        Me.lblDistApart.TabIndex = 6
        Me.lblDistApart.Text = "-"
        '
        'chkUseArrowWidthsInFR
        '
        Me.chkUseArrowWidthsInFR.Checked = True
        Me.chkUseArrowWidthsInFR.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkUseArrowWidthsInFR.Location = New System.Drawing.Point(16, 443)
        Me.chkUseArrowWidthsInFR.Name = "chkUseArrowWidthsInFR"
        Me.chkUseArrowWidthsInFR.Size = New System.Drawing.Size(352, 44)
        Me.chkUseArrowWidthsInFR.TabIndex = 5
        Me.chkUseArrowWidthsInFR.Text = "Use Arrow Widths in Algorithm"
        '
        'txtFRvalue
        '
        Me.txtFRvalue.Location = New System.Drawing.Point(240, 236)
        Me.txtFRvalue.Name = "txtFRvalue"
        Me.txtFRvalue.Size = New System.Drawing.Size(144, 31)
        Me.txtFRvalue.TabIndex = 4
        Me.txtFRvalue.Text = "0.3"
        '
        'Label7
        '
        Me.Label7.Location = New System.Drawing.Point(16, 340)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(336, 88)
        Me.Label7.TabIndex = 3
        Me.Label7.Text = "Rerun the algorithm to see the impact of any changes here"
        '
        'Label4
        '
        Me.Label4.Location = New System.Drawing.Point(16, 118)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(368, 59)
        Me.Label4.TabIndex = 2
        Me.Label4.Text = "K- multiplier - larger values tend to force nodes further apart"
        '
        'hsbKModifier
        '
        Me.hsbKModifier.Location = New System.Drawing.Point(0, 192)
        Me.hsbKModifier.Maximum = 10000
        Me.hsbKModifier.Minimum = 1
        Me.hsbKModifier.Name = "hsbKModifier"
        Me.hsbKModifier.Size = New System.Drawing.Size(400, 30)
        Me.hsbKModifier.TabIndex = 1
        Me.hsbKModifier.Value = 3000
        '
        'Label3
        '
        Me.Label3.Location = New System.Drawing.Point(16, 15)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(368, 59)
        Me.Label3.TabIndex = 0
        Me.Label3.Text = "Fruchterman Reingold Algorithm Options"
        '
        'sfdSave
        '
        Me.sfdSave.Filter = "Pajek Files (*.net)|*.net|Web Network (*.web)|*.web"
        '
        'ttToolTip
        '
        Me.ttToolTip.AutomaticDelay = 0
        Me.ttToolTip.AutoPopDelay = 55000
        Me.ttToolTip.InitialDelay = 1000
        Me.ttToolTip.ReshowDelay = 1000
        '
        'cmContextMenu
        '
        Me.cmContextMenu.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mnuChangeColour, Me.mnuChangeBorderColours, Me.mnuChangeNodeShape, Me.mnuChangeSizesOfSelectedNodes, Me.mnuChangeBorderWidthOfSelectedNodes, Me.mnuChangeNodeFont, Me.mnuRenameNode, Me.mnuGetNodeNameFromHomePage, Me.MenuItem28, Me.mnuArrowChangeColour, Me.MenuItem35, Me.mnuSetXCoord, Me.mnuSetNewYCoordSelectedNodes, Me.mnuMoveAllSelectedNodes, Me.mnuStretchSelectedNodes, Me.mnuChangeWidthOfArrowsBetweenSelectedNodes, Me.MenuItem14, Me.mnuPinNode, Me.mnuUnpinNodes, Me.MenuItem16, Me.mnuDeleteSelectedNodes, Me.mnuDeleteUnselectedNodes, Me.mnuMergeSelectedNodes, Me.MenuItem15, Me.mnuSelectCommunityOfSelectedNode, Me.mnuSelectCommunityOfSelectedNodeSymmetric, Me.mnuSelectAllReachableNodes, Me.mnuSelectAllNodesLinkingToOrFromSelectedNode, Me.mnuSelectAllNodesWithSameColourAsSelectedNode, Me.MenuItem18, Me.mnuVisitWebPageOfOneSelectedNode, Me.MenuItem23, Me.mnuDownloadSelectedNode, Me.mnuDownloadSelectedNodes, Me.MenuItem1, Me.mnuHideSelectedNodeNames, Me.mnuShowSelectedNodeNames, Me.mnuHideSelectedNodeURLs, Me.mnuShowSelectedNodeURLs, Me.MenuItem47, Me.MenuItem49})
        '
        'mnuChangeColour
        '
        Me.mnuChangeColour.Index = 0
        Me.mnuChangeColour.Text = "Change Colour of Selected Nodes"
        '
        'mnuChangeBorderColours
        '
        Me.mnuChangeBorderColours.Index = 1
        Me.mnuChangeBorderColours.Text = "Change Border Colour of Selected Nodes"
        '
        'mnuChangeNodeShape
        '
        Me.mnuChangeNodeShape.Index = 2
        Me.mnuChangeNodeShape.Text = "Change Shape of Selected Nodes"
        '
        'mnuChangeSizesOfSelectedNodes
        '
        Me.mnuChangeSizesOfSelectedNodes.Index = 3
        Me.mnuChangeSizesOfSelectedNodes.Text = "Change Size of Selected Nodes"
        '
        'mnuChangeBorderWidthOfSelectedNodes
        '
        Me.mnuChangeBorderWidthOfSelectedNodes.Index = 4
        Me.mnuChangeBorderWidthOfSelectedNodes.Text = "Change Border Width of Selected Nodes (not saved with network)"
        '
        'mnuChangeNodeFont
        '
        Me.mnuChangeNodeFont.Index = 5
        Me.mnuChangeNodeFont.Text = "Change Font of Selected Nodes (font changes are never saved with the network)"
        '
        'mnuRenameNode
        '
        Me.mnuRenameNode.Index = 6
        Me.mnuRenameNode.Text = "Rename One Selected Node"
        '
        'mnuGetNodeNameFromHomePage
        '
        Me.mnuGetNodeNameFromHomePage.Index = 7
        Me.mnuGetNodeNameFromHomePage.Text = "Get Node Name From Its Home Page"
        '
        'MenuItem28
        '
        Me.MenuItem28.Index = 8
        Me.MenuItem28.Text = "-"
        '
        'mnuArrowChangeColour
        '
        Me.mnuArrowChangeColour.Index = 9
        Me.mnuArrowChangeColour.Text = "Change colour of clicked arrow or line"
        '
        'MenuItem35
        '
        Me.MenuItem35.Index = 10
        Me.MenuItem35.Text = "-"
        '
        'mnuSetXCoord
        '
        Me.mnuSetXCoord.Index = 11
        Me.mnuSetXCoord.Text = "Set new X coordinate of selected nodes"
        '
        'mnuSetNewYCoordSelectedNodes
        '
        Me.mnuSetNewYCoordSelectedNodes.Index = 12
        Me.mnuSetNewYCoordSelectedNodes.Text = "Set new Y coordinate of selected nodes"
        '
        'mnuMoveAllSelectedNodes
        '
        Me.mnuMoveAllSelectedNodes.Index = 13
        Me.mnuMoveAllSelectedNodes.Text = "Move selected nodes"
        '
        'mnuStretchSelectedNodes
        '
        Me.mnuStretchSelectedNodes.Index = 14
        Me.mnuStretchSelectedNodes.Text = "Stretch selected nodes"
        '
        'mnuChangeWidthOfArrowsBetweenSelectedNodes
        '
        Me.mnuChangeWidthOfArrowsBetweenSelectedNodes.Index = 15
        Me.mnuChangeWidthOfArrowsBetweenSelectedNodes.Text = "Change width of arrows between selected nodes"
        '
        'MenuItem14
        '
        Me.MenuItem14.Index = 16
        Me.MenuItem14.Text = "-"
        '
        'mnuPinNode
        '
        Me.mnuPinNode.Index = 17
        Me.mnuPinNode.Text = "Pin selected nodes (do not move during layout changes)"
        '
        'mnuUnpinNodes
        '
        Me.mnuUnpinNodes.Index = 18
        Me.mnuUnpinNodes.Text = "Unpin selected nodes"
        '
        'MenuItem16
        '
        Me.MenuItem16.Index = 19
        Me.MenuItem16.Text = "-"
        '
        'mnuDeleteSelectedNodes
        '
        Me.mnuDeleteSelectedNodes.Index = 20
        Me.mnuDeleteSelectedNodes.Text = "Delete selected nodes and connected arrows"
        '
        'mnuDeleteUnselectedNodes
        '
        Me.mnuDeleteUnselectedNodes.Index = 21
        Me.mnuDeleteUnselectedNodes.Text = "Delete unselected nodes and connected arrows"
        '
        'mnuMergeSelectedNodes
        '
        Me.mnuMergeSelectedNodes.Index = 22
        Me.mnuMergeSelectedNodes.Text = "Merge selected nodes"
        '
        'MenuItem15
        '
        Me.MenuItem15.Index = 23
        Me.MenuItem15.Text = "-"
        '
        'mnuSelectCommunityOfSelectedNode
        '
        Me.mnuSelectCommunityOfSelectedNode.Index = 24
        Me.mnuSelectCommunityOfSelectedNode.Text = "Select community of selected node"
        '
        'mnuSelectCommunityOfSelectedNodeSymmetric
        '
        Me.mnuSelectCommunityOfSelectedNodeSymmetric.Index = 25
        Me.mnuSelectCommunityOfSelectedNodeSymmetric.Text = "Select community of selected node (ignoring arrow directions)"
        '
        'mnuSelectAllReachableNodes
        '
        Me.mnuSelectAllReachableNodes.Index = 26
        Me.mnuSelectAllReachableNodes.Text = "Select all nodes reachable from selected node"
        '
        'mnuSelectAllNodesLinkingToOrFromSelectedNode
        '
        Me.mnuSelectAllNodesLinkingToOrFromSelectedNode.Index = 27
        Me.mnuSelectAllNodesLinkingToOrFromSelectedNode.Text = "Select all nodes that selected node links to or that link to the selected node"
        '
        'mnuSelectAllNodesWithSameColourAsSelectedNode
        '
        Me.mnuSelectAllNodesWithSameColourAsSelectedNode.Index = 28
        Me.mnuSelectAllNodesWithSameColourAsSelectedNode.Text = "Select nodes with same colour as first selected node"
        '
        'MenuItem18
        '
        Me.MenuItem18.Index = 29
        Me.MenuItem18.Text = "-"
        '
        'mnuVisitWebPageOfOneSelectedNode
        '
        Me.mnuVisitWebPageOfOneSelectedNode.Index = 30
        Me.mnuVisitWebPageOfOneSelectedNode.Text = "Visit web page of one selected node"
        '
        'MenuItem23
        '
        Me.MenuItem23.Index = 31
        Me.MenuItem23.Text = "-"
        '
        'mnuDownloadSelectedNode
        '
        Me.mnuDownloadSelectedNode.Index = 32
        Me.mnuDownloadSelectedNode.Text = "Download selected node(s) and add all links to diagram"
        '
        'mnuDownloadSelectedNodes
        '
        Me.mnuDownloadSelectedNodes.Index = 33
        Me.mnuDownloadSelectedNodes.Text = "Crawl (recursively download) from selected node(s) and add all links to diagram"
        '
        'MenuItem1
        '
        Me.MenuItem1.Index = 34
        Me.MenuItem1.Text = "-"
        '
        'mnuHideSelectedNodeNames
        '
        Me.mnuHideSelectedNodeNames.Index = 35
        Me.mnuHideSelectedNodeNames.Text = "Hide names of selected nodes"
        '
        'mnuShowSelectedNodeNames
        '
        Me.mnuShowSelectedNodeNames.Index = 36
        Me.mnuShowSelectedNodeNames.Text = "Show names of selected nodes"
        '
        'mnuHideSelectedNodeURLs
        '
        Me.mnuHideSelectedNodeURLs.Index = 37
        Me.mnuHideSelectedNodeURLs.Text = "Hide URL/info of selected nodes"
        '
        'mnuShowSelectedNodeURLs
        '
        Me.mnuShowSelectedNodeURLs.Index = 38
        Me.mnuShowSelectedNodeURLs.Text = "Show URL/info of selected nodes"
        '
        'MenuItem47
        '
        Me.MenuItem47.Index = 39
        Me.MenuItem47.Text = "-"
        '
        'MenuItem49
        '
        Me.MenuItem49.Index = 40
        Me.MenuItem49.Text = "CLICK IN EMPTY SPACE WHEN ALTERING SELECTED NODE PROPERTIES"
        '
        'ofdOpen
        '
        Me.ofdOpen.Filter = "Pajek Files (*.net)|*.net|Pajek Files (*.mat)|*.mat|Web Network (*.web)|*.web"
        '
        'Label8
        '
        Me.Label8.Font = New System.Drawing.Font("Microsoft Sans Serif", 24.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label8.Location = New System.Drawing.Point(584, 0)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(1162, 216)
        Me.Label8.TabIndex = 1
        Me.Label8.Text = "Main in PelneRel but check dates//SocSciBot version shouldn't have auto" & _
            "matic node labels "
        Me.Label8.Visible = False
        '
        'prgProgress
        '
        Me.prgProgress.Location = New System.Drawing.Point(336, 458)
        Me.prgProgress.Name = "prgProgress"
        Me.prgProgress.Size = New System.Drawing.Size(1472, 42)
        Me.prgProgress.TabIndex = 2
        Me.prgProgress.Visible = False
        '
        'stbStatusBar
        '
        Me.stbStatusBar.Location = New System.Drawing.Point(0, 661)
        Me.stbStatusBar.Name = "stbStatusBar"
        Me.stbStatusBar.Panels.AddRange(New System.Windows.Forms.StatusBarPanel() {Me.sbpPanelMouseXY, Me.sbpPrintDimensions, Me.sbpInfo})
        Me.stbStatusBar.ShowPanels = True
        Me.stbStatusBar.Size = New System.Drawing.Size(944, 30)
        Me.stbStatusBar.TabIndex = 3
        '
        'sbpPanelMouseXY
        '
        Me.sbpPanelMouseXY.Name = "sbpPanelMouseXY"
        Me.sbpPanelMouseXY.Text = "X= Y="
        Me.sbpPanelMouseXY.Width = 150
        '
        'sbpPrintDimensions
        '
        Me.sbpPrintDimensions.Name = "sbpPrintDimensions"
        Me.sbpPrintDimensions.Text = "Print Dimensions"
        Me.sbpPrintDimensions.Width = 400
        '
        'sbpInfo
        '
        Me.sbpInfo.Name = "sbpInfo"
        Me.sbpInfo.Text = "Info here"
        Me.sbpInfo.Width = 600
        '
        'txtNodeInfo
        '
        Me.txtNodeInfo.Location = New System.Drawing.Point(448, 222)
        Me.txtNodeInfo.Multiline = True
        Me.txtNodeInfo.Name = "txtNodeInfo"
        Me.txtNodeInfo.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtNodeInfo.Size = New System.Drawing.Size(1136, 413)
        Me.txtNodeInfo.TabIndex = 4
        Me.txtNodeInfo.Text = "NodeInfo"
        Me.txtNodeInfo.Visible = False
        '
        'pdgPrint
        '
        Me.pdgPrint.UseEXDialog = True
        '
        'Network
        '
        Me.AllowDrop = True
        Me.AutoScaleBaseSize = New System.Drawing.Size(10, 24)
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(944, 691)
        Me.ContextMenu = Me.cmContextMenu
        Me.Controls.Add(Me.txtNodeInfo)
        Me.Controls.Add(Me.stbStatusBar)
        Me.Controls.Add(Me.prgProgress)
        Me.Controls.Add(Me.Label8)
        Me.Controls.Add(Me.tctlTabs)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.KeyPreview = True
        Me.Menu = Me.mnuNetwork
        Me.Name = "Network"
        Me.Text = "PelneRel Network "
        Me.tctlTabs.ResumeLayout(False)
        Me.tabInfo.ResumeLayout(False)
        Me.tabInfo.PerformLayout()
        Me.tabFruchtermanReingold.ResumeLayout(False)
        Me.tabFruchtermanReingold.PerformLayout()
        CType(Me.sbpPanelMouseXY, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.sbpPrintDimensions, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.sbpInfo, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
