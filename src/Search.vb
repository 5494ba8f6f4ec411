''' <summary>
''' The classic interface: the main form, whose menus start the jobs of the modules and whose
''' status bar, progress bar, dialogs and search options the jobs report to and read from.
''' Each part of the program adds its menu in its own partial file (Search.Part.vb).
''' </summary>
Public Class Search

    Public Sub New()
        InitializeComponent()
        AddDownloadMenu()
        AddNetworkMenu()
        AddWoSandScopusAMenu()
        AddWoSandScopusBMenu()
        AddTextProcessingMenu()
        AddPageScrapingMenu()
        AddFilesAndResultsMenu()
        AddStatsAndMatricesMenu()
        AddYouTubeMenu()
        AddSocialMediaMenu()
        AddSearchToolsMenu()
    End Sub

    Private Sub mnuExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuExit.Click
        Me.Close()
    End Sub

    Private Sub mnuSearchEngine_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuBing.Click, mnuGoogleCustomSearchAPI.Click, mnuGigablast.Click
        mnuBing.Checked = sender Is mnuBing
        mnuGoogleCustomSearchAPI.Checked = sender Is mnuGoogleCustomSearchAPI
        mnuGigablast.Checked = sender Is mnuGigablast
    End Sub

    Private Sub mnuGetAllSearchMatches_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuGetAllSearchMatches.Click
        mnuGetAllSearchMatches.Checked = Not mnuGetAllSearchMatches.Checked
        bgGetAllSearchEngineMatches = mnuGetAllSearchMatches.Checked
    End Sub

End Class
