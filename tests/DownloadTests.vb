' Runs the download, redirect, DOI and crawl jobs of FileDownload and WebCrawl against pages held
' as files, one folder per host under PELNEREL_WEB_ROOT. A host's _redirects.txt lists path, tab,
' target and an optional status code such as 302 or 307. Each test writes its pages and input
' file, runs one job with a new Search form, then checks the files, logs and message texts the job
' leaves. The message texts are the ones dlg records while closing the boxes.
Imports PelneRel

''' <summary>
''' The download jobs, run against the stand-in web: each test writes its pages under
''' PELNEREL_WEB_ROOT/&lt;host&gt;/ (redirects in _redirects.txt) and its input files in a temp folder.
''' </summary>
Public Class DownloadTests
    Implements IDisposable

    ''' <summary>
    ''' The name is "dl" plus the 32 hex digits of a new Guid. xUnit builds a new instance of the
    ''' class for every test, so each test gets its own folder. The jobs write their outputs here,
    ''' and the folder is not removed afterwards.
    ''' </summary>
    Private ReadOnly sFolder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "dl" & Guid.NewGuid.ToString("N"))).FullName
    ''' <summary>
    ''' Answers any box that a job opens, so that a failed download ends its test instead of waiting.
    ''' </summary>
    Private ReadOnly dlg As New DialogAnswers

    ''' <summary>
    ''' Stops and disposes the answering timer of dlg once the test ends. Neither sFolder nor the
    ''' pages written under the web root are removed.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        dlg.Dispose()
    End Sub

    ''' <summary>
    ''' sHostAndPath is host first, relative to the web root, as in "pages.example/links.html".
    ''' Missing folders are made and an existing file is overwritten. The variable must be set, or
    ''' Path.Combine throws on its null value.
    ''' </summary>
    Private Shared Sub WritePage(ByVal sHostAndPath As String, ByVal sText As String)
        Dim sFile As String = Path.Combine(Environment.GetEnvironmentVariable("PELNEREL_WEB_ROOT"), sHostAndPath)
        Directory.CreateDirectory(Path.GetDirectoryName(sFile))
        File.WriteAllText(sFile, sText)
    End Sub

    ''' <summary>
    ''' The single line path, tab, target becomes the whole of the host's _redirects.txt. A second
    ''' call for the same host therefore replaces the first, so tests needing several redirects on
    ''' one host write the file with WritePage.
    ''' </summary>
    Private Shared Sub WriteRedirect(ByVal sHost As String, ByVal sPath As String, ByVal sTarget As String)
        WritePage(sHost & "/_redirects.txt", sPath & vbTab & sTarget & vbLf)
    End Sub

    ''' <summary>
    ''' Writes one line per argument in sFolder and returns the full path. Several jobs put their
    ''' outputs beside this input, named from it.
    ''' </summary>
    Private Function s_InputFile(ByVal sName As String, ByVal ParamArray sLines() As String) As String
        Dim sFile As String = Path.Combine(sFolder, sName)
        File.WriteAllLines(sFile, sLines)
        Return sFile
    End Function

    <Fact>
    Public Sub SavesThePagesOfALongResultsFileFollowingOneRedirect()
        WritePage("pages.example/links.html", "<html><head><title>Links</title></head><body><a href=""http://pages.example/b.html"">b</a></body></html>")
        WritePage("pages.example/new.html", "<html><head><title>Moved here</title></head></html>")
        WriteRedirect("pages.example", "/old.html", "http://pages.example/new.html")
        Dim sLong As String = s_InputFile("long.txt", "http://pages.example/links.html" & vbTab & "snippet" & vbTab & "q", "http://pages.example/old.html" & vbTab & "s" & vbTab & "q", "http://pages.example/gone.html" & vbTab & "s" & vbTab & "q")
        FileDownload.DownloadHTMLFromLongResultsFile(sLong, 0, sFolder, New Search, False)
        Assert.Contains("pages.example/b.html", File.ReadAllText(Path.Combine(sFolder, "1.htm")))
        Assert.Contains("Moved here", File.ReadAllText(Path.Combine(sFolder, "2.htm")))
        Assert.False(File.Exists(Path.Combine(sFolder, "3.htm")))
        Dim sLog() As String = File.ReadAllLines(Path.Combine(sFolder, "long_log.txt"))
        Assert.Equal("1" & vbTab & "http://pages.example/links.html" & vbTab & "Links", sLog(0))
        ' A followed redirect is logged under the URL as given, with its target in brackets before
        ' the title of the page reached.
        Assert.Equal("2" & vbTab & "http://pages.example/old.html" & vbTab & "[Redirected to http://pages.example/new.html] Moved here", sLog(1))
        Assert.Equal("3" & vbTab & "http://pages.example/gone.html" & vbTab & "No page found to download", sLog(2))
    End Sub

    <Fact>
    Public Sub DownloadsTheFilesOfAUrlListInThreads()
        WritePage("files.example/a.pdf", "%PDF-1.4 a")
        WritePage("files.example/b.pdf", "%PDF-1.4 b")
        ' The blank line is not numbered, so b.pdf, on the third line, is expected as 2.pdf. Its
        ' trailing title column and https scheme are served from the same host folder.
        Dim sList As String = s_InputFile("urls.txt", "http://files.example/a.pdf", "", "https://files.example/b.pdf" & vbTab & "title")
        ' Runs 2 threads, and outputs are named by position with the .pdf extension passed here.
        FileDownload.DownloadBinaryURLsFromLongResultsFileMultiThreading(sList, sFolder, 2, ".pdf", True, New Search)
        Assert.Equal("%PDF-1.4 a", File.ReadAllText(Path.Combine(sFolder, "1.pdf")))
        Assert.Equal("%PDF-1.4 b", File.ReadAllText(Path.Combine(sFolder, "2.pdf")))
    End Sub

    <Fact>
    Public Sub DownloadsOnlyTheFilesThatAnEarlierDownloadMissed()
        WritePage("files.example/c.pdf", "%PDF-1.4 c")
        ' An existing 1.pdf must be left alone even though its URL works; the kept text proves it
        ' was not downloaded again.
        File.WriteAllText(Path.Combine(sFolder, "1.pdf"), "kept")
        ' Each line is number, tab, URL, and the number names the output file.
        Dim sIndex As String = s_InputFile("index.txt", "1" & vbTab & "http://files.example/c.pdf", "2" & vbTab & "http://files.example/c.pdf", "3" & vbTab & "http://files.example/none.pdf")
        FileDownload.DownloadBinaryFromLongResultsOrUrlListFileUpdate("pdf", 0, sFolder, sIndex, New Search)
        ' The missing none.pdf is reported in a message box, which dlg closes and records; no
        ' 3.pdf is made.
        Assert.Contains(dlg.Messages, Function(s) s.Contains("none.pdf"))
        Assert.Equal("kept", File.ReadAllText(Path.Combine(sFolder, "1.pdf")))
        Assert.Equal("%PDF-1.4 c", File.ReadAllText(Path.Combine(sFolder, "2.pdf")))
        Assert.False(File.Exists(Path.Combine(sFolder, "3.pdf")))
    End Sub

    <Fact>
    Public Sub FollowsRedirectsToTheirEndAndReportsMissingPages()
        WritePage("short.example/end.html", "<html>end</html>")
        ' Written whole because this host needs two redirects. x goes to an absolute https URL,
        ' then y goes with status 302 to a host-relative path, so x takes two hops to end.html.
        WritePage("short.example/_redirects.txt", "/x" & vbTab & "https://short.example/y" & vbLf & "/y" & vbTab & "/end.html" & vbTab & "302" & vbLf)
        Dim sIn As String = s_InputFile("short.txt", "URL" & vbTab & "Name", "https://short.example/x" & vbTab & "a", "https://short.example/end.html" & vbTab & "b", "https://short.example/lost" & vbTab & "c")
        Dim sOut As String = Path.Combine(sFolder, "out.txt")
        ' Only x counts as redirected. end.html, which leads nowhere else, and lost, which has no
        ' page, both count as not redirected, giving 1 and 2.
        Assert.Equal("1 URLs redirected and 2 not redirected", FileDownload.s_GetRedirectedURLs(sIn, 0, 5, sOut, New Search))
        ' The output is the input with a RedirectedURL column put first, header included. A page
        ' not found gives "404 " and its URL in that column.
        Assert.Equal({"RedirectedURL" & vbTab & "URL" & vbTab & "Name",
                      "https://short.example/end.html" & vbTab & "https://short.example/x" & vbTab & "a",
                      "https://short.example/end.html" & vbTab & "https://short.example/end.html" & vbTab & "b",
                      "404 https://short.example/lost" & vbTab & "https://short.example/lost" & vbTab & "c"}, File.ReadAllLines(sOut))
    End Sub

    <Fact>
    Public Sub FollowsATemporaryRedirect()
        WritePage("temp.example/t/end.html", "<html>end</html>")
        ' Exercises a temporary 307 redirect to a host-relative path.
        WritePage("temp.example/_redirects.txt", "/t/x" & vbTab & "/t/end.html" & vbTab & "307" & vbLf)
        Dim sOut As String = Path.Combine(sFolder, "out307.txt")
        Assert.Equal("1 URLs redirected and 0 not redirected", FileDownload.s_GetRedirectedURLs(s_InputFile("t.txt", "URL", "http://temp.example/t/x"), 0, 5, sOut, New Search))
        Assert.Equal("http://temp.example/t/end.html" & vbTab & "http://temp.example/t/x", File.ReadAllLines(sOut)(1))
    End Sub

    <Fact>
    Public Sub ExpandsAShortUrlByItsRedirectsOrThroughEachService()
        ' Two hops on two hosts: sho.rt leads to long.example with a query string, then a
        ' host-relative redirect leads to /final.html.
        WriteRedirect("sho.rt", "/abc", "http://long.example/page?x=1")
        WriteRedirect("long.example", "/page?x=1", "/final.html")
        WritePage("long.example/final.html", "<html>final</html>")
        ' Each of the services 0 to 3 must reach the same final URL; only the s parameter differs
        ' between the calls.
        For iService As Integer = 0 To 3
            Assert.Equal("http://long.example/final.html", FileDownload.s_ConvertShortURL("http://sho.rt/abc?s=" & iService, 0, iService, New Search))
        Next
        ' The services turn the header check off for the rest of the session.
        httpClass.bgCheckHeaderBeforeDownloading = True
    End Sub

    <Fact>
    Public Sub DownloadsAnMdpiPeerReviewReportThroughDoiOrg()
        ' doi.org sends the DOI to the article page, and the expected report URL is that page plus
        ' /review_report.
        WriteRedirect("doi.org", "/10.3390/test1", "https://www.mdpi.com/2073-4409/1/1")
        WritePage("www.mdpi.com/2073-4409/1/1/index.html", "<html>article</html>")
        WritePage("www.mdpi.com/2073-4409/1/1/review_report", "<html>Report of reviewer 1</html>")
        Dim sDois As String = s_InputFile("dois.txt", "10.3390/test1")
        ' Returns the number of reports downloaded, 1 for the one DOI.
        Assert.Equal(1, FileDownload.i_PeerReviewReportsDownloadFromPublonsOrJournal(sDois, 0, False, True, sFolder, New Search))
        Dim sIndex() As String = File.ReadAllLines(Path.Combine(sFolder, "dois_index_full.txt"))
        Assert.EndsWith(vbTab & "10.3390/test1" & vbTab & "MDPI" & vbTab & "https://www.mdpi.com/2073-4409/1/1/review_report", sIndex(1))
        Assert.Equal("<html>Report of reviewer 1</html>", File.ReadAllText(sIndex(1).Split(ControlChars.Tab)(0)))
    End Sub

    <Fact>
    Public Sub SplitsDoisByPublisher()
        ' The last DOI, "10.1", has no part after a slash and appears in none of the three outputs
        ' checked.
        Dim sDois As String = s_InputFile("d.txt", "10.1186/s1", "10.1038/n1", "10.9999/z", "10.1")
        FileDownload.DoiSplitArticlesByPublisher(sDois)
        ' Outputs sit beside the input, named by its base name plus the publisher: d.txt gives
        ' dBmc.txt, dNature.txt and dOthers.txt.
        Assert.Equal({"10.1186/s1"}, File.ReadAllLines(Path.Combine(sFolder, "dBmc.txt")))
        Assert.Equal({"10.1038/n1"}, File.ReadAllLines(Path.Combine(sFolder, "dNature.txt")))
        Assert.Equal({"10.9999/z"}, File.ReadAllLines(Path.Combine(sFolder, "dOthers.txt")))
    End Sub

    <Fact>
    Public Sub DownloadsSciPostPdfsNamedByTheirIds()
        WritePage("scipost.org/SciPostPhys.1.1.001/pdf", "%PDF-1.4 scipost")
        ' The File column gives the output name: "d\123.html" becomes 123.pdf in a PdfOrTex folder
        ' beside the input.
        s_InputFile("ids.txt", "File" & vbTab & "URL", "d\123.html" & vbTab & "https://scipost.org/SciPostPhys.1.1.001/pdf")
        ' The job finds the folder of its input by the last backslash, as paths are written on Windows.
        FileDownload.DownloadSciPostAndArXivPages(sFolder & "\ids.txt", 0, 1, New Search)
        Assert.Equal("%PDF-1.4 scipost", File.ReadAllText(Path.Combine(sFolder, "PdfOrTex", "123.pdf")))
    End Sub

    <Fact>
    Public Sub ExtractsTheRecordsOfEveryPageOfAGovUkSearch()
        ' Only page 1 holds an li of class next. The expected output has the records of both pages
        ' and nothing more, so the job must go on to page=2 and stop there.
        WritePage("www.gov.uk/search?q=flu&page=1", "<h3>Copy and paste this URL in to your feed reader</h3><ul>" &
            "<li class=""document-row""><a href=""/guidance/flu"" data-t='{}'>Flu advice</a><time datetime=""2021-01-05"">5 Jan</time>" &
            "<abbr title=""Department of Health"">DH</abbr><li class=""display-type"">Guidance</li></li></ul><li class=""next"">")
        WritePage("www.gov.uk/search?q=flu&page=2", "<h3>Copy and paste this URL in to your feed reader</h3><ul>" &
            "<li class=""document-row""><a href=""/news/jab"" data-t='{}'>Jabs</a><time datetime=""2021-02-01"">1 Feb</time></li></ul>")
        Dim sIn As String = s_InputFile("govuk.txt", "https://www.gov.uk/search?q=flu")
        Dim sOut As String = Path.Combine(sFolder, "records.txt")
        FileDownload.GovUkExtractRecords(sIn, True, sOut, New Search)
        Assert.Equal({"Label" & vbTab & "Title" & vbTab & "URL" & vbTab & "Date" & vbTab & "Department" & vbTab & "DocType" & vbTab & "Collection",
                      "flu" & vbTab & "Flu advice" & vbTab & "https://www.gov.uk/guidance/flu" & vbTab & "2021-01-05" & vbTab & "Department of Health" & vbTab & "Guidance" & vbTab,
                      "flu" & vbTab & "Jabs" & vbTab & "https://www.gov.uk/news/jab" & vbTab & "2021-02-01" & vbTab & vbTab & vbTab}, File.ReadAllLines(sOut))
    End Sub

    <Fact>
    Public Sub CreatesTheEmptyFilesOfTheUnitsOfAssessment()
        Dim sDir As String = Path.Combine(sFolder, "uoa")
        FileDownload.CreateBlankUoaFiles(sDir)
        ' Expects 34 files, 34.txt among them, with no content.
        Assert.Equal(34, Directory.GetFiles(sDir).Length)
        Assert.Equal(0, New FileInfo(Path.Combine(sDir, "34.txt")).Length)
    End Sub

    <Fact>
    Public Sub CrawlsOnlyTheLinksThatContainThePattern()
        WritePage("crawl.example/index.html", "<a href=""http://crawl.example/a.html"">a</a> <a href=""http://elsewhere.example/b.html"">b</a>")
        WritePage("crawl.example/a.html", "<p>page a <a href=""http://crawl.example/index.html"">home</a></p>")
        ' The second argument is the text a link must contain to be followed.
        WebCrawl.CrawlWebSite("http://crawl.example/index.html", "crawl.example", sFolder, False)
        ' Pages are numbered in the order fetched: the start page is 1.html and a.html is 2.html.
        ' The elsewhere.example link stays in 1.html's text but is not followed, and the link back
        ' to index.html makes no 3.html.
        Assert.Contains("page a", File.ReadAllText(Path.Combine(sFolder, "2.html")))
        Assert.Contains("elsewhere", File.ReadAllText(Path.Combine(sFolder, "1.html")))
        Assert.False(File.Exists(Path.Combine(sFolder, "3.html")))
    End Sub

End Class
