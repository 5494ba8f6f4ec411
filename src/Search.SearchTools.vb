''' <summary>
''' The classic interface's menu of the search-engine tools beside the wizard (BingSearch,
''' BingCognitiveServices, BingQueriesAndResults, GenericSearch, WebCitationSearch, LinkedTitleMentions,
''' WebCrawl) and of the ManualSearches and frmMicrosoftAcademicOptions dialogs. Columns are asked in
''' the count that each job uses (0 = first column).
''' </summary>
Partial Public Class Search

    ''' <summary>
    ''' Each menu item is a WithEvents field, so assigning it in AddSearchToolsMenu attaches the
    ''' matching Click handler through its Handles clause. Until that method runs, the fields are
    ''' Nothing and no handler can fire.
    ''' </summary>
    Friend WithEvents mnuSearchTools As System.Windows.Forms.MenuItem
    Friend WithEvents mnuStTestKey As System.Windows.Forms.MenuItem
    Friend WithEvents mnuStNews As System.Windows.Forms.MenuItem
    Friend WithEvents mnuStSubdomains As System.Windows.Forms.MenuItem
    Friend WithEvents mnuStPublications As System.Windows.Forms.MenuItem
    Friend WithEvents mnuStAcademic As System.Windows.Forms.MenuItem
    Friend WithEvents mnuStMakeQueries As System.Windows.Forms.MenuItem
    Friend WithEvents mnuStLinkedMentions As System.Windows.Forms.MenuItem
    Friend WithEvents mnuStNetworkQueries As System.Windows.Forms.MenuItem
    Friend WithEvents mnuStNetworkPajek As System.Windows.Forms.MenuItem
    Friend WithEvents mnuStCleanResults As System.Windows.Forms.MenuItem
    Friend WithEvents mnuStNormalisedScores As System.Windows.Forms.MenuItem
    Friend WithEvents mnuStMdpiCrawl As System.Windows.Forms.MenuItem
    Friend WithEvents mnuStMdpiExtract As System.Windows.Forms.MenuItem
    Friend WithEvents mnuStCrawlSite As System.Windows.Forms.MenuItem
    Friend WithEvents mnuStScopusWoS As System.Windows.Forms.MenuItem
    Friend WithEvents mnuStManualSearches As System.Windows.Forms.MenuItem

    ''' <summary>
    ''' Builds the menu of this part's jobs and adds it to the main menu.
    ''' </summary>
    Private Sub AddSearchToolsMenu()
        ' The captions set here are the only description of each job the user sees, and the
        ' ampersand makes t the access key of the top-level menu. Assigning a new item to a
        ' WithEvents field moves its Handles wiring to that item, so running this method again
        ' would detach the old items and add a second Search tools menu.
        mnuSearchTools = New System.Windows.Forms.MenuItem("Search &tools")
        mnuStTestKey = New System.Windows.Forms.MenuItem("Test a Bing search key with a query...")
        mnuStNews = New System.Windows.Forms.MenuItem("Bing news search for a query...")
        mnuStSubdomains = New System.Windows.Forms.MenuItem("Find a site's subdomains with site: searches...")
        mnuStPublications = New System.Windows.Forms.MenuItem("Web citation searches for the publications of a file...")
        mnuStAcademic = New System.Windows.Forms.MenuItem("Run Microsoft Academic queries for a file...")
        mnuStMakeQueries = New System.Windows.Forms.MenuItem("Make or check Microsoft Academic and Scopus queries...")
        mnuStLinkedMentions = New System.Windows.Forms.MenuItem("Keep the results whose page links to the query's target (linked title mentions)...")
        mnuStNetworkQueries = New System.Windows.Forms.MenuItem("Make web network query files from a name and URL list...")
        mnuStNetworkPajek = New System.Windows.Forms.MenuItem("Convert web network search results to Pajek networks...")
        mnuStCleanResults = New System.Windows.Forms.MenuItem("Clean a results file (too many results, duplicate or too frequent URLs)...")
        mnuStNormalisedScores = New System.Windows.Forms.MenuItem("Unique URL, domain, site and TLD counts per query with normalised scores...")
        mnuStMdpiCrawl = New System.Windows.Forms.MenuItem("Crawl MDPI journal websites...")
        mnuStMdpiExtract = New System.Windows.Forms.MenuItem("MDPI: sitemap URLs, article and review information, review decisions...")
        mnuStCrawlSite = New System.Windows.Forms.MenuItem("Crawl a website by a link pattern...")
        mnuStScopusWoS = New System.Windows.Forms.MenuItem("Authors, institutions and countries from Scopus or WoS files...")
        mnuStManualSearches = New System.Windows.Forms.MenuItem("Make a web page or list of search URLs for manual searching...")
        ' The array order is the order in which the items appear on screen.
        mnuSearchTools.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {mnuStTestKey, mnuStNews, mnuStSubdomains, _
            mnuStPublications, mnuStAcademic, mnuStMakeQueries, mnuStLinkedMentions, mnuStNetworkQueries, mnuStNetworkPajek, _
            mnuStCleanResults, mnuStNormalisedScores, mnuStMdpiCrawl, mnuStMdpiExtract, mnuStCrawlSite, mnuStScopusWoS, _
            mnuStManualSearches})
        ' mnuMainMenu must already exist when this runs, otherwise this line throws a
        ' NullReferenceException.
        mnuMainMenu.MenuItems.Add(mnuSearchTools)
    End Sub

    ''' <summary>Asks for a column as the job counts it (0 = first column).</summary>
    Private Function i_StCol(ByVal sPrompt As String, Optional ByVal sDefault As String = "0") As Integer
        ' Val reads only the leading number and returns 0 for blank or non-numeric text, so
        ' cancelling the box or typing a word picks the first column instead of ending the job.
        ' CInt then rounds to even, e.g. 2.5 gives 2 and 3.5 gives 4. The callers in
        ' mnuStScopusWoS_Click add 1 to the answer, so there a typed 0 reaches the job as 1.
        Return CInt(Val(InputBox(sPrompt & " (0 = first column)", "Column", sDefault)))
    End Function

    ''' <summary>Asks for the Azure key of the Bing jobs when none is registered; False when none is given.</summary>
    Private Function b_StAzureKey() As Boolean
        ' The key is asked for only when the shared key is empty, so one answer serves every later
        ' Bing job. The register call's own result is ignored: success is judged only by whether
        ' sgWindowsAzureAccountKey is non-empty afterwards.
        If sgWindowsAzureAccountKey = "" Then b_RegisterBingAzureKey(InputBox("Windows Azure account key for Bing"))
        Return sgWindowsAzureAccountKey <> ""
    End Function

    Private Sub mnuStTestKey_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuStTestKey.Click
        ' Yes selects the v7 path both for the registration below and for the quick test.
        Dim bV7 As Boolean = b_FrYes("Test a Bing Web Search v7 key (Yes) or an Azure key (No)?")
        Dim sKey As String = InputBox("Key to test")
        ' The If operator evaluates only the chosen register call, so a v7 key is never registered
        ' as an Azure key or the reverse. A failed registration ends the job before any query is
        ' sent.
        If Not If(bV7, b_RegisterCognitiveServicesKey(sKey), b_RegisterBingAzureKey(sKey)) Then Exit Sub
        ' The query defaults to test, and a cancelled box returns an empty string, which stops the
        ' job before the network call.
        Dim sQuery As String = InputBox("Query to test the key with", , "test") : If sQuery = "" Then Exit Sub
        Dim sOutput As String = ""
        Dim bOK As Boolean
        If bV7 Then
            bOK = BingCognitiveServices.b_QuickTestBingV7(sQuery, sOutput)
        Else
            bOK = BingSearch.b_QuickTestBingAzure(sQuery, sOutput)
        End If
        ' Whatever the quick test wrote to sOutput is shown under the verdict in both outcomes, so
        ' on failure it is the only detail the user gets.
        FrFinished(If(bOK, "The key works:", "The key failed:") & vbCrLf & sOutput)
    End Sub

    Private Sub mnuStNews_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuStNews.Click
        If Not b_StAzureKey() Then Exit Sub
        Dim sQuery As String = InputBox("News query") : If sQuery = "" Then Exit Sub
        Dim sOut As String = s_FrSave("Save the news results as", "news.txt") : If sOut = "" Then Exit Sub
        ' VB arrays are declared by upper bound, so each result array below holds iMax + 1 entries
        ' (0 to 1000) and iHits holds 101. The writer reads only entries 1 to iTotal, which leaves
        ' entry 0 unused.
        Const iMax As Integer = 1000
        Dim iHits(100) As Integer, iPages As Integer, iTotal As Integer, iMade As Integer
        Dim sID As String = ""
        Dim sURLs(iMax) As String, iLeft(iMax) As Integer, iRight(iMax) As Integer
        Dim sTitles(iMax) As String, sSnippets(iMax) As String, sDates(iMax) As String, sSources(iMax) As String
        ' The result arrays are filled in place by this call, and iTotal bounds the write loop, so
        ' the call must leave it at the number of filled entries.
        BingSearch.GetMatchesForAzureBingNewsQuery(sQuery, iHits, iPages, iMax, sID, sURLs, iLeft, iRight, iTotal, _
            sTitles, sSnippets, sDates, sSources, iMade)
        ' The StreamWriter path constructor replaces any existing file and writes UTF-8. Each
        ' result becomes one tab-separated line of URL, title, snippet, date and source.
        Using sw As New IO.StreamWriter(sOut)
            For i As Integer = 1 To iTotal
                sw.WriteLine(sURLs(i) & vbTab & sTitles(i) & vbTab & sSnippets(i) & vbTab & sDates(i) & vbTab & sSources(i))
            Next
        End Using
        FrFinished(iTotal & " news results saved in " & sOut)
    End Sub

    Private Sub mnuStSubdomains_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuStSubdomains.Click
        If Not b_StAzureKey() Then Exit Sub
        Dim sSite As String = InputBox("Web site (e.g. example.com)") : If sSite = "" Then Exit Sub
        Dim sBase As String = InputBox("Base query (blank for none)")
        Dim sOut As String = s_FrSave("Save the subdomains as", sSite & " subdomains.txt") : If sOut = "" Then Exit Sub
        Const iMax As Integer = 100000
        Dim sList(iMax) As String, iLess(iMax) As Integer, iMore(iMax) As Integer, iTotal As Integer
        ' The Most searches box is shown while the arguments are evaluated, so it appears after
        ' the save dialog, and a blank answer becomes 0 through Val. The empty string and the 0
        ' are fixed arguments that this menu never varies.
        GenericSearch.GetAllSubdomainsOfWebSite(sSite, sBase, sList, iLess, iMore, iTotal, "", 0, _
            CInt(Val(InputBox("Most searches to make", , "100"))), Me)
        Using sw As New IO.StreamWriter(sOut)
            For i As Integer = 2 To iTotal ' entry 1 is the base query
                sw.WriteLine(sList(i))
            Next
        End Using
        ' Subtraction binds tighter than &, so iTotal - 1 is computed before the text is joined.
        ' With iTotal = 5 the message reads 4 subdomains, which matches the lines written from
        ' entry 2 to 5.
        FrFinished(iTotal - 1 & " subdomains saved in " & sOut)
    End Sub

    Private Sub mnuStPublications_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuStPublications.Click
        If Not b_StAzureKey() Then Exit Sub
        ' The prompt lists the header fields that the job expects in the publications file, but
        ' nothing here checks the header.
        Dim sIn As String = s_FrOpen("Tab-separated publications file (header AU TI SO J9 JI PY VL IS BP EP)") : If sIn = "" Then Exit Sub
        ' Splitting blank or cancelled input yields an array holding one empty string, never an
        ' empty array or Nothing.
        Dim sBase() As String = InputBox("Base queries (e.g. review), separated by |").Split("|"c) ' the job skips empty ones
        ' iMade starts at 0 and is shown in the final message after the call. Blank answers to
        ' either limit become 0 through Val, and the defaults are 1000 searches and 2000
        ' characters.
        Dim iMade As Integer = 0, iMax As Integer = CInt(Val(InputBox("Most searches to make", , "1000")))
        Dim iChars As Integer = CInt(Val(InputBox("Longest query (characters)", , "2000")))
        ' The engine is chosen by the text Bing and the Bing_SEARCH constant together, and the
        ' empty string is a fixed argument of this menu.
        WebCitationSearch.ProcessAllPublicationSearches(Me, sIn, sBase, "Bing", Bing_SEARCH, "", iMade, iMax, iChars)
        FrFinished(iMade & " searches made; results saved beside " & sIn)
    End Sub

    Private Sub mnuStAcademic_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuStAcademic.Click
        ' The key is asked for after the file, so a cancelled file choice never shows the key
        ' prompt.
        Dim sIn As String = s_FrOpen("Queries file (one query or record a line)") : If sIn = "" Then Exit Sub
        Dim sKey As String = InputBox("Microsoft Academic key") : If sKey = "" Then Exit Sub
        Dim frmOptions As New frmMicrosoftAcademicOptions
        ' The label shows the file's first line so the user can count columns while filling in the
        ' dialog. FirstOrDefault gives Nothing for an empty file and stops after one line, which
        ' ends the enumeration and releases the file.
        frmOptions.lblFileColumnsInfo.Text = IO.File.ReadLines(sIn).FirstOrDefault()
        ' The dialog's result is not checked: its settings are read below however it was closed.
        frmOptions.ShowDialog()
        ' The default name is appended to the full input path, e.g. refs.txt gives refs.txt MA.txt
        ' in the same folder.
        Dim sOut As String = s_FrSave("Save the matches as", sIn & " MA.txt") : If sOut = "" Then Exit Sub
        ' The dialog's query column counts from 1, so 1 is subtracted here, and a blank box
        ' becomes 0 and then -1. The four -1 values and the checkbox states are passed as they
        ' stand, and the returned count is the number shown in the message.
        Dim iArticles As Integer = BingCognitiveServices.i_MicrosoftAcademicQueries(sIn, sKey, frmOptions.chkFirstLineIsHeader.Checked, _
            frmOptions.chkSaveMatchEvenIfFoundInPreviousQuery.Checked, frmOptions.chkGetAllPagesOfResults.Checked, _
            frmOptions.chkSaveJson.Checked, CInt(Val(frmOptions.txtMaxResultsPerPage.Text)), _
            CInt(Val(frmOptions.txtMaxPagesPerQuery.Text)), CInt(Val(frmOptions.txtQueryCol.Text)) - 1, -1, -1, -1, -1, sOut, Me)
        FrFinished(iArticles & " articles saved in " & sOut)
    End Sub

    Private Sub mnuStMakeQueries_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuStMakeQueries.Click
        ' The choice is compared as text, so only the exact strings 2, 3 and 4 pick those ways.
        ' Anything else, including a cancelled box, makes Microsoft Academic queries.
        Dim sWay As String = InputBox("1 = make Microsoft Academic queries, 2 = check Microsoft Academic matches, " & _
            "3 = make Scopus queries, 4 = copy a query file named with the Bing options", , "1")
        Dim sIn As String = s_FrOpen(If(sWay = "2", "Microsoft Academic results file", "Source file")) : If sIn = "" Then Exit Sub
        ' Way 4 only copies the file, so it returns before the header question and the save dialog
        ' that the other ways need. In a single-line If, both statements after the colon belong to
        ' the Then branch.
        If sWay = "4" Then
            BingCognitiveServices.CopyInputFileToReflectBingSearchOptions(sIn)
            FrFinished("Copied beside " & sIn) : Exit Sub
        End If
        Dim bHeader As Boolean = b_FrYes("Is the first line a header?")
        Dim sOut As String = s_FrSave("Save as", sIn & " queries.txt") : If sOut = "" Then Exit Sub
        Select Case sWay
            Case "2"
                ' The log path is the output path plus .log.txt, and Using closes the log even
                ' when the check throws.
                Using swLog As New IO.StreamWriter(sOut & ".log.txt")
                    ' Arguments are evaluated left to right, so the prompts come in this order:
                    ' title, author, year, journal, DOI, author list type, first Microsoft
                    ' Academic column, least probability. The defaults 0 to 5 assume the columns
                    ' lie in that order. The probability is passed as a Double straight from Val,
                    ' so a blank answer means 0.
                    BingCognitiveServices.MicrosoftAcademicQueriesCheck(sIn, i_StCol("Title column"), i_StCol("Author column", "1"), _
                        i_StCol("Year column", "2"), i_StCol("Journal column", "3"), i_StCol("DOI column", "4"), bHeader, _
                        CInt(Val(InputBox("Author list type (1 = Scopus, 2 = WoS)", , "1"))), _
                        i_StCol("First Microsoft Academic column", "5"), Val(InputBox("Least match probability to keep", , "0.5")), sOut, swLog)
                End Using
            Case "3"
                ' The search type defaults to 4 (TI), and the two yes/no questions follow it in
                ' argument order.
                BingCognitiveServices.ScopusQueryMake(sIn, i_StCol("Column to use"), bHeader, _
                    CInt(Val(InputBox("Search type (1 = REF, 2 = REFTITLE, 3 = REFSRCTITLE, 4 = TI)", , "4"))), _
                    b_FrYes("Combine the searches with OR (Yes) or AND (No)?"), b_FrYes("Clean the input?"), sOut)
            Case Else
                ' Only the title, author, year and journal columns are asked for here, with no DOI
                ' column, and the False argument is fixed for this menu.
                BingCognitiveServices.MicrosoftAcademicQueriesMake(sIn, i_StCol("Title column"), i_StCol("Author column", "1"), _
                    i_StCol("Year column", "2"), i_StCol("Journal column", "3"), bHeader, _
                    CInt(Val(InputBox("Author list type (1 = Scopus, 2 = WoS)", , "1"))), _
                    CInt(Val(InputBox("Most authors in a query", , "3"))), False, sOut)
        End Select
        FrFinished("Saved in " & sOut)
    End Sub

    Private Sub mnuStLinkedMentions_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuStLinkedMentions.Click
        ' Both input files are chosen before the thread count and the two output names. The output
        ' defaults append _linked.txt and _noLinks.txt to the long results path.
        Dim sLong As String = s_FrOpen("Long results file") : If sLong = "" Then Exit Sub
        Dim sQueries As String = s_FrOpen("Query file (query TAB target texts separated by |)") : If sQueries = "" Then Exit Sub
        ' A blank or non-numeric thread count becomes 0 through Val and is passed as it stands.
        Dim iThreads As Integer = CInt(Val(InputBox("Threads", , "4")))
        Dim bLinks As Boolean = b_FrYes("Check the page's links (Yes) or search its full text (No)?")
        Dim sMatch As String = s_FrSave("Save the matching results as", sLong & "_linked.txt") : If sMatch = "" Then Exit Sub
        Dim sNoMatch As String = s_FrSave("Save the other results as", sLong & "_noLinks.txt") : If sNoMatch = "" Then Exit Sub
        LinkedTitleMentions.CheckSearchResultsForLinkedMentionsThreaded(sLong, sQueries, iThreads, bLinks, sMatch, sNoMatch, Me)
        FrFinished("Saved in " & sMatch & " and " & sNoMatch)
    End Sub

    Private Sub mnuStNetworkQueries_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuStNetworkQueries.Click
        ' Way 4 writes a single query file, so it skips the home-page question and the second save
        ' dialog. The other ways write title queries and URL citation queries to two separate
        ' files.
        Dim sWay As String = InputBox("1 = direct title and URL citation searches, 2 = co-mention searches, " & _
            "3 = site inlink title and URL citation searches, 4 = co-title searches", , "1")
        Dim sIn As String = s_FrOpen("Name TAB URL file") : If sIn = "" Then Exit Sub
        Dim sExtra As String = InputBox("Text to add to each query (blank for none)")
        Dim bQuotes As Boolean = b_FrYes("Put names in quotes?")
        If sWay = "4" Then
            Dim sOut4 As String = s_FrSave("Save the queries as", sIn & " coTitleSch.txt") : If sOut4 = "" Then Exit Sub
            GenericSearch.MakeCoTitleWebNetworkSearches(sIn, sExtra, bQuotes, sOut4)
            FrFinished("Saved in " & sOut4) : Exit Sub
        End If
        Dim bHome As Boolean = b_FrYes("Links to home pages only?")
        Dim sOut1 As String = s_FrSave("Save the title queries as", sIn & " titleSch.txt") : If sOut1 = "" Then Exit Sub
        Dim sOut2 As String = s_FrSave("Save the URL citation queries as", sIn & " urlSch.txt") : If sOut2 = "" Then Exit Sub
        Select Case sWay
            Case "2"
                ' The Exclude entire sites question is asked during argument evaluation, after
                ' both save dialogs.
                GenericSearch.MakeMultipleCoWebNetworkSearches(sIn, sExtra, bQuotes, b_FrYes("Exclude entire sites?"), bHome, sOut1, sOut2)
            Case "3"
                GenericSearch.MakeTitleAndURLCitationSiteInlinkSearches(sIn, sExtra, bQuotes, b_FrYes("Exclude entire sites?"), bHome, _
                    b_FrYes("Exclude the source sites?"), sOut1, sOut2)
            Case Else
                ' The URL level defaults to 0, which the prompt gives as the domain.
                GenericSearch.MakeMultipleDirectWebNetworkSearches(sIn, sExtra, bQuotes, _
                    CInt(Val(InputBox("Level of URL to work with (0 = domain)", , "0"))), bHome, sOut1, sOut2)
        End Select
        FrFinished("Saved in " & sOut1 & " and " & sOut2)
    End Sub

    Private Sub mnuStNetworkPajek_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuStNetworkPajek.Click
        ' Ways 2 and 3 write more than one network. Way 2 writes sOut and sOut.coinlink.net, and
        ' way 3 reports three names built from sOut and returns before the shared message.
        Dim sWay As String = InputBox("1 = title, URL citation or link searches, 2 = site inlink searches (direct and co-inlink), " & _
            "3 = co-mention searches", , "1")
        Dim sNames As String = s_FrOpen("Names file (the queries' name TAB URL file)") : If sNames = "" Then Exit Sub
        Dim sResults As String = s_FrOpen("Network search results file") : If sResults = "" Then Exit Sub
        Dim sExtra As String = InputBox("Extra text added to the queries (blank for none)")
        ' The default network name is the results path plus .net, e.g. res.txt gives res.txt.net.
        Dim sOut As String = s_FrSave("Save the Pajek network as", sResults & ".net") : If sOut = "" Then Exit Sub
        Select Case sWay
            Case "2"
                ' This question is asked before the names-file and exact-count questions, which
                ' then follow in argument order.
                Dim bLong2 As Boolean = b_FrYes("Is the results file a long results file?")
                GenericSearch.ConvertTitleInlinkSearchesToPajek(sNames, b_FrYes("Is the names file a short results file?"), sResults, bLong2, _
                    b_FrYes("Use exact URL counts in short results?"), sExtra, CInt(Val(InputBox("Remove URLs found at least this often (0 = none)", , "0"))), _
                    sOut, sOut & ".coinlink.net")
            Case "3"
                GenericSearch.ConvertComentionToPajek(sNames, sResults, sExtra, sOut)
                ' Exit Sub is part of this single-line statement, so way 3 never reaches the
                ' generic Saved in message below.
                FrFinished("Saved in " & sOut & "_URLCounts_exactFigs.net, " & sOut & "_URLCounts_Normalised.net and " & sOut & "_URLCounts_Log.net") : Exit Sub
            Case Else
                Dim bLong As Boolean = b_FrYes("Is the results file a long results file?")
                GenericSearch.ConvertTitleOrURLcitationOrLinkSearchesToPajek(sNames, sResults, bLong, _
                    CInt(Val(InputBox("Count URLs (0), domains (1), sites (2)...", , "0"))), b_FrYes("Use exact URL counts in short results?"), _
                    sExtra, CInt(Val(InputBox("Remove URLs found at least this often (0 = none)", , "0"))), sOut)
        End Select
        FrFinished("Saved in " & sOut)
    End Sub

    Private Sub mnuStCleanResults_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuStCleanResults.Click
        ' Each way asks for its own threshold: way 1 defaults to 1 least result, way 3 defaults to
        ' 2 occurrences, and way 2 takes no number.
        Dim sWay As String = InputBox("1 = drop searches with too few results, 2 = list duplicate URLs, 3 = remove too frequent URLs", , "1")
        Dim sIn As String = s_FrOpen("Results file") : If sIn = "" Then Exit Sub
        Dim sOut As String = s_FrSave("Save as", sIn & ".clean.txt") : If sOut = "" Then Exit Sub
        Select Case sWay
            Case "2"
                GenericSearch.ListDuplicateURLsInLongResultsFile(sIn, sOut)
            Case "3"
                GenericSearch.RemoveTooFrequentURLsFromLongResultsFile(sIn, CInt(Val(InputBox("Remove URLs found at least this often", , "2"))), sOut)
            Case Else
                GenericSearch.FilterOutSearchesWithTooManyResults(sIn, CInt(Val(InputBox("Least results to keep a search", , "1"))), sOut)
        End Select
        FrFinished("Saved in " & sOut)
    End Sub

    Private Sub mnuStNormalisedScores_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuStNormalisedScores.Click
        Dim sQueries As String = s_FrOpen("Query file") : If sQueries = "" Then Exit Sub
        Dim sLong As String = s_FrOpen("Long results file") : If sLong = "" Then Exit Sub
        Dim sOut As String = s_FrSave("Save the counts as", sLong & " counts.txt") : If sOut = "" Then Exit Sub
        ' The object must be initialised from both files before scores are calculated. The header
        ' must be printed before the data so that it heads the same file.
        Dim oData As New BingQueriesAndResults
        ' In this single-line If, FrFinished and Exit Sub both run only when initialisation fails.
        If Not oData.b_Initialise(sQueries, sLong) Then FrFinished("The files could not be read") : Exit Sub
        ' The five boxes appear in argument order: unit, world mean, world SD, non-zero count,
        ' sample size. Each defaults to 1, and a blank answer becomes 0 through Val. The mean and
        ' SD stay Doubles, while the counts are rounded by CInt.
        oData.CalculateNormalisedScores(CInt(Val(InputBox("Normalise 1 = URLs, 2 = domains, 3 = sites, 4 = SLDs, 5 = TLDs", , "1"))), _
            Val(InputBox("World mean of the logs to divide by", , "1")), Val(InputBox("World SD of the logs", , "1")), _
            CInt(Val(InputBox("World number of non-zero values", , "1"))), CInt(Val(InputBox("World sample size", , "1"))))
        Using sw As New IO.StreamWriter(sOut)
            oData.PrintDataHeader(sw)
            oData.PrintAllData(sw)
        End Using
        FrFinished("Saved in " & sOut)
    End Sub

    Private Sub mnuStMdpiCrawl_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuStMdpiCrawl.Click
        ' The journal list is chosen before the target folder, and an empty path from either
        ' dialog ends the job.
        Dim sIn As String = s_FrOpen("File of MDPI journal home page URLs") : If sIn = "" Then Exit Sub
        Dim sRoot As String = s_FrFolder("Folder to save the journals in") : If sRoot = "" Then Exit Sub
        WebCitationSearch.MdpiCrawlJournalWebsites(sIn, sRoot, Me)
        FrFinished("Journals saved in " & sRoot)
    End Sub

    Private Sub mnuStMdpiExtract_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuStMdpiExtract.Click
        Dim sWay As String = InputBox("1 = article URLs from sitemaps, 2 = all URLs from sitemaps, 3 = article information from crawled pages, " & _
            "4 = review information from crawled pages, 5 = summarise review decisions, 6 = analyse review decisions", , "3")
        Dim sIn As String
        ' Ways 5 and 6 read one file, while every other answer, including a cancelled box, reads a
        ' folder. Or evaluates both sides, which has no effect on these string comparisons.
        If sWay = "5" Or sWay = "6" Then
            sIn = s_FrOpen(If(sWay = "5", "Review information file", "Round 1 reviews file"))
        Else
            ' The folder prompt names sitemaps for ways 1 and 2 and crawled pages for the rest.
            sIn = s_FrFolder("Folder of the " & If(sWay = "1" Or sWay = "2", "sitemaps", "crawled pages"))
        End If
        If sIn = "" Then Exit Sub
        ' Appending a backslash before GetDirectoryName keeps a chosen folder itself. For example,
        ' C:\data becomes C:\data\, whose directory is C:\data, so the default output is
        ' C:\data\mdpi.txt.
        Dim sOut As String = s_FrSave("Save as", IO.Path.Combine(IO.Path.GetDirectoryName(sIn & "\"), "mdpi.txt")) : If sOut = "" Then Exit Sub
        ' This default message is kept only for ways 5 and 6, whose calls return nothing. The
        ' other ways replace it with the text their extraction returns.
        Dim sMessage As String = "Saved in " & sOut
        Select Case sWay
            Case "1" : sMessage = WebCitationSearch.s_ExtractArticleURLsFromMdpiSiteMapXML(sIn, sOut, Me)
            Case "2" : sMessage = WebCitationSearch.s_ExtractURLsFromSiteMapXML(sIn, sOut, Me)
            Case "4" : sMessage = WebCitationSearch.s_ExtractMdpiArticleReviewInfoFromHtml(sIn, sOut, Me)
            Case "5" : WebCitationSearch.MdpiSummariseReviewDecisions(sIn, sOut, Me)
            Case "6" : WebCitationSearch.MdpiAnalyseReviewDecisions(sIn, sOut, Me)
            ' Case Else covers way 3 (the default answer) and any unrecognised answer, so unknown
            ' input extracts article information.
            Case Else : sMessage = WebCitationSearch.s_ExtractMdpiArticleInfoFromHtmlFilesInFolderAndSubfolders(sIn, sOut, Me)
        End Select
        FrFinished(sMessage)
    End Sub

    Private Sub mnuStCrawlSite_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuStCrawlSite.Click
        Dim sStart As String = InputBox("Start URL", , "http://") : If sStart = "" Then Exit Sub
        Dim sPattern As String = InputBox("Text that the links to follow contain") : If sPattern = "" Then Exit Sub
        Dim sSave As String = s_FrFolder("Folder to save the pages in") : If sSave = "" Then Exit Sub
        ' The gzip question is asked while the arguments are evaluated, after the folder is
        ' chosen.
        WebCrawl.CrawlWebSite(sStart, sPattern, sSave, b_FrYes("Are the pages gzipped?"))
        FrFinished("Pages saved in " & sSave)
    End Sub

    Private Sub mnuStScopusWoS_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuStScopusWoS.Click
        Dim sWay As String = InputBox("1 = institutions and countries from Scopus, 2 = correspondence information from Scopus, " & _
            "3 = author information from WoS, 4 = author information from WoS (US and UK only), 5 = merge an HTML and a WoS file, " & _
            "6 = summarise a Scopus log file", , "1")
        ' The nested If picks the prompt: way 6 opens a log file, ways 3 to 5 open a WoS file, and
        ' way 1, way 2 or any other answer opens a Scopus file.
        Dim sIn As String = s_FrOpen(If(sWay = "6", "Scopus log file", If(sWay = "3" Or sWay = "4" Or sWay = "5", "WoS tab-separated file", "Scopus tab-separated file")))
        If sIn = "" Then Exit Sub
        Dim sOut As String = s_FrSave("Save as", sIn & ".out.txt") : If sOut = "" Then Exit Sub
        ' The message is handed to the way 6 call and shown, as it stands after the call, for
        ' every way.
        Dim sMessage As String = "Saved in " & sOut
        Select Case sWay
            Case "2"
                ' i_StCol returns a column counted from 0, and 1 is added before the call, so the
                ' default answer 1 reaches the job as 2.
                WebCitationSearch.ExtractInfoFromScopus(sIn, i_StCol("Correspondence column", "1") + 1, sOut)
            Case "3"
                ' The job lists the 50 commonest countries of the address column itself.
                WebCitationSearch.ExtractAuthorInfoFromWoS(sIn, i_StCol("Author column") + 1, i_StCol("Address column", "1") + 1, i_StCol("Reprint address column", "2") + 1, Nothing, 50, sOut)
            Case "4"
                WebCitationSearch.ExtractAuthorInfoFromWoS_US_UK_Only(sIn, i_StCol("Author column") + 1, i_StCol("Address column", "1") + 1, i_StCol("Reprint address column", "2") + 1, sOut)
            Case "5"
                ' Way 5 asks for the HTML file only after the output path, so cancelling here ends
                ' the job with the output name already chosen.
                Dim sHtml As String = s_FrOpen("HTML file") : If sHtml = "" Then Exit Sub
                WebCitationSearch.MergeHTMLAndISIFiles(sIn, sHtml, sOut)
            Case "6"
                WebCitationSearch.SummariseScopusLogFile(sIn, sOut, sMessage)
            Case Else
                ' Case Else also catches cancelled or unknown answers. It runs the Scopus
                ' institutions and countries extraction with columns 0 and 1 by default, which are
                ' passed as 1 and 2.
                WebCitationSearch.ExtractInstitutionsCountriesFromScopus(sIn, i_StCol("Institutions column") + 1, i_StCol("Countries column", "1") + 1, sOut)
        End Select
        FrFinished(sMessage)
    End Sub

    Private Sub mnuStManualSearches_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuStManualSearches.Click
        ' Show opens the form modelessly, so this handler returns at once and reports nothing
        ' through FrFinished.
        Dim frmManual As New ManualSearches
        frmManual.Show()
    End Sub

End Class
