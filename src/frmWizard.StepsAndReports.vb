' Walks the user through a chain of panels that pick a report type, an input file and options,
' then hands the work to the shared classic interface form. Each step hides its own panel and
' calls AlignFormToPanel for the next one. Every path that runs a report ends in ProcessData,
' which copies the wizard's choices onto fgClassicInterfaceForm and calls one Automatic routine
' chosen by the checked report option. The routines build search files beside
' ofdOpenFile.FileName, run them through the classic form, then write reports or open a network
' diagram. State is shared through global sg and bg variables and the open-file dialog, so a file
' must be confirmed before ProcessData runs.
Option Strict Off
Option Explicit On

Partial Public Class frmWizard
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' The report-type panel is the first step shown. The professional advanced checkbox is made
    ''' visible only when bgRestrictedVersion is False.
    ''' </summary>
    Private Sub frmWizard_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        AlignFormToPanel(pnlSelectReportType)

        If bgRestrictedVersion = False Then chkShowProfessionalAdvancedOptions.Visible = True

        'START ADVANCED OPTIONS
        cboQuerySplittingLevel.Items.Add("0")
        cboQuerySplittingLevel.Items.Add("1")
        cboQuerySplittingLevel.Items.Add("2")
        cboQuerySplittingLevel.Items.Add("3")
        cboQuerySplittingLevel.Text = "0"

        ' The Web Environment Network exclusion boxes start with the current global lists.
        txtWenSitesIgnore.Text = sgIrrelevantWENLinkTargets
        txtBigSitesToExcludeFromWENLinkTargets.Text = sgBigSitesToExcludeFromWENLinkTargets

        ' Runs last, so it can override the visibility of controls set up in the designer once the
        ' keys are known.
        HideAzureKeyIfNecessary()

    End Sub
    ''' <summary>
    ''' Runs only when the Azure key or the Cognitive Services key is already non-empty. In that
    ''' case the key boxes, their link labels and their captions are hidden and step 1 can be
    ''' confirmed at once. When both keys are empty, nothing is changed.
    ''' </summary>
    Private Sub HideAzureKeyIfNecessary()
        'If an Azure Key is detected at run time the user can use if for Bing searches and the Google key line will be hidden

        If sgWindowsAzureAccountKey <> "" Or sgWindowsCognitiveServicesServiceAccountKey <> "" Then
            txtGoogleKey.Visible = False
            txtWindowsCogServeKey.Visible = False
            llblGetGoogleKey.Visible = False
            llblGetCognitiveKey.Visible = False
            lblGoogle.Visible = False
            lblCogServices.Visible = False
            cmdStep1OK.Enabled = True

        End If
    End Sub
    ''' <summary>
    ''' Moves the panel to the form's top-left corner and sizes the form to fit it with a margin,
    ''' then centres it. For example, a 400 by 300 panel gives a 410 by 340 form. This does not hide
    ''' any other panel, so callers hide the current panel first.
    ''' </summary>
    Private Sub AlignFormToPanel(ByRef pnlPanel As System.Windows.Forms.Panel)

        pnlPanel.Visible = True
        pnlPanel.Left = 0
        pnlPanel.Top = 0

        Width = pnlPanel.Width + 10
        Height = pnlPanel.Height + 40
        CenterToScreen()
    End Sub
    ''' <summary>
    ''' Refuses to continue unless at least one search key is set, Gigablast is chosen, or the
    ''' classic interface is chosen. Choosing the classic interface closes the wizard without
    ''' running anything.
    ''' </summary>
    Private Sub cmdStep1OK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdStep1OK.Click
        If sgWindowsAzureAccountKey = "" And sgWindowsCognitiveServicesServiceAccountKey = "" And sgGoogleCustomSearchAPIKey = "" And chkUseGigablast.Checked = False And optShowClassicInterface.Checked = False Then
            MsgBox("Warning! You must enter an account key to use web searches.")
            Exit Sub
        End If

        ' Step 1 is hidden before routing. A branch that returns to step 1 must show
        ' pnlSelectReportType again through AlignFormToPanel.
        pnlSelectReportType.Visible = False

        If optShowClassicInterface.Checked = True Then
            Me.Close()
            Exit Sub
        End If

        SelectPanelAfterStepOneOrSearchMarkets()


    End Sub
    ''' <summary>
    ''' WIRE and text co-mention reports go to the search-text file panel, which is handled by
    ''' cmdWireFileEnter_Click. LIRE and network diagrams go to the sites panel, which is handled by
    ''' cmdLireFileEnter_Click. The Web Environment Network is set up entirely here with dialogs.
    ''' </summary>
    Private Sub SelectPanelAfterStepOneOrSearchMarkets()

        If optCreateWIRE.Checked = True Then
            AlignFormToPanel(pnlWireTextEnter)

        ElseIf optCreateLIRE.Checked = True Then
            AlignFormToPanel(pnlDomainsURLsTitlesEnter)

        ElseIf optCreateNetworkDiagram.Checked = True Then
            ' Forcing hit count estimates here later makes ProcessData clear the get-all-matches
            ' setting. It also makes cmdDataTypeOK skip the splitting panel and makes the Pajek
            ' conversion skip preferred counts.
            optHitCountEstimates.Checked = True 'To speed up LIRES so that thousands and millons of hits are not seen
            AlignFormToPanel(pnlDomainsURLsTitlesEnter)

        ElseIf optTextComentionDiagram.Checked = True Then
            AlignFormToPanel(pnlWireTextEnter) 'optTextComentionDiagram dialog screen

        ElseIf optWebEnvironmentNetwork.Checked = True Then

            ' sfdSaveFile is shared, so its filter is saved here and restored on both the OK and
            ' the cancel branch.
            Dim origFilter As String = sfdSaveFile.Filter

            sfdSaveFile.Filter = "Pajek network file (*.net)|*.net"
            sfdSaveFile.Title = "Enter a filename to save the Web Environment Network"

            If sfdSaveFile.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                sfdSaveFile.Filter = origFilter 'Restore as this variable is global; and could use other filters.
                ' The chosen .net path is kept in a global and is not passed on as an argument.
                sgSaveNetworkFileName = sfdSaveFile.FileName
                sgMainURLForWen = InputBox("Enter the domain name of your web site - or home page URL if it shares a domain name. The diagram shows only the domain, though.")
                If chkShowAdvancedOptions.Checked = True Then
                    ' The site name is asked for only with advanced options. Otherwise
                    ' sgMainSiteNameForWen keeps whatever value it already held.
                    sgMainSiteNameForWen = InputBox("Enter the name of your web site IN QUOTES to run a title mention search for it - leave blank if it is not unique to the site.")
                End If
                ' An empty domain returns to step 1 without running anything. A cancelled InputBox gives
                ' an empty domain too.
                If sgMainURLForWen <> "" Then
                    If chkShowAdvancedOptions.Checked = True Then
                        ' Advanced users get the environment options panel. Otherwise ProcessData
                        ' runs at once, using the current chkIgnoreBigSites and
                        ' txtBigSiteMinInlinks values.
                        AlignFormToPanel(pnlEnvironmentOptions)
                    Else
                        ProcessData()
                    End If
                Else
                    AlignFormToPanel(pnlSelectReportType)
                End If
            Else
                'Restore as this variable is global; and could use other filters.
                sfdSaveFile.Filter = origFilter
                ' A cancelled save dialog returns the user to the report-type choice.
                AlignFormToPanel(pnlSelectReportType)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Picks the file of searches. Cancelling leaves the current panel visible, so the user can try
    ''' again.
    ''' </summary>
    Private Sub cmdWireFileEnter_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdWireFileEnter.Click

        ofdOpenFile.Title = "Select the text file containing the searches"

        If ofdOpenFile.ShowDialog() <> DialogResult.OK Then Exit Sub

        If optTextComentionDiagram.Checked = True And (chkShowAdvancedOptions.Checked = True Or chkShowProfessionalAdvancedOptions.Checked = True) Then
            ' Extra text is offered only for co-mention diagrams, and only with either advanced
            ' option ticked. For the other report types, sgExtraTextForEachSearch keeps its
            ' previous value.
            sgExtraTextForEachSearch = InputBox("Enter extra text to add to each search here, if any, (e.g., -site:ac.uk or University)")
            If sgExtraTextForEachSearch <> "" Then
                ' For example, "University" becomes " University", and " -site:ac.uk" becomes "
                ' -site:ac.uk". The Replace on the next line then turns that back into "
                ' -site:ac.uk".
                sgExtraTextForEachSearch = " " & sgExtraTextForEachSearch 'Add the extra space in case the original file is the last search word
                sgExtraTextForEachSearch = sgExtraTextForEachSearch.Replace("  ", " ") 'Just in case another extra space is added
            End If
        End If

        pnlWireTextEnter.Visible = False

        ' The two report types use different tests. Co-mention diagrams reach the splitting panel
        ' only with ordinary advanced options plus bgIncludeQuerySplittingInRestrictedVersion.
        ' WIRE reports also reach it through the professional checkbox alone.
        If optTextComentionDiagram.Checked = True Then
            If chkShowAdvancedOptions.Checked = True And bgIncludeQuerySplittingInRestrictedVersion = True Then
                AlignFormToPanel(pnlQuerySplitting)
            Else
                ProcessData()
            End If
        Else
            If chkShowProfessionalAdvancedOptions.Checked = True Or (chkShowAdvancedOptions.Checked = True And bgIncludeQuerySplittingInRestrictedVersion = True) Then
                AlignFormToPanel(pnlQuerySplitting)
            Else
                ProcessData()
            End If
        End If


    End Sub

    ''' <summary>
    ''' Serves both the LIRE button and the domains/URLs/titles button. The file is read here only
    ''' to count its sites and to learn whether it holds title searches. The arrays it fills are
    ''' discarded, and the later routines reread ofdOpenFile.FileName.
    ''' </summary>
    Private Sub cmdLireFileEnter_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdLireFileEnter.Click, cmdDomainsURLsTitlesEnter.Click

        ofdOpenFile.Title = "Select the plain text file containing the web sites or URLs, one per line"

        If ofdOpenFile.ShowDialog() <> DialogResult.OK Then Exit Sub 'User pressed cancel

        If optCreateNetworkDiagram.Checked = True And (chkShowAdvancedOptions.Checked = True Or chkShowProfessionalAdvancedOptions.Checked = True) Then
            sgExtraTextForEachSearch = InputBox("Enter extra text to add to each search here, if any, (e.g., -site:ac.uk or University)")
            If sgExtraTextForEachSearch <> "" Then
                sgExtraTextForEachSearch = " " & sgExtraTextForEachSearch 'Add the extra space in case the original file is the last search word
                sgExtraTextForEachSearch = sgExtraTextForEachSearch.Replace("  ", " ") 'Just in case another extra space is added
            End If
        End If

        pnlDomainsURLsTitlesEnter.Visible = False

        'Check if the file contains both titles and domains/URLs, and ask what to do.
        Dim iNumberOfSites As Integer
        Dim bontainsTitleSearches As Boolean
        Dim stArrayOfDomainNamesOrUrls(,) As String
        Dim stArrayOfSearchTitles(,) As String
        Dim stDomainOrURLFromSearch() As String
        Dim ilTitleStartIndexes(), ilDomainOrUrlStartIndexes() As Integer

        ReadNamesAndDomainsFile(ofdOpenFile.FileName, False, stArrayOfDomainNamesOrUrls, stArrayOfSearchTitles, _
                                stDomainOrURLFromSearch, iNumberOfSites, ilTitleStartIndexes, ilDomainOrUrlStartIndexes, _
                                bontainsTitleSearches)

        ' Files containing title searches always go to the link search type panel first, whatever
        ' the report type.
        If bontainsTitleSearches = True Then
            AlignFormToPanel(pnlLinkSearchType)
        Else
            If optCreateLIRE.Checked = True Then
                ' For LIRE, either advanced checkbox is enough to show the splitting panel. Unlike
                ' the other steps, bgIncludeQuerySplittingInRestrictedVersion is not checked here.
                If chkShowProfessionalAdvancedOptions.Checked = True Or chkShowAdvancedOptions.Checked = True Then
                    AlignFormToPanel(pnlQuerySplitting)
                Else
                    ProcessData()
                End If
            ElseIf optCreateNetworkDiagram.Checked = True Then
                ' A network compares every site with every site, so the query count grows as the
                ' square of the site count. For example, 60 sites give 3600 queries.
                Dim iHowManySearchesRequired As Integer = iNumberOfSites * iNumberOfSites

                'Try a master network link
                Dim stWebAddress As String = "http://networkhelp.example/searcher/FAQ.htm#MaximumNetworkSize"

                ' Any failure to open the page in the default browser is ignored, so the wizard
                ' carries on.
                Try
                    Process.Start(stWebAddress)
                Catch ex As System.Exception

                End Try
                ' Only a Yes answer stops the run. End terminates the whole application at once.
                ' No and Cancel both continue with the oversized file.
                If iNumberOfSites > 50 Then
                    If MsgBox("Warning! Your file contains " & iNumberOfSites & " websites. The recommended maximum is 50 for a network diagram. More sites creates a messy network." & vbNewLine & _
                              "Your network size requires up to about " & iHowManySearchesRequired & "Bing queries." & vbNewLine & _
                              "You are recommended to give up and try again with only the top 50 websites." & vbNewLine & vbNewLine & _
                              "Give up?", MsgBoxStyle.YesNoCancel) = MsgBoxResult.Yes Then
                        End
                    End If
                End If

                If chkShowProfessionalAdvancedOptions.Checked = True Or chkShowAdvancedOptions.Checked = True Then
                    ' Advanced users next choose site or domain matching. Otherwise the network is
                    ' built with the default options.
                    AlignFormToPanel(pnlSiteOrDomain)
                Else
                    ProcessData()
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' A non-zero level needs confirmation. Any answer other than Yes resets the level to "0" and
    ''' stays on the panel, so pressing OK again runs without splitting. Level "0" goes straight to
    ''' ProcessData.
    ''' </summary>
    Private Sub cmdQuerySplittingOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdQuerySplittingOK.Click
        If cboQuerySplittingLevel.Text <> "0" Then
            If MsgBox("Are you sure you want to use query splitting? This can cost you a ***lot*** of money through extra queries if you are paying.", MsgBoxStyle.YesNoCancel) <> MsgBoxResult.Yes Then
                cboQuerySplittingLevel.Text = "0"
                Exit Sub
            End If
        End If

        ProcessData()

    End Sub

    Private Sub cmdSearchEngineOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdSearchEngineOK.Click

        pnlSearchEngineChoice.Visible = False
        ' Uses the same splitting-panel test as the WIRE branch of cmdWireFileEnter_Click.
        If chkShowProfessionalAdvancedOptions.Checked = True Or (chkShowAdvancedOptions.Checked = True And bgIncludeQuerySplittingInRestrictedVersion = True) Then
            AlignFormToPanel(pnlQuerySplitting)
        Else
            ProcessData()
        End If

    End Sub

    ''' <summary>
    ''' Hit count estimates bypass the splitting panel even for advanced users, so splitting stays
    ''' at whatever level is currently selected.
    ''' </summary>
    Private Sub cmdDataTypeOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdDataTypeOK.Click
        pnlDataType.Visible = False

        If (chkShowProfessionalAdvancedOptions.Checked = True Or (chkShowAdvancedOptions.Checked = True And bgIncludeQuerySplittingInRestrictedVersion = True)) And optHitCountEstimates.Checked = False Then
            AlignFormToPanel(pnlQuerySplitting)
        Else
            ProcessData()
        End If

    End Sub

    ''' <summary>
    ''' Runs the chosen report. The Bing options dialog is modal, so it must close before any work
    ''' starts. The classic form is shown with a wait cursor, and DoEvents lets it paint before the
    ''' long run. The wizard's settings are then pushed onto that form, the wizard is hidden, and
    ''' one report routine runs. For diagram reports, control returns here afterwards to reset the
    ''' cursor, minimise the classic form and close the wizard.
    ''' </summary>
    Private Sub ProcessData()
        If (sgWindowsCognitiveServicesServiceAccountKey <> "" And chkShowAdvancedOptions.Checked = True) Or chkShowProfessionalAdvancedOptions.Checked = True Then
            Dim BingOptionsForm As New BingOptions
            BingOptionsForm.ShowDialog()
        End If

        fgClassicInterfaceForm.Show()
        fgClassicInterfaceForm.Cursor = Cursors.WaitCursor
        Application.DoEvents()

        ' Gigablast takes precedence over a Google key. If neither applies, the engine menu items
        ' are left as they are.
        If chkUseGigablast.Checked = True Then
            fgClassicInterfaceForm.mnuGigablast.Checked = True
        Else
            If sgGoogleCustomSearchAPIKey <> "" Then
                fgClassicInterfaceForm.mnuGoogleCustomSearchAPI.Checked = True
            End If
        End If

        ' Both the menu item and the global flag are cleared, so the searches use estimates
        ' whichever one the run reads.
        If optHitCountEstimates.Checked = True Then
            fgClassicInterfaceForm.mnuGetAllSearchMatches.Checked = False
            bgGetAllSearchEngineMatches = False
        End If
        'END ADVANCED OPTIONS

        If Val(cboQuerySplittingLevel.Text) > 0 Then
            ' Only levels above 0 are copied. The classic form then re-reads its controls into its
            ' global search variables, which is why the values are copied before
            ' InitialiseGlobalSearchVariablesFromMainForm is called. Non-numeric level text gives
            ' Val 0, so no splitting is used.
            fgClassicInterfaceForm.chkUseQuerySplitting.Checked = True
            fgClassicInterfaceForm.cboQuerySplittingLevel.Text = cboQuerySplittingLevel.Text
            fgClassicInterfaceForm.txtMinQueryResultsToSplit.Text = txtMinMatchesToSplit.Text
            fgClassicInterfaceForm.InitialiseGlobalSearchVariablesFromMainForm()
        End If

        Me.Hide()

        If optCreateWIRE.Checked = True Then
            ' After a WIRE run the application ends, so the lines below run only for the other
            ' report types.
            AutomaticWIRE()
            End
        ElseIf optCreateLIRE.Checked = True Then
            AutomaticLIRE()

        ElseIf optCreateNetworkDiagram.Checked = True Then
            AutomaticNetworkDiagram()

        ElseIf optWebEnvironmentNetwork.Checked = True Then
            ' Empty or non-numeric text in txtBigSiteMinInlinks gives 0 through Val.
            AutomaticWebEnvironmentNetwork(chkIgnoreBigSites.Checked, CInt(Val(txtBigSiteMinInlinks.Text)))

        ElseIf optTextComentionDiagram.Checked = True Then
            TextComentionDiagram()
        End If

        Application.DoEvents()

        fgClassicInterfaceForm.Cursor = Cursors.Default
        ' Minimising the classic form leaves the diagram window in front.
        fgClassicInterfaceForm.WindowState = FormWindowState.Minimized

        Me.Close()

    End Sub
    ''' <summary>
    ''' The chosen file already holds the searches, so it is run directly. When markets are set, a
    ''' markets file is written for it first. stOutFileName starts unset and is then given to the
    ''' report, so the report relies on RunAutomaticSearchesFromFile filling it in.
    ''' </summary>
    Private Sub AutomaticWIRE()
        Dim stOutFileName, stSearchWordInFileName, stWorkbookFilename As String
        Dim bAbortRun As Boolean = False

        If sgSearchMarketsToUse <> "" Then
            MakeSearchMarketsFile(ofdOpenFile.FileName, sgSearchMarketsToUse)
        End If

        fgClassicInterfaceForm.RunAutomaticSearchesFromFile(ofdOpenFile.FileName, stOutFileName, "")

        fgClassicInterfaceForm.ReportADMcountSummariesofURListorLongResultsFile(6, stOutFileName)

    End Sub
    ''' <summary>
    ''' Builds title-mention and URL-citation search files from the sites file, then runs one of
    ''' them according to the search type option. The report is run on the results, and the
    ''' application then ends.
    ''' </summary>
    Private Sub AutomaticLIRE()

        Dim stTitleSearchFilename, stURLCitationILIRESearchFilename As String
        Dim stSearchWordInFileName, stOutFileName As String
        Dim bAbortRun, bAllSiteInlinks As Boolean
        Dim iNumberOfLinkedTitleMentionRunsInRestrictedVersion As Integer

        ' Both search files are named from the input file with its extension chopped, followed by
        ' a suffix such as " titleSch.txt".
        stTitleSearchFilename = s_ChopFileNameExtension(ofdOpenFile.FileName) & " titleSch.txt"
        stURLCitationILIRESearchFilename = s_ChopFileNameExtension(ofdOpenFile.FileName) & " URLciteSch.txt"

        bAllSiteInlinks = True
        MakeTitleAndURLCitationSiteInlinkSearches(ofdOpenFile.FileName, "", False, True, False, bAllSiteInlinks, _
                                                    stTitleSearchFilename, stURLCitationILIRESearchFilename)

        If optURLCitationSearches.Checked = True Then

            If sgSearchMarketsToUse <> "" Then
                MakeSearchMarketsFile(stURLCitationILIRESearchFilename, sgSearchMarketsToUse)
            End If

            fgClassicInterfaceForm.RunAutomaticSearchesFromFile(stURLCitationILIRESearchFilename, stOutFileName, "")

            ' The self-link removal is given the results file and a companion name made from the
            ' results file's chopped name plus "Orig.txt".
            stSearchWordInFileName = "Orig.txt"
            stSearchWordInFileName = s_ChopFileNameExtension(stOutFileName) & stSearchWordInFileName
            RemoveURLCitationSiteSelflinksFromLongSearchFile(stOutFileName, stSearchWordInFileName)

        ElseIf optTitleMentionSearches.Checked = True Or optLinkedTitleMentionSearches.Checked = True Then

            If sgSearchMarketsToUse <> "" Then
                MakeSearchMarketsFile(stTitleSearchFilename, sgSearchMarketsToUse)
            End If

            fgClassicInterfaceForm.RunAutomaticSearchesFromFile(stTitleSearchFilename, stOutFileName, "")

            If optLinkedTitleMentionSearches.Checked = True Then

                stSearchWordInFileName = s_ChopFileNameExtension(stOutFileName) & "_linked.txt"
                ' In every case, 3 is passed as the number of linked title mention runs.
                iNumberOfLinkedTitleMentionRunsInRestrictedVersion = 3
                Dim bCheckLinksIndividually As Boolean = chkCheckLinksIndividually.Checked
                ' Results are split into a "_linked.txt" file and a "_noLinks.txt" file, both
                ' named from the results file.
                CheckSearchResultsForLinkedMentionsThreaded(stOutFileName, stTitleSearchFilename, iNumberOfLinkedTitleMentionRunsInRestrictedVersion, _
                                                            bCheckLinksIndividually, stSearchWordInFileName,
                                                            (s_ChopFileNameExtension(stOutFileName) & "_noLinks.txt"), fgClassicInterfaceForm)
                ' The report then summarises only the results that contain links.
                stOutFileName = stSearchWordInFileName
            End If
        End If


        ' After this report the application ends. ProcessData therefore never resets the cursor or
        ' closes the wizard for LIRE reports.
        fgClassicInterfaceForm.ReportADMcountSummariesofURListorLongResultsFile(6, stOutFileName)
        bAbortRun = False
        End 'Program

    End Sub
    ''' <summary>
    ''' Builds either direct-link or co-inlink network searches, then runs the title, URL-citation
    ''' or linked title set. It converts the results to a Pajek .net file and opens that file in a
    ''' new Network window with a layout applied. Each builder writes both search files, and the set
    ''' that is not run is deleted.
    ''' </summary>
    Private Sub AutomaticNetworkDiagram()
        Dim stTitleSearchFilename, stURLCitationLinkSearchFilename, stOutFileName As String
        Dim stSearchLongResultsFile, stSearchWordInFileName As String
        Dim iDomainLevel, iNumberOfLinkedTitleMentionRunsInRestrictedVersion As Integer

        ' Domain levels are 1 for the entire domain, 2 for domain plus directory and 3 for the
        ' entire URL. If none of these is checked, the level stays 0. Only the direct-link builder
        ' uses it, while co-inlinks use optSite instead.
        If optEntireDomain.Checked = True Then
            iDomainLevel = 1
        ElseIf optDomainAndDirectory.Checked = True Then
            iDomainLevel = 2
        ElseIf optEntireURL.Checked = True Then
            iDomainLevel = 3
        End If

        If optDirectLinks.Checked = True Then

            stTitleSearchFilename = s_ChopFileNameExtension(ofdOpenFile.FileName) & " directTitleSch.txt"
            stURLCitationLinkSearchFilename = s_ChopFileNameExtension(ofdOpenFile.FileName) & " directURLciteSch.txt"
            MakeMultipleDirectWebNetworkSearches(ofdOpenFile.FileName, sgExtraTextForEachSearch, False, iDomainLevel, False, stTitleSearchFilename, stURLCitationLinkSearchFilename)
            If optURLCitationSearches.Checked = True Then
                If sgSearchMarketsToUse <> "" Then
                    MakeSearchMarketsFile(stURLCitationLinkSearchFilename, sgSearchMarketsToUse)
                End If
                fgClassicInterfaceForm.RunAutomaticSearchesFromFile(stURLCitationLinkSearchFilename, stSearchLongResultsFile, stOutFileName)
                ' The .net name is the run search file's chopped name with ".net" added. For the
                ' linked title set, it is taken from the filtered results file instead.
                stSearchWordInFileName = s_ChopFileNameExtension(stURLCitationLinkSearchFilename) & ".net"
                System.IO.File.Delete(stTitleSearchFilename)
            ElseIf optTitleMentionSearches.Checked = True Then
                If sgSearchMarketsToUse <> "" Then
                    MakeSearchMarketsFile(stTitleSearchFilename, sgSearchMarketsToUse)
                End If
                fgClassicInterfaceForm.RunAutomaticSearchesFromFile(stTitleSearchFilename, stSearchLongResultsFile, stOutFileName)
                stSearchWordInFileName = s_ChopFileNameExtension(stTitleSearchFilename) & ".net"
                System.IO.File.Delete(stURLCitationLinkSearchFilename)
            ElseIf optLinkedTitleMentionSearches.Checked = True Then
                If sgSearchMarketsToUse <> "" Then
                    MakeSearchMarketsFile(stTitleSearchFilename, sgSearchMarketsToUse)
                End If

                fgClassicInterfaceForm.RunAutomaticSearchesFromFile(stTitleSearchFilename, stSearchLongResultsFile, stOutFileName)

                stSearchWordInFileName = s_ChopFileNameExtension(stSearchLongResultsFile) & "_linked.txt"
                iNumberOfLinkedTitleMentionRunsInRestrictedVersion = 3
                Dim bCheckLinksIndividually As Boolean = chkCheckLinksIndividually.Checked
                CheckSearchResultsForLinkedMentionsThreaded(stSearchLongResultsFile, stTitleSearchFilename, iNumberOfLinkedTitleMentionRunsInRestrictedVersion,
                                                            bCheckLinksIndividually, stSearchWordInFileName,
                                                            (s_ChopFileNameExtension(stSearchLongResultsFile) & "_noLinks.txt"), fgClassicInterfaceForm)

                ' The filtered "_linked" file replaces the raw results, so both the Pajek
                ' conversion and the summary use only linked mentions.
                stSearchLongResultsFile = stSearchWordInFileName
                stSearchWordInFileName = s_ChopFileNameExtension(stSearchLongResultsFile) & ".net"
                System.IO.File.Delete(stURLCitationLinkSearchFilename)
            End If
        ElseIf optCoInlinks.Checked = True Then
            stTitleSearchFilename = s_ChopFileNameExtension(ofdOpenFile.FileName) & " cotitleSch.txt"
            stURLCitationLinkSearchFilename = s_ChopFileNameExtension(ofdOpenFile.FileName) & " coURLciteSch.txt"
            MakeMultipleCoWebNetworkSearches(ofdOpenFile.FileName, sgExtraTextForEachSearch, False, optSite.Checked, False, stTitleSearchFilename, stURLCitationLinkSearchFilename)
            If optURLCitationSearches.Checked = True Then
                If sgSearchMarketsToUse <> "" Then
                    MakeSearchMarketsFile(stURLCitationLinkSearchFilename, sgSearchMarketsToUse)
                End If
                fgClassicInterfaceForm.RunAutomaticSearchesFromFile(stURLCitationLinkSearchFilename, stSearchLongResultsFile, stOutFileName)
                stSearchWordInFileName = s_ChopFileNameExtension(stURLCitationLinkSearchFilename) & ".net"
                System.IO.File.Delete(stTitleSearchFilename)
            ElseIf optTitleMentionSearches.Checked = True Then
                If sgSearchMarketsToUse <> "" Then
                    MakeSearchMarketsFile(stTitleSearchFilename, sgSearchMarketsToUse)
                End If
                fgClassicInterfaceForm.RunAutomaticSearchesFromFile(stTitleSearchFilename, stSearchLongResultsFile, stOutFileName)
                stSearchWordInFileName = s_ChopFileNameExtension(stTitleSearchFilename) & ".net"
                System.IO.File.Delete(stURLCitationLinkSearchFilename)
            ElseIf optLinkedTitleMentionSearches.Checked = True Then
                If sgSearchMarketsToUse <> "" Then
                    MakeSearchMarketsFile(stTitleSearchFilename, sgSearchMarketsToUse)
                End If

                fgClassicInterfaceForm.RunAutomaticSearchesFromFile(stTitleSearchFilename, stSearchLongResultsFile, stOutFileName)

                stSearchWordInFileName = s_ChopFileNameExtension(stSearchLongResultsFile) & "_linked.txt"
                iNumberOfLinkedTitleMentionRunsInRestrictedVersion = 3
                Dim bCheckLinksIndividually As Boolean = chkCheckLinksIndividually.Checked
                CheckSearchResultsForLinkedMentionsThreaded(stSearchLongResultsFile, stTitleSearchFilename, iNumberOfLinkedTitleMentionRunsInRestrictedVersion, _
                                                            bCheckLinksIndividually, stSearchWordInFileName, _
                                                            (s_ChopFileNameExtension(stSearchLongResultsFile) & "_noLinks.txt"), fgClassicInterfaceForm)
                stSearchLongResultsFile = stSearchWordInFileName
                stSearchWordInFileName = s_ChopFileNameExtension(stSearchLongResultsFile) & ".net"
                System.IO.File.Delete(stURLCitationLinkSearchFilename)
            End If
        End If

        'These are now the results of co-inlink numbers in a LongSearchResults file - convert to a Pajek file
        If optUseLongResults.Checked = True Then
            ' With long results, the counting mode is 1 for domain names, 2 for sites and 0 if
            ' neither option is checked. Empty text for the minimum URL frequency gives 0 through
            ' Val.
            Dim iContainingDomainOrURLcitationCounts As Integer
            If optCountDomainNames1.Checked = True Then iContainingDomainOrURLcitationCounts = 1
            If optCountSites1.Checked = True Then iContainingDomainOrURLcitationCounts = 2
            ' Builds the network file from the detailed results file, using the chosen counting
            ' mode and minimum URL frequency.
            ConvertTitleOrURLcitationOrLinkSearchesToPajek(ofdOpenFile.FileName, stSearchLongResultsFile, True, iContainingDomainOrURLcitationCounts, _
                                                           False, "", CInt(Val(txtMinURLFreqToRemove.Text)), stSearchWordInFileName)
        Else
            'If Bing counts were used there may be a preferred network count - used here, if any.
            ConvertTitleOrURLcitationOrLinkSearchesToPajek(ofdOpenFile.FileName, stOutFileName, False, 0, Not optHitCountEstimates.Checked, "", 0, stSearchWordInFileName)
        End If

        ' Set to 0 just before the summary report is printed.
        igReportType = 0

        Search.PrintADMcountSummariesofURListorLongResultsFile(6, True, stSearchLongResultsFile, True, True, True)

        Dim VNdiagram As Network 'Can create more than one version of the form
        ' A new Network instance is made on every run, so earlier diagram windows stay open.
        VNdiagram = New Network()

        VNdiagram.sgPajekFileToLoad = stSearchWordInFileName

        VNdiagram.WindowState = FormWindowState.Normal
        VNdiagram.Show()
        ' Lets the window finish showing before the layout and stretching run on its loaded graph.
        Application.DoEvents()

        VNdiagram.RunFruchtermanReingoldLayoutOnCurrentGraph(False, False, True)
        VNdiagram.StretchNetworkToFillScreen(0, 0, True)
        VNdiagram.BringToFront()


    End Sub
    ''' <summary>
    ''' Builds only title co-mention searches from the chosen file, runs them, then converts the
    ''' counts to Pajek and shows the diagram. The converter is given a base name without a suffix.
    ''' The file later loaded is that base plus "_URLCounts_Normalised.net", so the two names must
    ''' stay in step.
    ''' </summary>
    Private Sub TextComentionDiagram()

        Dim stTitleSearchFilename, stOutFileName, stSearchLongResultsFile, stSearchWordInFileName As String

        stTitleSearchFilename = s_ChopFileNameExtension(ofdOpenFile.FileName) & " comentionSch.txt"
        MakeCoTitleWebNetworkSearches(ofdOpenFile.FileName, sgExtraTextForEachSearch, False, stTitleSearchFilename)

        If sgSearchMarketsToUse <> "" Then
            MakeSearchMarketsFile(stTitleSearchFilename, sgSearchMarketsToUse)
        End If
        fgClassicInterfaceForm.RunAutomaticSearchesFromFile(stTitleSearchFilename, stSearchLongResultsFile, stOutFileName)

        stSearchWordInFileName = s_ChopFileNameExtension(stTitleSearchFilename)
        ConvertComentionToPajek(ofdOpenFile.FileName, stOutFileName, "", stSearchWordInFileName)

        stSearchWordInFileName = stSearchWordInFileName & "_URLCounts_Normalised.net"

        igReportType = 0
        ' The last argument is False here, while the network diagram report passes True at the
        ' same position.
        Search.PrintADMcountSummariesofURListorLongResultsFile(6, True, stSearchLongResultsFile, True, True, False)

        Dim VNdiagram As Network = New Network()

        VNdiagram.sgPajekFileToLoad = stSearchWordInFileName
        VNdiagram.WindowState = FormWindowState.Normal
        VNdiagram.Show()
        Application.DoEvents()

        ' The same layout and stretch sequence is used as in AutomaticNetworkDiagram, after the
        ' window has been shown and DoEvents has run.
        VNdiagram.RunFruchtermanReingoldLayoutOnCurrentGraph(False, False, True)
        VNdiagram.StretchNetworkToFillScreen(0, 0, True)
        VNdiagram.BringToFront()


    End Sub

End Class
