' Exercises the page-scraping jobs one at a time, each on small input files written into a fresh
' temporary folder, and compares the lines each job writes with expected rows. Tabs in both input
' and output are shown as "|" through the W and R helpers, and P and Q build backslash and slash
' paths for the same names. Jobs that fetch URLs read content that Store has already placed under
' a root folder named by an environment variable, keyed by host and path. Dialog prompts are
' answered from DialogAnswers queues, filled in the order each job asks. The constructor creates
' the folder and Dispose removes it, so tests share no files.
Imports PelneRel

''' <summary>
''' The PageScraping jobs, each run through its module Sub with a real Search form on small files
''' written to a temporary folder. Paths are handed over with backslashes, as the menu handlers hand them over.
''' </summary>
Public Class PageScrapingTests
    Implements IDisposable

    ''' <summary>
    ''' Each instance gets its own folder. The "N" format gives the Guid's 32 hex digits with no
    ''' hyphens, and any slashes become backslashes so every path built from this value uses one
    ''' separator.
    ''' </summary>
    Private ReadOnly sDir As String = (Path.GetTempPath() & "ps" & Guid.NewGuid.ToString("N")).Replace("/", "\")
    ''' <summary>
    ''' A single Search form is handed to every job that takes one, and Dispose disposes it.
    ''' </summary>
    Private ReadOnly frmSearch As New Search

    ''' <summary>
    ''' xUnit builds a new instance for every Fact, so each test starts with an empty folder of its
    ''' own.
    ''' </summary>
    Public Sub New()
        Directory.CreateDirectory(sDir)
    End Sub

    ''' <summary>
    ''' Runs after each test. The recursive delete also removes the subfolders that jobs create,
    ''' such as text, Pdf or the per-test input folders.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        frmSearch.Dispose()
        Directory.Delete(sDir, True)
    End Sub

    ''' <summary>A path of the test folder with slashes, as the file dialogs here give it.</summary>
    Private Function Q(ByVal sName As String) As String
        ' Q turns every backslash of P's result into a slash. An empty name gives the folder with
        ' a trailing slash, which some tests trim off.
        Return P(sName).Replace("\", "/")
    End Function

    ''' <summary>
    ''' sName may itself hold backslash subfolders, as in "crawl\sub\b.htm"; they are joined as they
    ''' are.
    ''' </summary>
    Private Function P(ByVal sName As String) As String
        Return sDir & "\" & sName
    End Function

    ''' <summary>Writes a file of the test folder; "|" in a line stands for a tab.</summary>
    Private Function W(ByVal sName As String, ParamArray sLines() As String) As String
        ' Creating the parent folder first lets one call write a file several folders deep.
        ' Backslashes are turned into slashes before GetDirectoryName, so the split works where
        ' only "/" separates folders.
        Directory.CreateDirectory(Path.GetDirectoryName(P(sName).Replace("\", "/")))
        ' Lines are joined with CRLF and followed by one more CRLF. A file written with N lines
        ' therefore reads back as N lines.
        File.WriteAllText(P(sName), String.Join(vbCrLf, sLines.Select(Function(s) s.Replace("|", vbTab))) & vbCrLf)
        Return P(sName)
    End Function

    ''' <summary>The lines of a file of the test folder, tabs shown as "|".</summary>
    Private Function R(ByVal sName As String) As String()
        ' Reverses W's mapping so expected rows can be written with "|" instead of tabs.
        Return File.ReadAllLines(P(sName)).Select(Function(s) s.Replace(vbTab, "|")).ToArray
    End Function


    ''' <summary>A saved crawl page: the URL after a DOCHDR line, then the HTML.</summary>
    Private Function Pg(ByVal sName As String, ByVal sURL As String, ParamArray sHtml() As String) As String
        ' Lays out a saved page as <DOC>, a DOCNO naming the file, <DOCHDR>, the URL on the first
        ' header line, one more header line, </DOCHDR>, and then the HTML lines.
        Return W(sName, {"<DOC>", "<DOCNO>" & sName & "</DOCNO>", "<DOCHDR>", sURL, "Pragma: no-cache", "</DOCHDR>"}.Concat(sHtml).ToArray)
    End Function

    ''' <summary>
    ''' Three loc elements are given: two share one line and one starts a line. The existing "old"
    ''' line must survive, so the URLs are appended and the returned count is 3.
    ''' </summary>
    <Fact>
    Public Sub SitemapUrlsAreAppendedAndALocAtTheLineStartIsRead()
        W("urls.txt", "old")
        Dim n As Integer = PageScraping.i_ExtractURLsFromXMLSitemap(W("map.xml", "<urlset>", "  <url><loc>http://a.example/1</loc></url><url><loc>http://a.example/2</loc></url>", "<loc>http://a.example/3</loc>"), P("urls.txt"))
        Assert.Equal(3, n)
        Assert.Equal({"old", "http://a.example/1", "http://a.example/2", "http://a.example/3"}, R("urls.txt"))
    End Sub

    ''' <summary>
    ''' The second person's ORCID is the first one wrapped in square brackets. Only two rows come
    ''' out, so the brackets are stripped before duplicates are dropped. The third ORCID checks that
    ''' a trailing X is kept.
    ''' </summary>
    <Fact>
    Public Sub OrcidsAreListedOnceAndTurnedIntoScopusQueries()
        Dim n As Integer = PageScraping.i_OrcidsExtractFromFileAndSaveScopusQueries(
            W("in.txt", "Name|ORCID", "Ann|0000-0001-2345-6789", "Bob|[0000-0001-2345-6789]", "Cy|0000-0002-1111-222X"), " AND PUBYEAR > 2010 ", P("orcids.txt"), frmSearch)
        Assert.Equal({"Name|ORCID", "0000-0001-2345-6789", "0000-0002-1111-222X"}, R("orcids.txt"))
        ' The query file takes the output name with "_Scopus" before the extension and copies the
        ' header row. Each query is ORCID(id) followed by the suffix, which is passed in with
        ' outer spaces but leaves no trailing space on the line.
        Assert.Equal({"Name|ORCID", "ORCID(0000-0001-2345-6789) AND PUBYEAR > 2010", "ORCID(0000-0002-1111-222X) AND PUBYEAR > 2010"}, R("orcids_Scopus.txt"))
    End Sub

    ''' <summary>
    ''' Only files whose first line is a URL count as saved pages, and subfolders are searched too.
    ''' </summary>
    <Fact>
    Public Sub SavedCrawlPageUrlsAreListedFromSubfoldersToo()
        W("crawl\a.htm", "http://x.example/a", "<html></html>")
        W("crawl\sub\b.htm", "http://x.example/b", "<html></html>")
        ' This file's first line is not a URL, so it adds nothing to the list.
        W("crawl\c.htm", "not a saved page")
        PageScraping.ListSavedSocSciBotPageURLs(P("crawl"), P("urls.txt"))
        Assert.Equal({"http://x.example/a", "http://x.example/b"}, R("urls.txt"))
    End Sub

    ''' <summary>
    ''' [ALOI:3], [X:1] and [Y:1] each end in one digit and lose ":digit", while [ALOI:12] has two
    ''' digits and stays. That makes three changes across the two lines, as the message reports.
    ''' </summary>
    <Fact>
    Public Sub AloiDigitsAreRemovedAndCounted()
        Dim sMsg As String = ""
        PageScraping.RemoveSingleDigitsAtAloiEnd(W("in.txt", "Smith J[ALOI:3]; Jones K[ALOI:12]", "Lee[X:1] and Wu[Y:1]"), P("out.txt"), P("log.txt"), sMsg)
        Assert.Equal({"Smith J[ALOI]; Jones K[ALOI:12]", "Lee[X] and Wu[Y]"}, R("out.txt"))
        Assert.Equal("3 changes made.", sMsg)
    End Sub

    <Fact>
    Public Sub GenderizeAsksForEachNameWithATwoLetterCountry()
        ' Lookup data for the name service sits under the web root. Each line holds name, gender,
        ' probability, count and an optional country, and only "jan" has a country, "nl".
        Dim sStore As String = Environment.GetEnvironmentVariable("PELNEREL_WEB_ROOT") & "/api.genderize.io"
        Directory.CreateDirectory(sStore)
        File.WriteAllText(sStore & "/names.tsv", "anna" & vbTab & "female" & vbTab & "0.98" & vbTab & "120" & vbLf & "jan" & vbTab & "male" & vbTab & "0.7" & vbTab & "50" & vbTab & "nl" & vbLf)
        ' The input holds a bare name, an empty line, then the same name with a two-letter country
        ' and with a longer one.
        PageScraping.GenderizeFirstNames(W("in.txt", "Anna", "", "Jan|NL", "Jan|Holland"), P("out.txt"), frmSearch)
        ' The empty line gives no row. "Jan|NL" sends its two-letter code, matches the "nl" entry
        ' and shows NL in capitals. "Holland" is not two letters, so no country is sent, nothing
        ' matches, and the row gets an empty gender with 0 and 0. Each row ends with the whole
        ' input line.
        Assert.Equal({"Name|Gender|Prob|Coverage|Country|FirstName", "anna|female|0.98|120||Anna", "jan|male|0.7|50|NL|Jan|NL", "jan||0|0||Jan|Holland"}, R("out.txt"))
    End Sub

    ''' <summary>
    ''' Within a cell, text before a bracket is cut away. A cell that starts with a bracket, or has
    ''' none, is left as it is.
    ''' </summary>
    <Fact>
    Public Sub NamesAreStrippedToTheirAloisExceptAnAloiStartingTheCell()
        Dim sMsg As String = ""
        PageScraping.StripNamesFromNamesAndALOIs(W("in.txt", "Smith J[ALOI:3]|Jones K|[X:1]", "", "Lee[Y:2]"), P("out.txt"), P("log.txt"), sMsg)
        ' "Smith J" is cut from its cell, while "Jones K" (no bracket) and "[X:1]" (bracket at the
        ' start) stay unchanged. The empty line is dropped.
        Assert.Equal({"[ALOI:3]|Jones K|[X:1]", "[Y:2]"}, R("out.txt"))
        ' The log pairs each changed cell's new text with its old text, one change per line.
        Assert.Equal({"[ALOI:3]|Smith J[ALOI:3]", "[Y:2]|Lee[Y:2]"}, R("log.txt"))
    End Sub


    ''' <summary>
    ''' One saved page gives a row of drug fields in d.txt and its reference list in the other
    ''' files.
    ''' </summary>
    <Fact>
    Public Sub DrugsPagesGiveADrugRowAndTheirReferences()
        Pg("c\d.htm", "http://drugs.example/x.html", "<title>X drug</title><meta name=""description"" content=""About X"">",
           "<div class='pronounce-title clearAfter'><h1>Xanol</h1></div><p><b>Class:</b> analgesic</p>",
           "<h4 id=""refs"">References</h4> <p id=""ref1"">1. ""Xanol."" Mayo Clinic. 2015.</p></div>")
        PageScraping.DrugsComExtractInfo(P("c"), P("d.txt"), P("r1.txt"), P("r2.txt"), P("id.txt"), frmSearch)
        ' The row holds URL, title, description, an empty field, the h1 of the pronounce-title
        ' block and the text after "Class:", then empty fields and the reference. The reference
        ' loses its number, and its quoted title comes back in italic tags.
        Assert.Equal("http://drugs.example/x.html|X drug|About X||Xanol|analgesic||||<i>Xanol.</i> Mayo Clinic. 2015.", R("d.txt")(1))
        ' A reference with no PubMed link and no DOI keeps both of those fields empty.
        Assert.Equal({"URL|PubMed|Doi|Reference", "http://drugs.example/x.html|||<i>Xanol.</i> Mayo Clinic. 2015."}, R("id.txt"))
        ' r1.txt holds a header and one row for the single reference.
        Assert.Equal(2, R("r1.txt").Length)
    End Sub

    ''' <summary>
    ''' Pros give rows marked 1 and cons give rows marked -1. The type is the link after "All
    ''' products", the product comes from the productName item, and the score is N from "Score is N
    ''' out of 10". The first block's cons "None" gives no row, so the first block adds one row and
    ''' the second adds two.
    ''' </summary>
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
        ' Records in the export file are divided by lines of 60 underscores.
        Dim sSep As String = New String("_"c, 60)
        W("pq\a.txt", sSep, "Full text: A study in the British Medical Journal found it.", "Subject: Health", "Title: Study", "ProQuest document ID: 123", sSep,
          "Full text: Nothing here.", "Subject: Other", sSep)
        PageScraping.ExtractJournalMentionsFromProQuestFiles(P("pq"), P("out.txt"), frmSearch, sMsg)
        ' The first six fields are the document ID, the journal name as found, its upper-case
        ' form, an empty field, the subject and the title.
        Assert.Equal({"123", "British Medical Journal", "BRITISH MEDICAL JOURNAL", "", "Health", "Study"}, R("out.txt")(1).Split("|"c).Take(6))
        Assert.Equal(2, R("out.txt").Length)
        ' Three separator lines enclose two sections. Only the first section names a journal, so
        ' one citation is found.
        Assert.Equal("1 files checked" & vbCrLf & "2 sections checked" & vbCrLf & "1 citations found", sMsg)
    End Sub

    ''' <summary>
    ''' The same saved page goes to four news jobs, and each writes its own column layout.
    ''' </summary>
    <Fact>
    Public Sub NewsCrawlPagesGiveAnArticleRowEach()
        Pg("c\a.htm", "http://www.reuters.example/article/idUS1", "<html><head><title>Big find</title><meta name=""description"" content=""A find"">",
           "<meta property=""og:article:section"" content=""Science""></head><body><p>Writing in the journal Nature, researchers said so.</p></body></html>")
        PageScraping.ReutersNewsCrawlInfo(P("c"), P("out.txt"), frmSearch)
        PageScraping.BbcNewsCrawlInfo(P("c"), P("bbc.txt"), frmSearch)
        PageScraping.CnnNewsCrawlInfo(P("c"), P("cnn.txt"), frmSearch)
        PageScraping.GuardianNewsCrawlInfo(P("c"), P("g.txt"), frmSearch)
        ' In this layout the ID is the last URL segment, "idUS1", and the section comes from
        ' og:article:section. The title and description follow, then the journal named after "in
        ' the journal".
        Assert.Equal("c\a.htm|http://www.reuters.example/article/idUS1|idUS1||Science||Big find||A find|Nature||", R("out.txt")(1))
        ' This layout puts the whole URL in the ID column and the section further right, and it
        ' has no journal column.
        Assert.Equal("c\a.htm|http://www.reuters.example/article/idUS1|http://www.reuters.example/article/idUS1||||Science|||Big find||A find", R("bbc.txt")(1))
        ' This layout keeps the ID and the journal but has no section, so those fields are empty.
        Assert.Equal("c\a.htm|http://www.reuters.example/article/idUS1|idUS1|||||Big find||A find|Nature||", R("cnn.txt")(1))
        ' This layout has no section and no description, only the title and the journal.
        Assert.Equal("c\a.htm|http://www.reuters.example/article/idUS1|idUS1||||Big find|||Nature||", R("g.txt")(1))
    End Sub

    ''' <summary>
    ''' The title loses its " - " site suffix and becomes "Bees". "Nature" follows "in the journal",
    ''' and the doi.org link is kept as the article citation.
    ''' </summary>
    <Fact>
    Public Sub CrawlJournalMentionsAndCitationsAreListed()
        Pg("c\a.htm", "http://news.example/s/1.stm", "<html><head><title>Bees - BBC News</title></head><body>",
           "<p>The study, published in the journal Nature, is at <a href=""http://dx.doi.org/10.1/x"">the paper</a>.</p></body></html>")
        PageScraping.ExtractJournalMentionsAndArticleCitationsFromSocSciBotCrawl(P("c"), P("out.txt"), frmSearch)
        Assert.Equal({"c\a.htm", "http://news.example/s/1.stm", "http://news.example/s/1.stm", "", "", "", "", "", "", "Bees", "", "", "Nature", "http://dx.doi.org/10.1/x", ""}, R("out.txt")(1).Split("|"c).Skip(1))
    End Sub


    ''' <summary>
    ''' Builds one research article with the given DOI and body. It always has the same title,
    ''' pub-status note, contributor with affiliation, and abstract. sRest adds sub-articles and the
    ''' closing tag.
    ''' </summary>
    Private Function F1000Xml(ByVal sDoi As String, ByVal sBody As String, ParamArray sRest() As String) As String
        Return String.Join(vbCrLf, {"<article article-type=""research-article""><front><article-id pub-id-type=""doi"">" & sDoi & "</article-id>",
            "<article-title>Bees</article-title><fn-group content-type=""pub-status""><fn><p>[version 1; peer review: 2 approved]</p></fn></fn-group>",
            "<contrib><surname>Ash</surname><given-names>Ann</given-names></contrib><aff><label>1</label>Uni, Leeds, UK</aff>",
            "<abstract>Short abstract</abstract></front><body>" & sBody & "</body>"}.Concat(sRest))
    End Function

    ''' <summary>
    ''' One article with one referee report is read twice: once into a table and once into plain
    ''' text.
    ''' </summary>
    <Fact>
    Public Sub F1000ResearchReportsAreTabledAndArticlesSavedAsText()
        W("x\a.xml", F1000Xml("10.12688/f1000research.5.1", "<sec><title>Methods</title><p>We counted.</p></sec>",
          "<sub-article article-type=""reviewer-report"" id=""r1""><front-stub><article-title>Referee response for version 1</article-title>",
          "<contrib><surname>Oak</surname><given-names>Bo</given-names><role>Referee</role></contrib><aff><label>a</label>Lab, Paris, France</aff>",
          "<meta-value>approved</meta-value></front-stub><body><p>Good.</p><p>Fine.</p></body></sub-article></article>"))
        PageScraping.F1000ResearchExtractFromXML(P("x"), P("out.txt"), frmSearch)
        PageScraping.F1000ResearchConvertXMLToText(P("x"), P("t.txt"), frmSearch)
        ' The author is written as "surname,given" but the referee as "surname, given". Each
        ' affiliation loses its label and is split at its last comma, so "Uni, Leeds, UK" gives
        ' "Uni, Leeds" and "UK". The report's id, title, role and meta-value follow.
        Assert.Equal({"10.12688/f1000research.5.1", "research-article", "1", "Ash,Ann", "Uni, Leeds", "UK", "r1", "Referee response for version 1", "Oak, Bo", "Lab, Paris", "France", "Referee", "approved"}, R("out.txt")(1).Split("|"c).Take(13))
        ' After the first field come the DOI, the pub-status note, then 2, 0 and 0, an empty
        ' field, the type, True and the title. The 2 equals the count in "2 approved".
        Assert.Equal({"10.12688/f1000research.5.1", "[version 1; peer review: 2 approved]", "2", "0", "0", "", "research-article", "True", "Bees"}, R("t.txt")(1).Split("|"c).Skip(1))
        ' The plain text goes to a text subfolder under the XML file's name. Its lines are the
        ' title, the word Abstract, the abstract, then each section title and paragraph; the
        ' report's paragraphs are not included.
        Assert.Equal({"Bees", "Abstract", "Short abstract", "Methods", "We counted."}, R("x\text\a.txt"))
    End Sub

    ''' <summary>
    ''' The two files share a DOI stem and end in .1 and .2, and the job pairs them as versions 1
    ''' and 2.
    ''' </summary>
    <Fact>
    Public Sub F1000ResearchVersionsOneAndTwoAreComparedBySection()
        W("x\a.xml", F1000Xml("10.1/f.5.1", "<sec><title>Methods</title><p>We counted.</p></sec>"))
        W("x\b.xml", F1000Xml("10.1/f.5.2", "<sec><title>Methods</title><p>We counted bees.</p></sec><sec><title>Limits</title><p>Few.</p></sec>"))
        PageScraping.F1000ResearchCompareArticleVersions1And2(P("x"), P("out.txt"), frmSearch)
        ' Section lengths count characters including inner markup. "<title>Methods</title><p>We
        ' counted.</p>" is 40 long, and version 2 adds " bees" to make 45. Limits is missing from
        ' version 1, so it gives 0 and 32. The plain abstract gives 14 both times.
        Assert.Equal("10.1/f.5.1|a.xml|research-article|Abstract|14|14|Methods|40|45|Limits|0|32|", R("out.txt")(1))
        ' The method line counts one pair and gives 0.117647, which is the change of 5 divided by
        ' the mean length 42.5.
        Assert.Equal("method|1|0.117647|0.117647|0.117647|0.117647|0.000000|1.000000", R("outstats.txt")(2))
    End Sub

    ''' <summary>
    ''' Runs of spaces collapse, so "Report  by" becomes "Report by". The institution is trimmed,
    ''' the unit and pathway come from the pill spans, and the source paragraphs are joined with
    ''' single spaces.
    ''' </summary>
    <Fact>
    Public Sub RefCaseStudySourcesAreListed()
        Pg("c\a.htm", "http://ref.example/cs/1", "<h4><strong>Submitting Institution</strong></h4> Uni of Leeds </div><span class='pill pill-uoa'>Physics</span>",
           "<span class='pill pill-pathway'>Health</span><h3><b>Sources to corroborate the impact </b></h3><p>1. Report  by NHS</p> <p>2. News</p></div>")
        PageScraping.RefCaseStudyExtractSourcesToCorroborateImpact(P("c"), P("out.txt"), frmSearch)
        Assert.Equal("c\a.htm|http://ref.example/cs/1|Uni of Leeds|Physics|Health|1. Report by NHS 2. News", R("out.txt")(1))
    End Sub

    <Fact>
    Public Sub GoogleCodeProjectsAreTabled()
        Pg("c\a.htm", "http://code.example/p/x", "<span itemprop=""name"">xlib</span><span itemprop=""description"">A lib</span><span id=""star_count"">7</span>",
           "<span><b>Labels</b><br/><a href=""l1"">Java</a> <a href=""l2"">Web</a></span><b>Code license</b><a href=""lic"">MIT License</a>")
        PageScraping.ExtractGoogleCodeExtractCrawlInfo(P("c"), P("out.txt"), P("other.txt"), frmSearch)
        ' The second file holds the name, the description, the licence name, the star count 7, and
        ' the labels with a comma after each.
        Assert.Equal("http://code.example/p/x|c\a.htm|324|xlib|A lib|MIT License|7|Java,Web,", R("other.txt")(1))
        ' The main file repeats the first five fields and fills the rest with empty fields, zeros
        ' and one -1 for this page.
        Assert.Equal("http://code.example/p/x|c\a.htm|324|xlib|A lib|||0|0|0|0|-1|0", R("out.txt")(1))
    End Sub

    ''' <summary>
    ''' Bibliographic cells are found by their labels, and the inventor by the link after the
    ''' Inventors cell.
    ''' </summary>
    <Fact>
    Public Sub GooglePatentsAreTabled()
        Pg("c\a.htm", "http://patents.example/US1", "<meta name=""DC.title"" content=""Widget"">",
           "<tr><td>Publication number</td><td class=""single-patent-bibdata"">US1 A</td></tr><tr><td>Filing date</td><td class=""single-patent-bibdata"">Jan 1, 2001</td></tr>",
           "<td>Inventors</td><td><a>Ann Ash</a></td><a href=""#backward-citations"">Patent Citations</a> (12)")
        PageScraping.ExtractGooglePatentExtractCrawlInfo(P("c"), P("out.txt"), frmSearch)
        ' The publication number and filing date sit in separate columns. The citation count 12 is
        ' read from the "(12)" after the citations link, and the page URL is the last field but
        ' one.
        Assert.Equal("|c\a.htm|Widget|US1 A||||Jan 1, 2001||||Ann Ash|||||||12||||http://patents.example/US1|", R("out.txt")(1))
    End Sub

    ''' <summary>
    ''' Metadata and references come from the same page through two separate jobs.
    ''' </summary>
    <Fact>
    Public Sub WhoPublicationMetadataAndReferencesAreTabled()
        Pg("c\a.htm", "http://who.example/p/1", "<meta name=""citation_title"" content=""Malaria report"">",
           "<meta name=""citation_author"" content=""""><meta name=""citation_author"" content=""WHO""><meta name=""citation_author"" content=""Ann Ash""><meta name=""citation_date"" content=""2015"">",
           "<p>References</p><p>[1] Ash A (2010). Bees. Nature 1:2.</p><p>[2] Oak B (2011). Ants. Science 3:4.</p>")
        PageScraping.WHOExtractPublicationMetadata(P("c"), P("m.txt"))
        PageScraping.WHOExtractReferences(P("c"), P("r.txt"))
        ' The empty citation_author is skipped and the others are joined with "; ". The PDF URL
        ' and the later fields stay empty, and the page URL ends the row.
        Assert.Equal({"PDFURL|Title|Authors|PublicationDate|Publisher|Language|Keywords|Subjects|PageURL", "|Malaria report|WHO; Ann Ash|2015|||||http://who.example/p/1"}, R("m.txt"))
        ' Each numbered paragraph after References splits into its bracketed number, authors, year
        ' and title, with the full text last. Each row's first field is removed before comparing.
        Assert.Equal({"[1]|Ash A|2010|Bees|||||Ash A (2010). Bees. Nature 1:2.", "[2]|Oak B|2011|Ants|||||Oak B (2011). Ants. Science 3:4."}, R("r.txt").Skip(1).Select(Function(x) x.Substring(x.IndexOf("|") + 1)))
    End Sub

    ''' <summary>
    ''' Field 7 is the page-view count 40. The two download tables give a table count of 2 in field
    ''' 13, the larger count 9 in field 14, and the sum 5 + 9 = 14 in field 15.
    ''' </summary>
    <Fact>
    Public Sub DryadDatasetsAreTabledWithTheirDownloads()
        Pg("c\a.htm", "http://datadryad.example/r/1", "<title>Bee data</title><tr><th>DOI</th><td>10.5061/dryad.1</td></tr><tr><th>Pageviews</th><td>40</td>",
           "<table class=""package-file-description""><tr><th>Downloaded</th><td>5 times</td></tr></table>",
           "<table class=""package-file-description""><tr><th>Downloaded</th><td>9 times</td></tr></table>When using this data, please cite")
        PageScraping.DataDryadExtractInfo(P("c"), P("out.txt"))
        Dim sRow() As String = R("out.txt")(1).Split("|"c)
        Assert.Equal({"http://datadryad.example/r/1", "Bee data"}, sRow.Take(2))
        Assert.Equal({"40", "2", "9", "14"}, {sRow(7), sRow(13), sRow(14), sRow(15)})
    End Sub


    ''' <summary>
    ''' The title is read from the getTitle call inside a script and the DOI from citation_doi.
    ''' </summary>
    <Fact>
    Public Sub GbifCrawlDatasetPagesAreTabled()
        Pg("c\a.htm", "http://gbif.example/dataset/1", "<script>getTitle('Bird counts')</script><meta name=""citation_doi"" content=""10.15468/x"">",
           "<h2>Citation</h2><p>Bird counts. <i>GBIF</i> accessed via GBIF.org</p>")
        PageScraping.ExtractGBIFDataSetsInfoFromSocSciBotCrawl(P("c"), P("out.txt"), frmSearch)
        ' The citation paragraph loses its tags and everything from " accessed via" onward.
        Assert.Equal("c\a.htm|http://gbif.example/dataset/1|Bird counts|10.15468/x|Bird counts. GBIF", R("out.txt")(1))
    End Sub

    ''' <summary>
    ''' Title, author and DOI come from citation meta properties. The journal title and the counts 5
    ''' and 9 come from the JSON inside the script.
    ''' </summary>
    <Fact>
    Public Sub ResearchGatePublicationPagesAreTabled()
        Pg("c\a.htm", "http://rg.example/publication/1_Bees", "<meta property=""citation_title"" content=""Bees"" /><meta property=""citation_author"" content=""Ann Ash"" />",
           "<meta property=""citation_doi"" content=""10.1/b"" /><script>{""journal"":{""title"":""Nature""},""citationsCount"":5,""referencesCount"":9,}</script>")
        PageScraping.ExtractResearchGatePublicationInfo(P("c"), P("out.txt"), frmSearch)
        Assert.Equal("c\a.htm|350|http://rg.example/publication/1_Bees|Bees|Ann Ash|||10.1/b|N|Nature||5|9||", R("out.txt")(1))
    End Sub

    ''' <summary>
    ''' Both user_count spans are added together: 12 + 1 = 13 people and 30 + 4 = 34 documents. The
    ''' last field counts the 2 spans, and the name drops the site suffix after " - ".
    ''' </summary>
    <Fact>
    Public Sub AcademiaInstitutionPagesCountPeopleAndDocuments()
        Pg("c\a.htm", "http://leeds.academia.example/", "<title>Uni of Leeds - Academia.edu</title>",
           "<span class=""user_count"">12 people, 30 documents</span><span class=""user_count"">1 person, 4 documents</span>")
        PageScraping.ExtractAcademiaInstitutionalProfileInfo(P("c"), P("out.txt"), frmSearch)
        Assert.Equal("http://leeds.academia.example/|Uni of Leeds|13|34|2", R("out.txt")(1))
    End Sub

    ''' <summary>
    ''' The title comes from og:title rather than &lt;title&gt;, the duration 600 from
    ''' video:duration, and the fifth field from og:url.
    ''' </summary>
    <Fact>
    Public Sub TedTalkPagesAreTabled()
        Pg("c\a.htm", "http://ted.example/talks/x", "<title>Bees - TED</title>", "<meta property=""og:title"" content=""Why bees matter"" />",
           "<meta property=""video:duration"" content=""600"" />", "<meta property=""og:url"" content=""http://ted.example/talks/x"" />")
        PageScraping.ExtractTedVideos(P("c"), P("out.txt"), frmSearch)
        Assert.Equal({"Why bees matter", "600", "", "", "http://ted.example/talks/x"}, R("out.txt")(1).Split("|"c).Take(5))
    End Sub

    ''' <summary>
    ''' This job takes an array of file paths, not a folder.
    ''' </summary>
    <Fact>
    Public Sub FigshareProfilesGiveViewsAndShares()
        PageScraping.ExtractInfoFromFighshareProfiles({W("p1.htm", "<title>Ann Ash</title><div class=""nr_uploads""><p>3 uploads in total</div>",
            "<div class=""ego"" id=""sview""><span class=""egonr"">120</span></div><div class=""ego"" id=""sshare""><span class=""egonr"">7</span></div>")}, P("out.txt"), frmSearch)
        ' The row is the page title, an empty field, 120 from the sview block, 7 from the sshare
        ' block, and 3 from "3 uploads in total".
        Assert.Equal("Ann Ash||120|7|3||||||||||", R("out.txt")(1))
    End Sub

    <Fact>
    Public Sub FigshareStatsGiveTheLogMeanOfEachCategory()
        ' The header names 162 columns, c0 to c161, and each row holds 161 flags followed by a
        ' value. Only flag c4 is set, and in the third row it is cleared.
        Dim sHead As String = String.Join("|", Enumerable.Range(0, 162).Select(Function(i) "c" & i))
        Dim sRow As String = String.Join("|", Enumerable.Range(0, 161).Select(Function(i) If(i = 4, "1", "0")))
        W("in.txt", sHead, sRow & "|0", sRow & "|" & (Math.E * Math.E - 1).ToString(Globalization.CultureInfo.InvariantCulture), sRow.Replace("|1|", "|0|") & "|5")
        PageScraping.FigshareStats(P("in.txt"), P("out.txt"))
        ' ln(1 + value) gives 0 and 2 for the two c4 rows, so the log mean is 1.000 and N is 2.
        ' The standard error is 1, so the bounds 1 ± 12.71 give -11.710 and 13.710. No row flags
        ' c5, so its N is 0 and its figures are NaN.
        Assert.Equal({"Category|c161_Lower95|c161_LogMean|c161_Upper95|c161_N", "c4|-11.710|1.000|13.710|2", "c5|NaN|NaN|NaN|0"}, R("out.txt").Take(3))
    End Sub


    ''' <summary>
    ''' There are five reading rows. Members m1 and m2 each read b1 before b2, and m3 read only b1.
    ''' The row order puts m3 first, so the jobs below cannot depend on input order.
    ''' </summary>
    Private Function Books() As String
        Return W("m_Books.txt", "Member|BookID|Title|Author|DateRead|DateAdded|Avg|Rating|Year", "m3|b1|Dune|Herbert|Mar 01, 2012|Mar 01, 2012|4.2|3|1965",
          "m1|b1|Dune|Herbert|Jan 01, 2010|Jan 01, 2010|4.2|5|1965", "m1|b2|Emma|Austen|Feb 01, 2010|Feb 01, 2010|3.9|4|1815",
          "m2|b1|Dune|Herbert|Mar 01, 2011|Mar 01, 2011|4.2|3|1965", "m2|b2|Emma|Austen|Apr 01, 2011|Apr 01, 2011|3.9|4|1815")
    End Function

    <Fact>
    Public Sub GoodreadsCoReadingNetworksLinkBooksReadByTheSameMembers()
        PageScraping.GoodreadsMakeBookReadingNetwork(Books(), 10, P("b.net"), P("a.net"), P("bf.txt"), P("af.txt"), P("bpa.txt"), 1, frmSearch)
        ' b1 has 3 readers and b2 has 2. With 10 as the largest size, b2's node is 10 × 2/3 = 6.7.
        ' The two members who read both books give an edge of weight 2, listed in both directions.
        Assert.Equal({"*Vertices 2", " 1 ""b1"" ellipse ic red x_fact 10.0 y_fact 10.0", " 2 ""b2"" ellipse ic red x_fact 6.7 y_fact 6.7", "*Edges", " 1 2 2 ic Black", " 2 1 2 ic Black"}, R("b.net"))
        Assert.Equal(" 1 ""Herbert"" ellipse ic red x_fact 10.0 y_fact 10.0", R("a.net")(1))
        ' Books are listed by reader count, with their title, author, average rating and year
        ' copied from the input.
        Assert.Equal({"BookID|Readers|Title|Author|AverageRating|PublicationYear", "b1|3|Dune|Herbert|4.2|1965", "b2|2|Emma|Austen|3.9|1815"}, R("bf.txt"))
        ' Each author gets the reader count of their one book, so Herbert has 3 and Austen 2.
        Assert.Equal({"Author|Readers (per book)", "Herbert|3", "Austen|2"}, R("af.txt"))
        Assert.StartsWith("Herbert|3|0|", R("bpa.txt")(1))
        Assert.StartsWith("Austen|2|0|", R("bpa.txt")(2))
    End Sub

    ''' <summary>
    ''' The output file name adds "_Top1_" and the book ID. Both m1 and m2 read b2 after b1, which
    ''' gives a frequency of 2; m3 read nothing after b1.
    ''' </summary>
    <Fact>
    Public Sub GoodreadsReadingOrderListsTheBooksReadNext()
        PageScraping.GoodreadsInvestigateBookReadingOrder(Books(), P("order.txt"), frmSearch)
        Assert.Equal({"Book following b1|Freq", "b2|2"}, R("order_Top1_b1.txt"))
    End Sub

    ''' <summary>
    ''' Each editor of bk1 is paired with each chapter author other than themselves. Ann Ash is
    ''' both, so 2 × 2 − 1 = 3 pairs. bk2 has no chapters and bk3 has no editor row, so neither adds
    ''' a row.
    ''' </summary>
    <Fact>
    Public Sub EditorsArePairedWithTheAuthorsOfTheirBooksChapters()
        Dim sMsg As String = ""
        PageScraping.MatchEditorsWithAuthors(W("ed.txt", "bk1|Ann Ash|Bo Oak", "bk2|Cy Elm"), W("ch.txt", "bk1|Di Fir|Ann Ash", "bk3|Ed Yew"), "", P("out.txt"), sMsg)
        Assert.Equal({"EditedBookID|Editor|ChapterAuthor", "bk1|Ann Ash|Di Fir", "bk1|Bo Oak|Di Fir", "bk1|Bo Oak|Ann Ash"}, R("out.txt"))
        Assert.StartsWith("3 author-editor pairings made from 2 edited books", sMsg)
    End Sub

    <Fact>
    Public Sub MeetupCrawlRecordsAreSummarisedIntoGroupsAndTopics()
        ' The URL path after "topics" gives topic hiking, country gb and location leeds. The title
        ' loses " - Meetup" and its trailing spaces.
        W("c\a.htm", "<DOC>", "<DOCNO>m1</DOCNO>", "<DOCHDR>", "http://meetup.example/topics/hiking/gb/leeds/", "X-Meetup-server: 1", "</DOCHDR>",
          "<title>Hiking groups in Leeds  - Meetup</title>",
          "<div class=""groupCard--content""><h3 class=""padding-none inline-block loading"" itemprop=""name"">Leeds Walkers</h3><p class=""small ellipsize"">1,200 Walkers</p></div>",
          "<div class=""groupCard--content""><h3 class=""padding-none inline-block loading"" itemprop=""name"">Dales &amp; Moors</h3><p class=""small ellipsize"">40 Members</p></div>")
        PageScraping.MeetupCrawlInfo(P("c"), P("rec.txt"), frmSearch)
        PageScraping.MeetupSummariseExtractedRecords(P("rec.txt"), P("sum.txt"), frmSearch)
        ' "&amp;" in a group name is decoded to "&", and the member count keeps only the text
        ' before the space, "1,200" with its comma.
        Assert.Equal({"m1|http://meetup.example/topics/hiking/gb/leeds/|Hiking groups in Leeds||gb||leeds|hiking|Leeds Walkers|1,200", "m1|http://meetup.example/topics/hiking/gb/leeds/|Hiking groups in Leeds||gb||leeds|hiking|Dales & Moors|40"}, R("rec.txt").Skip(1))
        ' With the comma removed, 1200 and 40 give a maximum of 1200 and a mean of 620.0. The
        ' geometric mean 220.9 equals exp((ln 1201 + ln 41)/2) − 1, the mean of ln(1 + members)
        ' taken back.
        Assert.Equal({"Topic|Groups|MaxMembers|MeanMembers|GeoMeanMembers", "hiking|2|1200|620.0|220.9"}, R("sum.txt"))
        ' The group file lists each group once, with its country and the member count as a number.
        Assert.Equal({"Group|Country|Members", "Leeds Walkers|gb|1200", "Dales & Moors|gb|40"}, R("sum_groups.txt"))
    End Sub


    <Fact>
    Public Sub DataSharingStatementsOfConvertedPdfsAreClassified()
        ' A PDF that already has a text file of the same name is classified from that text, with
        ' no batch step.
        W("pdf\a.pdf", "%PDF-1.4")
        W("pdf\a.txt", "Title", "Data availability: All data are openly available in the Dryad repository.", "Methods")
        PageScraping.DataSharingConvertPdfAndClassifyDataSharing(P("pdf"), "pdftotext", P("out.txt"), frmSearch)
        ' The line starting "Data availability:" gives All, Reposit and None. The statement is
        ' kept from just after the colon, including its leading space.
        Assert.Equal({"Filename|What|How|Why|Statement", "a|All|Reposit|None| All data are openly available in the Dryad repository."}, R("out.txt"))
    End Sub

    <Fact>
    Public Sub NiceCksReferencesAreTabled()
        For Each sName As String In {"a", "b"}
            ' Two pages with the same content except the title letter give two identical rows
            ' apart from the title.
            W("n\" & sName & ".html", "<html>", "<title>Asthma " & sName & " - NICE CKS</title><span class=""last_revision"">Last revised in May 2015</span>",
              "<span property=""author bibo:authorList"">Ash, A., Oak, B.</span> (<span property=""datePublished dcterms:issued"">2010</span>) <span property=""name dc:title"">Inhalers</span></div>")
        Next
        PageScraping.ExtractReferencesFromNiceCKSs(P("n"), P("out.txt"))
        ' The title stops before " - ", the date follows "Last revised in", and the authors "Ash,
        ' A., Oak, B." become "Ash, A.; Oak, B.". Rows lose their first field and are sorted, so
        ' folder order does not matter.
        Assert.Equal({"Asthma a| May 2015|Ash, A.; Oak, B.|2010|Inhalers||||-|||||", "Asthma b| May 2015|Ash, A.; Oak, B.|2010|Inhalers||||-|||||"},
                     R("out.txt").Skip(1).Select(Function(x) x.Substring(x.IndexOf("|") + 1)).OrderBy(Function(x) x))
        File.Delete(P("n\b.html"))
        PageScraping.ExtractReferencesFromNiceCKSs(P("n"), P("one.txt"))
        ' With one page left, the output still has a header and one row.
        Assert.Equal(2, R("one.txt").Length)
    End Sub

    <Fact>
    Public Sub FirstEmailOfEachDocumentIsListedWithItsCountry()
        ' The .txt file holds two addresses and a country, while the .htm file has a 120-dash
        ' block before its address.
        W("d\a.txt", "Ann Ash, Uni of Leeds, UK. ann@leeds.ac.uk and bo@x.com")
        W("d\b.htm", New String("-"c, 120), "<html>Contact cy@elm.fr Paris, France</html>")
        Using dlg As New DialogAnswers
            ' The job asks two questions, answered in order with an empty text and "1".
            dlg.Texts.Enqueue("") : dlg.Texts.Enqueue("1")
            PageScraping.ExtractFirstEmailFromAllFilesInFolderWithCountryFiltering(P("d"), P("out.txt"), frmSearch)
        End Using
        ' Only the first address of each document is kept, named by the file name without its
        ' extension.
        Assert.Equal({"a|ann@leeds.ac.uk", "b|cy@elm.fr"}, R("out.txt"))
        ' The all-emails job counts only the .htm file's address, so it returns 1.
        Assert.Equal(1, PageScraping.i_ExtractAllEmailsFromAllHTMLFilesInFolderAndSubfolders(P("d"), P("all.txt"), frmSearch))
    End Sub

    <Fact>
    Public Sub AllEmailsOfSavedPagesAreListedWithThePageUrl()
        ' The page's first line is a URL, so both of its addresses are listed with that URL.
        W("h\a.htm", "http://a.example/", New String("-"c, 120), "<p>Mail ann@a.org or bo@a.org today</p>")
        W("h\s\b.html", New String("-"c, 120), "<p>cy@b.net (office)</p>")
        Dim n = PageScraping.i_ExtractAllEmailsFromAllHTMLFilesInFolderAndSubfolders(P("h"), P("out.txt"), frmSearch)
        Assert.Equal(3, n)
        Assert.Equal({"Email|URL", "ann@a.org|http://a.example/", "bo@a.org|http://a.example/"}, R("out.txt").Take(3))
        ' The subfolder page has no URL line, so only its address is checked. The text after it,
        ' "(office)", is not part of it.
        Assert.StartsWith("cy@b.net|", R("out.txt")(3))
    End Sub

    <Fact>
    Public Sub FacebookCommentsAndRepliesAreListed()
        ' The 20 dashes place the comment markup after them in the body.
        W("fb.htm", "<html><body>", New String("-"c, 20), "<div aria-label=""Comment by Ann Ash"" role=""article""><span>Great post</span></div>",
          "<div aria-label=""Reply by Bo Oak to Ann Ash's comment""><span>I agree</span></div></html>")
        PageScraping.FacebookExtractCommentsFromSavedPage(P("fb.htm"), P("out.txt"))
        ' Each aria-label becomes the info column and the span inside it becomes the text, for
        ' comments and replies alike.
        Assert.Equal({"CommentInfo|Comment", "Comment by Ann Ash|Great post", "Reply by Bo Oak to Ann Ash's comment|I agree"}, R("out.txt"))
    End Sub

    <Fact>
    Public Sub GlassdoorReviewsAreTabled()
        W("g\a.htm", "<span class=""ratingNumber mr-xsm"">4.0</span><a class=""reviewLink"" href=""/Reviews/x.htm"">Good place</a>",
          "<span class=""authorJobTitle middle"">Jan 5, 2020 - Engineer</span><span class=""authorLocation"">Leeds</span>",
          "<span data-test=""pros"">Friendly</span><span data-test=""cons"">Pay</span>")
        PageScraping.GlassdoorReviewsExtract(P("g"), P("out.txt"), frmSearch)
        ' "Jan 5, 2020 - Engineer" splits at " - " into date and job title. The rating 4.0 and the
        ' link text follow, then three U fields, then the pros and cons text.
        Assert.Equal("Jan 5, 2020|Engineer|Leeds|4.0||Good place|U|U|U|Friendly|Pay", R("out.txt")(1))
    End Sub

    <Fact>
    Public Sub FullTextFeaturesAreCountedForEachFile()
        ' The text names two tables, one figure, supplementary material and a data statement.
        W("ft\a.txt", "Intro text. See Table 1 and Table 2 and Figure 1 here. Supplementary material online. Data availability: on request.")
        PageScraping.FullTextProcessingForAiFeatures(P("ft"), False, P("out.txt"), frmSearch)
        ' 16 is the word count without the three standalone numbers, and 118 is the file's length
        ' in characters including its closing CRLF.
        Assert.Equal("a|16|118|0|2|1|0|1|1", R("out.txt")(1))
        W("sc\x_ScopusResults.txt", "c0|c1|c2|c3|c4|c5|c6|c7|c8|DOI", "p|1|2|3|4|5|6|7|8|10.1/A", "q|1|2|3|4|5|6|7|8|10.1/b")
        W("f.txt", "Doi|Words|Tables", "10.1/a|16|2")
        Using dlg As New DialogAnswers
            ' The DOI sits in column 0 of f.txt, and its columns 1 and 2 are carried over to the
            ' matching result rows.
            PageScraping.CoreMatchFilenumberWithDoi(P("f.txt"), 0, {1, 2}, P("sc"), frmSearch)
            ' "10.1/a" matches "10.1/A" regardless of case, but 10.1/b has no match, giving 1 of
            ' 2, or 50.0%.
            Assert.Equal("1 matches and 1 nonmatches out of 2 which is 50.0%", dlg.Messages.Single)
        End Using
        ' The matched file is named with "Text2" before the results file name. Only the matched
        ' row is kept, with Words and Tables appended.
        Assert.Equal({"c0|c1|c2|c3|c4|c5|c6|c7|c8|DOI|Words|Tables", "p|1|2|3|4|5|6|7|8|10.1/A|16|2"}, R("sc\Text2x_ScopusResults.txt"))
    End Sub


    <Fact>
    Public Sub RefSamplesPickTopAndBottomHeisThenTheirArticles()
        ' Files UoA_1 to UoA_34 each get the same three institutions.
        For i As Integer = 1 To 34
            W("UoA_" & i & ".txt", "HEI|Articles|Score", "A|2|3.5", "B|2|2.0", "C|1|3.0")
        Next
        PageScraping.RefPickNarticlesInTopAndBottomHeis_AllFiles(P("UoA_1.txt"), 1, frmSearch)
        ' The twelfth file shows that files after the first are processed. Rows are sorted by
        ' score and shown with three decimals. With 1 taken from each end, B (lowest) and A
        ' (highest) are marked 1 and C is marked 0.
        Assert.Equal({"HEI|Articles|Score|Select", "B|2|2.000|1", "C|1|3.000|0", "A|2|3.500|1"}, R("UoA_12_1x2.txt"))
        W("rutra.txt", "ID|HEI|UoA|Score", "SCOPUS_ID:1|A|1|4", "SCOPUS_ID:2|A|1|3", "SCOPUS_ID:3|B|1|2", "SCOPUS_ID:4|B|1|1", "SCOPUS_ID:5|C|1|3", "SCOPUS_ID:6|A|2|4")
        PageScraping.ListScopusIdsOfNArticles_All_files(P("rutra.txt"), 0, 1, 2, 3, True, P("UoA_1_1x2.txt"), frmSearch)
        ' The institution file lists each institution of the ranking file once.
        Assert.Equal({"A", "B", "C"}, R("rutra_HEIs.txt"))
        Dim sIds() As String = R("UoA_1_1x2_Ids.txt")
        ' The sample for unit 1 holds a header and one article from each selected institution.
        ' Either of A's and B's two articles may be chosen, so each check accepts both. C is not
        ' selected, and the ID prefix up to the colon is dropped.
        Assert.Equal(3, sIds.Length)
        Assert.Contains(sIds(1), {"1|A|3.500|4.000", "2|A|3.500|3.000"})
        Assert.Contains(sIds(2), {"3|B|2.000|2.000", "4|B|2.000|1.000"})
        ' The all-IDs file for unit 2 lists every article there from a selected institution, with
        ' its average and score.
        Assert.Equal({"Scopus_Id|Hei|Av score|Score", "6|A|3.500|4.000"}, R("UoA_2_1x2_all_Ids.txt"))
    End Sub

    <Fact>
    Public Sub PeerReviewPagesGiveAReviewTable()
        ' The title runs across a <br/>, and each REVIEWER block is followed by its general
        ' comments up to the next heading.
        W("bmj\a.html", "<html><b>TITLE (PROVISIONAL) </b><br/>Bees and<br/>ants.<b>AUTHORS</b>",
          "<b>REVIEWER</b> Ann<b>GENERAL COMMENTS</b><br/>Good study.<b>REVIEWER</b> Bo<b>GENERAL COMMENTS</b><br/>Weak.<b>VERSION 1 - AUTHOR RESPONSE</b></html>")
        Assert.Equal(1, PageScraping.i_BmjOpenArticlesExtractFromHtml(P("bmj"), P("out.txt"), frmSearch))
        W("plos\a.html", "<html><link rel=""canonical"" href=""http://plos.example/a""><meta name=""citation_title"" content=""Ants"">",
          "<meta name=""citation_journal_title"" content=""PLOS Biology""><a href=""https://doi.org/10.1/p"">doi</a></html>")
        Assert.Equal(1, PageScraping.i_PlosReviewsExtractFromHtml(P("plos"), P("plos.txt"), frmSearch))
        ' The title becomes "Bees and ants" with its final full stop gone, and each set of
        ' comments also loses its final stop. The text stops at the author response heading.
        Assert.Equal("Bmj Open|Bees and ants|Good study|Weak|", R("out.txt")(1).Substring(R("out.txt")(1).IndexOf("|") + 1))
        ' The row holds the file name, the canonical URL, the title, the DOI from the doi.org
        ' link, and the journal title.
        Assert.EndsWith("a.html|http://plos.example/a|Ants|10.1/p|PLOS Biology||||||||||", R("plos.txt")(1))
    End Sub

    ''' <summary>
    ''' The folder comes from PELNEREL_WEB_ROOT plus the host. sFile may hold subfolders and query
    ''' strings, as the URLs do. Lines are joined with LF and "|" becomes a tab.
    ''' </summary>
    Private Function Store(ByVal sHost As String, ByVal sFile As String, ParamArray sLines() As String) As String
        Dim sFolder As String = Environment.GetEnvironmentVariable("PELNEREL_WEB_ROOT") & "/" & sHost
        Directory.CreateDirectory(Path.GetDirectoryName(sFolder & "/" & sFile))
        File.WriteAllText(sFolder & "/" & sFile, String.Join(vbLf, sLines.Select(Function(x) x.Replace("|", vbTab))) & vbLf)
        Return sFolder
    End Function

    <Fact>
    Public Sub GbifDatasetsAreListedPageByPage()
        ' Each line holds key, a second ID, owner, DOI, type, title and date.
        Store("api.gbif.org", "datasets.tsv", "k1|i1|o1|10.15468/a|OCCURRENCE|Birds|2015-01-02", "k2|i2|o1||CHECKLIST|Bees|2016-03-04")
        PageScraping.GBIFListDatasetsViaApi(P("out.txt"), frmSearch)
        ' The second ID is not written. Key, owner, DOI, type and title come first, and the date
        ' appears after five empty fields.
        Assert.Equal({"k1|o1|10.15468/a|OCCURRENCE|Birds||||||2015-01-02|", "k2|o1||CHECKLIST|Bees||||||2016-03-04|"}, R("out.txt").Skip(1))
    End Sub

    <Fact>
    Public Sub GbifLiteratureCitingEachDatasetIsListed()
        Store("www.gbif.org", "literature.tsv", "k1|r1|Bird study|2019|Ibis|10.1/i|Ann|Ash", "k1|r2|More birds|2020|Auk||Bo|Oak", "k9|r3|Other|2020|X||Cy|Elm")
        ' Keys are read from column 1 of the key file.
        PageScraping.GBIFListDatasetReferencesViaApi(W("keys.txt", "Title|Key", "Birds|k1", "Bees|k2"), 1, P("out.txt"), frmSearch)
        ' k1 has two literature rows, while k9 is not in the key file and gives none. Each row
        ' ends with the fixed word "literature".
        Assert.Equal({"k1|r1|Bird study|2019|Ibis|10.1/i|||||Ann|Ash||literature||", "k1|r2|More birds|2020|Auk||||||Bo|Oak||literature||"}, R("out.txt").Skip(1))
        ' The summary counts literature rows per key, including 0 for k2, ahead of the key file's
        ' own columns.
        Assert.Equal({"Citations|Title|Key", "2|Birds|k1", "0|Bees|k2"}, R("out_res.txt"))
    End Sub

    <Fact>
    Public Sub DataCiteWorksOfADataCentreAreListed()
        Store("api.datacite.org", "works.tsv", "10.5061/a|dryad.x|dryad|Bird data|Dryad|2015|Ash, Ann", "10.5061/b|other.y|dryad|Bee data|Other|2016|Oak, Bo")
        PageScraping.DataCiteListResources("dryad.x", "", P("out.txt"), frmSearch)
        ' Only the work whose client is dryad.x is listed. Its DOI becomes a doi.org URL in the
        ' first and fourth columns.
        Assert.Equal({"https://doi.org/10.5061/a|works|10.5061/a|https://doi.org/10.5061/a|Bird data|Dryad||dryad.x|dryad||||||2015||Ash, Ann|||"}, R("out.txt").Skip(1))
    End Sub

    <Fact>
    Public Sub WhoisListsEachSiteOfAColumnOnce()
        ' The stored file name includes the query string that the job asks for.
        Store("whoiz.herokuapp.com", "lookup.json?url=a.example", "{""registrar"":""Reg A""}")
        PageScraping.WhoIs(W("in.txt", "x|http://www.a.example/p1", "y|http://www.a.example/p2"), 1, P("out.txt"), frmSearch)
        Assert.Equal({"a.example|{""registrar"":""Reg A""}", "a.example|{""registrar"":""Reg A""}"}, R("out.txt").Where(Function(x) x <> ""))
    End Sub

    <Fact>
    Public Sub EmailsOfTheLongResultsPagesAreAddedToEachLine()
        Store("lr.example", "p1.html", New String("-"c, 120), "<p>Write to ann@lr.org in Leeds, UK today</p>")
        Dim sCountry() As String = {"", "UK"}
        ' Column 0 holds the URLs and country 1, "UK", is the filter. The empty end-marker list
        ' means no end marker applies, and P("page") is the prefix for saving each page.
        PageScraping.ExtractEmailAddressesFromURLListInLongResultsFile(W("lr.txt", "http://lr.example/p1.html|Page one|q"), {""}, 0, sCountry, 1, P("out.txt"), P("page"), frmSearch)
        ' The address is appended to the input line.
        Assert.Equal({"http://lr.example/p1.html|Page one|q|ann@lr.org"}, R("out.txt"))
        ' The page text is saved under the prefix plus its number, 1, and ".txt".
        Assert.Contains("ann@lr.org", File.ReadAllText(P("page1.txt")))
    End Sub

    <Fact>
    Public Sub GoodreadsGroupMembersAndTheBooksTheyReadAreListed()
        ' The first member has a meta span with a book count and a join date, and the second has
        ' only a join date.
        Store("www.goodreads.com", "group/1-birders/members", "<html>",
              "<div class=""elementList""><a title=""Ann"" href=""/user/show/1-ann"">Ann</a><span class=""meta"">--------------------------------<a href=""/b"">12 books</a></span> member since Jan 2010</div>",
              "<div class=""elementList""><a title=""Bo"" href=""/user/show/2-bo"">Bo</a> member since May 2012</div></html>")
        Store("www.goodreads.com", "review/list/1", "<html>Ann on Goodreads (2 books)<tbody id=""booksBody"">",
              "<tr id=""r1""><a title=""Dune"" href=""/book/show/7-dune"">Dune</a><a href=""/author/show/5-herbert"">Herbert</a><span class=""date_read_value"">Jan 01, 2010</span></tr>",
              "<tr id=""r2""><a title=""Emma"" href=""/book/show/8-emma"">Emma</a><a href=""/author/show/6-austen"">Austen</a></tr></tbody></html>")
        Store("www.goodreads.com", "review/list/2", "<html>Bo on Goodreads (0 books)</html>")
        PageScraping.GoodreadsExtractForumMemberInformation("https://www.goodreads.com/group/1-birders/members", P("m.txt"), frmSearch)
        ' Member links become absolute URLs. The book count comes from "12 books", the join date
        ' from after "member since", and the read count from the "(N books)" on each member's list
        ' page.
        Assert.Equal({"MemberURL|Name|Comments|Books|Joined|Read", "https://www.goodreads.com/user/show/1-ann|Ann||12|Jan 2010|2", "https://www.goodreads.com/user/show/2-bo|Bo|||May 2012|0"}, R("m.txt"))
        ' The books file takes the member file's name plus "_Books". IDs are the path tails after
        ' "/show/", and the date is filled only where a date_read_value exists.
        Assert.Equal({"1-ann|7-dune|Dune|5-herbert|Jan 01, 2010||||", "1-ann|8-emma|Emma|6-austen|||||"}, R("m_Books.txt").Skip(1))
    End Sub

    <Fact>
    Public Sub GoodreadsGroupMessagesAreListed()
        ' The job follows a folder link, then a topic link, and then reads the messages of that
        ' topic.
        Store("www.goodreads.com", "topic/list_group/1-birders", "<html><a class=""folderLink"" href=""/topic/group_folder/5"">General</a></html>")
        Store("www.goodreads.com", "topic/group_folder/5", "<html><a class="""" href=""/topic/show/9-hello"">Hello</a></html>")
        Store("www.goodreads.com", "topic/show/9-hello", "<html><a href=""/group/show/1-birders"">Birders</a> <a href=""/topic/group_folder/5"">General</a> &gt; Hello<br/>",
              "<strong>message 1:</strong> by <a title=""Ann"" href=""/user/show/1-ann"">Ann</a><div class=""mediumText reviewText"" style=""margin-top: 10px"">Hi all</div><div class=""right"">x</div></html>")
        PageScraping.GoodreadsExtractForumComments("https://www.goodreads.com/topic/list_group/1-birders", P("c.txt"), frmSearch)
        ' The group and folder names come from the topic's breadcrumb links, and the topic title
        ' from after "&gt;". Each message gives the author name, the link, the message number and
        ' the body.
        Assert.Equal({"Birders|General|Hello|Ann|/user/show/1-ann|||1|Hi all"}, R("c.txt").Skip(1))
    End Sub

    <Fact>
    Public Sub GoodreadsMessageWithoutABodyGetsAnEmptyComment()
        Store("www.goodreads.com", "topic/list_group/2-owls", "<html><a class=""folderLink"" href=""/topic/group_folder/6"">General</a></html>")
        Store("www.goodreads.com", "topic/group_folder/6", "<html><a class="""" href=""/topic/show/10-owls"">Owls</a></html>")
        Store("www.goodreads.com", "topic/show/10-owls", "<html><a href=""/group/show/2-owls"">Owls</a> <a href=""/topic/group_folder/6"">General</a> &gt; Owls<br/>",
              "<strong>message 1:</strong> by <a title=""Ann"" href=""/user/show/1-ann"">Ann</a><div class=""right"">x</div>",
              "<strong>message 2:</strong> by <a title=""Bo"" href=""/user/show/2-bo"">Bo</a><div class=""mediumText reviewText"" style=""margin-top: 10px"">Hoot</div><div class=""right"">x</div></html>")
        PageScraping.GoodreadsExtractForumComments("https://www.goodreads.com/topic/list_group/2-owls", P("c.txt"), frmSearch)
        ' A message with no body div gets an empty comment and does not take the next message's
        ' body.
        Assert.Equal({"Owls|General|Owls|Ann|/user/show/1-ann|||1|", "Owls|General|Owls|Bo|/user/show/2-bo|||2|Hoot"}, R("c.txt").Skip(1))
    End Sub

    <Fact>
    Public Sub GoodreadsShelfBooksAreListed()
        Store("www.goodreads.com", "shelf/show/birds", "<html><a title=""Bird Book"" class=""bookTitle"" href=""/book/show/3"">Bird Book</a>",
              "<span itemprop=""name"">Ann Ash</span> published 1999</span><span class=""greyText smallText"">avg rating 4.1 — 50 ratings</span></html>")
        PageScraping.GoodreadsDownloadListsOrShelves(W("urls.txt", "https://www.goodreads.com/shelf/show/birds"), P("s.txt"), frmSearch)
        ' The title and link come from the bookTitle anchor, the author from the name span, the
        ' year from after "published", and 4.1 and 50 from "avg rating … ratings".
        Assert.Equal({"https://www.goodreads.com/shelf/show/birds||/book/show/3|Bird Book|Ann Ash|1999|4.1|50||"}, R("s.txt").Skip(1))
    End Sub

    <Fact>
    Public Sub GoodreadsAuthorsBooksAreListed()
        Store("www.goodreads.com", "author/list/5-herbert", "<html><tr itemscope itemtype=""http://schema.org/Book""><a title=""Dune"" href=""/book/show/7-dune"">Dune</a>",
              "<a href=""/author/show/5-herbert"">Herbert</a><span><span>x</span></span> 4.25 avg rating &mdash; 900 ratings</tr></html>")
        PageScraping.GoodreadsGetAuthorReaderBooks(W("a.txt", "https://www.goodreads.com/author/show/5-herbert"), P("ab.txt"), frmSearch)
        ' The output name takes "AuthorBooks.txt" after the given name without its extension.
        ' Author and book IDs are path tails.
        Assert.Equal({"AuthorID|BookID|BookTitle|BookAuthor|BookAverageRating|RatingCount", "5-herbert|7-dune|Dune|5-herbert|4.25|900"}, R("abAuthorBooks.txt"))
    End Sub

    ''' <summary>
    ''' Builds one forum post. The month is "0" followed by iNo, so post numbers 1 to 9 give valid
    ''' dates. The 60 trailing spaces pad each post.
    ''' </summary>
    Private Function BcnPost(ByVal iNo As Integer, ByVal sUser As String, ByVal sText As String) As String
        Return "<div id='post_" & iNo & "' class='p'><span class=""creator""><a itemprop=""url"" href='/u/" & sUser & "'><span itemprop='name'>" & sUser & "</span></a></span>" &
            "<time itemprop='datePublished' datetime='2020-0" & iNo & "-01' class='post-time'></time><div class='post' itemprop='articleBody'> " & sText & " </div>" & New String(" "c, 60)
    End Function

    <Fact>
    Public Sub HealthForumThreadPostsAreListed()
        Store("forum.example", "t/1", "<html><meta property=""og:title"" content=""Chemo tips"" /><span class='category-name' itemprop='name'>Support</span>",
              BcnPost(1, "ann", "Rest a lot"), BcnPost(2, "bo", "Drink water"), "<footer ></footer></html>")
        ' The True argument makes the job save each page it fetches, and the return value counts
        ' the posts.
        Assert.Equal(2, PageScraping.i_BreastCancerNowPostsExtract(W("urls.txt", "http://forum.example/t/1"), True, P("posts.txt"), frmSearch))
        ' Each row holds the URL, the category, the og:title, the post number, the trimmed text,
        ' the user link, the user name and the date.
        Assert.Equal({"http://forum.example/t/1|Support|Chemo tips|1|Rest a lot|/u/ann|ann|2020-01-01", "http://forum.example/t/1|Support|Chemo tips|2|Drink water|/u/bo|bo|2020-02-01"}, R("posts.txt").Skip(1))
        ' The first page is saved as the output name plus "_1.html", starting with its URL.
        Assert.StartsWith("http://forum.example/t/1", File.ReadAllText(P("posts.txt_1.html")))
    End Sub

    <Fact>
    Public Sub IndeedReviewsOfEachCompanyFoundAreListed()
        ' The search page's JSON names each company, its reviewsUrl with "\/" escapes, its rating,
        ' count and highlight.
        Store("uk.indeed.com", "companies", "<html><script>{""searchResults"":[{""name"":""Acme"",""reviewsUrl"":""\/cmp\/Acme\/reviews"",""rating"":3.5,""reviewsCount"":2,""highlightMessage"":""Fair"",""x"":1}]}</script></html>")
        Store("uk.indeed.com", "cmp/Acme/reviews", "<html><script>JSON.parse({""reviewsList"":{""companyName"":""Acme Ltd"",""items"":[",
              "{""comments"":[],""reviewUid"":""u1"",""currentEmployee"":true,""location"":""Leeds"",""title"":{""text"":""Nice""},""text"":{""text"":""Good pay""},""overallRating"":4,""submissionDate"":""2020-01-01""}",
              "]}})</script></html>")
        Assert.Equal(1, PageScraping.i_IndeedComReviewsExtract("https://uk.indeed.com/companies", P("r.txt"), frmSearch))
        ' One item gives one row with its UID, the company name from the list page, location,
        ' employee flag, text and title, then the rating and date.
        Assert.Equal({"Acme|u1|Acme Ltd|Leeds|true|Good pay|||Nice||||||||4|2020-01-01"}, R("r.txt").Skip(1))
        ' The organisation file shows the reviewsUrl with its escapes removed.
        Assert.Equal({"Organisation|URL|AverageStars|Reviews|About", "Acme|/cmp/Acme/reviews|3.5|2|Fair"}, R("rOrgs.txt"))
    End Sub

    <Fact>
    Public Sub PurePdfsAreDownloadedAndTheirDataSharingClassified()
        Store("pure.example", "portal/search.html", "<html><ol><li class=""portal_list_item""><a href=""http://pure.example/files/a.pdf"">PDF</a>",
              "<h2 class=""title""><a href=""http://pure.example/p/a""><span>Bird data</span></a></h2><span class=""type_classification"">Article</span>",
              "<a rel=""Person"" href=""http://pure.example/ann""><span>Ann Ash</span></a><span class=""date"">2019</span></li></ol></html>")
        Store("pure.example", "files/a.pdf", "%PDF-1.4 bird data")
        W("pure\Pdf\2.txt", "Bird data", "Data availability: All data are openly available in the Dryad repository.")
        Using dlg As New DialogAnswers
            ' The query page lists one result. The 0 and the converter name are passed as given,
            ' and dialog prompts are answered from the empty queues.
            PageScraping.PureDownloadPdfMatchingQueryConvertToTextClassifyDataSharingStatements("http://pure.example/portal/search.html?search=birds", P("pure"), "pdftotext", 0, frmSearch)
        End Using
        ' The PDF is saved as 2.pdf, the same number as its Line value below, and 2.txt is written
        ' in advance so classification has text.
        Assert.Equal("%PDF-1.4 bird data", File.ReadAllText(P("pure\Pdf\2.pdf")).Trim)
        ' The batch file runs the given converter on every PDF in the Pdf folder.
        Assert.Contains("for %%f in (*.pdf) do ""pdftotext"" ""%%f""", R("pure\Pdf\Pdf2Text.bat"))
        ' The merged list joins the search result's fields with the classification of its text
        ' file.
        Assert.Equal({"Line|PDF|HTML|Type|Journal|Title|Author|AuthorURL|Date|Filename|What|How|Why|Statement",
                      "2|http://pure.example/files/a.pdf|http://pure.example/p/a|Article||Bird data|Ann Ash|http://pure.example/ann|2019|2|All|Reposit|None| All data are openly available in the Dryad repository."}, R("pure\FinalMergedList.txt"))
    End Sub

    <Fact>
    Public Sub PureResultsKeepTheirOwnDates()
        Store("pure.example", "portal/two.html", "<html><ol><li class=""portal_list_item""><a href=""http://pure.example/files/b.pdf"">PDF</a>",
              "<h2 class=""title""><a href=""http://pure.example/p/b""><span>Bee data</span></a></h2><span class=""date"">2019</span></li>",
              "<li class=""portal_list_item""><a href=""http://pure.example/files/c.pdf"">PDF</a>",
              "<h2 class=""title""><a href=""http://pure.example/p/c""><span>Cat data</span></a></h2><span class=""date"">2020</span></li></ol></html>")
        Store("pure.example", "files/b.pdf", "%PDF-1.4 bee data")
        Store("pure.example", "files/c.pdf", "%PDF-1.4 cat data")
        W("pure\Pdf\2.txt", "Bee data")
        Using dlg As New DialogAnswers
            PageScraping.PureDownloadPdfMatchingQueryConvertToTextClassifyDataSharingStatements("http://pure.example/portal/two.html?search=pets", P("pure"), "pdftotext", 0, frmSearch)
        End Using
        ' Each result keeps its own date, 2019 and 2020. Fields 4 and 7 are the title and the
        ' date.
        Assert.Equal({"Bee data|2019", "Cat data|2020"}, R("pure\SearchResultsList.txt").Skip(1).Select(Function(x) x.Split("|"c)(4) & "|" & x.Split("|"c)(7)))
    End Sub

    <Fact>
    Public Sub PageScraperScrapesEverySavedResultPageOfTheFolder()
        ' The saved page has one query in <q> tags and two URL and snippet pairs.
        W("se\a.htm", "x<q>bees</q> <u>http://a.com/</u> <s>About  bees</s> <u>http://b.com/</u> <s>More</s> end")
        Using frmScraper As New frmPageScraper, dlg As New DialogAnswers
            frmScraper.Show()
            frmScraper.txtStartQuery.Text = "<q>" : frmScraper.txtEndQuery.Text = "</q>"
            frmScraper.txtURLStart.Text = "<u>" : frmScraper.txtURLEnd.Text = "</u>"
            frmScraper.txtSnippetStart.Text = "<s>" : frmScraper.txtSnippetEnd.Text = "</s>"
            frmScraper.chkExtractURLBeforeSnippet.Checked = True
            ' The dialogs are answered in order with a page of the folder and the output file.
            dlg.FileNames.Enqueue(Q("se/a.htm")) : dlg.FileNames.Enqueue(Q("out.txt"))
            frmScraper.ofdOneSearchPage.InitialDirectory = Q("se") : frmScraper.sfdResultsFile.InitialDirectory = Q("")
            frmScraper.mnuProcessAllSearchEngineHTMLFilesInFolder.PerformClick()
            ' Two pairs from one page are saved.
            Assert.StartsWith("Total results saved 2 in 1 pages.", dlg.Messages.Single)
        End Using
        ' Each URL is paired with the snippet after it, keeping its double space, and the query
        ' "bees" is added to both.
        Assert.Equal({"http://a.com/|About  bees|bees", "http://b.com/|More|bees"}, R("out.txt"))
    End Sub

    <Fact>
    Public Sub PageScraperMergesTheTextFilesOfAFolderNamingEachLine()
        W("m\a.txt", "one", "two")
        W("m\b.txt", "three")
        Using frmScraper As New frmPageScraper, dlg As New DialogAnswers
            frmScraper.Show()
            frmScraper.ofdOpenTextFile.InitialDirectory = Q("m") : frmScraper.sfdResultsFile.InitialDirectory = Q("")
            dlg.FileNames.Enqueue(Q("m/a.txt")) : dlg.FileNames.Enqueue(Q("merged.txt"))
            frmScraper.mnuMergeFilesWithName.PerformClick()
        End Using
        ' Each line gets its file name in brackets. The sort puts the b line last so that file
        ' order does not matter.
        Assert.Equal({"one(a)", "two(a)", "three(b)"}, R("merged.txt").OrderBy(Function(x) x.Contains("(b)")))
    End Sub

    <Fact>
    Public Sub MonitorMergesTheResultsFilesOfAFolder()
        W("res\bees.txt", "3|2020-01-01|40", "4|2020-01-02|42")
        W("res\ants.txt", "4|2020-01-02|7")
        Using frmMonitor As New MonitorStatsInPages, dlg As New DialogAnswers
            frmMonitor.Show()
            frmMonitor.fbdFolderBrowser.SelectedPath = Q("res")
            dlg.FileNames.Enqueue(Q("res"))
            ' The same folder is answered for both clicks of the merge item.
            frmMonitor.mnuMergeResultsFiles.PerformClick()
            dlg.FileNames.Enqueue(Q("res"))
            frmMonitor.mnuMergeResultsFiles.PerformClick()
        End Using
        ' There is one row per file, keyed by its path without the extension, and one column per
        ' run number. ants has no run 3, so it gets 0. The sort puts the header first and the Date
        ' row last.
        Assert.Equal({"Filename|3|4", Q("res/ants") & "|0|7", Q("res/bees") & "|40|42", "Date|2020-01-01|2020-01-02"}, R("res\monitoringresults.txt").OrderBy(Function(x) Not x.StartsWith("F")).ThenBy(Function(x) x.StartsWith("D")))
    End Sub

    <Fact>
    Public Sub MonitorDefinesAPageAndTestsItsExtraction()
        Store("stats.example", "p.html", "<html><p>Members: <b>1,234</b></p></html>")
        Using frmMonitor As New MonitorStatsInPages, dlg As New DialogAnswers
            frmMonitor.Show()
            ' The new page is named "Members".
            dlg.Texts.Enqueue("Members")
            frmMonitor.mnuMonitorNewPage.PerformClick()
            frmMonitor.txtURL.Text = "http://stats.example/p.html"
            frmMonitor.txtHtmlBeforeStat1.Text = "Members: <b>"
            frmMonitor.txtHtmlAfterStat.Text = "</b>"
            frmMonitor.cmdTestHTMLExtraction.PerformClick()
            frmMonitor.sfdSaveFileDialog.InitialDirectory = Q("")
            dlg.FileNames.Enqueue(Q("pages.text")) : dlg.FileNames.Enqueue(Q(""))
            frmMonitor.fbdFolderBrowser.SelectedPath = Q("")
            frmMonitor.cmdSaveChanges.PerformClick()
            ' The test extraction cuts the text between the before and after markup and shows it
            ' in brackets.
            Assert.Equal("Data extracted was: [1,234]", dlg.Messages.Last)
        End Using
        ' pages.text starts with the folder line, followed by name, URL, the before markup, three
        ' empty fields, the after markup and False.
        Assert.Equal({Q("").TrimEnd("/"c), "Members|http://stats.example/p.html|Members: <b>||||</b>|False"}, R("pages.text"))
    End Sub

    <Fact>
    Public Sub MonitorStopEndsTheLoopSoStartAgainRunsOnlyOne()
        Store("stats.example", "p.html", "<html><p>Members: <b>7</b></p></html>")
        ' Both pages are monitored (True) and point to the same URL.
        W("pages.text", Q("").TrimEnd("/"c), "P1|http://stats.example/p.html|Members: <b>||||</b>|True", "P2|http://stats.example/p.html|Members: <b>||||</b>|True")
        Using frmMonitor As New MonitorStatsInPages, dlg As New DialogAnswers
            frmMonitor.Show()
            frmMonitor.ofdOpenFileDialog.InitialDirectory = Q("") : dlg.FileNames.Enqueue(Q("pages.text"))
            frmMonitor.mnuOpenPageList.PerformClick()
            ' The 5000 pause separates the pages of a run. Stopping as soon as P1.txt appears
            ' keeps run 1 from reaching P2.
            dlg.Texts.Enqueue("5000") : frmMonitor.mnuChangePause.PerformClick()
            For Each sFile As String In {"P1.txt", "P2.txt"}
                ' Start is answered with "1".
                dlg.Texts.Enqueue("1") : frmMonitor.mnuStartMonitoring.PerformClick()
                Dim dEnd As Date = Now.AddSeconds(20)
                ' DoEvents lets the form's work run while the test waits for the file, for up to
                ' 20 seconds.
                Do Until File.Exists(P(sFile)) OrElse Now > dEnd : Windows.Forms.Application.DoEvents() : Loop
                frmMonitor.mnuStopMonitoring.PerformClick()
            Next
            Dim dWait As Date = Now.AddSeconds(7)
            ' The final 7-second wait gives any run still looping time to write more lines. The
            ' assertions below rule that out.
            Do Until Now > dWait : Windows.Forms.Application.DoEvents() : Loop
        End Using
        ' P1 has runs 1 and 2. P2 has only run 2, so the stop ended the first loop.
        Assert.Equal({"1", "2"}, R("P1.txt").Select(Function(x) x.Split("|"c)(0)))
        Assert.Equal({"2"}, R("P2.txt").Select(Function(x) x.Split("|"c)(0)))
    End Sub

    <Fact>
    Public Sub MonitorAddsAPagePastTheFirst200AndShowsItsGraph()
        ' The folder line is followed by 199 pages, and P201.txt already holds data for a page not
        ' yet in the list.
        W("pages.text", {Q("")}.Concat(Enumerable.Range(1, 199).Select(Function(i) "P" & i & "|http://x.example/" & i & "|a||||b|False")).ToArray)
        W("P201.txt", "1|2020-01-01|5")
        Using frmMonitor As New MonitorStatsInPages, dlg As New DialogAnswers
            frmMonitor.Show()
            frmMonitor.ofdOpenFileDialog.InitialDirectory = Q("") : dlg.FileNames.Enqueue(Q("pages.text"))
            frmMonitor.mnuOpenPageList.PerformClick()
            For Each sName As String In {"P200", "P201"}
                dlg.Texts.Enqueue(sName)
                frmMonitor.mnuMonitorNewPage.PerformClick()
                ' Each save after the new-page prompt appends a page with empty fields and False.
                frmMonitor.cmdSaveChanges.PerformClick()
            Next
            ' Selecting entry 200, the 201st page, must not place P201 in the error list.
            frmMonitor.clbPagesInSet.SelectedIndex = 0 : frmMonitor.clbPagesInSet.SelectedIndex = 200
            Assert.DoesNotContain(frmMonitor.lstErrorList.Items.Cast(Of Object), Function(o) o.ToString.StartsWith("P201"))
        End Using
        ' The file's last three lines are P199 from the input and the two empty pages added after
        ' it.
        Assert.Equal({"P199|http://x.example/199|a||||b|False", "P200|||||||False", "P201|||||||False"}, R("pages.text").Skip(199))
    End Sub

    ' The rules, branches and error paths that the jobs rest on.

    <Fact>
    Public Sub DataSharingStatementFollowsItsHeadingOnItsLineOrTheNextTextLine()
        ' a has the heading alone, then a blank line and a line of digits before the statement. b
        ' has an upper-case heading with its text on the same line. c merely starts with "Data
        ' were".
        W("t\a.txt", "Data sharing statement", "", "7", "Data are held by the authors.")
        W("t\b.txt", "DATA AVAILABILITY. Shared on request.")
        W("t\c.txt", "Data were collected in 2010 and nothing else is said.")
        PageScraping.DataSharingConvertPdfAndClassifyDataSharing(P("t"), "pdftotext", P("out.txt"), frmSearch)
        ' a's statement is the first text line after the skipped ones. b keeps the text after the
        ' heading's full stop, with its space. c has no heading, so its fields stay empty.
        Assert.Equal({"a|Unclear|Author|None|Data are held by the authors.", "b|Unclear|Author|None| Shared on request.", "c||||"}, R("out.txt").Skip(1).OrderBy(Function(x) x))
    End Sub

    <Fact>
    Public Sub ReevooShortNothingConsAndEmptyProsAreDropped()
        W("c\r.htm", "x Some customer reviews of kettles <a href=""/categories"">All products</a> <a href=""/browse/product_type/kettles"">Kettles</a>",
          "<li class=""last productName"">K1</li><div class=""review comment""><span title=""Score is 6 out of 10"">",
          "<dd class=""pros"">Reviewer left no comment</dd><dd class=""cons"">None of the lids fit</dd>",
          "<div class=""review comment""><span title=""Score is 7 out of 10""><dd class=""pros"">Quiet</dd><dd class=""cons"">Nothing really</dd>")
        PageScraping.ExtractReevooAspects(P("c"), P("out.txt"), frmSearch)
        ' The empty-pros note and the short "Nothing really" give no rows, while the longer cons
        ' line starting "None" is kept.
        Assert.Equal({"-1|None of the lids fit|Kettles|K1|6", "1|Quiet|Kettles|K1|7"}, R("out.txt").Skip(1))
    End Sub

    <Fact>
    Public Sub EmailsNeedATwoToFourLetterEndingAndLieAfterThePageHead()
        ' One address sits before the 120-dash head and one ends in "example". The others are
        ' followed by a comma and a full stop.
        W("h\a.htm", "<p>head@early.org</p>", New String("-"c, 120), "<p>x@y.example, ann@uni.ac.uk and bo@lab.com. Thanks all</p>")
        Assert.Equal(2, PageScraping.i_ExtractAllEmailsFromAllHTMLFilesInFolderAndSubfolders(P("h"), P("out.txt"), frmSearch))
        ' The address before the dashes and the one with a seven-letter ending are left out. The
        ' full stop after lab.com is not taken.
        Assert.Equal({"ann@uni.ac.uk", "bo@lab.com"}, R("out.txt").Skip(1).Select(Function(x) x.Split("|"c)(0)))
    End Sub

    <Fact>
    Public Sub ProQuestScansOnlyTheFullTextBetweenSeparators()
        Dim sMsg As String = ""
        Dim sSep As String = New String("_"c, 60)
        ' Journal phrases lie before the first separator, in a Title line, and after the last
        ' separator. Only the second section's full text names one.
        W("pq\a.txt", "Before: the journal Nature.", sSep, "Title: A note in the journal Science", "Full text: Nothing about it.", "Subject: Health", sSep,
          "Full text: As the Lancet reported.", "Subject: Other", sSep, "After: in the journal Cell.")
        PageScraping.ExtractJournalMentionsFromProQuestFiles(P("pq"), P("out.txt"), frmSearch, sMsg)
        ' The mention is the text "As the Lancet" and its upper-case form. The document ID is
        ' empty because the section has none.
        Assert.Equal({"|As the Lancet|AS THE LANCET||Other"}, R("out.txt").Skip(1).Select(Function(x) String.Join("|", x.Split("|"c).Take(5))))
        Assert.Equal("1 files checked" & vbCrLf & "2 sections checked" & vbCrLf & "1 citations found", sMsg)
    End Sub

    <Fact>
    Public Sub GbifAndDataCiteFollowTheirPagesToTheEnd()
        ' The job must keep requesting until the stored rows run out, so the last rows, k21 and
        ' w26, must appear.
        Store("api.gbif.org", "datasets.tsv", Enumerable.Range(1, 21).Select(Function(i) "k" & i & "|i" & i & "|o1||OCCURRENCE|Set " & i).ToArray)
        PageScraping.GBIFListDatasetsViaApi(P("g.txt"), frmSearch)
        Assert.Equal(22, R("g.txt").Length)
        Assert.StartsWith("k21|o1||OCCURRENCE|Set 21", R("g.txt")(21))
        Store("api.datacite.org", "works.tsv", Enumerable.Range(1, 26).Select(Function(i) "10.1/w" & i & "|c1|m1|Work " & i).ToArray)
        ' The data-centre filter of this call is in the second argument, and the client is left
        ' empty.
        PageScraping.DataCiteListResources("", "m1", P("d.txt"), frmSearch)
        Assert.Equal(27, R("d.txt").Length)
        Assert.StartsWith("https://doi.org/10.1/w26|works|10.1/w26", R("d.txt")(26))
    End Sub

    <Fact>
    Public Sub F1000ReportsOfAnotherVersionAreLeftOut()
        W("x\a.xml", F1000Xml("10.1/f.5.1", "<sec><title>Methods</title><p>We counted.</p></sec>",
          "<sub-article article-type=""reviewer-report"" id=""r1""><front-stub><article-title>Referee response for version 1</article-title><meta-value>approved</meta-value></front-stub><body><p>Fine.</p></body></sub-article>",
          "<sub-article article-type=""reviewer-report"" id=""r2""><front-stub><article-title>Referee response for version 2</article-title><meta-value>approved</meta-value></front-stub><body><p>Later.</p></body></sub-article></article>"))
        PageScraping.F1000ResearchExtractFromXML(P("x"), P("out.txt"), frmSearch)
        ' Only the report titled for version 1 is kept, matching the article's DOI, which ends in
        ' .1.
        Assert.Equal({"r1"}, R("out.txt").Skip(1).Select(Function(x) x.Split("|"c)(6)))
    End Sub

    <Fact>
    Public Sub DrugsNumberedReferenceListsAreReadToo()
        ' The reference list comes after an h3 heading with numbered paragraphs, and the next h3
        ' ends it.
        Pg("c\d.htm", "http://drugs.example/y.html", "<title>Y</title><h3>  References</h3>  <p>1. Ash A. Bees. Nature 2001.</p>  <p>2. https://www.ncbi.nlm.nih.gov/pubmed/123/</p><h3>More</h3>")
        PageScraping.DrugsComExtractInfo(P("c"), P("d.txt"), P("r1.txt"), P("r2.txt"), P("id.txt"), frmSearch)
        ' The text reference goes to one column and the PubMed URL to the next, without their
        ' numbers.
        Assert.Equal("http://drugs.example/y.html|Y||||||||Ash A. Bees. Nature 2001.|https://www.ncbi.nlm.nih.gov/pubmed/123/", R("d.txt")(1))
        ' The ID file holds a header and one row for each of the two references.
        Assert.Equal(3, R("id.txt").Length)
    End Sub

    <Fact>
    Public Sub GoodreadsMembersListFollowsItsNextPage()
        Store("www.goodreads.com", "group/2-readers/members", "<html><a class=""next_page"" rel=""next"" href=""/group/2-readers/members?page=2"">next</a>",
              "<div class=""elementList""><a title=""Di"" href=""/user/show/4-di"">Di</a></div></html>")
        Store("www.goodreads.com", "group/2-readers/members?page=2", "<html><div class=""elementList""><a title=""Ed"" href=""/user/show/5-ed"">Ed</a></div></html>")
        Store("www.goodreads.com", "review/list/4", "<html></html>")
        Store("www.goodreads.com", "review/list/5", "<html></html>")
        PageScraping.GoodreadsExtractForumMemberInformation("https://www.goodreads.com/group/2-readers/members", P("m.txt"), frmSearch)
        ' The next_page link is followed, so both pages' members are listed.
        Assert.Equal({"https://www.goodreads.com/user/show/4-di", "https://www.goodreads.com/user/show/5-ed"}, R("m.txt").Skip(1).Select(Function(x) x.Split("|"c)(0)))
    End Sub

    <Fact>
    Public Sub MeetupGroupsWithoutMembersAreLeftOutOfTheSummary()
        W("rec.txt", "DocNo|URL|Title|Keywords|Country|State|Location|Topic|Group|Members", "m1|u|t||gb||leeds|hiking|Walkers|30",
          "m1|u|t||gb||leeds|hiking|Planned|0", "m2|u|t||fr||paris|chess|Rooks|10", "m3|u|t||gb||leeds|chess|Walkers|30")
        PageScraping.MeetupSummariseExtractedRecords(P("rec.txt"), P("sum.txt"), frmSearch)
        ' Groups with 0 members are left out. Chess gets Rooks 10 and Walkers 30 from m3, giving
        ' mean 20.0 and geometric mean exp((ln 11 + ln 31)/2) − 1 = 17.5.
        Assert.Equal({"Topic|Groups|MaxMembers|MeanMembers|GeoMeanMembers", "chess|2|30|20.0|17.5", "hiking|1|30|30.0|30.0"}, R("sum.txt"))
        ' Walkers appears in two topics but is listed once in the group file.
        Assert.Equal({"Group|Country|Members", "Walkers|gb|30", "Rooks|fr|10"}, R("sum_groups.txt"))
    End Sub

    <Fact>
    Public Sub LongResultsEmailsNeedACountryBeforeTheEndMarker()
        Store("lr.example", "p2.html", New String("-"c, 120), "<p>Mail cy@lr.org, Leeds, UK.</p><h2>References</h2><p>Other text</p>")
        Store("lr.example", "p3.html", New String("-"c, 120), "<p>Mail bo@fr.org, Paris, France.</p><h2>References</h2><p>UK</p>")
        PageScraping.ExtractEmailAddressesFromURLListInLongResultsFile(W("lr.txt", "http://lr.example/p2.html|Two|q", "http://lr.example/p3.html|Three|q"),
                                                                       {"", "References"}, 1, {"", "UK"}, 1, P("out.txt"), "", frmSearch)
        ' The country must appear before the end marker "References". p3's "UK" comes after it, so
        ' its address and country are left empty.
        Assert.Equal({"http://lr.example/p2.html|Two|q|cy@lr.org|UK", "http://lr.example/p3.html|Three|q||"}, R("out.txt"))
    End Sub

    <Fact>
    Public Sub NewsPageRedirectsAreMadeAbsoluteOnTheirSite()
        ' The header's Location line gives a relative redirect target.
        Pg("c\a.htm", "http://news.example/s/1.stm", "Location: /s/2.stm", "<html><head><title>Moved - BBC News</title></head><body></body></html>")
        PageScraping.BbcNewsCrawlInfo(P("c"), P("out.txt"), frmSearch)
        ' The title becomes "Moved", and the redirect becomes absolute on the page's own host.
        Assert.Equal({"Moved", "http://news.example/s/2.stm"}, R("out.txt")(1).Split("|"c).Skip(9).Take(2))
    End Sub

    <Fact>
    Public Sub DataSharingWithUnconvertedPdfsWritesTheConversionBatchFirst()
        W("pdf\a.pdf", "%PDF-1.4")
        Using dlg As New DialogAnswers
            PageScraping.DataSharingConvertPdfAndClassifyDataSharing(P("pdf"), "pdftotext", P("out.txt"), frmSearch)
            ' With no text file next to the PDF, the job writes the batch file and shows a message
            ' to wait for it.
            Assert.StartsWith("Click OK when the batch file has finished", dlg.Messages.Last)
        End Using
        Assert.Contains("for %%f in (*.pdf) do ""pdftotext"" ""%%f""", R("pdf\Pdf2Text.bat"))
        ' No classification file is written in this case.
        Assert.False(File.Exists(P("out.txt")))
    End Sub

    <Fact>
    Public Sub OtherPublishersReviewPagesGiveARowEach()
        W("cop\a.html", "<html><a name=1></a>Biogeosciences,<br/><b>Interactive comment on ""Bees in soil""<br/> https://doi.org/10.5194/bg-1 x</html>")
        W("nat\a.html", "<html><meta property=""og:title"" content=""Ants at night""><b>Journal: </b>Nature Communications<br/></html>")
        W("pj\a.html", "<html><meta itemprop=""name"" content=""Worms""><meta itemprop=""sameAs"" content=""https://doi.org/10.7717/peerj.1""></html>")
        W("el\a.html", "<html><meta name=""citation_title"" content=""Flies""></html>")
        W("sp\a.html", "<html><title>SciPost Submission Page: Spins</title></html>")
        ' Each job returns the number of rows it wrote, one per folder here.
        Dim iRows() As Integer = {PageScraping.i_CopernicusArticlesExtractFromHtml(P("cop"), P("cop.txt"), frmSearch), PageScraping.i_NatureReviewsExtractFromHtml(P("nat"), P("nat.txt"), frmSearch),
            PageScraping.i_PeerJReviewsExtractFromHtml(P("pj"), P("pj.txt"), frmSearch), PageScraping.i_ElifeReviewsExtractFromHtml(P("el"), P("el.txt"), frmSearch),
            PageScraping.i_SciPostToPlainTextFromHtml(P("sp"), P("sp.txt"), frmSearch), PageScraping.i_SciPostReviewsExtractFromHtml(P("sp"), False, P("spr.txt"), frmSearch)}
        Assert.Equal({1, 1, 1, 1, 1, 1}, iRows)
        Dim Row = Function(sFile As String) R(sFile)(1).Substring(R(sFile)(1).IndexOf("|") + 1)
        ' The DOI follows doi.org, the journal comes before the comma, and the title follows
        ' "Interactive comment on".
        Assert.Equal("10.5194/bg-1|Biogeosciences|Bees in soil""|||", Row("cop.txt"))
        ' The title comes from og:title and the journal from after "Journal: ".
        Assert.Equal("Ants at night||||Nature Communications|", Row("nat.txt"))
        ' The title comes from itemprop name, the DOI from sameAs, and the journal is the fixed
        ' text "PeerJ".
        Assert.Equal("|Worms|10.7717/peerj.1|PeerJ||||||", Row("pj.txt"))
        ' Only the journal, "eLife", is filled from this page.
        Assert.Equal("||||eLife|||||||", Row("el.txt"))
        ' The SciPost job, with False, writes a header and one row.
        Assert.Equal(2, R("spr.txt").Length)
    End Sub

    <Fact>
    Public Sub ProfileCrawlsOfResearchGateAndAcademiaUsersAreTabled()
        Pg("rg\a.htm", "http://rg.example/profile/Ann_Ash", "<link rel=""profile"" href=""x""><title>Ann Ash |  ResearchGate</title>",
           "<span class=""institution org"">Uni of Leeds</span>")
        PageScraping.ExtractResearchGateUserProfileInfo(P("rg"), P("rgu.txt"), P("rgp.txt"), frmSearch)
        Pg("ac\a.htm", "http://leeds.academia.example/AnnAsh", "<title>Ann Ash | Uni of Leeds - Academia.edu</title>")
        PageScraping.ExtractAcademiaUserProfileInfo(P("ac"), P("acu.txt"), P("acp.txt"), frmSearch)
        Pg("ri\a.htm", "http://rg.example/institution/Uni_of_Leeds", "<title>Uni of Leeds</title>")
        PageScraping.ExtractResearchGateInstitutionProfileInfo(P("ri"), P("ri.txt"), frmSearch)
        PageScraping.SocSciBotListURLsCrawled(P("ri"), P("urls.txt"), frmSearch)
        ' The institution comes from the institution span, and the three counts default to 0 when
        ' the page has none.
        Assert.Equal("http://rg.example/profile/Ann_Ash||Uni of Leeds|||0|0|0", R("rgu.txt")(1))
        Assert.Equal("http://leeds.academia.example/AnnAsh|Ann Ash | Uni of Leeds||||||||||||||", R("acu.txt")(1).Replace(vbTab, "|"))
        ' With no counts on the page, the institution row holds -1 and -1.00 in each count and
        ' rate field.
        Assert.Equal("http://rg.example/institution/Uni_of_Leeds|Uni of Leeds|-1|-1.00|-1|-1.00|", R("ri.txt")(1))
        ' The crawled-URL list gives the URL, a number, an empty field, and the page title.
        Assert.Equal("http://rg.example/institution/Uni_of_Leeds|144||Uni of Leeds", R("urls.txt")(1))
    End Sub

    <Fact>
    Public Sub ResearchGateProfileReadsAndCitationsAreTheBoldTotals()
        Pg("rg\a.htm", "http://rg.example/profile/Ann_Ash", "<link rel=""profile"" href=""x""><title>Ann Ash</title>",
           "<strong class=""lf"">12</strong><small>(Publications)</small><strong class=""lf"">408</strong><small>(Reads)</small><strong class=""lf"">33</strong><small>(Citations)</small>")
        PageScraping.ExtractResearchGateUserProfileInfo(P("rg"), P("rgu.txt"), P("rgp.txt"), frmSearch)
        ' Reads 408 and citations 33 are the bold numbers before "(Reads)" and "(Citations)", and
        ' the field before them is 0.
        Assert.Equal("http://rg.example/profile/Ann_Ash|||||0|408|33", R("rgu.txt")(1))
    End Sub
End Class
