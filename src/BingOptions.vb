''' <summary>
''' Dialog that copies the shared Bing search settings into its controls on load and writes them
''' back only when OK is clicked. Closing it any other way leaves the settings unchanged.
''' </summary>
Public Class BingOptions
    'general click link routine
    Private Sub ClickLink(ByRef llblLinkLabel As System.Windows.Forms.LinkLabel, ByRef sLink As String)
        ' LinkVisited is set only after Process.Start returns, so a link that fails to open stays
        ' unvisited and shows the error message instead.
        Try
            System.Diagnostics.Process.Start(sLink)
            llblLinkLabel.LinkVisited = True
        Catch ex As Exception
            MessageBox.Show("Unable to open link " & sLink)
        End Try
    End Sub
    Private Sub BingOptions_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'load the values
        'load the location and language boxes
        'global
        cboLanguageAndLocation.Items.Add("en-GB")
        cboLanguageAndLocation.Items.Add("en-US")
        cboLanguageAndLocation.Items.Add("zh-CN")
        cboLanguageAndLocation.Items.Add("da-DK")
        cboLanguageAndLocation.Items.Add("de-AT")
        cboLanguageAndLocation.Items.Add("de-CH")
        cboLanguageAndLocation.Items.Add("de-DE")
        cboLanguageAndLocation.Items.Add("el-GR")
        cboLanguageAndLocation.Items.Add("en-AU")
        cboLanguageAndLocation.Items.Add("en-CA")
        cboLanguageAndLocation.Items.Add("en-IE")
        cboLanguageAndLocation.Items.Add("en-IN")
        cboLanguageAndLocation.Items.Add("en-NZ")
        cboLanguageAndLocation.Items.Add("en-XA")
        cboLanguageAndLocation.Items.Add("en-ZA")
        cboLanguageAndLocation.Items.Add("es-ES")
        cboLanguageAndLocation.Items.Add("es-MX")
        cboLanguageAndLocation.Items.Add("fr-FR")
        cboLanguageAndLocation.Items.Add("ja-JP")
        cboLanguageAndLocation.Items.Add("ko-KR")
        cboLanguageAndLocation.Items.Add("nl-NL")
        cboLanguageAndLocation.Items.Add("ru-RU")
        cboLanguageAndLocation.Items.Add("sv-SE")
        cboLanguageAndLocation.Items.Add("zh-TW")
        ' Setting Text rather than SelectedItem means a stored market that is not in the list
        ' still shows, and is saved back unchanged on OK.
        cboLanguageAndLocation.Text = BingSearch.sgBingMarket
        'restore the batch search market list; with none stored, the designer's sample list stays
        If ResultsFilesProcessing.sgSearchMarketListToUse <> "" Then txtSearchMarkets.Text = ResultsFilesProcessing.sgSearchMarketListToUse
        chkUseSearchMarkets.Checked = (ResultsFilesProcessing.sgSearchMarketListToUse <> "")


        'adult filtering levels
        cboAdultFiltering.Items.Add("Strict")
        cboAdultFiltering.Items.Add("Moderate")
        cboAdultFiltering.Items.Add("Off")
        cboAdultFiltering.Text = BingSearch.sgBingAdultLevel

        'generate the list of web file types
        cboWebFileTypes.Items.Add("DOC")
        cboWebFileTypes.Items.Add("DWF")
        cboWebFileTypes.Items.Add("FEED")
        cboWebFileTypes.Items.Add("HTM")
        cboWebFileTypes.Items.Add("HTML")
        cboWebFileTypes.Items.Add("PDF")
        cboWebFileTypes.Items.Add("PPT")
        cboWebFileTypes.Items.Add("RTF")
        cboWebFileTypes.Items.Add("TEXT")
        cboWebFileTypes.Items.Add("TXT")
        cboWebFileTypes.Items.Add("XLS")
        cboWebFileTypes.Text = BingSearch.sgBingWebFileType

        'load the lat,long and radius boxes
        txtLatitude.Text = BingSearch.sgBingLatitude
        txtLongitude.Text = BingSearch.sgBingLongitude
        txtRadius.Text = BingSearch.sgBingRadius

        'load the maximum searches limit
        txtMaxSearches.Text = BingSearch.igBingMaxSearches

        'set the collapsing and others
        chkDisableHostCollapsing.Checked = BingSearch.bgBingDisableHostCollapsing
        chkDisableQueryAlterations.Checked = BingSearch.bgBingDisableQueryAlterations
        chkDisableLocationDetection.Checked = BingSearch.bgBingDisableLocationDetection

        chkGetAllMatchesForQueries.Checked = GenericSearch.bgGetAllSearchEngineMatches
        ' A Google key of 10 characters or fewer counts as no key. The "oogle" check stops the
        ' suffix from being appended a second time.
        If GoogleCustomSearch.sgGoogleCustomSearchAPIKey.Length > 10 AndAlso chkGetAllMatchesForQueries.Text.IndexOf("oogle") < 0 Then
            chkGetAllMatchesForQueries.Text = chkGetAllMatchesForQueries.Text & " [also for Google]"
        End If
    End Sub
    Private Sub llblSearchOptionsHelp_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles llblSearchOptionsHelp.LinkClicked
        ClickLink(llblSearchOptionsHelp, "http://searcher.example/searcher/SearchOptions.html")
    End Sub

    Private Sub llblAdultFilteringHelp_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles llblAdultFilteringHelp.LinkClicked
        ClickLink(llblAdultFilteringHelp, "http://msdn.microsoft.com/en-us/library/dd251007")
    End Sub

    Private Sub llblLatitudeHelp_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles llblLatitudesHelp.LinkClicked
        ClickLink(llblLatitudesHelp, "http://msdn.microsoft.com/en-us/library/dd251082")
    End Sub

    Private Sub llblLanguageLocation_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles llblLanguageLocation.LinkClicked
        ClickLink(llblLanguageLocation, "http://msdn.microsoft.com/en-us/library/dd251064.aspx")
    End Sub

    Private Sub llblWebFileTypeHelp_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles llblWebFileTypeHelp.LinkClicked
        ClickLink(llblWebFileTypeHelp, "http://msdn.microsoft.com/en-us/library/dd250876")
    End Sub

    Private Sub llblLongitudeHelp_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles llblLongitudeHelp.LinkClicked
        ClickLink(llblLongitudeHelp, "http://msdn.microsoft.com/en-us/library/dd250899")
    End Sub

    Private Sub llblRadiusHelp_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles llblRadiusHelp.LinkClicked
        ClickLink(llblRadiusHelp, "http://msdn.microsoft.com/en-us/library/dd250980")
    End Sub

    ''' <summary>
    ''' This handler serves both link labels. Both open the same page, and only
    ''' llblDisableHostCollapsing is marked visited.
    ''' </summary>
    Private Sub llblDisableHostCollapsing_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles llblDisableHostCollapsing.LinkClicked, llblDisableQueryAlterations.LinkClicked
        ClickLink(llblDisableHostCollapsing, "http://msdn.microsoft.com/en-us/library/dd250969")
    End Sub

    Private Sub llblDisableLocationDetectionHelp_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles llblDisableLocationDetectionHelp.LinkClicked
        ClickLink(llblDisableLocationDetectionHelp, "http://msdn.microsoft.com/en-us/library/dd251023.aspx")
    End Sub

    Private Sub cmdSearchOptionsOK_Click(sender As Object, e As EventArgs) Handles cmdSearchOptionsOK.Click
        'set the search market in the Bing class. 
        'set the adult filetering level in the Bing class. 
        'set the llocation in the Bing class. 
        'set the web file type to search within (if any) in the Bing class. 
        'set the latitude in the Bing class (-90 to 90 degrees; must include decimal point). 
        'set the longitude in the Bing class (-180 to 180 degrees; must include decimal point). 
        'set the radius around the centre point in the Bing class. 
        'set the collapsing of results from the same host (domain/subdomains) in the Bing class
        'set the get all search engine matches in the GenericSearch class
        BingSearch.sgBingMarket = cboLanguageAndLocation.Text.Trim
        ' The combo values are trimmed, but latitude, longitude and radius below are stored
        ' exactly as typed.
        BingSearch.sgBingAdultLevel = cboAdultFiltering.Text.Trim
        BingSearch.sgBingWebFileType = cboWebFileTypes.Text.Trim
        BingSearch.sgBingLatitude = txtLatitude.Text
        BingSearch.sgBingLongitude = txtLongitude.Text
        BingSearch.sgBingRadius = txtRadius.Text
        BingSearch.bgBingDisableHostCollapsing = chkDisableHostCollapsing.Checked
        BingSearch.bgBingDisableQueryAlterations = chkDisableQueryAlterations.Checked
        BingSearch.bgBingDisableLocationDetection = chkDisableLocationDetection.Checked
        GenericSearch.bgGetAllSearchEngineMatches = chkGetAllMatchesForQueries.Checked
        ' Val reads only the leading number. For example, "250x" gives 250, and empty or
        ' non-numeric text gives 0.
        BingSearch.igBingMaxSearches = Val(txtMaxSearches.Text)

        'set up for search markets
        If chkUseSearchMarkets.Checked AndAlso txtSearchMarkets.Text <> "" Then
            'set up the search market list to be used for BATCH PROCESSING
            ResultsFilesProcessing.sgSearchMarketListToUse = txtSearchMarkets.Text
        Else
            ' Clearing the list here means an earlier batch list is not reused when the box is
            ' unchecked or the market list is empty. When a list is used, it is stored raw, one
            ' market per CRLF-separated line.
            ResultsFilesProcessing.sgSearchMarketListToUse = ""
        End If
        'close form
        Close()
    End Sub

    ''' <summary>
    ''' Hiding cboLanguageAndLocation does not exclude it. Its text is still saved as the single
    ''' market on OK, whichever mode is shown.
    ''' </summary>
    Private Sub chkUseSearchMarkets_CheckedChanged(sender As Object, e As EventArgs) Handles chkUseSearchMarkets.CheckedChanged
        'when this is checked, then swap around
        txtSearchMarkets.Visible = chkUseSearchMarkets.Checked
        lblSearchMarketInfo.Visible = chkUseSearchMarkets.Checked
        cboLanguageAndLocation.Visible = Not chkUseSearchMarkets.Checked
        lblSearchMarkets.Visible = Not chkUseSearchMarkets.Checked
    End Sub

    Private Sub llblSearchMarketHelp_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles llblSearchMarketHelp.LinkClicked
        ClickLink(llblSearchMarketHelp, "http://searcher.example/searchMarketsMultipleQueries.html")
    End Sub
End Class
