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

End Class
