Partial Public Class Network
    Inherits System.Windows.Forms.Form

    Friend WithEvents pdgPrint As System.Windows.Forms.PrintDialog
    Friend WithEvents prdPrintDocument As System.Drawing.Printing.PrintDocument
    Friend WithEvents mnuMoveKey As System.Windows.Forms.MenuItem
    Friend WithEvents mnuAddNewKeyEntry As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem34 As System.Windows.Forms.MenuItem
    Friend WithEvents mnuChangeKeyNodeWidths As System.Windows.Forms.MenuItem
    Friend WithEvents mnuAlignKeyElementsToFirstNodeX As System.Windows.Forms.MenuItem
    Friend WithEvents mnuColourURLsByTLD As System.Windows.Forms.MenuItem
    Friend WithEvents mnuCalculateCentralitiesForLoadedNetwork As System.Windows.Forms.MenuItem
    Friend WithEvents mnuCalculateCentralitiesForNetworkFromFile As System.Windows.Forms.MenuItem
    Friend WithEvents mnuCalculateCentralitiesForNetworksInFolder As System.Windows.Forms.MenuItem
    Friend WithEvents fbdFolders As System.Windows.Forms.FolderBrowserDialog
    Friend WithEvents MenuItem38 As System.Windows.Forms.MenuItem
    Friend WithEvents mnuExportNetworkToTextMatrix As System.Windows.Forms.MenuItem
    Friend WithEvents mnuMergeSelectedNodes As System.Windows.Forms.MenuItem
    Friend WithEvents mnuMergeAllSameColourNodes As System.Windows.Forms.MenuItem
    Friend WithEvents mnuReplaceURLsWithTLDs As System.Windows.Forms.MenuItem
    Friend WithEvents mnuReplaceTLDsWithCountryNames As System.Windows.Forms.MenuItem
    Friend WithEvents mnuKeyReplaceTLDsWithNames As System.Windows.Forms.MenuItem
    Friend WithEvents mnuLabelSelectedNodesOnly As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem36 As System.Windows.Forms.MenuItem
    Friend WithEvents mnuEstimateTLDsOfGenericNames As System.Windows.Forms.MenuItem
    Friend WithEvents mnuShowInfoOnClickedArrows As System.Windows.Forms.MenuItem
    Friend WithEvents mnuDivideArrowStrengthsByArrowCount As System.Windows.Forms.MenuItem
    Friend WithEvents mnuSetAllArrowStrengthsConstant As System.Windows.Forms.MenuItem
    Friend WithEvents mnuRemoveSelfLinks As System.Windows.Forms.MenuItem
    Friend WithEvents mnuSelectNodesMatchingLinesInFile As System.Windows.Forms.MenuItem
    Friend WithEvents mnuChangeWidthOfArrowsBetweenSelectedNodes As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem39 As System.Windows.Forms.MenuItem
    Friend WithEvents mnuArrangeKeyInTwoColumns As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem40 As System.Windows.Forms.MenuItem
    Friend WithEvents mnuPutUnconnectedNodesInCorners As System.Windows.Forms.MenuItem
    Friend WithEvents mnuFruchtermanReingoldLayoutSelectedNodesOnly As System.Windows.Forms.MenuItem
    Friend WithEvents mnuFRDisconnectedNodesInCorner As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem41 As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem42 As System.Windows.Forms.MenuItem
    Friend WithEvents mnuCalculateNetworkStress As System.Windows.Forms.MenuItem
    Friend WithEvents lblDistApart As System.Windows.Forms.Label
    Friend WithEvents mnuPutNetworkInCircle As System.Windows.Forms.MenuItem
    Friend WithEvents mnuCalculateMinimumNetworkStress As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem43 As System.Windows.Forms.MenuItem
    Friend WithEvents mnuShrinkLinesConnectingOthewiseIsolatedNodes As System.Windows.Forms.MenuItem
    Friend WithEvents mnuColourURLsByNameSiteOrTLD As System.Windows.Forms.MenuItem
    Friend WithEvents mnuMultiplyNodeWidths As System.Windows.Forms.MenuItem
End Class
