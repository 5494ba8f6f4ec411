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

    Private ReadOnly sDir As String = Path.Combine(Path.GetTempPath(), "st" & Guid.NewGuid().ToString("N"))
    Private ReadOnly dlg As New DialogAnswers
    Private ReadOnly frm As New Search

    Public Sub New()
        Directory.CreateDirectory(sDir)
    End Sub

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
        File.WriteAllLines(sPath, sLines.Select(Function(s) s.Replace("^", vbTab)))
        Return sPath
    End Function

    Private Function P(ByVal sName As String) As String
        Return Path.Combine(sDir, sName)
    End Function

    ''' <summary>The lines of a written file, tabs shown as "^".</summary>
    Private Function R(ByVal sPath As String) As String()
        Return File.ReadAllLines(sPath).Select(Function(s) s.Replace(vbTab, "^")).ToArray()
    End Function

    ''' <summary>Writes a file of the stand-in web (its host's data store or a page).</summary>
    Private Shared Sub Web(ByVal sHostPath As String, ByVal sText As String)
        Dim sFile As String = Path.Combine(Environment.GetEnvironmentVariable("PELNEREL_WEB_ROOT"), sHostPath)
        Directory.CreateDirectory(Path.GetDirectoryName(sFile))
        File.WriteAllText(sFile, sText)
    End Sub

    ' ---- jobs without the web ----

    <Fact>
    Public Sub DirectNetworkQueriesNameEachOtherSiteAndCiteItsURL()
        GenericSearch.MakeMultipleDirectWebNetworkSearches(W("sites.txt", "Alpha Lab^alpha.org", "Beta Lab^beta.org"), "", True, 0, False, P("title.txt"), P("url.txt"))
        Assert.Equal({"""Beta Lab"" site:alpha.org ^beta.org", """Alpha Lab"" site:beta.org ^alpha.org"}, R(P("title.txt")))
        Assert.Equal({"""beta.org"" site:alpha.org ", """alpha.org"" site:beta.org "}, R(P("url.txt")))
    End Sub

    <Fact>
    Public Sub UrlCitationCountsBecomeAPajekNetwork()
        GenericSearch.ConvertTitleOrURLcitationOrLinkSearchesToPajek(W("sites.txt", "Alpha Lab^alpha.org", "Beta Lab^beta.org"),
            W("net directURLciteSch.txt", "7^""beta.org"" site:alpha.org^7", "2^""alpha.org"" site:beta.org^2"), False, 0, False, "", 0, P("net.net"))
        Assert.Equal({"*Vertices 2", " 1 ""alpha.org^Alpha Lab""", " 2 ""beta.org^Beta Lab""", "*Arcs", " 1 2 10.0 ic Black", " 2 1 2.9 ic Black"}, R(P("net.net")).Take(6))
        Assert.Equal({" 1 2 7 ic Black", " 2 1 2 ic Black"}, R(P("net exact.net")).Skip(4))
    End Sub

    <Fact>
    Public Sub UrlsFoundByTooManyQueriesAreRemovedFromLongResults()
        GenericSearch.RemoveTooFrequentURLsFromLongResultsFile(W("long.txt", "http://a.org/^A^q1", "http://b.org/^B^q1", "http://a.org/^A^q2", "http://c.org/^C^q2"), 2, P("out.txt"))
        Assert.Equal({"http://b.org/^B^q1", "http://c.org/^C^q2"}, R(P("out.txt")))
    End Sub

    <Fact>
    Public Sub UniqueCountsPerQueryWithNormalisedScores()
        Dim oData As New BingQueriesAndResults
        Assert.True(oData.b_Initialise(W("uni-g1.txt", "q1", "q2").Replace("/uni", "\uni"),
            W("long.txt", "http://www.a.org/x^A^q1^s", "http://www.a.org/y^A^q1^s", "http://b.ac.uk/^B^q1^s", "http://c.org/^C^q2 [x]^s")))
        oData.CalculateNormalisedScores(1, Math.Log(2), 1, 1, 1)
        Using sw As New StreamWriter(P("out.txt"))
            oData.PrintAllData(sw)
        End Using
        Assert.Equal({"uni^g1^q1^3^2^2^2^2^2.000000^0.000000^0.000000^0.000000^0.000000",
                      "uni^g1^q2^1^1^1^1^1^1.000000^0.000000^0.000000^0.000000^0.000000"}, R(P("out.txt")))
    End Sub

    <Fact>
    Public Sub MicrosoftAcademicQueriesAreMadeFromScopusRecords()
        BingCognitiveServices.MicrosoftAcademicQueriesMake(W("scopus.txt", "Title^Authors^Year^Source", "Web links^Smith J.|Jones A.B.^2015^Scientometrics"),
            0, 1, 2, 3, True, 1, 3, False, P("q.txt"))
        Assert.Equal({"Query^Title^Authors^Year^Source", "And(Composite(AA.AuN='j smith'),Composite(AA.AuN='a jones')," &
            "Composite(J.JN='scientometrics'), Ti='web links', Y=2015)^Web links^Smith J.|Jones A.B.^2015^Scientometrics"}, R(P("q.txt")))
    End Sub

    <Fact>
    Public Sub ScopusInstitutionsAndCountriesAreCountedWholeAndFractionally()
        WebCitationSearch.ExtractInstitutionsCountriesFromScopus(W("s.txt", "Title^AffiliationNames^Countries", "a^Uni A|Uni B^UK|USA", "b^Uni A^UK"), 2, 3, P("out.txt"))
        Assert.Equal({"Lines:^2^PapersWithCountries:^2^PapersWithInstitutions:^2", "", "Country^Papers^PaperFractionalCount", "UK^2^1.50", "USA^1^0.50", "",
                      "Lines:^2^PapersWithCountries:^2^PapersWithInstitutions:^2", "Institution^Papers^PaperFractionalCount", "Uni A^2^1.50", "Uni B^1^0.50"}, R(P("out.txt")))
    End Sub

    <Fact>
    Public Sub MdpiArticleInformationIsExtractedFromCrawledPages()
        W("crawl/micro/1.2.1.htm", "<html><head><meta name=""citation_journal_title"" content=""Micromachines"">",
          "<meta property=""og:title"" content=""Tiny gears"" />", "<meta name=""citation_doi"" content=""10.3390/mi1020001"">",
          "<meta name=""citation_abstract_html_url"" content=""https://www.mdpi.com/2072-666X/1/2/1"">",
          "<meta name=""citation_author"" content=""Ann Lee""><meta name=""citation_author"" content=""Bo Chan"">",
          "<div class=""pubhistory"">Received: 1 May 2019 / Accepted: 2 June 2019 / Published: 3 June 2019", "</div>",
          "<a href=""/2072-666X/1/2/1/review_report"">Review Report</a></head></html>")
        W("crawl/micro/Volume1.htm", "<html>" & New String("x"c, 200) & "</html>")
        WebCitationSearch.s_ExtractMdpiArticleInfoFromHtmlFilesInFolderAndSubfolders(P("crawl").Replace("/", "\"), P("info.txt"), frm)
        Assert.Equal({"https://www.mdpi.com/2072-666X/1/2/1^10.3390/mi1020001^^1 May 2019^^2 June 2019^3 June 2019^^^^^Micromachines^^^^Tiny gears^Ann Lee|Bo Chan^Y^"},
                     R(P("info.txt")).Skip(1).Select(Function(s) s.Substring(s.IndexOf("^") + 1)))
        Assert.Equal({"https://www.mdpi.com/2072-666X/1/2/1/review_report"}, R(P("infoReviewURLs.txt")))
    End Sub

    <Fact>
    Public Sub ManualSearchesPageLinksEachQueryToTheEngine()
        Using frmManual As New ManualSearches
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
        Assert.True(BingCognitiveServices.b_QuickTestBingV7("quillfen", sOutput))
        Assert.Equal("http://www.zqkey.example/a.html|Quillfen home|All about quillfen." & Environment.NewLine, sOutput)
    End Sub

    <Fact>
    Public Sub SubdomainsAreFoundBySiteSearchesExcludingThoseFound()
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
        Web("zqcrawl.example/start.html", "<html><body><a href=""http://zqcrawl.example/two.html"">2</a> <a href=""http://other.example/x.html"">x</a></body></html>")
        Web("zqcrawl.example/two.html", "<html><body><a href=""http://zqcrawl.example/start.html"">back</a> page two</body></html>")
        Directory.CreateDirectory(P("crawl"))
        WebCrawl.CrawlWebSite("http://zqcrawl.example/start.html", "zqcrawl.example", P("crawl").Replace("/", "\"), False)
        Assert.Contains("page two", File.ReadAllText(P("crawl/2.html")))
        Assert.False(File.Exists(P("crawl/3.html")))
    End Sub

    <Fact>
    Public Sub LinkedMentionsKeepResultsWhosePageLinksToTheTarget()
        Web("zqlink-a.example/p.html", "<html><body>See <a href=""http://www.zqtarget.example/about"">the target</a></body></html>")
        Web("zqlink-b.example/p.html", "<html><body>The target is not linked here.</body></html>")
        Dim sLong As String = W("long.txt", "http://zqlink-a.example/p.html^A^zqt", "http://zqlink-b.example/p.html^B^zqt")
        LinkedTitleMentions.CheckSearchResultsForLinkedMentionsThreaded(sLong, W("q.txt", "zqt^www.zqtarget.example"), 2, True, P("yes.txt"), P("no.txt"), frm)
        Assert.Equal({"http://zqlink-a.example/p.html^A^zqt"}, R(P("yes.txt")))
        Assert.Equal({"http://zqlink-b.example/p.html^B^zqt"}, R(P("no.txt")))
    End Sub

    <Fact>
    Public Sub PublicationSearchesTestEachJournalAndYear()
        Web("zqpub.example/a.html", "<html><body>Zqjournal of Things 2010 review</body></html>")
        BingSearch.sgWindowsAzureAccountKey = "k"
        Dim iMade As Integer = 0, iMax As Integer = 100, iChars As Integer = 200
        WebCitationSearch.ProcessAllPublicationSearches(frm, W("pubs.txt", "AU^TI^SO^J9^JI^PY^VL^IS^BP^EP", "Smith, J^Gear wheels^Zqjournal of Things^ZQ THINGS^Zq. Things^2010^3^1^5^9"),
            {"", "review"}, "Bing", 1, "", iMade, iMax, iChars)
        Assert.Equal({"Zqjournal of Things^review ""Zqjournal of Things"" 2010^0^ZQ THINGS^review ""ZQ THINGS"" 2010^0^"}, R(P("pubsBingresults journal estimates.txt")))
        Assert.Equal(4, iMade) ' each test search is counted by the job and by the engine call
    End Sub

    <Fact>
    Public Sub NewsSearchKeepsUrlTitleSnippetSourceAndDate()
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
    Public Sub MicrosoftAcademicQueriesSaveEachMatchingPaperAfterTheQueryLine()
        Web("api.labs.cognitive.microsoft.com/papers.json", "[{""Id"":11,""Ti"":""web links"",""Y"":2015,""CC"":4,""AA"":[{""AuN"":""j smith"",""AuId"":21,""AfN"":""wolv uni"",""AfId"":31}]," &
            """F"":[{""FN"":""webometrics"",""FId"":41}],""J"":{""JN"":""scientometrics"",""JId"":51},""E"":{""ANF"":[{""FN"":""John"",""LN"":""Smith""}]," &
            """DN"":""Web Links"",""VFN"":""Scientometrics"",""DOI"":""10.1/wl""}},{""Id"":12,""Ti"":""web links"",""Y"":2009,""CC"":1,""C"":{""CN"":""issi"",""CId"":61}}]")
        Dim iArticles As Integer = BingCognitiveServices.i_MicrosoftAcademicQueries(W("q.txt", "And(Ti='web links',Y>2010)"), "k", False, True, False, False,
            1000, 1, 0, -1, -1, -1, -1, P("ma.txt"), frm)
        Assert.Equal(1, iArticles)
        Assert.Equal({"And(Ti='web links',Y>2010)^11^j smith^21^wolv uni^31^web links^2015^scientometrics^51^webometrics^41^10.1/wl^Scientometrics^Web Links^Smith, John;^4^-14.839"}, R(P("ma.txt")))
        Assert.Equal({"And(Ti='web%20links',Y%3E2010)^1"}, R(P("ma_pages.txt")))
    End Sub

    <Fact>
    Public Sub MdpiCrawlSavesTheJournalsVolumeIssueAndArticlePages()
        Web("www.mdpi.com/articles.tsv", ("Zqmachines^2072-0000^1^1^1^Article^Tiny gears^Ann Lee;Bo Chan^2019" & vbLf & "Zqmachines^2072-0000^1^1^2^Review^All gears^Cy Dee^2019").Replace("^", vbTab))
        WebCitationSearch.MdpiCrawlJournalWebsites(W("journals.txt", "https://www.mdpi.com/journal/zqmachines"), sDir.Replace("/", "\"), frm)
        Assert.Equal({"1.1.1.htm", "Vol1Issue1.htm", "Volume1.htm", "home.htm"}, Directory.GetFiles(P("zqmachines")).Select(Function(s) Path.GetFileName(s)).OrderBy(Function(s) s, StringComparer.Ordinal))
        Assert.Contains("<meta property=""og:title"" content=""Tiny gears"" />", File.ReadAllText(P("zqmachines/1.1.1.htm")))
    End Sub

End Class
