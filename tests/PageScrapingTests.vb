Imports PelneRel

''' <summary>
''' The PageScraping jobs, each run through its module Sub with a real Search form on small files
''' written to a temporary folder. Paths are handed over with backslashes, as the menu handlers hand them over.
''' </summary>
Public Class PageScrapingTests
    Implements IDisposable

    Private ReadOnly sDir As String = (Path.GetTempPath() & "ps" & Guid.NewGuid.ToString("N")).Replace("/", "\")
    Private ReadOnly frmSearch As New Search

    Public Sub New()
        Directory.CreateDirectory(sDir)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        frmSearch.Dispose()
        Directory.Delete(sDir, True)
    End Sub

    Private Function P(ByVal sName As String) As String
        Return sDir & "\" & sName
    End Function

    ''' <summary>Writes a file of the test folder; "|" in a line stands for a tab.</summary>
    Private Function W(ByVal sName As String, ParamArray sLines() As String) As String
        Directory.CreateDirectory(Path.GetDirectoryName(P(sName).Replace("\", "/")))
        File.WriteAllText(P(sName), String.Join(vbCrLf, sLines.Select(Function(s) s.Replace("|", vbTab))) & vbCrLf)
        Return P(sName)
    End Function

    ''' <summary>The lines of a file of the test folder, tabs shown as "|".</summary>
    Private Function R(ByVal sName As String) As String()
        Return File.ReadAllLines(P(sName)).Select(Function(s) s.Replace(vbTab, "|")).ToArray
    End Function


    ''' <summary>A saved crawl page: the URL after a DOCHDR line, then the HTML.</summary>
    Private Function Pg(ByVal sName As String, ByVal sURL As String, ParamArray sHtml() As String) As String
        Return W(sName, {"<DOC>", "<DOCNO>" & sName & "</DOCNO>", "<DOCHDR>", sURL, "Pragma: no-cache", "</DOCHDR>"}.Concat(sHtml).ToArray)
    End Function

    Private Sub Dump(ParamArray sNames() As String)
        Directory.CreateDirectory("/tmp/ps/dump")
        For Each s As String In sNames
            File.WriteAllLines("/tmp/ps/dump/" & New Diagnostics.StackFrame(1).GetMethod().Name & "_" & s.Replace("\", "_"), R(s))
        Next
    End Sub

    <Fact>
    Public Sub SitemapUrlsAreAppendedButALocAtTheLineStartIsSkipped()
        W("urls.txt", "old")
        Dim n As Integer = PageScraping.i_ExtractURLsFromXMLSitemap(W("map.xml", "<urlset>", "  <url><loc>http://a.example/1</loc></url><url><loc>http://a.example/2</loc></url>", "<loc>http://a.example/3</loc>"), P("urls.txt"))
        Assert.Equal(2, n)
        Assert.Equal({"old", "http://a.example/1", "http://a.example/2"}, R("urls.txt"))
    End Sub

    <Fact>
    Public Sub OrcidsAreListedOnceAndTurnedIntoScopusQueries()
        Dim n As Integer = PageScraping.i_OrcidsExtractFromFileAndSaveScopusQueries(
            W("in.txt", "Name|ORCID", "Ann|0000-0001-2345-6789", "Bob|[0000-0001-2345-6789]", "Cy|0000-0002-1111-222X"), " AND PUBYEAR > 2010 ", P("orcids.txt"), frmSearch)
        Assert.Equal({"Name|ORCID", "0000-0001-2345-6789", "0000-0002-1111-222X"}, R("orcids.txt"))
        Assert.Equal({"Name|ORCID", "ORCID(0000-0001-2345-6789) AND PUBYEAR > 2010", "ORCID(0000-0002-1111-222X) AND PUBYEAR > 2010"}, R("orcids_Scopus.txt"))
    End Sub

    <Fact>
    Public Sub SavedCrawlPageUrlsAreListedFromSubfoldersToo()
        W("crawl\a.htm", "http://x.example/a", "<html></html>")
        W("crawl\sub\b.htm", "http://x.example/b", "<html></html>")
        W("crawl\c.htm", "not a saved page")
        PageScraping.ListSavedSocSciBotPageURLs(P("crawl"), P("urls.txt"))
        Assert.Equal({"http://x.example/a", "http://x.example/b"}, R("urls.txt"))
    End Sub

    <Fact>
    Public Sub AloiDigitsAreRemovedAndCounted()
        Dim sMsg As String = ""
        PageScraping.RemoveSingleDigitsAtAloiEnd(W("in.txt", "Smith J[ALOI:3]; Jones K[ALOI:12]", "Lee[X:1] and Wu[Y:1]"), P("out.txt"), P("log.txt"), sMsg)
        Assert.Equal({"Smith J[ALOI]; Jones K[ALOI:12]", "Lee[X] and Wu[Y]"}, R("out.txt"))
        Assert.Equal("3 changes made.", sMsg)
    End Sub

    <Fact>
    Public Sub GenderizeAsksForEachNameWithATwoLetterCountry()
        Dim sStore As String = Environment.GetEnvironmentVariable("PELNEREL_WEB_ROOT") & "/api.genderize.io"
        Directory.CreateDirectory(sStore)
        File.WriteAllText(sStore & "/names.tsv", "anna" & vbTab & "female" & vbTab & "0.98" & vbTab & "120" & vbLf & "jan" & vbTab & "male" & vbTab & "0.7" & vbTab & "50" & vbTab & "nl" & vbLf)
        PageScraping.GenderizeFirstNames(W("in.txt", "Anna", "", "Jan|NL", "Jan|Holland"), P("out.txt"), frmSearch)
        Assert.Equal({"Name|Gender|Prob|Coverage|Country|FirstName", "anna|female|0.98|120||Anna", "jan|male|0.7|50|NL|Jan|NL", "jan||0|0||Jan|Holland"}, R("out.txt"))
    End Sub

    <Fact>
    Public Sub NamesAreStrippedToTheirAloisExceptAnAloiStartingTheCell()
        Dim sMsg As String = ""
        PageScraping.StripNamesFromNamesAndALOIs(W("in.txt", "Smith J[ALOI:3]|Jones K|[X:1]", "", "Lee[Y:2]"), P("out.txt"), P("log.txt"), sMsg)
        Assert.Equal({"[ALOI:3]|Jones K|[X:1]", "[Y:2]"}, R("out.txt"))
        Assert.Equal({"[ALOI:3]|Smith J[ALOI:3]", "[Y:2]|Lee[Y:2]"}, R("log.txt"))
    End Sub


    <Fact>
    Public Sub DrugsPagesGiveADrugRowAndTheirReferences()
        Pg("c\d.htm", "http://drugs.example/x.html", "<title>X drug</title><meta name=""description"" content=""About X"">",
           "<div class='pronounce-title clearAfter'><h1>Xanol</h1></div><p><b>Class:</b> analgesic</p>",
           "<h4 id=""refs"">References</h4> <p id=""ref1"">1. ""Xanol."" Mayo Clinic. 2015.</p></div>")
        PageScraping.DrugsComExtractInfo(P("c"), P("d.txt"), P("r1.txt"), P("r2.txt"), P("id.txt"), frmSearch)
        Assert.Equal("http://drugs.example/x.html|X drug|About X||Xanol|analgesic||||<i>Xanol.</i> Mayo Clinic. 2015.", R("d.txt")(1))
        Assert.Equal({"URL|PubMed|Doi|Reference", "http://drugs.example/x.html|||<i>Xanol.</i> Mayo Clinic. 2015."}, R("id.txt"))
        Assert.Equal(2, R("r1.txt").Length)
    End Sub

    <Fact>
    Public Sub ReevooReviewsGiveAPositiveAndANegativeRowEach()
        W("c\r.htm", "x Some customer reviews of kettles <a href=""/categories"">All products</a> <a href=""/browse/product_type/kettles"">Kettles</a>",
          "<li class=""last productName"">K1</li><div class=""review comment""><span title=""Score is 8 out of 10"">",
          "<dd class=""pros"">Boils fast</dd><dd class=""cons"">None</dd>",
          "<div class=""review comment""><span title=""Score is 3 out of 10""><dd class=""pros"">Cheap</dd><dd class=""cons"">Leaks water</dd>")
        PageScraping.ExtractReevooAspects(P("c"), P("out.txt"), frmSearch)
        Assert.Equal({"Pos(1) or neg (-1)|Comment|Type|Product|Score", "1|Boils fast|Kettles|K1|8", "1|Cheap|Kettles|K1|3", "-1|Leaks water|Kettles|K1|3"}, R("out.txt"))
    End Sub

    <Fact>
    Public Sub ProQuestRecordsMentioningAJournalAreListed()
        Dim sMsg As String = ""
        Dim sSep As String = New String("_"c, 60)
        W("pq\a.txt", sSep, "Full text: A study in the British Medical Journal found it.", "Subject: Health", "Title: Study", "ProQuest document ID: 123", sSep,
          "Full text: Nothing here.", "Subject: Other", sSep)
        PageScraping.ExtractJournalMentionsFromProQuestFiles(P("pq"), P("out.txt"), frmSearch, sMsg)
        Assert.Equal({"123", "British Medical Journal", "BRITISH MEDICAL JOURNAL", "", "Health", "Study"}, R("out.txt")(1).Split("|"c).Take(6))
        Assert.Equal(2, R("out.txt").Length)
        Assert.Equal("1 files checked" & vbCrLf & "2 sections checked" & vbCrLf & "1 citations found", sMsg)
    End Sub

    <Fact>
    Public Sub NewsCrawlPagesGiveAnArticleRowEach()
        Pg("c\a.htm", "http://www.reuters.example/article/idUS1", "<html><head><title>Big find</title><meta name=""description"" content=""A find"">",
           "<meta property=""og:article:section"" content=""Science""></head><body><p>Writing in the journal Nature, researchers said so.</p></body></html>")
        PageScraping.ReutersNewsCrawlInfo(P("c"), P("out.txt"), frmSearch)
        PageScraping.BbcNewsCrawlInfo(P("c"), P("bbc.txt"), frmSearch)
        PageScraping.CnnNewsCrawlInfo(P("c"), P("cnn.txt"), frmSearch)
        PageScraping.GuardianNewsCrawlInfo(P("c"), P("g.txt"), frmSearch)
        Assert.Equal("c\a.htm|http://www.reuters.example/article/idUS1|idUS1||Science||Big find||A find|Nature||", R("out.txt")(1))
        Assert.Equal("c\a.htm|http://www.reuters.example/article/idUS1|http://www.reuters.example/article/idUS1||||Science|||Big find||A find", R("bbc.txt")(1))
        Assert.Equal("c\a.htm|http://www.reuters.example/article/idUS1|idUS1|||||Big find||A find|Nature||", R("cnn.txt")(1))
        Assert.Equal("c\a.htm|http://www.reuters.example/article/idUS1|idUS1||||Big find|||Nature||", R("g.txt")(1))
    End Sub

    <Fact>
    Public Sub CrawlJournalMentionsAndCitationsAreListed()
        Pg("c\a.htm", "http://news.example/s/1.stm", "<html><head><title>Bees - BBC News</title></head><body>",
           "<p>The study, published in the journal Nature, is at <a href=""http://dx.doi.org/10.1/x"">the paper</a>.</p></body></html>")
        PageScraping.ExtractJournalMentionsAndArticleCitationsFromSocSciBotCrawl(P("c"), P("out.txt"), frmSearch)
        Assert.Equal({"c\a.htm", "http://news.example/s/1.stm", "http://news.example/s/1.stm", "", "", "", "", "", "", "Bees", "", "", "Nature", "http://dx.doi.org/10.1/x", ""}, R("out.txt")(1).Split("|"c).Skip(1))
    End Sub


    Private Function F1000Xml(ByVal sDoi As String, ByVal sBody As String, ParamArray sRest() As String) As String
        Return String.Join(vbCrLf, {"<article article-type=""research-article""><front><article-id pub-id-type=""doi"">" & sDoi & "</article-id>",
            "<article-title>Bees</article-title><fn-group content-type=""pub-status""><fn><p>[version 1; peer review: 2 approved]</p></fn></fn-group>",
            "<contrib><surname>Ash</surname><given-names>Ann</given-names></contrib><aff><label>1</label>Uni, Leeds, UK</aff>",
            "<abstract>Short abstract</abstract></front><body>" & sBody & "</body>"}.Concat(sRest))
    End Function

    <Fact>
    Public Sub F1000ResearchReportsAreTabledAndArticlesSavedAsText()
        W("x\a.xml", F1000Xml("10.12688/f1000research.5.1", "<sec><title>Methods</title><p>We counted.</p></sec>",
          "<sub-article article-type=""reviewer-report"" id=""r1""><front-stub><article-title>Referee response for version 1</article-title>",
          "<contrib><surname>Oak</surname><given-names>Bo</given-names><role>Referee</role></contrib><aff><label>a</label>Lab, Paris, France</aff>",
          "<meta-value>approved</meta-value></front-stub><body><p>Good.</p><p>Fine.</p></body></sub-article></article>"))
        PageScraping.F1000ResearchExtractFromXML(P("x"), P("out.txt"), frmSearch)
        PageScraping.F1000ResearchConvertXMLToText(P("x"), P("t.txt"), frmSearch)
        Dump("out.txt", "t.txt", "x\text\a.txt")
    End Sub

    <Fact>
    Public Sub F1000ResearchVersionsOneAndTwoAreComparedBySection()
        W("x\a.xml", F1000Xml("10.1/f.5.1", "<sec><title>Methods</title><p>We counted.</p></sec>"))
        W("x\b.xml", F1000Xml("10.1/f.5.2", "<sec><title>Methods</title><p>We counted bees.</p></sec><sec><title>Limits</title><p>Few.</p></sec>"))
        PageScraping.F1000ResearchCompareArticleVersions1And2(P("x"), P("out.txt"), frmSearch)
        Dump("out.txt", "outstats.txt")
    End Sub

    <Fact>
    Public Sub RefCaseStudySourcesAreListed()
        Pg("c\a.htm", "http://ref.example/cs/1", "<h4><strong>Submitting Institution</strong></h4> Uni of Leeds </div><span class='pill pill-uoa'>Physics</span>",
           "<span class='pill pill-pathway'>Health</span><h3><b>Sources to corroborate the impact </b></h3><p>1. Report  by NHS</p> <p>2. News</p></div>")
        PageScraping.RefCaseStudyExtractSourcesToCorroborateImpact(P("c"), P("out.txt"), frmSearch)
        Dump("out.txt")
    End Sub

    <Fact>
    Public Sub GoogleCodeProjectsAreTabled()
        Pg("c\a.htm", "http://code.example/p/x", "<span itemprop=""name"">xlib</span><span itemprop=""description"">A lib</span><span id=""star_count"">7</span>",
           "<span><b>Labels</b><br/><a href=""l1"">Java</a> <a href=""l2"">Web</a></span><b>Code license</b><a href=""lic"">MIT License</a>")
        PageScraping.ExtractGoogleCodeExtractCrawlInfo(P("c"), P("out.txt"), P("other.txt"), frmSearch)
        Dump("out.txt", "other.txt")
    End Sub

    <Fact>
    Public Sub GooglePatentsAreTabled()
        Pg("c\a.htm", "http://patents.example/US1", "<meta name=""DC.title"" content=""Widget"">",
           "<tr><td>Publication number</td><td class=""single-patent-bibdata"">US1 A</td></tr><tr><td>Filing date</td><td class=""single-patent-bibdata"">Jan 1, 2001</td></tr>",
           "<td>Inventors</td><td><a>Ann Ash</a></td><a href=""#backward-citations"">Patent Citations</a> (12)")
        PageScraping.ExtractGooglePatentExtractCrawlInfo(P("c"), P("out.txt"), frmSearch)
        Dump("out.txt")
    End Sub

    <Fact>
    Public Sub WhoPublicationMetadataAndReferencesAreTabled()
        Pg("c\a.htm", "http://who.example/p/1", "<meta name=""citation_title"" content=""Malaria report"">",
           "<meta name=""citation_author"" content=""WHO""><meta name=""citation_author"" content=""Ann Ash""><meta name=""citation_date"" content=""2015"">",
           "<p>References</p><p>[1] Ash A (2010). Bees. Nature 1:2.</p><p>[2] Oak B (2011). Ants. Science 3:4.</p>")
        PageScraping.WHOExtractPublicationMetadata(P("c"), P("m.txt"))
        PageScraping.WHOExtractReferences(P("c"), P("r.txt"))
        Dump("m.txt", "r.txt")
    End Sub

    <Fact>
    Public Sub DryadDatasetsAreTabledWithTheirDownloads()
        Pg("c\a.htm", "http://datadryad.example/r/1", "<title>Bee data</title><tr><th>DOI</th><td>10.5061/dryad.1</td></tr><tr><th>Pageviews</th><td>40</td>",
           "<table class=""package-file-description""><tr><th>Downloaded</th><td>5 times</td></tr></table>",
           "<table class=""package-file-description""><tr><th>Downloaded</th><td>9 times</td></tr></table>When using this data, please cite")
        PageScraping.DataDryadExtractInfo(P("c"), P("out.txt"))
        Dump("out.txt")
    End Sub

End Class
