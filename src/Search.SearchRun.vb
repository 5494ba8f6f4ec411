''' <summary>
''' The classic interface's search runs and reports, which the wizard hands its searches to, and
''' the start: the wizard opens over the classic interface.
''' </summary>
Partial Public Class Search
    ''' <summary>
    ''' The query splitting that RunAutomaticSearchesFromFile asks for: the level the first search
    ''' starts at (0 = no splitting) and the matches a query needs before it splits. Set from the
    ''' options by InitialiseGlobalSearchVariablesFromMainForm.
    ''' </summary>
    Private iQuerySplittingLevel As Integer = 0
    Private iMinResultsToSplitQuery As Integer = 1000

    ''' <summary>
    ''' The wizard is what a user meets first: it opens over the classic interface, which it shows
    ''' again when it closes.
    ''' </summary>
    Private Sub Search_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shown
        Me.Hide()
        mnuWizard_Click(sender, e)
    End Sub

    Private Sub mnuWizard_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuWizard.Click
        Dim frmStartWizard As New frmWizard
        frmStartWizard.fgClassicInterfaceForm = Me
        frmStartWizard.Show()
    End Sub

    ''' <summary>
    ''' Copies the search options of this form into the globals that the searches read: the
    ''' splitting level (the deepest level a query may split to) and minimum matches, and whether
    ''' all matches are fetched.
    ''' </summary>
    Public Sub InitialiseGlobalSearchVariablesFromMainForm()
        If chkUseQuerySplitting.Checked AndAlso Val(cboQuerySplittingLevel.Text) > 0 Then
            iQuerySplittingLevel = 1
            igMaxQuerySplittingLevel = CInt(Val(cboQuerySplittingLevel.Text))
        Else
            iQuerySplittingLevel = 0
        End If
        If Val(txtMinQueryResultsToSplit.Text) > 0 Then iMinResultsToSplitQuery = CInt(Val(txtMinQueryResultsToSplit.Text))
        bgGetAllSearchEngineMatches = mnuGetAllSearchMatches.Checked
        objgFrmSearchWindow = Me
        objgSearchWindowProgressBar = progSearchProgressBar
    End Sub

    ''' <summary>
    ''' The engine that the menus and the registered keys choose: Gigablast or Google when ticked,
    ''' else Bing v7 with a Cognitive Services key, else Bing through Azure; 0 with no key.
    ''' </summary>
    Private Function i_ChosenSearchEngine(ByRef sUserCode As String, ByRef sEngineName As String) As Integer
        sEngineName = "Bing"
        If mnuGigablast.Checked Then
            sEngineName = "Gigablast"
            Return Gigablast_SEARCH
        ElseIf mnuGoogleCustomSearchAPI.Checked AndAlso sgGoogleCustomSearchAPIKey <> "" Then
            sEngineName = "Google"
            Return Google_CUSTOM_SEARCH
        ElseIf sgWindowsCognitiveServicesServiceAccountKey <> "" Then
            Return BingV5_SEARCH
        ElseIf sgWindowsAzureAccountKey <> "" Then
            sUserCode = sgWindowsAzureAccountKey
            Return Bing_SEARCH
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Runs every line of queryFile through the chosen engine and writes, beside it,
    ''' "stem. Engine long results.txt" (URL, title, query line, snippet per result) and
    ''' "stem. Engine short results.txt" (hit estimate, query line, URLs returned), whose names come
    ''' back in the two ByRef arguments. A line's text before any tab is the query; alternatives
    ''' separated by "|" are each searched, as is each market of "stem.markets.txt" or of the
    ''' market list of the search options, and their short results are added into one line.
    ''' </summary>
    Public Sub RunAutomaticSearchesFromFile(ByVal queryFile As String, ByRef longResultsFile As String, ByRef shortResultsFile As String)
        Dim sUserCode As String = ""
        Dim sEngineName As String = ""
        Dim iSearchEngine As Integer = i_ChosenSearchEngine(sUserCode, sEngineName)
        Dim sStem As String = s_ChopFileNameExtension(queryFile)
        Dim sMarkets() As String = {""}
        Dim sMarketList As String = sgSearchMarketListToUse
        Dim iMaxSearches As Integer = igBingMaxSearches
        Dim iSearchesMade As Integer = 0
        Dim sOriginalMarket As String = sgBingMarket
        Dim swPageCounts As IO.StreamWriter = Nothing

        longResultsFile = sStem & ". " & sEngineName & " long results.txt"
        shortResultsFile = sStem & ". " & sEngineName & " short results.txt"
        If iSearchEngine = 0 Then
            MsgBox("No search engine key has been entered, so no searches can be run.")
            Exit Sub
        End If
        Dim sLines() As String = IO.File.ReadAllLines(queryFile)
        If IO.File.Exists(sStem & ".markets.txt") Then sMarketList = IO.File.ReadAllText(sStem & ".markets.txt")
        If sMarketList.Trim <> "" Then sMarkets = sMarketList.Split(New Char() {" "c, ","c, ";"c, CChar(vbTab), CChar(vbCr), CChar(vbLf)}, StringSplitOptions.RemoveEmptyEntries)
        If bgCopyInputFileToReflectSearchOptions Then CopyInputFileToReflectBingSearchOptions(queryFile)

        objgFrmSearchWindow = Me
        objgSearchWindowProgressBar = progSearchProgressBar
        progSearchProgressBar.Minimum = 0
        progSearchProgressBar.Value = 0
        progSearchProgressBar.Maximum = Math.Max(1, sLines.Length)
        Dim swLong As New IO.StreamWriter(longResultsFile)
        Dim swShort As New IO.StreamWriter(shortResultsFile)
        If bgGetAllSearchEngineMatches And bgUsePageCounts Then swPageCounts = New IO.StreamWriter(sStem & ". " & sEngineName & " page counts.txt")
        For iLine As Integer = 0 To sLines.Length - 1
            Dim sLine As String = sLines(iLine)
            If sLine.Trim <> "" Then
                Dim sQueries() As String = sLine.Split(CChar(vbTab))(0).Split("|"c)
                Dim msShort As New IO.MemoryStream
                Dim swLineShort As New IO.StreamWriter(msShort)
                For Each sMarket As String In sMarkets
                    If sMarket <> "" Then sgBingMarket = sMarket
                    For Each sQuery As String In sQueries
                        If sQuery.Trim <> "" Then
                            If iSearchesMade > iMaxSearches - 20 Then PauseOrEndSearches(iMaxSearches, igBingMaxSearches, bgAutoPause24Hours)
                            Me.Text = Format(iSearchesMade) & "/" & Format(iMaxSearches) & " " & sQuery
                            sbrStatusBar.Text = "Searching " & (iLine + 1) & "/" & sLines.Length & ": " & sQuery
                            Application.DoEvents()
                            GetAndPrintMatchesForSearchQuery(iSearchEngine, sQuery.Trim, sLine, swLineShort, swLong, swPageCounts, igBingMaxSearches, iMaxSearches, sUserCode,
                                                             True, iSearchesMade, iQuerySplittingLevel, iMinResultsToSplitQuery)
                        End If
                    Next
                Next
                sgBingMarket = sOriginalMarket
                swLineShort.Flush()
                WriteCombinedShortResults(System.Text.Encoding.UTF8.GetString(msShort.ToArray), swShort)
                swLineShort.Close()
            End If
            If progSearchProgressBar.Value < progSearchProgressBar.Maximum Then progSearchProgressBar.Value += 1
        Next
        swLong.Close()
        swShort.Close()
        If swPageCounts IsNot Nothing Then swPageCounts.Close()
        sbrStatusBar.Text = "Searches finished: " & iSearchesMade & " searches made, results in " & longResultsFile
    End Sub

    ''' <summary>
    ''' Writes the short results of one query line, adding the hit estimates and URL counts of the
    ''' lines that share a description (alternatives and markets), in order of first appearance.
    ''' </summary>
    Private Sub WriteCombinedShortResults(ByVal sShortLines As String, ByVal swShort As IO.StreamWriter)
        Dim lDescriptions As New List(Of String)
        Dim dHits As New Dictionary(Of String, Long)
        Dim dURLs As New Dictionary(Of String, Long)
        For Each sShortLine As String In sShortLines.Split(New String() {vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)
            Dim sFields() As String = sShortLine.Split(CChar(vbTab))
            If sFields.Length >= 3 Then
                If Not dHits.ContainsKey(sFields(1)) Then
                    lDescriptions.Add(sFields(1))
                    dHits(sFields(1)) = 0
                    dURLs(sFields(1)) = 0
                End If
                dHits(sFields(1)) += CLng(Val(sFields(0)))
                dURLs(sFields(1)) += CLng(Val(sFields(2)))
            End If
        Next
        For Each sDescription As String In lDescriptions
            swShort.WriteLine(CStr(Math.Min(dHits(sDescription), Integer.MaxValue)) & vbTab & sDescription & vbTab & CStr(dURLs(sDescription)))
        Next
    End Sub

    ''' <summary>
    ''' The report of a long results file as the wizard ends with it: the standard report with
    ''' titles and snippets, opened when made.
    ''' </summary>
    Public Sub ReportADMcountSummariesofURListorLongResultsFile(ByVal iSearchEngine As Integer, ByVal sLongFile As String)
        PrintADMcountSummariesofURListorLongResultsFile(iSearchEngine, True, sLongFile, True, True, False)
    End Sub

    ''' <summary>
    ''' Makes the domain, site and TLD summaries of a long results file, and with bReport the HTML
    ''' report (index.html and its pages), in a folder of their own beside the file: the report
    ''' writes and deletes text files named after its input there, so it works on a copy. The report then
    ''' opens in the browser; with bRequestUserToCloseBrowser it asks to be closed to see the network.
    ''' </summary>
    Public Sub PrintADMcountSummariesofURListorLongResultsFile(ByVal iSearchEngine As Integer, ByVal bReport As Boolean, ByVal sLongFile As String, ByVal bTitles As Boolean,
                                                              ByVal bSnippets As Boolean, ByVal bRequestUserToCloseBrowser As Boolean)
        Dim sReportFolder As String = s_ChopFileNameExtension(sLongFile) & " report"
        ' The report finds its folder from the last backslash of the name it is given.
        Dim sReportCopy As String = (sReportFolder & "\" & sLongFile.Substring(Math.Max(sLongFile.LastIndexOf("\"), sLongFile.LastIndexOf("/")) + 1)).Replace("/", "\")
        Dim sMarketsFile As String = s_GetSearchMarketFileNameFromShortResultsFileName(sLongFile.Replace("long results.txt", "short results.txt"))
        ' Split queries carry " [subquery]" on their lines, which SEARCH_TYPE_MAIN_WITHOUT_SQUARE_BRACKETS takes off.
        Dim iTypeOfSearch As Integer = If(iQuerySplittingLevel > 0, SEARCH_TYPE_MAIN_WITHOUT_SQUARE_BRACKETS, SEARCH_TYPE_UNIQUE)

        IO.Directory.CreateDirectory(sReportFolder)
        IO.File.Copy(sLongFile, sReportCopy, True)
        If sMarketsFile <> "" AndAlso IO.File.Exists(sMarketsFile) Then IO.File.Copy(sMarketsFile, sReportFolder & "\" & sMarketsFile.Substring(Math.Max(sMarketsFile.LastIndexOf("\"), sMarketsFile.LastIndexOf("/")) + 1), True)
        sbrStatusBar.Text = "Making the report of " & sLongFile
        Application.DoEvents()
        PrintADMSummaryOfURLList(sReportCopy, iTypeOfSearch, bReport, bTitles, bSnippets, bRequestUserToCloseBrowser, iSearchEngine, Me)
        sbrStatusBar.Text = "Report made in " & sReportFolder
        If bReport Then
            Try
                Process.Start(sReportFolder & IO.Path.DirectorySeparatorChar & "index.html")
            Catch ex As Exception
                lblInfo.Text = "The report is in " & sReportFolder & IO.Path.DirectorySeparatorChar & "index.html"
            End Try
        End If
    End Sub

End Class
