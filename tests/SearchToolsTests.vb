' Calls the program's query-building, search, network and bibliographic tools directly on small
' tab-separated files, and compares the files they write line by line. Each instance gets a new
' temporary folder, a DialogAnswers that queues replies, texts and file names for prompts and
' records the messages shown, and a Search form for the tools that take one; Dispose releases all
' three. W and R let expected lines use "^" for a tab, and Web writes pages and host data under
' PELNEREL_WEB_ROOT for the tools that fetch from the web. Engine keys are shared statics, so each
' web test sets the key it needs.
Imports PelneRel

''' <summary>
''' The search-engine tools beside the wizard (BingSearch, BingCognitiveServices, BingQueriesAndResults,
''' GenericSearch, WebCitationSearch, LinkedTitleMentions, WebCrawl) and the ManualSearches dialog, each
''' job run through its own Sub with a real Search form on small files written here; the web jobs
''' against the stand-in web's hosts, whose data stores these tests write. Then the rules and error
''' paths that the jobs rest on.
''' </summary>
Public Class SearchToolsTests
    Implements IDisposable

    ''' <summary>
    ''' Only the path is built here, and the constructor creates the folder. The GUID in "N" format
    ''' keeps names apart across tests and runs.
    ''' </summary>
    Private ReadOnly sDir As String = Path.Combine(Path.GetTempPath(), "st" & Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' Each test instance gets a new one. Tests queue answers on it before the prompts they
    ''' trigger, and several of them assert on its recorded Messages.
    ''' </summary>
    Private ReadOnly dlg As New DialogAnswers
    Private ReadOnly frm As New Search

    Public Sub New()
        Directory.CreateDirectory(sDir)
    End Sub

    ''' <summary>
    ''' Deleting the folder swallows IOException, so a file still held open does not fail the test;
    ''' other exceptions still propagate.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        dlg.Dispose()
        frm.Dispose()
        Try
            Directory.Delete(sDir, True)
        Catch ex As IOException
        End Try
    End Sub

    ''' <summary>Writes a file of lines, "^" standing for a tab.</summary>
    Private Function W(ByVal sName As String, ByVal ParamArray sLines() As String) As String
        Dim sPath As String = P(sName)
        Directory.CreateDirectory(Path.GetDirectoryName(sPath))
        ' Every "^" becomes a tab, so W cannot write a real "^". The full path is returned so that
        ' calls can be nested as arguments.
        File.WriteAllLines(sPath, sLines.Select(Function(s) s.Replace("^", vbTab)))
        Return sPath
    End Function

    ''' <summary>
    ''' sName may contain "/" subfolders, as in "crawl/micro/1.2.1.htm"; W creates the missing
    ''' folders.
    ''' </summary>
    Private Function P(ByVal sName As String) As String
        Return Path.Combine(sDir, sName)
    End Function

    ''' <summary>The lines of a written file, tabs shown as "^".</summary>
    Private Function R(ByVal sPath As String) As String()
        ' This is the inverse of W's mapping, which lets expected arrays use "^" too; a "^"
        ' already in a file would look the same as a tab.
        Return File.ReadAllLines(sPath).Select(Function(s) s.Replace(vbTab, "^")).ToArray()
    End Function

    ''' <summary>Writes a file of the stand-in web (its host's data store or a page).</summary>
    Private Shared Sub Web(ByVal sHostPath As String, ByVal sText As String)
        ' Unlike W, the text is written as given, with no "^" mapping. The file goes under the
        ' shared web root, not this test's folder, so Dispose leaves it in place.
        Dim sFile As String = Path.Combine(Environment.GetEnvironmentVariable("PELNEREL_WEB_ROOT"), sHostPath)
        Directory.CreateDirectory(Path.GetDirectoryName(sFile))
        File.WriteAllText(sFile, sText)
    End Sub

    ' ---- jobs without the web ----

    <Fact>
    Public Sub DirectNetworkQueriesNameEachOtherSiteAndCiteItsURL()
        ' Each site's title is searched within every other site, and that site's domain is
        ' searched as a URL citation. With two sites, the query on alpha.org names "Beta Lab" and
        ' ends with a tab and the cited domain beta.org, while the URL lines end in a trailing
        ' space instead.
        GenericSearch.MakeMultipleDirectWebNetworkSearches(W("sites.txt", "Alpha Lab^alpha.org", "Beta Lab^beta.org"), "", True, 0, False, P("title.txt"), P("url.txt"))
        Assert.Equal({"""Beta Lab"" site:alpha.org ^beta.org", """Alpha Lab"" site:beta.org ^alpha.org"}, R(P("title.txt")))
        Assert.Equal({"""beta.org"" site:alpha.org ", """alpha.org"" site:beta.org "}, R(P("url.txt")))
    End Sub

    <Fact>
    Public Sub UrlCitationCountsBecomeAPajekNetwork()
        ' The " directURLciteSch" in the results file name tells the call the search type;
        ' GenericSearch's test with "plain.txt" shows that a name without it gives no network. The
        ' count in each line's first field becomes an arc from the searching site to the cited
        ' one.
        GenericSearch.ConvertTitleOrURLcitationOrLinkSearchesToPajek(W("sites.txt", "Alpha Lab^alpha.org", "Beta Lab^beta.org"),
            W("net directURLciteSch.txt", "7^""beta.org"" site:alpha.org^7", "2^""alpha.org"" site:beta.org^2"), False, 0, False, "", 0, P("net.net"))
        ' The first file scales the largest count to 10.0: 7 gives 10.0, and 2 gives 2 × 10 / 7 =
        ' 2.857, written as 2.9. The "exact" file keeps the raw counts 7 and 2.
        Assert.Equal({"*Vertices 2", " 1 ""alpha.org^Alpha Lab""", " 2 ""beta.org^Beta Lab""", "*Arcs", " 1 2 10.0 ic Black", " 2 1 2.9 ic Black"}, R(P("net.net")).Take(6))
        Assert.Equal({" 1 2 7 ic Black", " 2 1 2 ic Black"}, R(P("net exact.net")).Skip(4))
    End Sub

    <Fact>
    Public Sub UrlsFoundByTooManyQueriesAreRemovedFromLongResults()
        ' A URL that at least 2 distinct queries found is removed along with all its lines: a.org
        ' comes from q1 and q2, so both of its lines go, while b.org and c.org each come from one
        ' query and stay.
        GenericSearch.RemoveTooFrequentURLsFromLongResultsFile(W("long.txt", "http://a.org/^A^q1", "http://b.org/^B^q1", "http://a.org/^A^q2", "http://c.org/^C^q2"), 2, P("out.txt"))
        Assert.Equal({"http://b.org/^B^q1", "http://c.org/^C^q2"}, R(P("out.txt")))
    End Sub

    <Fact>
    Public Sub UniqueCountsPerQueryWithNormalisedScores()
        Dim oData As New BingQueriesAndResults
        ' The query file "uni-g1" yields set "uni" and group "g1" at the head of each output line.
        ' The path is given a backslash before the file name. The long line "q2 [x]" is counted
        ' under q2, so the bracketed part after a query is ignored.
        Assert.True(oData.b_Initialise(W("uni-g1.txt", "q1", "q2").Replace("/uni", "\uni"),
            W("long.txt", "http://www.a.org/x^A^q1^s", "http://www.a.org/y^A^q1^s", "http://b.ac.uk/^B^q1^s", "http://c.org/^C^q2 [x]^s")))
        ' For q1, the three URLs fall under 2 domains, and each later count is also 2, giving
        ' 3^2^2^2^2. The URL scores fit ln(1 + count) / ln 2: ln 4 / ln 2 = 2 for q1 and ln 2 / ln
        ' 2 = 1 for q2. The other score columns stay 0.
        oData.CalculateNormalisedScores(1, Math.Log(2), 1, 1, 1)
        Using sw As New StreamWriter(P("out.txt"))
            oData.PrintAllData(sw)
        End Using
        Assert.Equal({"uni^g1^q1^3^2^2^2^2^2.000000^0.000000^0.000000^0.000000^0.000000",
                      "uni^g1^q2^1^1^1^1^1^1.000000^0.000000^0.000000^0.000000^0.000000"}, R(P("out.txt")))
    End Sub

    <Fact>
    Public Sub MicrosoftAcademicQueriesAreMadeFromScopusRecords()
        ' Columns 0 to 3 are title, authors, year and source. "Smith J.|Jones A.B." becomes the
        ' lower-case terms "j smith" and "a jones", which keep the first initial and put the
        ' surname last. The title and source are lower-cased, the year becomes Y=2015, the
        ' original record follows the query after a tab, and the header gains a "Query" column.
        BingCognitiveServices.MicrosoftAcademicQueriesMake(W("scopus.txt", "Title^Authors^Year^Source", "Web links^Smith J.|Jones A.B.^2015^Scientometrics"),
            0, 1, 2, 3, True, 1, 3, False, P("q.txt"))
        Assert.Equal({"Query^Title^Authors^Year^Source", "And(Composite(AA.AuN='j smith'),Composite(AA.AuN='a jones')," &
            "Composite(J.JN='scientometrics'), Ti='web links', Y=2015)^Web links^Smith J.|Jones A.B.^2015^Scientometrics"}, R(P("q.txt")))
    End Sub

    <Fact>
    Public Sub MicrosoftAcademicQueriesKeepWholeSurnamesOfWosAuthors()
        ' Surnames come before the comma in this author format, and -1 marks the missing year and
        ' source columns. The query still opens with the same two author terms as the other
        ' format.
        BingCognitiveServices.MicrosoftAcademicQueriesMake(W("wos.txt", "Title^Authors", "Web links^Smith, J; Jones, A"), 0, 1, -1, -1, True, 2, 3, False, P("q.txt"))
        Assert.StartsWith("And(Composite(AA.AuN='j smith'),Composite(AA.AuN='a jones'),", R(P("q.txt"))(1))
    End Sub

    <Fact>
    Public Sub ScopusInstitutionsAndCountriesAreCountedWholeAndFractionally()
        ' Each paper's count of 1 is shared equally among its values. Paper a splits 0.5 to UK and
        ' 0.5 to USA, and paper b gives UK 1, so UK has 2 papers and 1.50 while USA has 1 and
        ' 0.50. Institutions split the same way.
        WebCitationSearch.ExtractInstitutionsCountriesFromScopus(W("s.txt", "Title^AffiliationNames^Countries", "a^Uni A|Uni B^UK|USA", "b^Uni A^UK"), 2, 3, P("out.txt"))
        Assert.Equal({"Lines:^2^PapersWithCountries:^2^PapersWithInstitutions:^2", "", "Country^Papers^PaperFractionalCount", "UK^2^1.50", "USA^1^0.50", "",
                      "Lines:^2^PapersWithCountries:^2^PapersWithInstitutions:^2", "Institution^Papers^PaperFractionalCount", "Uni A^2^1.50", "Uni B^1^0.50"}, R(P("out.txt")))
    End Sub

    <Fact>
    Public Sub MdpiArticleInformationIsExtractedFromCrawledPages()
        ' An article page carries citation meta tags, and the 200-character volume page yields no
        ' row. The received, accepted and published dates come from the pubhistory text, and the
        ' authors are joined with "|".
        W("crawl/micro/1.2.1.htm", "<html><head><meta name=""citation_journal_title"" content=""Micromachines"">",
          "<meta property=""og:title"" content=""Tiny gears"" />", "<meta name=""citation_doi"" content=""10.3390/mi1020001"">",
          "<meta name=""citation_abstract_html_url"" content=""https://www.mdpi.com/2072-666X/1/2/1"">",
          "<meta name=""citation_author"" content=""Ann Lee""><meta name=""citation_author"" content=""Bo Chan"">",
          "<div class=""pubhistory"">Received: 1 May 2019 / Accepted: 2 June 2019 / Published: 3 June 2019", "</div>",
          "<a href=""/2072-666X/1/2/1/review_report"">Review Report</a></head></html>")
        W("crawl/micro/Volume1.htm", "<html>" & New String("x"c, 200) & "</html>")
        ' The folder is passed with backslashes. The assertion skips the header and drops each
        ' row's first field, leaving the URL, DOI, dates, journal, title and authors.
        WebCitationSearch.s_ExtractMdpiArticleInfoFromHtmlFilesInFolderAndSubfolders(P("crawl").Replace("/", "\"), P("info.txt"), frm)
        Assert.Equal({"https://www.mdpi.com/2072-666X/1/2/1^10.3390/mi1020001^^1 May 2019^^2 June 2019^3 June 2019^^^^^Micromachines^^^^Tiny gears^Ann Lee|Bo Chan^Y^"},
                     R(P("info.txt")).Skip(1).Select(Function(s) s.Substring(s.IndexOf("^") + 1)))
        ' The relative review report link is made absolute against the site and written to a
        ' second file, named after the output with "ReviewURLs" appended.
        Assert.Equal({"https://www.mdpi.com/2072-666X/1/2/1/review_report"}, R(P("infoReviewURLs.txt")))
    End Sub

    <Fact>
    Public Sub ManualSearchesPageLinksEachQueryToTheEngine()
        Using frmManual As New ManualSearches
            ' Each "|" alternative on a line becomes its own link, with " Northwind" removed from
            ' the query and spaces encoded as %20, and an <hr> closes each line's links. Five
            ' header lines are skipped, and the main page is a frameset that loads list.htm by its
            ' relative name.
            frmManual.txtSource.Text = W("q.txt", "red cats|blue dogs Northwind", "green")
            frmManual.txtTargetMain.Text = P("main.htm").Replace("/", "\")
            frmManual.txtTargetList.Text = P("list.htm").Replace("/", "\")
            frmManual.txtIgnoreQuery.Text = " Northwind"
            frmManual.cboSearchEngine.Text = "Bing"
            frmManual.Show()
            frmManual.cmdWebPage.PerformClick()
        End Using
        Assert.Equal({"<a href=""http://www.bing.com/search?q=red%20cats"" target=""results"">red cats</a><br>",
                      "<a href=""http://www.bing.com/search?q=blue%20dogs"" target=""results"">blue dogs</a><br>", "<hr>",
                      "<a href=""http://www.bing.com/search?q=green"" target=""results"">green</a><br>", "<hr>", "</p></body></html>"}, R(P("list.htm")).Skip(5))
        Assert.Contains("<FRAME src=""list.htm"">", File.ReadAllText(P("main.htm")))
    End Sub

    ' ---- jobs on the stand-in web ----

    <Fact>
    Public Sub BingV7KeyTestListsTheFirstPageOfResults()
        Web("www.zqkey.example/a.html", "<html><head><title>Quillfen home</title></head><body>All about quillfen.</body></html>")
        BingCognitiveServices.sgWindowsCognitiveServicesServiceAccountKey = "k"
        Dim sOutput As String = ""
        ' The first page of results is printed as URL|title|snippet with a newline after each
        ' result, and True means results came back; the Azure quick test below shows the False
        ' case.
        Assert.True(BingCognitiveServices.b_QuickTestBingV7("quillfen", sOutput))
        Assert.Equal("http://www.zqkey.example/a.html|Quillfen home|All about quillfen." & Environment.NewLine, sOutput)
    End Sub

    <Fact>
    Public Sub SubdomainsAreFoundBySiteSearchesExcludingThoseFound()
        ' Three hosts are written under one domain, and the tool finds them through site searches
        ' that exclude the subdomains already found. With three names iTotal is 4, and slots 2 to
        ' iTotal hold them; they are sorted so that the check does not depend on the order found.
        For Each sHost As String In {"www.zqsub.example", "a.zqsub.example", "b.a.zqsub.example"}
            Web(sHost & "/p.html", "<html><body>page</body></html>")
        Next
        BingSearch.sgWindowsAzureAccountKey = "k"
        Dim sList(100) As String, iLess(100) As Integer, iMore(100) As Integer, iTotal As Integer
        GenericSearch.GetAllSubdomainsOfWebSite("zqsub.example", "", sList, iLess, iMore, iTotal, "", 0, 100, frm)
        Assert.Equal({"a.zqsub.example", "b.a.zqsub.example", "www.zqsub.example"}, sList.Skip(2).Take(iTotal - 1).OrderBy(Function(s) s))
    End Sub

    <Fact>
    Public Sub CrawlSavesThePagesReachedByLinksWithThePattern()
        ' Only links containing "zqcrawl.example" are followed, so the other host is never
        ' fetched, and two.html links back to start.html. The second page reached is saved as
        ' 2.html, and the absence of 3.html shows that neither the back link nor the other host
        ' added a page.
        Web("zqcrawl.example/start.html", "<html><body><a href=""http://zqcrawl.example/two.html"">2</a> <a href=""http://other.example/x.html"">x</a></body></html>")
        Web("zqcrawl.example/two.html", "<html><body><a href=""http://zqcrawl.example/start.html"">back</a> page two</body></html>")
        Directory.CreateDirectory(P("crawl"))
        WebCrawl.CrawlWebSite("http://zqcrawl.example/start.html", "zqcrawl.example", P("crawl").Replace("/", "\"), False)
        Assert.Contains("page two", File.ReadAllText(P("crawl/2.html")))
        Assert.False(File.Exists(P("crawl/3.html")))
    End Sub

    <Fact>
    Public Sub LinkedMentionsKeepResultsWhosePageLinksToTheTarget()
        ' A result is kept when its fetched page links to the host paired with its query, given in
        ' the query file as the query, a tab and the host. True makes the check look at link
        ' targets, and the page-text variant below passes False.
        Web("zqlink-a.example/index.html", "<html><body>See <a href=""http://www.zqtarget.example/about"">the target</a></body></html>")
        Web("zqlink-b.example/p.html", "<html><body>The target is not linked here.</body></html>")
        Dim sLong As String = W("long.txt", "http://zqlink-a.example/^A^zqt", "http://zqlink-b.example/p.html^B^zqt")
        LinkedTitleMentions.CheckSearchResultsForLinkedMentionsThreaded(sLong, W("q.txt", "zqt^www.zqtarget.example"), 2, True, P("yes.txt"), P("no.txt"), frm)
        Assert.Equal({"http://zqlink-a.example/^A^zqt"}, R(P("yes.txt"))) ' a home page too
        Assert.Equal({"http://zqlink-b.example/p.html^B^zqt"}, R(P("no.txt")))
    End Sub

    <Fact>
    Public Sub PublicationSearchesTestEachJournalAndYear()
        ' Each journal form is tested as a search of "review", the quoted name and the year. The
        ' full title SO gets 1 match and the J9 abbreviation gets 0. The output names come from
        ' "pubs" plus the engine and "results", and the article search writes its own long results
        ' file.
        Web("zqpub.example/a.html", "<html><body>A review of Smith J (2010) Gear wheels. Zqjournal of Things 3(1) 5-9.</body></html>")
        BingSearch.sgWindowsAzureAccountKey = "k"
        Dim iMade As Integer = 0, iMax As Integer = 100, iChars As Integer = 200
        WebCitationSearch.ProcessAllPublicationSearches(frm, W("pubs.txt", "AU^TI^SO^J9^JI^PY^VL^IS^BP^EP", "Smith, J^Gear wheels^Zqjournal of Things^ZQ THINGS^Zq. Things^2010^3^1^5^9"),
            {"", "review"}, "Bing", Bing_SEARCH, "", iMade, iMax, iChars)
        Assert.Equal({"Zqjournal of Things^review ""Zqjournal of Things"" 2010^1^ZQ THINGS^review ""ZQ THINGS"" 2010^0^"}, R(P("pubsBingresults journal estimates.txt")))
        Assert.StartsWith("http://zqpub.example/a.html^", R(P("pubsBingresults.txt")).Single())
        Assert.Equal(5, iMade) ' each test search is counted by the job and by the engine call, the article search by the engine
    End Sub

    <Fact>
    Public Sub CitationSearchLongResultsGrowTheCallersArraysAndAreWrittenByRecord()
        ' Each long line's query field ends with "</query> <info>" text and a bracketed count. On
        ' reading, the count is padded to five digits and moved to the front, and the rest is
        ' dropped, so "[2]" with q1 becomes "[00002] q1".
        Dim sLong As String = W("long.txt", "http://a.example/1^A^q1</query> <info>T ""S"" [2]", "http://b.example/2^B^q2</query> <info>T ""S"" [1]",
                                "http://c.example/3^C^q3</query> <info>T ""S"" [2]")
        Dim sURL(1) As String, sTitle(1) As String, sSearch(1) As String
        Dim iCount As Integer = 0, iMax As Integer = 1
        ' The arrays start with slots 0 and 1, but the three records fill slots 1 to 3, so the
        ' call must grow the caller's arrays ByRef; iCount ends at 3.
        WebCitationSearch.ReadCitationSearchLongResultsToArrays(sLong, sURL, sTitle, sSearch, iCount, iMax)
        Assert.Equal(3, iCount)
        Assert.Equal({"http://c.example/3", "C", "[00002] q3"}, {sURL(3), sTitle(3), sSearch(3)})
        WebCitationSearch.WriteCitationSearchLongResultsToArrays(sURL, sTitle, sSearch, iCount, P("sorted.txt"))
        ' The lines come out ordered by the padded search field, so the record with count 1 comes
        ' first.
        Assert.Equal({"http://b.example/2^B^[00001] q2", "http://a.example/1^A^[00002] q1", "http://c.example/3^C^[00002] q1"}, R(P("sorted.txt")))
    End Sub

    <Fact>
    Public Sub NewsSearchKeepsUrlTitleSnippetSourceAndDate()
        ' The page file's last-write time is set in UTC, and the result's date is expected in ISO
        ' 8601 form with a Z suffix; the page's host comes back as the source.
        Web("zqnews.example/n.html", "<html><head><title>Zqblizzard warning</title></head><body>A zqblizzard is coming.</body></html>")
        File.SetLastWriteTimeUtc(Path.Combine(Environment.GetEnvironmentVariable("PELNEREL_WEB_ROOT"), "zqnews.example/n.html"), New Date(2020, 5, 1, 8, 30, 0))
        BingSearch.sgWindowsAzureAccountKey = "k"
        Dim iHits(100) As Integer, iPages As Integer, iTotal As Integer, iMade As Integer, sID As String = ""
        Dim sURLs(20) As String, iLeft(20) As Integer, iRight(20) As Integer
        Dim sTitles(20) As String, sSnippets(20) As String, sDates(20) As String, sSources(20) As String
        BingSearch.GetMatchesForAzureBingNewsQuery("zqblizzard", iHits, iPages, 10, sID, sURLs, iLeft, iRight, iTotal, sTitles, sSnippets, sDates, sSources, iMade)
        Assert.Equal(1, iTotal)
        Assert.Equal({"http://zqnews.example/n.html", "Zqblizzard warning", "A zqblizzard is coming.", "2020-05-01T08:30:00Z", "zqnews.example"},
                     {sURLs(1), sTitles(1), sSnippets(1), sDates(1), sSources(1)})
    End Sub

    <Fact>
    Public Sub WebSearchSendsTheSameQueryAgainAfterAFailedFirstPage()
        Web("zqretry.example/r.html", "<html><head><title>Zqretry</title></head><body>zqretry cats</body></html>")
        ' fail.txt under the search API host's folder holds 503. Even so, the result below shows
        ' that the same query was answered after the queued reply.
        Web("api.datamarket.azure.com/fail.txt", "503")
        BingSearch.sgWindowsAzureAccountKey = "k"
        dlg.Replies.Enqueue("No") ' try again with the same key
        Dim iHits(100) As Integer, iPages As Integer, iTotal As Integer, iMade As Integer, sID As String = ""
        Dim sURLs(20) As String, iLeft(20) As Integer, iRight(20) As Integer, sTitles(20) As String, sDescriptions(20) As String
        BingSearch.GetMatchesForAzureBingWebQuery("zqretry cats", iHits, iPages, 10, sID, sURLs, iLeft, iRight, iTotal, sTitles, sDescriptions, iMade)
        Assert.Equal(1, iTotal)
        Assert.Equal("http://zqretry.example/r.html", sURLs(1))
    End Sub

    <Fact>
    Public Sub MicrosoftAcademicQueriesSaveEachMatchingPaperAfterTheQueryLine()
        ' The reply holds two papers, and one row is saved after the query line. The row has paper
        ' 11's IDs, names and fields from the reply, "Surname, First;" built from the first and
        ' last names, and the citation count.
        Web("api.labs.cognitive.microsoft.com/papers.json", "[{""Id"":11,""Ti"":""web links"",""Y"":2015,""CC"":4,""AA"":[{""AuN"":""j smith"",""AuId"":21,""AfN"":""wolv uni"",""AfId"":31}]," &
            """F"":[{""FN"":""webometrics"",""FId"":41}],""J"":{""JN"":""scientometrics"",""JId"":51},""E"":{""ANF"":[{""FN"":""John"",""LN"":""Smith""}]," &
            """DN"":""Web Links"",""VFN"":""Scientometrics"",""DOI"":""10.1/wl""}},{""Id"":12,""Ti"":""web links"",""Y"":2009,""CC"":1,""C"":{""CN"":""issi"",""CId"":61}}]")
        Dim iArticles As Integer = BingCognitiveServices.i_MicrosoftAcademicQueries(W("q.txt", "And(Ti='web links',Y>2010)"), "k", False, True, False, False,
            1000, 1, 0, -1, -1, -1, -1, P("ma.txt"), frm)
        Assert.Equal(1, iArticles)
        Assert.Equal({"And(Ti='web links',Y>2010)^11^j smith^21^wolv uni^31^web links^2015^scientometrics^51^webometrics^41^10.1/wl^Scientometrics^Web Links^Smith, John;^4^-14.839"}, R(P("ma.txt")))
        ' A second file, with "_pages" appended to the output name, records the query URL-encoded
        ' (%20 for a space, %3E for ">") and a count of 1.
        Assert.Equal({"And(Ti='web%20links',Y%3E2010)^1"}, R(P("ma_pages.txt")))
    End Sub

    <Fact>
    Public Sub MdpiCrawlSavesTheJournalsVolumeIssueAndArticlePages()
        ' The tab-separated article list under the site's host folder drives the crawl. The files
        ' are saved into a folder named after the journal's URL segment, and of the two listed
        ' articles only 1.1.1 gets a page.
        Web("www.mdpi.com/articles.tsv", ("Zqmachines^2072-0000^1^1^1^Article^Tiny gears^Ann Lee;Bo Chan^2019" & vbLf & "Zqmachines^2072-0000^1^1^2^Review^All gears^Cy Dee^2019").Replace("^", vbTab))
        WebCitationSearch.MdpiCrawlJournalWebsites(W("journals.txt", "https://www.mdpi.com/journal/zqmachines"), sDir.Replace("/", "\"), frm)
        ' Ordinal ordering puts digits before upper case and upper case before lower case, which
        ' fixes the expected order.
        Assert.Equal({"1.1.1.htm", "Vol1Issue1.htm", "Volume1.htm", "home.htm"}, Directory.GetFiles(P("zqmachines")).Select(Function(s) Path.GetFileName(s)).OrderBy(Function(s) s, StringComparer.Ordinal))
        Assert.Contains("<meta property=""og:title"" content=""Tiny gears"" />", File.ReadAllText(P("zqmachines/1.1.1.htm")))
    End Sub

    ' ---- rules, branches and error paths ----

    <Fact>
    Public Sub CleaningDropsAlternativesWithTooFewResultsAndListsUrlsByQueryCount()
        ' The kept queries are written one per line. The rejected alternative b goes to a
        ' "_rejected" file together with the line it came from, and one message reports the number
        ' of rejections.
        GenericSearch.FilterOutSearchesWithTooManyResults(W("short.txt", "5^a|b^5", "0^a|b^0", "3^c^3"), 1, P("kept.txt"))
        Assert.Equal({"a", "c"}, R(P("kept.txt")))
        Assert.Equal({"b^a|b"}, R(P("kept_rejected.txt")))
        Assert.Equal({"1 queries rejected for too few matches"}, dlg.Messages)
        ' Duplicates are counted as distinct queries per URL: u1 appears three times but under q1
        ' and q2, so it is listed with 2, and repeats within one query count once.
        GenericSearch.ListDuplicateURLsInLongResultsFile(W("long.txt", "http://u1/^t^q1", "http://u2/^t^q1", "http://u1/^t^q1", "http://u1/^t^q2"), P("dup.txt"))
        Assert.Equal({"http://u1/^2", "http://u2/^1"}, R(P("dup.txt")))
    End Sub

    <Fact>
    Public Sub CoMentionSiteInlinkAndCoTitleQueryFiles()
        Dim sSites As String = W("sites.txt", "Alpha^alpha.org", "Beta^beta.org", "Gamma^gamma.org")
        ' With three sites, each name first gets a line of its own with the extra term "x", marked
        ' as a dummy. Each of the three pairs is then searched together, with both sites excluded
        ' and the two domains appended after tabs. The URL file does the same with quoted domains.
        GenericSearch.MakeMultipleCoWebNetworkSearches(sSites, "x", False, True, False, P("cotitle.txt"), P("courl.txt"))
        Assert.Equal({"Alpha x^[Dummy search]", "Beta x^[Dummy search]", "Gamma x^[Dummy search]", "Alpha Beta -site:alpha.org -site:beta.org x^alpha.org^beta.org",
                      "Alpha Gamma -site:alpha.org -site:gamma.org x^alpha.org^gamma.org", "Beta Gamma -site:beta.org -site:gamma.org x^beta.org^gamma.org"}, R(P("cotitle.txt")))
        Assert.Equal("""alpha.org"" ""beta.org"" -site:alpha.org -site:beta.org x", R(P("courl.txt"))(0))
        ' Site inlink searches look for each name, or for each quoted domain, on pages outside
        ' that site; the title lines end with the domain after a tab.
        GenericSearch.MakeTitleAndURLCitationSiteInlinkSearches(sSites, "", False, True, False, True, P("t.txt"), P("u.txt"))
        Assert.Equal({"Alpha -site:alpha.org^alpha.org", "Beta -site:beta.org^beta.org", "Gamma -site:gamma.org^gamma.org"}, R(P("t.txt")))
        Assert.Equal({"""alpha.org"" -site:alpha.org", """beta.org"" -site:beta.org", """gamma.org"" -site:gamma.org"}, R(P("u.txt")))
        ' A "|" line holds name variants. Each variant is quoted, and the pair line joins every
        ' combination with "|", so Alpha with Beta|Bet gives two alternatives. Only the
        ' single-name lines carry the dummy marker.
        GenericSearch.MakeCoTitleWebNetworkSearches(W("names.txt", "Alpha", "Beta|Bet"), "", True, P("ct.txt"))
        Assert.Equal({"""Alpha""^[Dummy search]", """Beta""|""Bet""^[Dummy search]", """Alpha"" ""Beta""|""Alpha"" ""Bet"""}, R(P("ct.txt")))
    End Sub

    <Fact>
    Public Sub SiteInlinkAndCoMentionResultsBecomePajekNetworks()
        ' One result is used: it is on Alpha's www host and names Beta, which gives an arc from
        ' site 1 to site 2 at the top weight of 10.0. The line is also copied to an "_used" file
        ' with both sites' names and domains appended.
        GenericSearch.ConvertTitleInlinkSearchesToPajek(W("sites.txt", "Alpha^alpha.org", "Beta^beta.org"), False,
            W("in.txt", "http://www.alpha.org/p^A^Beta -site:beta.org", "http://x.beta.org/q^B^Alpha -site:alpha.org", "http://other.net/^O^Alpha -site:alpha.org"), True, False, "", 0, P("in.net"), P("co.net"))
        ' A result counts for the listed site whose domain (or www. variant) starts its URL: x.beta.org is no one's.
        Assert.Equal({"*Arcs", " 1 2 10.0 ic Black"}, R(P("in.net")).Skip(3))
        Assert.Equal({"http://www.alpha.org/p^A^Beta -site:beta.org^Alpha^alpha.org^Beta^beta.org"}, R(P("in_used.txt")))
        ' The pair line's last field, 3, becomes the weight of an edge listed in both directions.
        ' The file's name is made from the given prefix plus "_URLCounts_exactFigs.net".
        GenericSearch.ConvertComentionToPajek(W("q.txt", "Alpha", "Beta"), W("short.txt", "4^Alpha Beta^3", "9^Alpha^9", "5^Beta^5"), "", P("cm"))
        Assert.Equal({"*Edges", " 1 2 3 ic Black", " 2 1 3 ic Black"}, R(P("cm_URLCounts_exactFigs.net")).Skip(3))
        ' A results file whose name tells no search type gives a message and no network.
        GenericSearch.ConvertTitleOrURLcitationOrLinkSearchesToPajek(P("sites.txt"), W("plain.txt", "1^""beta.org"" site:alpha.org^1"), False, 0, False, "", 0, P("plain.net"))
        Assert.StartsWith("Unknown file type!", dlg.Messages.Single())
        Assert.False(File.Exists(P("plain.net")))
    End Sub

    <Fact>
    Public Sub ScopusQueriesJoinCleanedTitlesAndQueryFilesAreNamedWithTheBingOptions()
        ' Titles are lower-cased, punctuation such as ":" and "&" is dropped along with its extra
        ' space, and the header line is skipped. The titles are joined with OR, each inside
        ' REFTITLE.
        BingCognitiveServices.ScopusQueryMake(W("t.txt", "Title", "Web links: a study", "Cats & dogs"), 0, True, 2, True, True, P("scopus.txt"))
        Assert.Equal({"REFTITLE(""web links a study"") OR REFTITLE(""cats dogs"")"}, R(P("scopus.txt")))
        BingSearch.sgBingMarket = "en-GB"
        Try
            Dim sQueries As String = W("q.txt", "a query")
            ' The call replaces sQueries ByRef with the path of a copy. The copy's name adds the
            ' market and further Bing option values not set here, and its content is unchanged.
            BingCognitiveServices.CopyInputFileToReflectBingSearchOptions(sQueries)
            Assert.Equal(P("q en-GB Moderate dqa.txt"), sQueries)
            Assert.Equal({"a query"}, R(sQueries))
        Finally
            ' The shared market is reset in Finally so that later copied file names do not carry
            ' it.
            BingSearch.sgBingMarket = ""
        End Try
    End Sub

    <Fact>
    Public Sub AcademicMatchCheckKeepsTheBestCandidateAndCutsUnmatchedRows()
        ' Rows with the same query are candidates for one record, and the winning candidate's row
        ' gets a MatchProb appended. A row with no candidate fields is written as it was, with no
        ' score.
        Dim sIn As String = W("ma.txt", "Query^Title^Authors^Year^Source^DOI^ArticleID",
            "q1^Web links^Smith J.^2015^Scientometrics^10.1/wl^11^j smith^21^wu^31^web links^2015^scientometrics^51^wm^41^10.1/other^Scientometrics^Web Links^Smith, John;^4^-15",
            "q1^Web links^Smith J.^2015^Scientometrics^10.1/wl^12^j smith^22^wu^31^web links^2015^scientometrics^51^wm^41^10.1/WL.^Scientometrics^Web Links^Smith, John;^4^-16",
            "q2^Cats^Lee A.^2010^Nature^")
        Using swLog As New StreamWriter(P("log.txt"))
            BingCognitiveServices.MicrosoftAcademicQueriesCheck(sIn.Replace("/", "\"), 1, 2, 3, 4, 5, True, 1, 6, 0.5, P("checked.txt"), swLog)
        End Using
        ' The first candidate's DOI differs (0), the second's is the same but for case and a dot (1); q2 has no candidate.
        Assert.Equal({"Query^Title^Authors^Year^Source^DOI^ArticleID^MatchProb", File.ReadAllLines(sIn)(2).Replace(vbTab, "^") & "^1.000", "q2^Cats^Lee A.^2010^Nature^"}, R(P("checked.txt")))
        ' The log gets one line for the input, starting with the file's name without its
        ' extension.
        Assert.Equal({"ma^3^2^2^1^1"}, R(P("log.txt")))
    End Sub

    <Fact>
    Public Sub ManualSearchesUrlListHasTheUrlAndTheLineOfEachQuery()
        Using frmManual As New ManualSearches
            ' W turns the "^" into a tab, so the label sits in a second field. Each alternative
            ' gets its own search URL, followed after a tab by the query part of the line, and the
            ' label is dropped.
            frmManual.txtSource.Text = W("q.txt", "red cats|blue dogs^label", "green")
            frmManual.txtTargetText.Text = P("urls.txt")
            frmManual.cboSearchEngine.Text = "Google Scholar"
            frmManual.Show()
            frmManual.cmdMakeSearchURLList.PerformClick()
        End Using
        Assert.Equal({"http://scholar.google.co.uk/scholar?q=red%20cats&hl=en&btnG=Search&as_sdt=1%2C5&as_sdtp=on^red cats|blue dogs",
                      "http://scholar.google.co.uk/scholar?q=blue%20dogs&hl=en&btnG=Search&as_sdt=1%2C5&as_sdtp=on^red cats|blue dogs",
                      "http://scholar.google.co.uk/scholar?q=green&hl=en&btnG=Search&as_sdt=1%2C5&as_sdtp=on^green"}, R(P("urls.txt")))
    End Sub

    <Fact>
    Public Sub KeyTestsGiveTheAzureResultsOrTheReplyWithoutResults()
        ' The Azure quick test lists its results in the same URL|title|snippet form as the v7 one.
        Web("www.zqkeyaz.example/a.html", "<html><head><title>Vexmoor</title></head><body>vexmoor news</body></html>")
        BingSearch.sgWindowsAzureAccountKey = "k"
        Dim sOutput As String = ""
        Assert.True(BingSearch.b_QuickTestBingAzure("vexmoor", sOutput))
        Assert.Equal("http://www.zqkeyaz.example/a.html|Vexmoor|vexmoor news" & Environment.NewLine, sOutput)
        BingCognitiveServices.sgWindowsCognitiveServicesServiceAccountKey = "k"
        sOutput = ""
        ' When nothing matches, the v7 quick test returns False and puts the engine's raw JSON
        ' reply in sOutput instead of result lines.
        Assert.False(BingCognitiveServices.b_QuickTestBingV7("zqnothingmatchesthis", sOutput))
        Assert.Equal("{""_type"":""SearchResponse"",""queryContext"":{""originalQuery"":""zqnothingmatchesthis""}}", sOutput)
    End Sub

    <Fact>
    Public Sub SitemapsGiveEveryLocOrOnlyTheArticleLocs()
        ' Of the three locs, the article call keeps only the article page's loc, while the general
        ' call keeps every loc in document order.
        W("maps/a.xml", "<urlset><url><loc>https://www.mdpi.com/2076-2607/5/2/21/htm</loc></url><url><loc>https://www.mdpi.com/journal/micro</loc></url><url><loc>https://www.mdpi.com/about</loc></url></urlset>")
        WebCitationSearch.s_ExtractArticleURLsFromMdpiSiteMapXML(P("maps"), P("articles.txt"), frm)
        Assert.Equal({"https://www.mdpi.com/2076-2607/5/2/21/htm"}, R(P("articles.txt")))
        WebCitationSearch.s_ExtractURLsFromSiteMapXML(P("maps"), P("all.txt"), frm)
        Assert.Equal({"https://www.mdpi.com/2076-2607/5/2/21/htm", "https://www.mdpi.com/journal/micro", "https://www.mdpi.com/about"}, R(P("all.txt")))
    End Sub

    <Fact>
    Public Sub ReviewReportsGiveEachRoundsReviewsRepliesAndAttachments()
        ' Reviews are grouped under the Round headings. Each "Reviewer n Report" paragraph starts
        ' a review, the "Author Response" gets its own column, the paragraph texts are joined
        ' without spaces, and link text is kept. The names are listed with "|", and the year is
        ' cut from the publication date.
        W("rev/1.htm", "<html><head><meta name=""citation_doi"" content=""10.3390/x1""><meta name=""citation_journal_title"" content=""Zqj"">",
          "<meta name=""citation_publication_date"" content=""2019/05/01""></head><body>",
          "<h2>Round 1</h2><p>Reviewer 1 Report</p><p>Good paper overall</p><p>Author Response</p><p>Thanks a lot</p>",
          "<p>Reviewer 2 Report</p><p>See <a href=""/r/notes.pdf"">notes</a></p>",
          "<h2>Round 2</h2><p>Reviewer 1 Report</p><p>Fine now</p></body></html>")
        WebCitationSearch.s_ExtractMdpiArticleReviewInfoFromHtml(P("rev").Replace("/", "\"), P("reviews.txt"), frm)
        Dim sInfo() As String = R(P("reviews.txt"))(1).Split("^"c)
        Assert.Equal({"1.htm", "", "10.3390/x1", "Zqj", "2019", "Reviewer 1|Reviewer 2", "Reviewer 1 ReportGood paper overall", "Author ResponseThanks a lot",
                      "Reviewer 2 ReportSee notes", "", "", ""}, sInfo.Take(12))
        ' Round 1's first review sits in field 6 and round 2's in field 18, so each round takes a
        ' block of 12 columns.
        Assert.Equal("Reviewer 1 ReportFine now", sInfo(18)) ' round 2, reviewer 1
        Assert.Equal({"5", "0", "4", "0", "4", "1", "0", "0"}, R(P("reviewsstats.txt"))(1).Split("^"c).Skip(6).Take(8)) ' words and 0/1 file flags
    End Sub

    <Fact>
    Public Sub ReviewDecisionsAreSummarisedPerReviewerAndAnalysedByYear()
        ' A review-info row of 139 fields is filled with zeros, and then only the fields this
        ' summary reads are set. Each reviewer in the "|" list gets its own output row:
        ' "Anonymous" gives Anon 1, fields 6–7 and 10–11 give the lengths 350 and 200 with the
        ' flags 1 and 0, and ReviewDays is the 45 days between fields 130 and 132.
        Dim sFields(138) As String
        For i As Integer = 0 To 138
            sFields(i) = "0"
        Next
        sFields(4) = "2019" : sFields(5) = "Anonymous|Jo Ray" : sFields(6) = "350" : sFields(7) = "1" : sFields(30) = "1"
        sFields(10) = "200" : sFields(11) = "0" : sFields(128) = "10.3390/x" : sFields(130) = "2019-01-01" : sFields(132) = "2019-02-15" : sFields(138) = "zqj"
        WebCitationSearch.MdpiSummariseReviewDecisions(W("dec.txt", "header", String.Join("^", sFields)), P("round1.txt"), frm)
        Assert.Equal({"Doi^Journal^PubYear^Decision^ReviewDays^Anon^ReviewChars^LinksToPdf", "10.3390/x^zqj^2019^Major^45^1^350^1", "10.3390/x^zqj^2019^Minor^45^0^200^0"}, R(P("round1.txt")))
        ' The analysis reads the summary file that was just written, so it depends on that file's
        ' column order. Only the signed, minor review has no attachment, which is why the length
        ' samples of the other groups are empty.
        WebCitationSearch.MdpiAnalyseReviewDecisions(P("round1.txt"), P("analysis.txt"), frm)
        Dim sAnalysis() As String = R(P("analysis.txt"))
        Assert.Contains("2019^1^1^50.00%^2", sAnalysis) ' anonymous and signed reviews by year
        Assert.Contains("zqj^1^1^1^2^0.500^0.500^0.500", sAnalysis) ' signed, with attachments and major by journal
        Assert.Equal({"^NoAttach^Attach^%Attach^Total", "^Minor^Major^%Major^Total", "^NoAttach^Attach^%Attach^Total"}, sAnalysis.Where(Function(s) s.StartsWith("^")))
        Assert.Contains("Major^0^1^100.000%^1", sAnalysis) ' the share with a file of the major reviews
        Assert.Contains(sAnalysis, Function(s) s.StartsWith("JournalIgnoringReviewsWithAttachments^AllMedianLength^AnonMedianLength^SignedMedianLength^"))
        ' Lengths of the reviews without a file (one, signed and minor): the empty samples' mean and bars are NaN.
        Dim sLengths As String = "^200.0^-1.0^200.0^-1.0^200.0^1^0^1^0^1^200.0^0.0^0.0^NaN^NaN^NaN^200.0^0.0^0.0^NaN^NaN^NaN^200.0^0.0^0.0"
        Assert.Contains("2019" & sLengths, sAnalysis) ' by year
        Assert.Contains("zqj" & sLengths, sAnalysis) ' by journal
    End Sub

    <Fact>
    Public Sub ScopusCorrespondenceGivesAuthorEmailCountryInstitutionAndPosition()
        ' The correspondence field splits at ";" into a name, an address and an email. The country
        ' is the address's last comma part, the email's domain and that domain's last label come
        ' next, and the author's position in the list is 2. The last column, 7, is carried
        ' through.
        WebCitationSearch.ExtractInfoFromScopus(W("s.txt", "Authors^Correspondence Address^c^d^e^f^g^h^i^j^Cited by",
            "Smith J., Lee A.^Lee A.; School of Maths, University of Wolverhampton, Wolverhampton, United Kingdom; email: a.lee@wlv.ac.uk^^^^^^^^^7", "Gee F."), 2, P("out.txt"))
        ' The row without a correspondence column is skipped.
        Assert.Equal({"Lee A.^a.lee@wlv.ac.uk^uk^wlv.ac.uk^United Kingdom^University of Wolverhampton^Smith J., Lee A.^2^7"}, R(P("out.txt")).Skip(1))
    End Sub

    <Fact>
    Public Sub WosAddressesGiveCountriesAndAuthorInformation()
        Dim sIn As String = W("wos.txt", "AU^C1^RP", "Smith, J; Lee, A; Chan, B^[Smith, J; Lee, A] Univ Wolverhampton, Sch Math, Wolverhampton, England; [Chan, B; Lee, A] Peking Univ, Beijing, Peoples R China^Smith, J (reprint author), Univ Wolverhampton, Wolverhampton, England.", "Gee, F^^")
        ' Bracketed author lists in C1 tie each author to the address that follows them, and the
        ' reprint column marks one author.
        WebCitationSearch.ExtractAuthorInfoFromWoS(sIn, 1, 2, 3, Nothing, 50, P("au.txt"))
        ' Two of the three authors are in the UK, the first author too; the countries are the address column's commonest.
        Assert.Equal({"3", "2", "2", "2", "1", "1", "0.67", "0.33", "1", "0", "0", "3", "0", "1"}, R(P("au.txt"))(1).Split("^"c).Skip(3).Take(14))
        ' A record with no address keeps nothing of the one before it (Lee, A has two affiliations there).
        Assert.Equal({"1", "0", "0", "0", "0", "0", "0.00", "0.00", "0", "0", "0", "0", "1", "0"}, R(P("au.txt"))(2).Split("^"c).Skip(3).Take(14))
        Assert.Contains("UKIncluded^PeoplesRChinaIncluded", R(P("au.txt"))(0))
        ' This variant writes flags for the US and UK alone, plus a column for multiple
        ' affiliations.
        WebCitationSearch.ExtractAuthorInfoFromWoS_US_UK_Only(sIn, 1, 2, 3, P("ukus.txt"))
        Assert.Equal({"0", "1", "0", "1", "0", "1"}, R(P("ukus.txt"))(1).Split("^"c).Skip(7).Take(6)) ' USA and UK: included, first author, reprint author
        Assert.Equal({"1", "0"}, R(P("ukus.txt")).Skip(1).Select(Function(s) s.Split("^"c)(16))) ' multiple affiliations
        ' A row without the author column is skipped in both ways.
        sIn = W("short.txt", "TI^AU^C1^RP", "Note", "Gears^Lee, A^[Lee, A] Univ Leeds, Leeds, England^Lee, A (reprint author), Univ Leeds, Leeds, England.")
        ' Every column number is one higher because of the TI column. The "Note" row has no author
        ' column, so row 1 of each output is the Gears record.
        WebCitationSearch.ExtractAuthorInfoFromWoS(sIn, 2, 3, 4, Nothing, 50, P("au.txt"))
        WebCitationSearch.ExtractAuthorInfoFromWoS_US_UK_Only(sIn, 2, 3, 4, P("ukus.txt"))
        Assert.Equal({"Gears", "Gears"}, {R(P("au.txt"))(1).Split("^"c)(0), R(P("ukus.txt"))(1).Split("^"c)(0)})
    End Sub

    <Fact>
    Public Sub HtmlRecordsAreMergedOntoTheWosRecordsTheyNumber()
        ' The bracketed number at the end of each HTML line picks the record with that No,
        ' whatever the line's order, and a record without an HTML line gets an empty field.
        WebCitationSearch.MergeHTMLAndISIFiles(W("isi.txt", "No^TI", "1^First", "2^Second", "3^Third"), W("h.txt", "Html", "page b [2]", "page a [1]"), P("merged.txt"))
        Assert.Equal({"No^TI^Html", "1^First^page a [1]", "2^Second^page b [2]", "3^Third^"}, R(P("merged.txt")))
    End Sub

    <Fact>
    Public Sub ScopusLogIsSummarisedPerQuery()
        Dim sMessage As String = ""
        ' Log lines are grouped by the decoded query parameter of the request URL, and later start
        ' pages join the first one. "a b" got 25 + 15 = 40 of a maximum of 40 over two non-zero
        ' pages, while "c" had one zero page. The message counts the queries and records and names
        ' one query that found nothing.
        WebCitationSearch.SummariseScopusLogFile(W("log.txt", "URL^Got^Total^Max^x",
            "https://api.elsevier.com/search?query=a%20b&apikey=k^25^25^40^x", "https://api.elsevier.com/search?query=a%20b&apikey=k&start=25^15^40^40^x",
            "https://api.elsevier.com/search?query=c&apikey=k^0^0^0^x"), P("sum.txt"), sMessage)
        Assert.Equal({"TotalResultsGot^MaxResultsInScopus^ZeroPages^NonZeroPages^Query", "40^40^0^2^a b", "0^0^1^0^c"}, R(P("sum.txt")))
        Assert.Equal("2 queries found with a total of 40 records.No results for some of the queries, e.g., c", sMessage)
    End Sub

    <Fact>
    Public Sub LinkedMentionsCanSearchThePageTextInstead()
        ' With False, the page's text is searched for the target host, not its links.
        Web("zqlinkt-a.example/p.html", "<html><body>Visit www.zqtargett.example for more.</body></html>")
        Web("zqlinkt-b.example/p.html", "<html><body>Nothing here.</body></html>")
        LinkedTitleMentions.CheckSearchResultsForLinkedMentionsThreaded(W("long.txt", "http://zqlinkt-a.example/p.html^A^zqt", "http://zqlinkt-b.example/p.html^B^zqt", "http://zqlinkt-c.example/gone.html^C^zqt"),
            W("q.txt", "zqt^www.zqtargett.example"), 1, False, P("yes.txt"), P("no.txt"), frm)
        Assert.Equal({"http://zqlinkt-a.example/p.html^A^zqt"}, R(P("yes.txt")))
        Assert.Equal({"http://zqlinkt-b.example/p.html^B^zqt", "http://zqlinkt-c.example/gone.html^C^zqt"}, R(P("no.txt"))) ' no page, no mention
    End Sub

    <Fact>
    Public Sub LinkedMentionsFetchThePageForTheFirstResultWithAKnownQuery()
        Web("zqlinkq.example/p.html", "<html><body>See <a href=""http://www.zqtargetq.example/"">it</a></body></html>")
        ' Both lines share a URL, and the query of the B line is not in the query file, so the
        ' page is fetched for the A line and that line is kept.
        LinkedTitleMentions.CheckSearchResultsForLinkedMentionsThreaded(W("long.txt", "http://zqlinkq.example/p.html^A^zqq", "http://zqlinkq.example/p.html^B^zqunknown"),
            W("q.txt", "zqq^www.zqtargetq.example"), 1, True, P("yes.txt"), P("no.txt"), frm)
        Assert.Equal({"http://zqlinkq.example/p.html^A^zqq"}, R(P("yes.txt"))) ' the sort puts the B line first in its URL's group
    End Sub

    <Fact>
    Public Sub LinkedMentionsRunTwiceWithFewerQueriesTheSecondTime()
        Web("zqlinkr.example/p.html", "<html><body>See <a href=""http://www.zqtargetr.example/"">it</a></body></html>")
        ' The first run's three queries match neither result. The second call, with fewer queries
        ' than the first, must still fetch the linked page and keep its line.
        Dim sLong As String = W("long.txt", "http://zqlinkr.example/p.html^A^zqr", "http://zqlinkr.example/gone.html^B^zqr")
        LinkedTitleMentions.CheckSearchResultsForLinkedMentionsThreaded(sLong, W("q3.txt", "zqa^a.example", "zqb^b.example", "zqc^c.example"), 1, True, P("yes.txt"), P("no.txt"), frm)
        LinkedTitleMentions.CheckSearchResultsForLinkedMentionsThreaded(sLong, W("q1.txt", "zqr^www.zqtargetr.example"), 1, True, P("yes.txt"), P("no.txt"), frm)
        Assert.Equal({"http://zqlinkr.example/p.html^A^zqr"}, R(P("yes.txt")))
    End Sub

    <Fact>
    Public Sub AcademicQueriesFromRecordColumnsAndACancelledKeyPrompt()
        Web("api.labs.cognitive.microsoft.com/papers.json", "[{""Id"":31,""Ti"":""zq gears"",""Y"":2016,""CC"":2,""AA"":[{""AuN"":""a lee""}]}]")
        dlg.Replies.Enqueue("Cancel")
        BingCognitiveServices.i_MicrosoftAcademicQueries(W("rec.txt", "Authors^Title^Year", "Lee A.^Zq gears^2016"), "", True, True, False, False,
            10, 1, -1, 0, -1, 1, 2, P("nokey.txt"), frm)
        Assert.Single(R(P("nokey.txt"))) ' the header: cancelling the refused key's prompt skips the query
        Assert.Contains("Subscription key invalid.", dlg.Messages.Single())
        ' Unlike the first call, this one passes a key, and its last Boolean is True; one reply
        ' file is then found in a json folder beside the output.
        Dim iArticles As Integer = BingCognitiveServices.i_MicrosoftAcademicQueries(P("rec.txt"), "k", True, True, False, True,
            10, 1, -1, 0, -1, 1, 2, P("rec MA.txt"), frm)
        ' The query is made from the author, title and year columns: And(Composite(AA.AuN='a lee'),Ti='zq gears', Y=2016).
        Assert.Equal(1, iArticles)
        Assert.Equal("Lee A.^Zq gears^2016^31^a lee^^^^zq gears^2016^^^^^^^^^2^-14.89", R(P("rec MA.txt"))(1))
        Assert.Single(Directory.GetFiles(P("json")))
    End Sub

    <Fact>
    Public Sub AcademicMenuItemRunsTheQueriesWithTheOptionsDialogsSettings()
        Web("api.labs.cognitive.microsoft.com/papers.json", "[{""Id"":41,""Ti"":""zq menu gears"",""Y"":2017,""CC"":0}]")
        ' The menu item asks for the input file, then the key, then the output file, and takes
        ' each from the queued answers in that order.
        dlg.FileNames.Enqueue(W("menu.txt", "Query^Note", "Ti='zq menu gears'^mine"))
        dlg.Texts.Enqueue("k")
        dlg.FileNames.Enqueue(P("menu MA.txt"))
        frm.ofdOpenFileDialog.InitialDirectory = sDir ' Mono's file dialogs start on the desktop folder, which may not exist
        frm.sfdSaveFileDialog.InitialDirectory = sDir
        frm.mnuStAcademic.PerformClick()
        ' The dialog's defaults: a header line, the query in column 1, 1000 a page.
        Assert.Equal("Ti='zq menu gears'^mine^41^^^^^zq menu gears^2017^^^^^^^^^0^-15.0", R(P("menu MA.txt"))(1))
        ' The closing message reports how many articles were saved.
        Assert.StartsWith("1 articles saved in", dlg.Messages.Last())
    End Sub

    <Fact>
    Public Sub KeysAreRegisteredOnlyInTheirFormats()
        ' Both keys are saved first and restored in Finally, because registering writes the shared
        ' fields. Thirty-two "a"s padded with spaces are accepted and stored trimmed, and 41 "b"s
        ' are accepted for Azure.
        Dim sOld As String = BingSearch.sgWindowsAzureAccountKey, sOldV7 As String = BingCognitiveServices.sgWindowsCognitiveServicesServiceAccountKey
        Try
            Assert.False(BingCognitiveServices.b_RegisterCognitiveServicesKey("short key"))
            Assert.True(BingCognitiveServices.b_RegisterCognitiveServicesKey(" " & New String("a"c, 32) & " "))
            Assert.Equal(New String("a"c, 32), BingCognitiveServices.sgWindowsCognitiveServicesServiceAccountKey)
            Assert.False(BingSearch.b_RegisterBingAzureKey("too short"))
            Assert.True(BingSearch.b_RegisterBingAzureKey(New String("b"c, 41)))
            Assert.Equal(New String("b"c, 41), BingSearch.sgWindowsAzureAccountKey)
            Assert.Equal(2, dlg.Messages.Count) ' one for each refused key
        Finally
            BingSearch.sgWindowsAzureAccountKey = sOld
            BingCognitiveServices.sgWindowsCognitiveServicesServiceAccountKey = sOldV7
            GenericSearch.bgUsePageCounts = False ' which a v7 key turns on
        End Try
    End Sub

    <Fact>
    Public Sub NamesFileMixingUrlOnlyLinesAsksAndGoesOnWhenToldNotToGiveUp()
        dlg.Replies.Enqueue("No")
        ' The second line holds a domain alone. Replying "No" to the warning lets the job go on,
        ' and the URL citations of both domains are still written.
        GenericSearch.MakeMultipleDirectWebNetworkSearches(W("mixed.txt", "Alpha^alpha.org", "beta.org"), "", False, 0, False, P("t.txt"), P("u.txt"))
        Assert.Contains("Some lines contain just URLs or just titles", dlg.Messages.Single())
        Assert.Equal({"""beta.org"" site:alpha.org ", """alpha.org"" site:beta.org "}, R(P("u.txt")))
    End Sub

    <Fact>
    Public Sub MenuItemsPassColumnsAndScoresAsTheirJobsCountThem()
        frm.ofdOpenFileDialog.InitialDirectory = sDir
        frm.sfdSaveFileDialog.InitialDirectory = sDir
        ' This item asks for three numbers, then the input file and the output file.
        dlg.Texts.Enqueue("1") : dlg.Texts.Enqueue("1") : dlg.Texts.Enqueue("2") ' institutions and countries: the 2nd and 3rd columns
        dlg.FileNames.Enqueue(W("s.txt", "Title^AffiliationNames^Countries", "a^Uni A^UK"))
        dlg.FileNames.Enqueue(P("inst.txt"))
        frm.mnuStScopusWoS.PerformClick()
        ' Filtering on "^1.00" picks out the single country line and the single institution line,
        ' each holding one paper.
        Assert.Equal({"UK^1^1.00", "Uni A^1^1.00"}, R(P("inst.txt")).Where(Function(s) s.EndsWith("^1.00")))
        For Each sText As String In {"1", "0.6931472", "1", "1", "1"} ' URLs, the world mean of the logs, its SD, non-zero values, sample size
            dlg.Texts.Enqueue(sText)
        Next
        ' The query file name "q-g1" gives set "q" and group "g1".
        dlg.FileNames.Enqueue(W("q-g1.txt", "q1"))
        dlg.FileNames.Enqueue(W("long.txt", "http://a.org/^A^q1^s", "http://b.org/^B^q1^s", "http://c.org/^C^q1^s"))
        dlg.FileNames.Enqueue(P("counts.txt"))
        ' With the mean of logs entered as 0.6931472 (ln 2), the three URLs score ln 4 / ln 2 =
        ' 2.000000, and the file starts with the column header line.
        frm.mnuStNormalisedScores.PerformClick()
        Assert.Equal({"Set^Group^Query^UniqueURLCount^UniqueDomainCount^UniqueSiteCount^UniqueSTLDCount^UniqueTLDCount^UniqueURLCountLognorm^UniqueDomainCountLognorm^UniqueSiteCountLognorm^UniqueSTLDCountLognorm^UniqueTLDCountLognorm",
                      "q^g1^q1^3^3^3^1^1^2.000000^0.000000^0.000000^0.000000^0.000000"}, R(P("counts.txt")))
    End Sub

End Class
