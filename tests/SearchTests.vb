' Drives the classic Search form, the wizard and the Gigablast client end to end against HTML
' pages that each test writes under the folder named by PELNEREL_WEB_ROOT, then asserts on the
' results and report files the runs write. The engine is chosen through shared static key fields
' and menu ticks, so each run sets every key it depends on instead of relying on what an earlier
' test left. RunQueries is the common path through the classic interface. RunLinkImpactReport
' splits its work between this process and a child test process, because that report ends the
' process it runs in. Each test instance gets its own temporary folder, which keeps its query,
' results and report files apart from other tests.
Imports System.Reflection
Imports PelneRel

''' <summary>
''' The search runs of the classic interface through each engine's stand-in, the wizard's Web Impact
''' and Link Impact reports, and the report's pages. Pages and queries use made-up words, so the
''' pages that other tests put on the stand-in web do not match.
''' </summary>
Public Class SearchTests

    ''' <summary>
    ''' xUnit makes a new class instance for each test, so each test gets a new folder here; the
    ''' GUID in "N" format (32 hex digits, no hyphens) keeps names from clashing between runs.
    ''' </summary>
    Private ReadOnly sTemp As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "searchtests" & Guid.NewGuid().ToString("N"))).FullName

    ''' <summary>
    ''' The first segment of sUrlPath lands as a folder under the web root and becomes the host of
    ''' the page's URL, which is why the expected URLs in the assertions begin with that segment.
    ''' Title and body are inserted unescaped, so markup in sBody stays live; RunLinkImpactReport
    ''' relies on that for its anchor.
    ''' </summary>
    Private Shared Sub WritePage(ByVal sUrlPath As String, ByVal sTitle As String, ByVal sBody As String)
        Dim sFile As String = Path.Combine(Environment.GetEnvironmentVariable("PELNEREL_WEB_ROOT"), sUrlPath)
        ' CreateDirectory makes any missing parent folders and does nothing if they already exist,
        ' so several tests can write pages under the same host.
        Directory.CreateDirectory(Path.GetDirectoryName(sFile))
        File.WriteAllText(sFile, "<html><head><title>" & sTitle & "</title></head><body>" & sBody & "</body></html>")
    End Sub

    ''' <summary>
    ''' Makes a fresh classic interface with only the given engine chosen and runs the query lines
    ''' through it; returns the long and short results files' lines.
    ''' </summary>
    Private Function RunQueries(ByVal sEngine As String, ByVal ParamArray sQueries() As String) As String()()
        Dim frmSearch As New Search
        ' The three key fields are shared statics, so each run sets all three: the chosen engine's
        ' key gets a value and the others are emptied, and no key left by an earlier test carries
        ' over.
        BingCognitiveServices.sgWindowsCognitiveServicesServiceAccountKey = If(sEngine = "BingV7", "bing-v7-key", "")
        BingSearch.sgWindowsAzureAccountKey = If(sEngine = "Azure", "azure-key", "")
        GoogleCustomSearch.sgGoogleCustomSearchAPIKey = If(sEngine = "Google", "google-key", "")
        GoogleCustomSearch.sgGoogleCustomSearchEngineID = "engine-id"
        ' Google and Gigablast are also chosen through menu ticks on this new form. Runs for Bing
        ' v7 and Azure leave both unticked.
        frmSearch.mnuGoogleCustomSearchAPI.Checked = (sEngine = "Google")
        frmSearch.mnuGigablast.Checked = (sEngine = "Gigablast")
        ' The engine's name goes into the file name so that runs of different engines in one
        ' folder do not overwrite each other's query file. Each array element becomes one line,
        ' holding a query that may be followed by a tab and a label.
        Dim sQueryFile As String = Path.Combine(sTemp, sEngine & " queries.txt")
        File.WriteAllLines(sQueryFile, sQueries)
        Dim sLong As String = Nothing, sShort As String = Nothing
        ' sLong and sShort come back ByRef, holding the paths of the long and short results files
        ' that the run wrote.
        frmSearch.RunAutomaticSearchesFromFile(sQueryFile, sLong, sShort)
        frmSearch.Close()
        ' Element 0 holds the long results lines and element 1 the short results lines, and the
        ' tests index them in that order.
        Return {File.ReadAllLines(sLong), File.ReadAllLines(sShort)}
    End Function

    <Fact>
    Public Sub BingV7RunMatchesPhrasesAndLeavesOutExcludedSites()
        WritePage("www.qbv-home.example/index.html", "Home of the glimmerwick trust", "The glimmerwick trust.")
        WritePage("blog.qbv-other.example/post.html", "A visit", "We met the glimmerwick trust today.")
        WritePage("news.qbv-third.example/item.html", "Trust news", "A trust of glimmerwick fans.")
        ' Three cases are covered. The home page has the phrase but sits on the excluded site, and
        ' the news page has both words but not as a phrase, so only the blog post should match.
        ' The label after the tab shows up in neither results file, while the query text does.
        Dim sResults()() As String = RunQueries("BingV7", """glimmerwick trust"" -site:qbv-home.example" & vbTab & "label")
        Assert.Equal({"http://blog.qbv-other.example/post.html" & vbTab & "A visit" & vbTab & """glimmerwick trust"" -site:qbv-home.example" & vbTab & "We met the glimmerwick trust today."}, sResults(0))
        Assert.Equal({"1" & vbTab & """glimmerwick trust"" -site:qbv-home.example" & vbTab & "1"}, sResults(1))
    End Sub

    <Fact>
    Public Sub GoogleRunFetchesEveryPageOfResults()
        ' Thirteen pages with the same word are written, and the test expects all 13 in the long
        ' results and 13 in the short line, so any results page that goes unfetched would show up
        ' as a lower count.
        For i As Integer = 1 To 13
            WritePage("site" & i & ".qgg.example/p.html", "Page " & i, "snorkelplume number " & i)
        Next
        Dim sResults()() As String = RunQueries("Google", "snorkelplume")
        Assert.Equal(13, sResults(0).Length)
        Assert.Equal("13" & vbTab & "snorkelplume" & vbTab & "13", sResults(1)(0))
    End Sub

    <Fact>
    Public Sub AzureRunSearchesEachAlternativeOfALineIntoOneShortResult()
        WritePage("a.qaz.example/x.html", "First", "Only quillofrond here.")
        WritePage("b.qaz.example/y.html", "Second", "Only bramblequist here.")
        ' The pipe splits one line into alternatives that are searched separately, and each page
        ' matches just one of them. The two matches are added into a single short line of 2 that
        ' keeps the whole line as its query, while the long file gets one line per match.
        Dim sResults()() As String = RunQueries("Azure", "quillofrond|bramblequist")
        Assert.Equal(2, sResults(0).Length)
        Assert.Equal({"2" & vbTab & "quillofrond|bramblequist" & vbTab & "2"}, sResults(1))
    End Sub

    <Fact>
    Public Sub GigablastRunWritesResultsAndHitCounts()
        WritePage("www.qgb.example/index.html", "Gigablast page", "A page about wobbletrout.")
        Dim sResults()() As String = RunQueries("Gigablast", "wobbletrout")
        ' The page was written as index.html, but the expected long result gives its host's folder
        ' URL; after that come the title, the query and the body text as the snippet.
        Assert.Equal("http://www.qgb.example/" & vbTab & "Gigablast page" & vbTab & "wobbletrout" & vbTab & "A page about wobbletrout.", sResults(0)(0))
        Assert.Equal("1" & vbTab & "wobbletrout" & vbTab & "1", sResults(1)(0))
    End Sub

    <Fact>
    Public Sub GigablastGivesUpAPageThatKeepsFailingAfterThe412WarningIsDeclined()
        Dim sWeb As String = Environment.GetEnvironmentVariable("PELNEREL_WEB_ROOT")
        Directory.CreateDirectory(Path.Combine(sWeb, "gb412.example"))
        ' Each line of _redirects.txt holds a path, a target and a status, separated by tabs; this
        ' one gives the host a 412 answer for /search, as the loop's comment describes.
        File.WriteAllText(Path.Combine(sWeb, "gb412.example", "_redirects.txt"), "/search" & vbTab & "http://gb412.example/" & vbTab & "412" & vbLf)
        ' The root URL field is private and static, so reflection on the program's assembly
        ' reaches it. Its value is read first so that both the timer and the Finally block can put
        ' it back.
        Dim fiRoot As FieldInfo = GetType(Search).Assembly.GetType("PelneRel.Gigablast").GetField("sgGigablastRootURL", BindingFlags.Static Or BindingFlags.NonPublic)
        Dim sRealRoot As String = CStr(fiRoot.GetValue(Nothing))
        Dim frmSearch As New Search
        Gigablast.frmgWebBrowser = Nothing ' a window of its own, as a window left by another test may be closed
        Try
            Using dlg As New DialogAnswers
                dlg.Replies.Enqueue("No") ' do not report the 412 warning again
                ' A 412 host, then one with no such page (404): each keeps failing however often it is asked.
                For Each sRoot As String In {"http://gb412.example/search?q=", "http://gbnone.example/search?q="}
                    ' The timer's thread-pool callback sets bStuck, and it is read here after the
                    ' call returns; it shows whether the 20 s limit was reached before the call
                    ' ended.
                    Dim bStuck As Boolean = False
                    fiRoot.SetValue(Nothing, sRoot)
                    ' If the page is still being asked for after 20 s, the real engine is put back so the run ends.
                    Using tmrWatch As New System.Threading.Timer(Sub()
                                                                     bStuck = True
                                                                     fiRoot.SetValue(Nothing, sRealRoot)
                                                                 End Sub, Nothing, 20000, System.Threading.Timeout.Infinite)
                        ' The call fills these ByRef buffers. 100 and 2000 set the sizes used
                        ' here, and no assertion depends on them.
                        Dim iHits(100) As Integer, iPages As Integer, iTotal As Integer, iMade As Integer
                        Dim sURLs(2000) As String, iLeft(2000) As Integer, iRight(2000) As Integer, sTitles(2000) As String, sSnippets(2000) As String
                        ' The query matches no page, and 10 results are asked for. With a host
                        ' that keeps failing, the call has to return, leaving iTotal at 0.
                        Gigablast.GetMatchesForGigablastWebQuery("zqgiveup", 10, iHits, iPages, sURLs, iLeft, iRight, iTotal, sTitles, sSnippets, iMade, frmSearch)
                        Assert.False(bStuck, sRoot & " was asked for again and again")
                        Assert.Equal(0, iTotal)
                    End Using
                Next
                ' Exactly one message over both hosts mentions "precondition failed": the 412 host
                ' raises it once, the queued "No" stops it from being shown again, and the 404
                ' host adds no such message.
                Assert.Single(dlg.Messages, Function(s) s.Contains("precondition failed"))
            End Using
        Finally
            ' Restoring the root here as well as in the timer also covers a failed assertion. The
            ' shared browser window is closed and cleared so that the next Gigablast caller
            ' creates its own.
            fiRoot.SetValue(Nothing, sRealRoot)
            If Gigablast.frmgWebBrowser IsNot Nothing Then Gigablast.frmgWebBrowser.Close()
            Gigablast.frmgWebBrowser = Nothing
            frmSearch.Close()
        End Try
    End Sub

    <Fact>
    Public Sub TheReportIsMadeInItsOwnFolderAndDeletesNothingOfTheUsers()
        ' The report folder's name comes from the long results file by dropping ".txt" and adding
        ' " report", which is the path that sReport builds below.
        Dim sLong As String = Path.Combine(sTemp, "q. Bing long results.txt")
        File.WriteAllLines(sLong, {"http://a.rep.example/1.html" & vbTab & "One" & vbTab & "cats" & vbTab & "snippet",
                                   "http://b.rep.example/2.html" & vbTab & "Two" & vbTab & "cats" & vbTab & "snippet"})
        ' notes.txt is a file of the user's that has nothing to do with the report. It shares the
        ' report's parent folder, and the last assertion checks that both it and the input survive
        ' the report step.
        File.WriteAllText(Path.Combine(sTemp, "notes.txt"), "mine")
        Dim frmSearch As New Search
        ' No engine key is set in this test, so the report is expected to come from the lines of
        ' the long results file.
        frmSearch.PrintADMcountSummariesofURListorLongResultsFile(BingV5_SEARCH, True, sLong, True, True, False)
        Dim sReport As String = Path.Combine(sTemp, "q. Bing long results report")
        ' index.html must mention the query "cats", and urls1.htm must mention the first URL's
        ' host; overview.html only has to exist.
        Assert.Contains("cats", File.ReadAllText(Path.Combine(sReport, "index.html")))
        Assert.Contains("a.rep.example", File.ReadAllText(Path.Combine(sReport, "urls1.htm")))
        Assert.True(File.Exists(Path.Combine(sReport, "overview.html")))
        Assert.True(File.Exists(Path.Combine(sTemp, "notes.txt")) AndAlso File.Exists(sLong))
        frmSearch.Close()
    End Sub

    <Fact>
    Public Sub TheWizardsWebImpactReportSearchesAQueryFileAndReportsIt()
        WritePage("www.wire1.example/index.html", "Fenwhistle", "All about fenwhistle.")
        WritePage("www.wire2.example/index.html", "More fenwhistle", "Fenwhistle again.")
        Dim sQueryFile As String = Path.Combine(sTemp, "wire.txt")
        File.WriteAllLines(sQueryFile, {"fenwhistle"})
        ' Bing v7 is chosen by giving its key a value and emptying Google's key. The Azure key is
        ' left as earlier tests set it.
        BingCognitiveServices.sgWindowsCognitiveServicesServiceAccountKey = "bing-v7-key"
        GoogleCustomSearch.sgGoogleCustomSearchAPIKey = ""
        Dim frmSearch As New Search
        ' fgClassicInterfaceForm links the wizard to a classic form. The private AutomaticWIRE
        ' takes its query file from the open-file dialog's FileName, which is set here in place of
        ' a user's choice.
        Dim frmStart As New frmWizard With {.fgClassicInterfaceForm = frmSearch}
        frmStart.ofdOpenFile.FileName = sQueryFile
        ' Reflection reaches the private method, and Invoke with Nothing passes it no arguments.
        GetType(frmWizard).GetMethod("AutomaticWIRE", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(frmStart, Nothing)
        ' The output names come from the query file name: "wire.txt" gives "wire. Bing long
        ' results.txt" and a report folder of the same name plus " report", both in sTemp. Two
        ' lines mean that both pages were found.
        Assert.Equal(2, File.ReadAllLines(Path.Combine(sTemp, "wire. Bing long results.txt")).Length)
        Assert.Contains("fenwhistle", File.ReadAllText(Path.Combine(sTemp, "wire. Bing long results report", "index.html")))
        frmSearch.Close()
    End Sub

    <Fact>
    Public Sub UntickedGetAllSearchMatchesWritesNoPageCountsInTheWizardsRun()
        WritePage("www.wire3.example/index.html", "Pellowmarsh", "All about pellowmarsh.")
        Dim sQueryFile As String = Path.Combine(sTemp, "first.txt")
        File.WriteAllLines(sQueryFile, {"pellowmarsh"})
        ' A 32-character hexadecimal key passes the program's own registration. Registration sets
        ' the v7 key and, as KeysAreRegisteredOnlyInTheirFormats notes, also turns page counts on.
        Assert.True(BingCognitiveServices.b_RegisterCognitiveServicesKey("0123456789abcdef0123456789abcdef"))
        GoogleCustomSearch.sgGoogleCustomSearchAPIKey = ""
        Dim frmSearch As New Search
        ' The first click flips the menu tick for this run, and the second click after the run
        ' flips it back, so later tests see the shared setting unchanged.
        frmSearch.mnuGetAllSearchMatches.PerformClick()
        Dim frmStart As New frmWizard With {.fgClassicInterfaceForm = frmSearch}
        frmStart.ofdOpenFile.FileName = sQueryFile
        GetType(frmWizard).GetMethod("AutomaticWIRE", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(frmStart, Nothing)
        frmSearch.mnuGetAllSearchMatches.PerformClick()
        Assert.Single(File.ReadAllLines(Path.Combine(sTemp, "first. Bing long results.txt")))
        ' With the tick flipped, no page counts file is written, even though the key registered
        ' above turns page counts on.
        Assert.False(File.Exists(Path.Combine(sTemp, "first. Bing page counts.txt")))
        frmSearch.Close()
    End Sub

    <Fact>
    Public Sub TheWizardOpensTheSearchOptionsBeforeItSearches()
        Dim frmStart As New frmWizard With {.fgClassicInterfaceForm = New Search}
        ' With the advanced options box ticked, ProcessData opens the search options before it
        ' searches. The queued text "321" answers that prompt and ends up in igBingMaxSearches.
        frmStart.chkShowProfessionalAdvancedOptions.Checked = True
        Using dlg As New DialogAnswers
            dlg.Texts.Enqueue("321")
            GetType(frmWizard).GetMethod("ProcessData", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(frmStart, Nothing)
            Assert.Equal(321, BingSearch.igBingMaxSearches)
            ' The shared limit is put back to 500000 so that later tests are not capped at 321
            ' searches.
            BingSearch.igBingMaxSearches = 500000
            ' ToList copies OpenForms before the loop, because closing a form while enumerating
            ' the live collection would change that collection mid-enumeration.
            For Each frmOpened As frmWizard In System.Windows.Forms.Application.OpenForms.OfType(Of frmWizard)().ToList()
                frmOpened.Close()
            Next
        End Using
        frmStart.fgClassicInterfaceForm.Close()
    End Sub

    ' The Link Impact Report ends the program when done (End), so each variant runs in a child test
    ' process and the parent checks what it wrote.
    Private Const CHILD_VARIABLE As String = "PELNEREL_SEARCHTESTS_CHILD"

    ''' <summary>
    ''' In the test run: writes the pages and the site list, reruns this test in a child process, and
    ''' returns the folder. In the child: runs the wizard's Link Impact Report with the given option
    ''' on that folder's site list, which ends the process.
    ''' </summary>
    Private Function RunLinkImpactReport(ByVal sTest As String, ByVal sOption As String) As String
        ' The environment variable is both the mode switch and the shared folder. It is absent in
        ' the test run, and in the child it holds the parent's sTemp, so both processes use one
        ' folder even though each has its own class instance.
        Dim sChildFolder As String = Environment.GetEnvironmentVariable(CHILD_VARIABLE)
        If sChildFolder Is Nothing Then
            ' One page links to the home site, and another only names the institute; each of the
            ' three option tests below expects a different subset of these pages.
            WritePage("www.lire-home.example/index.html", "Quorvane Institute", "The Quorvane Institute.")
            WritePage("blog.lire-linker.example/index.html", "Linked", "The Quorvane Institute at <a href=""http://www.lire-home.example/"">www.lire-home.example</a>.")
            WritePage("news.lire-mention.example/b.html", "Mentioned", "The Quorvane Institute is somewhere.")
            ' Each line of the site list holds a name, a tab and the site's home URL.
            File.WriteAllLines(Path.Combine(sTemp, "sites.txt"), {"Quorvane Institute" & vbTab & "http://www.lire-home.example/"})
            Dim pChild As New Process
            ' The child runs the same runner that started this process (the first command-line
            ' argument) under mono. The runner is given this assembly, limited to one test by
            ' -method, with -noshadow so that the assembly is loaded from where it is.
            pChild.StartInfo.FileName = "mono"
            ' CodeBase is a file URI, and Uri.LocalPath turns it into a file system path.
            pChild.StartInfo.Arguments = """" & Environment.GetCommandLineArgs()(0) & """ """ & New Uri(GetType(SearchTests).Assembly.CodeBase).LocalPath & """ -noshadow -method """ & GetType(SearchTests).FullName & "." & sTest & """"
            ' UseShellExecute must be False for StartInfo.EnvironmentVariables to reach the child
            ' process.
            pChild.StartInfo.UseShellExecute = False
            pChild.StartInfo.EnvironmentVariables(CHILD_VARIABLE) = sTemp
            pChild.Start()
            ' The wait is capped at 240 s and the exit code is not checked. The child never
            ' reaches the calling test's assertions, so the parent checks the files the child
            ' wrote.
            Assert.True(pChild.WaitForExit(240000))
            Return sTemp
        End If
        ' Statics set in the parent do not carry over into a new process, so the key is set again
        ' here, and Bing v7 is the only engine configured.
        BingCognitiveServices.sgWindowsCognitiveServicesServiceAccountKey = "bing-v7-key"
        Dim frmStart As New frmWizard With {.fgClassicInterfaceForm = New Search}
        frmStart.ofdOpenFile.FileName = Path.Combine(sChildFolder, "sites.txt")
        ' optCreateLIRE selects the Link Impact report, and exactly one of the three search
        ' options below is ticked, depending on sOption.
        frmStart.optCreateLIRE.Checked = True
        frmStart.optURLCitationSearches.Checked = (sOption = "URL")
        frmStart.optTitleMentionSearches.Checked = (sOption = "Title")
        frmStart.optLinkedTitleMentionSearches.Checked = (sOption = "Linked")
        GetType(frmWizard).GetMethod("AutomaticLIRE", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(frmStart, Nothing)
        ' This line runs only if AutomaticLIRE returns instead of ending the process; the empty
        ' string tells the calling test to exit without asserting.
        Return ""
    End Function

    <Fact>
    Public Sub LinkImpactReportOfURLCitationsLeavesOutTheSitesOwnPages()
        Dim sFolder As String = RunLinkImpactReport(NameOf(LinkImpactReportOfURLCitationsLeavesOutTheSitesOwnPages), "URL")
        ' An empty folder means this is the child's run, so the test has nothing to check.
        If sFolder = "" Then Exit Sub
        ' The output names add the search kind to the site list's name: " URLciteSch." for URL
        ' citations here, and " titleSch." for the title mention variants below.
        Dim sLong As String = File.ReadAllText(Path.Combine(sFolder, "sites URLciteSch. Bing long results.txt"))
        Assert.Contains("blog.lire-linker.example", sLong)
        ' Searching for the home URL followed by a tab rules out the site's own page as a URL
        ' field. The linker page still passes, even though its text names the same host.
        Assert.DoesNotContain("www.lire-home.example/" & vbTab, sLong)
        Assert.True(File.Exists(Path.Combine(sFolder, "sites URLciteSch. Bing long resultsOrig.txt")))
        Assert.True(File.Exists(Path.Combine(sFolder, "sites URLciteSch. Bing long results report", "index.html")))
    End Sub

    <Fact>
    Public Sub LinkImpactReportOfTitleMentionsFindsEveryMention()
        Dim sFolder As String = RunLinkImpactReport(NameOf(LinkImpactReportOfTitleMentionsFindsEveryMention), "Title")
        If sFolder = "" Then Exit Sub
        Dim sLong As String = File.ReadAllText(Path.Combine(sFolder, "sites titleSch. Bing long results.txt"))
        ' The linker page was written as index.html, so it is expected under its host's folder
        ' URL, followed by a tab.
        Assert.Contains("http://blog.lire-linker.example/" & vbTab, sLong)
        Assert.Contains("news.lire-mention.example/b.html", sLong)
        Assert.True(File.Exists(Path.Combine(sFolder, "sites titleSch. Bing long results report", "index.html")))
    End Sub

    <Fact>
    Public Sub LinkImpactReportOfLinkedTitleMentionsKeepsOnlyPagesLinkingToTheSite()
        Dim sFolder As String = RunLinkImpactReport(NameOf(LinkImpactReportOfLinkedTitleMentionsKeepsOnlyPagesLinkingToTheSite), "Linked")
        If sFolder = "" Then Exit Sub
        ' Filtering for linked titles writes a separate "_linked" results file and its own report
        ' folder. The page that names the institute without linking to it must be absent from that
        ' file.
        Dim sLinked As String = File.ReadAllText(Path.Combine(sFolder, "sites titleSch. Bing long results_linked.txt"))
        Assert.Contains("http://blog.lire-linker.example/" & vbTab, sLinked) ' a home page
        Assert.DoesNotContain("news.lire-mention.example", sLinked)
        Assert.True(File.Exists(Path.Combine(sFolder, "sites titleSch. Bing long results_linked report", "index.html")))
    End Sub

End Class
