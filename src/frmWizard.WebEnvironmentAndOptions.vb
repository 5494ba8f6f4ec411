' Holds the wizard's Web Environment Network build and the handlers that move the user between
' option panels. AutomaticWebEnvironmentNetwork works as a file pipeline: it writes a query
' template, runs the searches through fgClassicInterfaceForm, downloads the result pages into link
' structure files, re-aggregates and prunes them, writes the network file and opens it in a
' Network form. Panel OK handlers hide their own panel, then either call AlignFormToPanel for the
' next panel or call ProcessData. Report-type handlers disable cmdStep1OK while no search key is
' registered, and the key handlers re-enable it and hide the other key inputs.
' sgIrrelevantWENLinkTargets and sgSearchMarketsToUse are set by earlier panels and read by the
' network build, so those panels must be completed first for their settings to apply.
Partial Public Class frmWizard
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Builds, draws and lays out the Web Environment Network for sgMainSiteNameForWen or
    ''' sgMainURLForWen. Every output file name is s_ChopFileNameExtension(sgSaveNetworkFileName)
    ''' plus a fixed suffix, so the template, the three link structure files and the network file
    ''' share one stem. bIgnoreBigSites and iBigSiteMinInlinks only change the status text here and
    ''' are otherwise passed on to MakePajekCoInlinkFileFromLinkStructureFile.
    ''' </summary>
    Private Sub AutomaticWebEnvironmentNetwork(ByVal bIgnoreBigSites As Boolean, ByVal iBigSiteMinInlinks As Integer)

        Dim sTemplateFileName As String
        Dim sLongResultsFileName As String
        Dim sLinkStructureFileName1 As String
        Dim sLinkStructureFileName2 As String
        Dim sLinkStructureFileName3 As String
        Dim iPreBackLinkLevel As Integer
        Dim iBackLinkLevel As Integer
        Dim s_NetworkWhatIsBeingCounted As String
        Dim s_SiteListFile As String
        Dim s_SiteLookup As String

        sTemplateFileName = s_ChopFileNameExtension(sgSaveNetworkFileName) & ".sch.txt"

        If sgMainSiteNameForWen <> "" Then
            s_SiteLookup = sgMainSiteNameForWen
        Else
            s_SiteLookup = """" & sgMainURLForWen & """"
            If s_SiteLookup.IndexOf("http://") >= 0 Then
                s_SiteLookup = s_SiteLookup.Replace("http://", "")
            End If
            If s_SiteLookup.IndexOf("https://") >= 0 Then
                s_SiteLookup = s_SiteLookup.Replace("https://", "")
            End If
        End If
        If BingCognitiveServices.sgWindowsCognitiveServicesServiceAccountKey = "" Then
            s_SiteLookup = s_SiteLookup & " -site:" & s_SiteofURL(sgMainURLForWen)
        End If

        If chkShowAdvancedOptions.Checked = True Then
            ' Cancelling the InputBox returns an empty string, and the run then stops before any
            ' search. Queries separated by | stay on one line of the template.
            s_SiteLookup = InputBox("Modify the search here if necessary - e.g., by adding a keyword. Separate multiple queries with |", , s_SiteLookup)
            If s_SiteLookup = "" Then Exit Sub
        End If

        ' The template holds the query on a single line. If it cannot be written, the run stops
        ' before any search or download starts.
        Try
            Dim tw As New System.IO.StreamWriter(sTemplateFileName)

            tw.WriteLine(s_SiteLookup)
            tw.Close()
        Catch Excep As Exception
            ' Error writing file
            MsgBox("Sorry, could not create file " & sTemplateFileName & vbCrLf & Excep.Message, MsgBoxStyle.Critical, "AutomaticWebEnvironmentNetwork")
            Exit Sub
        End Try

        ' A markets file is made only when cmdSearchMarketOK_Click stored a non-empty market list.
        If sgSearchMarketsToUse <> "" Then
            MakeSearchMarketsFile(sTemplateFileName, sgSearchMarketsToUse)
        End If

        ' All later steps read sLongResultsFileName after this call, and they use it as the source
        ' of the links.
        fgClassicInterfaceForm.RunAutomaticSearchesFromFile(sTemplateFileName, sLongResultsFileName, s_SiteListFile)
        Dim sDomainOfMainURLForWen As String = s_DomainNameOfURL(sgMainURLForWen, False, False)
        ' The copy with the main site's domain removed goes to a separate file with an _orig.txt
        ' suffix. The download and the summary report below are still given sLongResultsFileName.
        Dim sLongResultsFileNameWithoutOriginalSiteLink As String = s_ChopFileNameExtension(sLongResultsFileName) & "_orig.txt"
        RemoveWebSiteFromLongSearchFile(sLongResultsFileName, sDomainOfMainURLForWen, sLongResultsFileNameWithoutOriginalSiteLink)

        sLinkStructureFileName1 = s_ChopFileNameExtension(sgSaveNetworkFileName) & ".lsf1.txt"
        sLinkStructureFileName2 = s_ChopFileNameExtension(sgSaveNetworkFileName) & ".lsf2 noself.txt"
        sLinkStructureFileName3 = s_ChopFileNameExtension(sgSaveNetworkFileName) & ".lsf3 ADM.txt"

        ' Val returns 0 for text that is not a number, so a blank maximum passes 0. The whole
        ' network build runs only when this call returns a count above zero. Otherwise the else
        ' branch shows a no-matches message and nothing more is built.
        If i_DownloadUniqueURLsinLongResultsFileAndSaveToLinkStructureFile(sLongResultsFileName, (chkOnlyOneURLPerDomain.Checked), Val(txtMaxURLsToDownload.Text), True, sLinkStructureFileName1, fgClassicInterfaceForm) > 0 Then
            ' Self-links are stripped page by page into the lsf2 file before any re-aggregation.
            RemoveSelfLinksFromLinkStructureFilePageByPage(sLinkStructureFileName1, sLinkStructureFileName2, False)

            ' Sets the level pairs passed to the re-aggregation step. Domains use 1/1, sites use
            ' 2/2, domain plus directory uses 1/5, and full URLs use 1/0. If no option is checked,
            ' iBackLinkLevel keeps VB's default of 0, the same as full URLs, and the counted-items
            ' text in the closing message is empty.
            iPreBackLinkLevel = 1
            If optCountDomainNames.Checked = True Then
                iBackLinkLevel = 1
                s_NetworkWhatIsBeingCounted = "domains co-linking to domains"
            ElseIf optCountSites.Checked = True Then
                iPreBackLinkLevel = 2
                iBackLinkLevel = 2
                s_NetworkWhatIsBeingCounted = "sites co-linking to sites"
            ElseIf optCountDomainAndDirectory.Checked = True Then
                iBackLinkLevel = 5
                s_NetworkWhatIsBeingCounted = "domains co-linking to directories"
            ElseIf optCountFullURLs.Checked = True Then
                iBackLinkLevel = 0
                s_NetworkWhatIsBeingCounted = "domains co-linking to URLs"
            End If

            ' Re-aggregates lsf2 at the chosen levels into the lsf3 file, and the later steps read
            ' that file.
            LoadLinkStructureFileAndSaveAsDifferentADM(sLinkStructureFileName2, iPreBackLinkLevel, iBackLinkLevel, True, True, sLinkStructureFileName3)

            ' Drops link targets that match the pipe-separated list built in
            ' cmdEnvAdvOptionsOK_Click. If that panel was never completed, whatever value
            ' sgIrrelevantWENLinkTargets already holds is used.
            PruneSpamLinkTargets(sLinkStructureFileName3, sgIrrelevantWENLinkTargets)

            ' DoEvents lets the new title repaint before the long pruning call blocks the UI
            ' thread.
            If bIgnoreBigSites = True Then
                fgClassicInterfaceForm.Text = "Pruning big sites with > " & iBigSiteMinInlinks & " domain inlinks from diagram. This may take 2 mins..."
                Application.DoEvents()
            End If

            ' The node count, maximum node size and maximum line width come from text boxes
            ' through Val, so non-numeric entries become 0.
            MakePajekCoInlinkFileFromLinkStructureFile(sLinkStructureFileName3, Val(txtNodesForDiagram.Text), sgSaveNetworkFileName, Val(txtMaxNodeSize.Text), Val(txtMaxLineWidth.Text), bIgnoreBigSites, iBigSiteMinInlinks)
            fgClassicInterfaceForm.Text = "Network ready"
            Application.DoEvents()

            ' Opens the count summary of the long results file, and the message box that follows
            ' explains that report to the user.
            Search.PrintADMcountSummariesofURListorLongResultsFile(6, True, sLongResultsFileName, True, True, False)
            MsgBox("The report just opened lists the results used to identify the SOURCE of (co-in)links used for the Web Environment Network." & vbCrLf & vbCrLf & "The Web Environment Network was made by downloading one URL per web site in the report and extracting its outlinks, then plotting the 50 most outlinked pages." & vbCrLf & vbCrLf & "This count is of the number of " & s_NetworkWhatIsBeingCounted & " aggregated separately." & vbCrLf & vbCrLf & "The thickness of a line between a pair of nodes is proportional to the number of websites found that link to both of them.")

            ' The form is shown before its menus are set and before the layout runs, and the
            ' DoEvents calls let it paint between steps. The order is: stretch the network to fill
            ' the screen, run the Fruchterman-Reingold layout, then partition over
            ' fgNetwork.igNodeCount nodes.
            Dim fgNetwork As New Network
            fgNetwork.sgPajekFileToLoad = sgSaveNetworkFileName
            fgNetwork.WindowState = FormWindowState.Maximized
            fgNetwork.Show()
            fgNetwork.mnuDrawArrowsOnLines.Checked = False
            fgNetwork.mnuAutoGetNodeNames.Checked = True
            Application.DoEvents()

            fgNetwork.StretchNetworkToFillScreen(0, 0, True)
            Application.DoEvents()
            fgNetwork.RunFruchtermanReingoldLayoutOnCurrentGraph(False, False, True)

            fgNetwork.NewmanPartition(fgNetwork.igNodeCount, 0.0001)

            fgNetwork.BringToFront()
        Else
            ' The failure message depends on the query source. With a URL, the actual search
            ' string is put in the message box caption so the user can see what was searched for.
            If sgMainSiteNameForWen <> "" Then
                MsgBox("Sorry, no matches for the " & s_SiteLookup & " were found. No Web Environment Network can be drawn.")
            Else
                MsgBox("Sorry, no URL citations to " & sgMainURLForWen & " were found. No Web Environment Network can be drawn.", , "The search was:" & s_SiteLookup)
            End If
        End If
    End Sub

    ''' <summary>
    ''' After the link search type is chosen, either advanced option leads to an extra panel, which
    ''' is query splitting for a report or site-or-domain for a diagram. Without one, ProcessData
    ''' runs at once, and if neither report option is checked nothing further happens.
    ''' </summary>
    Private Sub cmdLinkSearchTypeOK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdLinkSearchTypeOK.Click

        pnlLinkSearchType.Visible = False

        If optCreateLIRE.Checked = True Then
            If chkShowProfessionalAdvancedOptions.Checked = True OrElse chkShowAdvancedOptions.Checked = True Then
                AlignFormToPanel(pnlQuerySplitting)
            Else 'go straight on to the search/download/make ADhoc stage
                ProcessData()
            End If
        ElseIf optCreateNetworkDiagram.Checked = True Then
            If chkShowProfessionalAdvancedOptions.Checked = True OrElse chkShowAdvancedOptions.Checked = True Then
                AlignFormToPanel(pnlSiteOrDomain)
            Else 'go straight on to the search/download/make ADhoc stage
                ProcessData()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Whenever the wizard closes, for any reason, the classic interface form is shown again.
    ''' </summary>
    Private Sub frmWizard_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Closed

        'Code to stop crash if classic interface closed
        fgClassicInterfaceForm.Show()
    End Sub

    ''' <summary>
    ''' Choosing co-inlinks forces the long results option. That raises
    ''' optUseLongResults_CheckedChanged, which enables gpxADM.
    ''' </summary>
    Private Sub cmdLinksOrColinks_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdLinksOrColinks.Click

        pnlLinksOrColinks.Visible = False
        If optCoInlinks.Checked = True Then
            optUseLongResults.Checked = True
        End If
        AlignFormToPanel(pnlDataType)
    End Sub

    Private Sub lklHelpLabel_LinkClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles lklHelpLabel.LinkClicked

        Dim sHyperlink As String = "http://webtool.example/searcher/usingPelneRel.html"

        ' The link is marked visited before the launch is tried, so it shows as visited even if
        ' the browser fails to open.
        lklHelpLabel.LinkVisited = True

        Try
            System.Diagnostics.Process.Start(sHyperlink)
        Catch exp As Exception
            MessageBox.Show("Unable to open help link http://webtool.example/searcher/usingPelneRel.html")
        End Try
    End Sub

    Private Sub cmdDiagramOptionsOK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdDiagramOptionsOK.Click


        ' And binds tighter than Or. The professional option alone leads to query splitting, but
        ' the ordinary advanced option does so only when
        ' bgIncludeQuerySplittingInRestrictedVersion is True, and otherwise ProcessData runs.
        If chkShowProfessionalAdvancedOptions.Checked = True Or chkShowAdvancedOptions.Checked = True And ResultsFilesProcessing.bgIncludeQuerySplittingInRestrictedVersion = True Then
            AlignFormToPanel(pnlQuerySplitting)
        Else
            ProcessData()
        End If

    End Sub

    Private Sub cmdEnvAdvOptionsOK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdEnvAdvOptionsOK.Click

        'get rid of the string of ignored fodder that pops up in networks
        sgIrrelevantWENLinkTargets = txtWenSitesIgnore.Text
        ' The big-site list is appended only when its box is ticked. Then spaces are removed,
        ' double pipes are collapsed and edge pipes are trimmed. For example, "a.com | b.com|"
        ' plus an empty big-site list becomes "a.com | b.com||", then "a.com|b.com||", then
        ' "a.com|b.com|", and finally "a.com|b.com".
        If chkExcludeBigSitesFromWENLinkTargets.Checked = True Then
            sgIrrelevantWENLinkTargets += "|" & txtBigSitesToExcludeFromWENLinkTargets.Text
        End If
        sgIrrelevantWENLinkTargets = sgIrrelevantWENLinkTargets.Replace(" ", "").Replace("||", "|")
        sgIrrelevantWENLinkTargets = sgIrrelevantWENLinkTargets.Trim(CType("|", Char))

        ' This panel always goes on to query splitting, whatever options are set.
        pnlEnvironmentOptions.Visible = False
        AlignFormToPanel(pnlQuerySplitting)

    End Sub

    Private Sub optUseLongResults_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles optUseLongResults.CheckedChanged

        ' The ADM group box can be used only while the long results option is selected.
        gpxADM.Enabled = optUseLongResults.Checked
    End Sub

    Private Sub cmdURLsAssociatedOK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdURLsAssociatedOK.Click

        pnlSiteOrDomain.Visible = False
        AlignFormToPanel(pnlLinksOrColinks)
    End Sub

    Private Sub lklTermsOfUse_LinkClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles lklTermsOfUse.LinkClicked

        Dim sHyperlink As String = "http://help.live.com/help.aspx?project=searchtou&market=en-us"

        lklTermsOfUse.LinkVisited = True

        Try
            System.Diagnostics.Process.Start(sHyperlink)
        Catch exp As Exception
            MessageBox.Show("Unable to open link " & sHyperlink)
        End Try

    End Sub

    Private Sub txtMinURLFreqToRemove_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles txtMinURLFreqToRemove.Validating

        Dim iTemp As Integer

        Try
            ' Setting e.Cancel keeps focus in the box until the entry is accepted.
            iTemp = Val(txtMinURLFreqToRemove.Text)
        Catch ex As Exception
            MsgBox("This text box must contain an integer. Set it to 0 to ignore duplicate URL filtering")
            e.Cancel = True
        End Try
    End Sub

    Private Sub llblWEN_LinkClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles llblWEN.LinkClicked
        ClickLink(llblWEN, "http://webtool.example/searcher/FAQ.html#WebEnvironmentReport")
    End Sub

    Private Sub llblWIRE_LinkClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles llblWIRE.LinkClicked

        ClickLink(llblWIRE, "http://webtool.example/searcher/FAQ.html#Whatexactlyisawebimpactreport")
    End Sub

    ''' <summary>
    ''' The label is marked visited only after the launch succeeds. A failure shows the link in a
    ''' message box instead of raising an error.
    ''' </summary>
    Private Sub ClickLink(ByRef llblLinkLabel As LinkLabel, ByRef sLink As String)

        Try
            System.Diagnostics.Process.Start(sLink)
            llblLinkLabel.LinkVisited = True
        Catch exp As Exception
            MessageBox.Show("Unable to open link " & sLink)
        End Try

    End Sub

    Private Sub llblLireInfo_LinkClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles llblLireInfo.LinkClicked
        ClickLink(llblLireInfo, "http://webtool.example/searcher/FAQ.html#Whatexactlyisalinkimpactreport")
    End Sub

    Private Sub llblNetworkInfo_LinkClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles llblNetworkInfo.LinkClicked

        ClickLink(llblNetworkInfo, "http://webtool.example/searcher/FAQ.html#Whatexactlyisanetworkdiagram")
    End Sub

    Private Sub txtWindowsAzureKey_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtGoogleKey.Click

        ' Only the exact placeholder text is cleared, so a key the user has already typed survives
        ' later clicks.
        If txtGoogleKey.Text = "[Enter Google key here to use Wizard or Bing]" Then
            txtGoogleKey.Text = ""
        End If
    End Sub

    Private Sub txtGoogleKey_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtGoogleKey.Validated

        ' Nothing changes unless the key registers. On success the Cognitive Services inputs and
        ' chkUseGigablast are hidden, which leaves the Google key as the search source, and Step 1
        ' is enabled.
        If GoogleCustomSearch.b_RegisterGoogleCustomSearchAPIKey(txtGoogleKey.Text) Then
            cmdStep1OK.Enabled = True
            txtGoogleKey.Visible = False
            llblGetGoogleKey.Visible = False
            lblGoogle.Text = "Google key loaded"
            txtWindowsCogServeKey.Visible = False
            llblGetCognitiveKey.Visible = False
            lblCogServices.Visible = False
            chkUseGigablast.Visible = False
        End If
    End Sub

    Private Sub optCreateWIRE_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles optCreateWIRE.CheckedChanged

        ' When Bing, Cognitive Services and Google keys are all empty, Step 1 is disabled. This
        ' variant does not check chkUseGigablast, unlike the other report-type handlers. None of
        ' these handlers re-enable the button when a key exists.
        If optCreateWIRE.Checked Then
            If BingSearch.sgWindowsAzureAccountKey = "" Then
                If BingCognitiveServices.sgWindowsCognitiveServicesServiceAccountKey = "" Then
                    If GoogleCustomSearch.sgGoogleCustomSearchAPIKey = "" Then
                        cmdStep1OK.Enabled = False
                    End If
                End If
            End If
        End If
    End Sub

    Private Sub optCreateLIRE_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles optCreateLIRE.CheckedChanged
        ' Blocks Step 1 for a link report when there is no search key and chkUseGigablast is not
        ' ticked.
        If optCreateLIRE.Checked Then
            If BingSearch.sgWindowsAzureAccountKey = "" Then
                If BingCognitiveServices.sgWindowsCognitiveServicesServiceAccountKey = "" Then
                    If GoogleCustomSearch.sgGoogleCustomSearchAPIKey = "" Then
                        If chkUseGigablast.Checked = False Then
                            cmdStep1OK.Enabled = False
                        End If

                    End If
                End If
            End If
        End If
    End Sub

    Private Sub optCreateNetworkDiagram_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles optCreateNetworkDiagram.CheckedChanged
        ' Applies the same key check as the link report option, this time for the network diagram.
        If optCreateNetworkDiagram.Checked Then
            If BingSearch.sgWindowsAzureAccountKey = "" Then
                If BingCognitiveServices.sgWindowsCognitiveServicesServiceAccountKey = "" Then
                    If GoogleCustomSearch.sgGoogleCustomSearchAPIKey = "" Then
                        If chkUseGigablast.Checked = False Then
                            cmdStep1OK.Enabled = False
                        End If
                    End If
                End If
            End If
        End If
    End Sub

    Private Sub optTextComentionDiagram_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles optTextComentionDiagram.CheckedChanged

        ' Applies the same key check, this time for the text co-mention diagram.
        If optTextComentionDiagram.Checked Then
            If BingSearch.sgWindowsAzureAccountKey = "" Then
                If BingCognitiveServices.sgWindowsCognitiveServicesServiceAccountKey = "" Then
                    If GoogleCustomSearch.sgGoogleCustomSearchAPIKey = "" Then
                        If chkUseGigablast.Checked = False Then
                            cmdStep1OK.Enabled = False
                        End If
                    End If
                End If
            End If
        End If
    End Sub

    Private Sub optWebEnvironmentNetwork_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles optWebEnvironmentNetwork.CheckedChanged
        ' Applies the same key check, this time for the Web Environment Network.
        If optWebEnvironmentNetwork.Checked Then
            If BingSearch.sgWindowsAzureAccountKey = "" Then
                If BingCognitiveServices.sgWindowsCognitiveServicesServiceAccountKey = "" Then
                    If GoogleCustomSearch.sgGoogleCustomSearchAPIKey = "" Then
                        If chkUseGigablast.Checked = False Then
                            cmdStep1OK.Enabled = False
                        End If
                    End If
                End If
            End If
        End If
    End Sub

    Private Sub optShowClassicInterface_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles optShowClassicInterface.CheckedChanged
        ' The classic interface needs no search key, so choosing it always re-enables Step 1.
        cmdStep1OK.Enabled = True
    End Sub

    Private Sub llblGetGoogleKey_LinkClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles llblGetGoogleKey.LinkClicked

        ClickLink(llblGetGoogleKey, "http://webtool.example/searcher/GoogleCustomSearchRegister.html")
    End Sub

    Private Sub llblQuerySplittingHelp_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles llblQuerySplittingHelp.LinkClicked

        ClickLink(llblQuerySplittingHelp, "http://webtool.example/searcher/QuerySplitting.html")
    End Sub

    Private Sub cmdSearchMarketOK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdSearchMarketOK.Click

        pnlSearchMarkets.Visible = False

        'get search markets
        If chkUseSearchMarkets.Checked = True Then
            If txtSearchMarkets.Text <> "" Then
                sgSearchMarketsToUse = txtSearchMarkets.Text
                MsgBox("Please ignore all the search markets options in the Bing Search Options dialog box - these have now been set")
            Else
                sgSearchMarketsToUse = ""
            End If
        Else
            sgSearchMarketsToUse = ""
        End If

        SelectPanelAfterStepOneOrSearchMarkets()
    End Sub

    Private Sub llblLanguageLocation_LinkClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles llblLanguageLocation.LinkClicked
        ClickLink(llblLanguageLocation, "http://msdn.microsoft.com/en-us/library/dd251064.aspx")
    End Sub

    Private Sub chkUseSearchMarkets_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkUseSearchMarkets.CheckedChanged
        ' The market text box and its info label follow the checkbox in both directions.
        txtSearchMarkets.Visible = chkUseSearchMarkets.Checked
        lblSearchMarketInfo.Visible = chkUseSearchMarkets.Checked
    End Sub

    Private Sub llblWhatIsURLCitation_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles llblWhatIsURLCitation.LinkClicked
        ClickLink(llblWhatIsURLCitation, "http://webtool.example/searcher/FAQ.html#URLCitation")
    End Sub

    Private Sub lklblWhatIsTitleMention_LinkClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles lklblWhatIsTitleMention.LinkClicked
        ClickLink(lklblWhatIsTitleMention, "http://webtool.example/searcher/FAQ.html#titleMention")
    End Sub

    Private Sub llblWhatIsLinkedTitleMention_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles llblWhatIsLinkedTitleMention.LinkClicked
        ClickLink(llblWhatIsLinkedTitleMention, "http://webtool.example/searcher/FAQ.html#linkedTitleMention")
    End Sub

    Private Sub optLinkedTitleMentionSearches_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles optLinkedTitleMentionSearches.CheckedChanged
        ' The per-link checking option is shown only outside the restricted version. Nothing here
        ' hides it again when the option is later unchecked.
        If optLinkedTitleMentionSearches.Checked And ResultsFilesProcessing.bgRestrictedVersion = False Then
            chkCheckLinksIndividually.Visible = True
        End If
    End Sub

    Private Sub optEntireURL_CheckedChanged(sender As Object, e As EventArgs) Handles optEntireURL.CheckedChanged
        ' Each of these two handlers sets the warning label to its own option's state, so the last
        ' one raised decides whether the label is visible.
        lblDirectoryURLWarning.Visible = optEntireURL.Checked
    End Sub

    Private Sub optDomainAndDirectory_CheckedChanged(sender As Object, e As EventArgs) Handles optDomainAndDirectory.CheckedChanged
        lblDirectoryURLWarning.Visible = optDomainAndDirectory.Checked
    End Sub

    Private Sub txtWindowsCogServeKey_Click(sender As Object, e As EventArgs) Handles txtWindowsCogServeKey.Click
        ' Clears only the exact placeholder text, just as the Google key box does.
        If txtWindowsCogServeKey.Text = "[Enter Windows Cognitive Services Key to use Wizard or Bing]" Then
            txtWindowsCogServeKey.Text = ""
        End If
    End Sub

    Private Sub txtWindowsCogServeKey_Validated(sender As Object, e As EventArgs) Handles txtWindowsCogServeKey.Validated
        ' A registered key also shows the Bing search options group on the Search form. The Google
        ' and chkUseGigablast inputs are hidden, leaving Cognitive Services as the search source.
        If BingCognitiveServices.b_RegisterCognitiveServicesKey(txtWindowsCogServeKey.Text) Then
            Search.gpbBingSearchOptions.Visible = True
            cmdStep1OK.Enabled = True
            txtGoogleKey.Visible = False
            llblGetGoogleKey.Visible = False
            lblGoogle.Visible = False
            chkUseGigablast.Visible = False
            txtWindowsCogServeKey.Visible = False
            llblGetCognitiveKey.Visible = False
            lblCogServices.Text = "Cognitive services key loaded"
        End If
    End Sub

    Private Sub llblGetCognitiveKey_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles llblGetCognitiveKey.LinkClicked
        ' The cost warning is shown before the key page is opened.
        MsgBox("Warning! Please try the free trial of the Cognitive key but do not sign up for the paid version of the Cognitive key until you are fully aware of the costs. It needs up to 20 uses per web query.")

        ClickLink(llblGetCognitiveKey, "http://webtool.example/searcher/CognitiveKey.html")
    End Sub

    Private Sub chkShowProfessionalAdvancedOptions_CheckedChanged(sender As Object, e As EventArgs) Handles chkShowProfessionalAdvancedOptions.CheckedChanged
        ' Once ticked, the checkbox hides itself, so it cannot be unticked from this form and
        ' chkUseGigablast stays visible.
        If chkShowProfessionalAdvancedOptions.Checked = True Then
            chkUseGigablast.Visible = True
            chkShowProfessionalAdvancedOptions.Visible = False
        End If
    End Sub

    Private Sub chkUseGigablast_CheckedChanged(sender As Object, e As EventArgs) Handles chkUseGigablast.CheckedChanged
        ' Ticking enables Step 1, hides both key inputs and sets GenericSearch.bgUsePageCounts.
        ' Unticking reverses none of these changes.
        If chkUseGigablast.Checked = True Then
            cmdStep1OK.Enabled = True
            txtGoogleKey.Visible = False
            llblGetGoogleKey.Visible = False
            lblGoogle.Visible = False
            txtWindowsCogServeKey.Visible = False
            llblGetCognitiveKey.Visible = False
            lblCogServices.Visible = False
            GenericSearch.bgUsePageCounts = True
        End If
    End Sub

    Private Sub txtGoogleKey_TextChanged(sender As Object, e As EventArgs) Handles txtGoogleKey.TextChanged

    End Sub

    Private Sub txtWindowsCogServeKey_TextChanged(sender As Object, e As EventArgs) Handles txtWindowsCogServeKey.TextChanged

    End Sub


End Class
