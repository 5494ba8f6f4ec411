' Runs the WoSandScopus jobs against real files and checks what they write. Each test builds
' tab-separated input with W under its own temp folder, calls one job directly or through a Search
' menu item, and reads the result back with R to compare whole lines or key cells. Jobs that would
' go to the web read answers that WriteStore places under the folder named by PELNEREL_WEB_ROOT,
' so those tests need that variable set first. Column arguments do not follow one convention: some
' jobs count columns from 1 and others from 0, as each test's data shows.
Imports PelneRel

''' <summary>
''' The Web of Science, Scopus and PubMed jobs of WoSandScopus: each test writes its input
''' in a temp folder (and the web jobs' data stores under PELNEREL_WEB_ROOT/&lt;host&gt;/) and runs the
''' job's Sub with a real Search form.
''' </summary>
Public Class WoSandScopusATests
    Implements IDisposable

    ''' <summary>
    ''' xUnit creates a new instance of the class for each test, so each test gets a folder of its
    ''' own: "wa" plus a Guid in "N" format (32 hex digits, no hyphens), created when the field is
    ''' initialised. Every input and output of one test lives here. Files written by WriteStore are
    ''' not in this folder, so tests that use the same store file can see each other's data.
    ''' </summary>
    Private ReadOnly sFolder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "wa" & Guid.NewGuid.ToString("N"))).FullName
    ''' <summary>
    ''' The menu tests fill its FileNames, Replies and Texts queues before clicking a menu item, and
    ''' read its Messages afterwards. The instance belongs to one test and is disposed with it.
    ''' </summary>
    Private ReadOnly dlg As New DialogAnswers
    ''' <summary>
    ''' The cell separator of every table built and checked below; expected rows are assembled from
    ''' it cell by cell, so one missing or extra T changes the column count.
    ''' </summary>
    Private ReadOnly T As String = vbTab

    ''' <summary>
    ''' xUnit calls this after each test. Only the dialog answers are disposed; the temp folder and
    ''' its files stay on disk.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        dlg.Dispose()
    End Sub

    ''' <summary>
    ''' Writes the lines under the test folder and returns the path in the form a job receives. The
    ''' parent folder is created first, so names such as "c/s.txt" or "a/2010 in 2019/Scopus/…" can
    ''' build the trees that the folder-wide jobs walk. ParamArray also accepts a ready array, which
    ''' is how the generated tables are passed. Several tests ignore the return value and only need
    ''' the file on disk.
    ''' </summary>
    Private Function W(ByVal sName As String, ByVal ParamArray sLines() As String) As String
        Dim sFile As String = Path.Combine(sFolder, sName)
        Directory.CreateDirectory(Path.GetDirectoryName(sFile))
        File.WriteAllLines(sFile, sLines)
        Return P(sName)
    End Function

    ''' <summary>The path as the menu's dialogs hand it on: with backslashes (MONO_IOMAP maps them).</summary>
    Private Function P(ByVal sName As String) As String
        ' Path.Combine leaves the "/" inside names such as "c/s.txt" as it is, so the replace
        ' rewrites the whole path, subfolders included. W, R and the expected outputs all go
        ' through this function, so a job that echoes its input path (for example as the first
        ' cell of a row) can be compared exactly.
        Return Path.Combine(sFolder, sName).Replace("/", "\")
    End Function

    Private Function R(ByVal sName As String) As String()
        ' Reads through the same backslashed path the job was given. When a job writes under a
        ' different name than the test expects, the test fails here with a missing-file error
        ' rather than at an assert.
        Return File.ReadAllLines(P(sName))
    End Function

    Private Shared Sub WriteStore(ByVal sHostAndFile As String, ByVal ParamArray sLines() As String)
        ' The root is read at every call. When PELNEREL_WEB_ROOT is unset, GetEnvironmentVariable
        ' returns Nothing and Path.Combine throws. sHostAndFile starts with a host, for example
        ' "api.crossref.org/works.tsv". Writing the same host file again replaces its content,
        ' which is why later tests choose IDs that earlier ones did not use.
        Dim sFile As String = Path.Combine(Environment.GetEnvironmentVariable("PELNEREL_WEB_ROOT"), sHostAndFile)
        Directory.CreateDirectory(Path.GetDirectoryName(sFile))
        File.WriteAllLines(sFile, sLines)
    End Sub

    <Fact>
    Public Sub UncitedArticlesRemovedAndRowsWithoutTheColumnDropped()
        ' The table has a title column and a citation column. Row B has 0 citations and row C has
        ' no second cell at all; the expected file keeps only the header and A, so a short row is
        ' dropped rather than causing an error.
        WoSandScopus.RemoveScopusUncited(W("s.txt", "Title" & T & "Cited", "A" & T & "3", "B" & T & "0", "C"), 2, 1, P("o.txt"))
        Assert.Equal({"Title" & T & "Cited", "A" & T & "3"}, R("o.txt"))
    End Sub

    <Fact>
    Public Sub DoiAndPubMedDuplicatesRemoved()
        ' DOI and PMID are the second and third columns, passed as 2 and 3. Row c has no DOI and
        ' repeats a's PMID 1234567, so it is dropped. Row d has neither ID and moves to a second
        ' file, named after the output with "_noInfo" added and starting with the header. Row e
        ' has a new PMID and is kept.
        WoSandScopus.FilterOutDOIandPubmedDuplicatesFromScopus(W("s.txt", "T" & T & "DOI" & T & "PMID", "a" & T & "10.1000/xyz1" & T & "1234567", "c" & T & "" & T & "1234567", "d" & T & "" & T & "", "e" & T & "" & T & "3456789"), 2, 3, P("o.txt"))
        Assert.Equal({"a" & T & "10.1000/xyz1" & T & "1234567", "e" & T & "" & T & "3456789"}, R("o.txt"))
        Assert.Equal({"T" & T & "DOI" & T & "PMID", "d" & T & "" & T & ""}, R("o_noInfo.txt"))
    End Sub

    <Fact>
    Public Sub JournalAbbreviationTableFromTheNlmList()
        ' The list is made of JournalTitle and MedAbbr line pairs separated by a dashed line. The
        ' pair whose abbreviation equals its title ("Same") is absent from the expected table, so
        ' only J Tests is listed, under a fixed two-column header.
        WoSandScopus.PmcMakeJournalAbbreviationLookupTable(W("j.txt", "JournalTitle: Journal of Tests", "MedAbbr: J Tests", "--------", "JournalTitle: Same", "MedAbbr: Same"), P("o.txt"))
        Assert.Equal({"Abbreviation" & T & "Full name", "J Tests" & T & "Journal of Tests"}, R("o.txt"))
    End Sub

    <Fact>
    Public Sub CrossrefDatesOfEachDoiFromTheStandInAndATabForAnUnknownDoi()
        ' Each store line is a DOI followed by two dates.
        WriteStore("api.crossref.org/works.tsv", "10.1000/a1" & T & "2015-3-2" & T & "2016-1-5")
        WoSandScopus.CrossrefGetDoiInfo(W("d.txt", "Title" & T & "DOI", "A" & T & "10.1000/a1", "B" & T & "10.1000/none"), 1, P("o.txt"), New Search)
        Dim sOut() As String = R("o.txt")
        ' Two date columns are placed before all of the input's columns, not after them.
        Assert.Equal("OnlineDate" & T & "PrintDate" & T & "Title" & T & "DOI", sOut(0))
        ' Only the years are checked, so the date format the job writes is not fixed by this test.
        Assert.Contains("2015", sOut(1).Split(ChrW(9))(0))
        Assert.Contains("2016", sOut(1).Split(ChrW(9))(1))
        ' The unknown DOI still produces a row that ends with the original cells, and its first
        ' date cell contains no year.
        Assert.EndsWith(T & "B" & T & "10.1000/none", sOut(2))
        Assert.DoesNotContain("20", sOut(2).Split(ChrW(9))(0))
    End Sub

    <Fact>
    Public Sub PubMedXmlOfEachArticleSavedByIdOrDoi()
        ' Two PubMed records plus a DOI-to-PMID table whose one row maps 10.1000/pm456 to 456.
        WriteStore("eutils.ncbi.nlm.nih.gov/pubmed/123.xml", "<PubmedArticle><PMID>123</PMID></PubmedArticle>")
        WriteStore("eutils.ncbi.nlm.nih.gov/pubmed/456.xml", "<PubmedArticle><PMID>456</PMID></PubmedArticle>")
        WriteStore("eutils.ncbi.nlm.nih.gov/pubmed/doi.tsv", "10.1000/pm456" & T & "456")
        ' DOI and PMID sit at positions 1 and 2 counted from 0. Row A has only a PMID and row B
        ' only a DOI, so one PMID lookup and one DOI lookup are exercised. The folder argument is
        ' where the job saves the XML.
        WoSandScopus.PubMedGetArticleXml(W("a.txt", "Title" & T & "DOI" & T & "PMID", "A" & T & T & "123", "B" & T & "10.1000/pm456" & T), "pubmed", 1, 2, "me@example.org", sFolder, New Search)
        Assert.Contains("<PMID>123</PMID>", File.ReadAllText(P("123.xml")))
        ' B's file is named after its DOI with the "/" replaced by "_", because "/" cannot appear
        ' in a file name. A's file is named by its PMID.
        Assert.Contains("<PMID>456</PMID>", File.ReadAllText(P("10.1000_pm456.xml")))
    End Sub

    <Fact>
    Public Sub RisRecordsBecomeTabRows()
        ' Two RIS records, each from TY to "ER  - "; the second has no author or year.
        WoSandScopus.ConvertRisToTabDelimited(W("r.ris", "TY  - JOUR", "AU  - Smith, J", "T1  - A title", "PY  - 2010", "ER  - ", "TY  - JOUR", "T1  - Second", "ER  - "), P("o.txt"))
        Dim sOut() As String = R("o.txt")
        ' One header line plus one row per record: 1 + 2 = 3.
        Assert.Equal(3, sOut.Length)
        Assert.Contains("A title", sOut(1))
        Assert.Contains("Second", sOut(2))
    End Sub

    <Fact>
    Public Sub DoiPrefixAndYearExtracted()
        ' Only checks that the job writes at least one line for a table with a DOI column.
        WoSandScopus.s_ExtractDOIYear(W("d.txt", "x" & T & "DOI", "a" & T & "10.1371/journal.pone.2008123"), P("o.txt"))
        Assert.True(R("o.txt").Length >= 1)
    End Sub

    <Fact>
    Public Sub AllScopusFieldQueriesInOneFile()
        ' The first argument is False and the second is query text that appears after each field
        ' code.
        WoSandScopus.MakeScopusQueriesInSingleFile(False, "DOCTYPE(ar)", P("q.txt"))
        Dim sOut() As String = R("q.txt")
        ' More than 300 lines means one query per subject code, and each query ends with the added
        ' "DOCTYPE(ar)" text.
        Assert.True(sOut.Length > 300)
        Assert.Contains(sOut, Function(s) s.StartsWith("subjmain(1101) DOCTYPE(ar)"))
    End Sub

    <Fact>
    Public Sub WosAuthenticationGivesTheSessionId()
        ' The store holds the SOAP reply of the authentication call. The session ID is the text of
        ' its return element.
        WriteStore("search.webofknowledge.com/esti/wokmws/ws/WOKMWSAuthenticate", "<soap:Envelope xmlns:soap=""http://schemas.xmlsoap.org/soap/envelope/""><soap:Body><ns2:authenticateResponse xmlns:ns2=""http://auth.cxf.wokmws.thomsonreuters.com""><return>2Fab3SID</return></ns2:authenticateResponse></soap:Body></soap:Envelope>")
        Dim sSID As String = ""
        ' sSID is passed ByRef and starts empty, so the assert below shows that the job writes the
        ' ID back through the argument.
        WoSandScopus.AuthenticateWosRequests("user", "pass", sSID)
        Assert.Equal("2Fab3SID", sSID)
    End Sub

    <Fact>
    Public Sub AlphabeticalAuthorOrderRowOfAFile()
        ' The test opens and closes the writer itself. The job only writes its row to the writer,
        ' and the Close both flushes the text and releases the file before R reads it.
        Dim swOut As New StreamWriter(P("o.txt"))
        ' The author column is position 0. The three papers hold two, two and one author.
        WoSandScopus.CountAuthorsPerPaperAndAlphabeticalFile(W("s.txt", "Authors", "Abel A., Brown B.", "Young Y., Adams A.", "Solo S."), 0, swOut)
        swOut.Close()
        ' The row starts with the input path exactly as P produced it, followed by 3, the number
        ' of papers in the file.
        Assert.StartsWith(P("s.txt") & T & "3", R("o.txt")(0))
    End Sub

    <Fact>
    Public Sub JournalAndCategorySplit()
        ' Only checks that a header and at least one row are written for a cell that runs a
        ' journal name and a category together.
        WoSandScopus.SplitJournalAndCategory(W("j.txt", "Journal", "NatureMultidisciplinary Sciences"), P("o.txt"))
        Assert.True(R("o.txt").Length >= 2)
    End Sub

    <Fact>
    Public Sub RecordsMatchedByDoiThenByTitle()
        Dim iRecords, iUnmatched, iDoi, iTitle As Integer
        ' File 1 has a DOI row, a title-only row and a row (Gamma) that file 2 lacks.
        W("1.txt", "DOI" & T & "Title" & T & "Author" & T & "Year" & T & "Journal", "10.1000/abc" & T & "Alpha paper" & T & "Smith" & T & "2010" & T & "J1", "" & T & "Beta paper" & T & "Jones" & T & "2011" & T & "J2", "" & T & "Gamma" & T & "X" & T & "2012" & T & "J3")
        ' File 2 has one row matching only by DOI (its title "Other" differs) and one matching
        ' only by title, author, year and journal.
        W("2.txt", "DOI" & T & "Title" & T & "Author" & T & "Year" & T & "Journal", "10.1000/abc" & T & "Other" & T & "Smith" & T & "2010" & T & "J1", "" & T & "Beta paper" & T & "Jones" & T & "2011" & T & "J2")
        ' Columns 1 to 5 are given for both files, counting from 1. The last four arguments are
        ' ByRef counters.
        WoSandScopus.MatchTitleAuthorYearJournalBetweenFiles(P("1.txt"), 1, 2, 3, 4, 5, P("2.txt"), 1, 2, 3, 4, 5, P("o.txt"), iRecords, iUnmatched, iDoi, iTitle)
        ' The counters describe file 2's two records: both are matched, one by DOI and one by
        ' title. Gamma, found only in file 1, does not count as unmatched. The output has the
        ' header plus the two matched records, 3 lines.
        Assert.Equal({2, 0, 1, 1}, {iRecords, iUnmatched, iDoi, iTitle})
        Assert.Equal(3, R("o.txt").Length)
    End Sub

    <Fact>
    Public Sub RecordsMatchedByTitleAcrossMoreThanAThousandJournalYears()
        Dim iRecords, iUnmatched, iDoi, iTitle As Integer
        ' 1001 rows, each with a journal of its own (J1 to J1001) and the same year, so the file
        ' holds 1001 distinct journal-year pairs.
        W("1.txt", {"DOI" & T & "Title" & T & "Author" & T & "Year" & T & "Journal"}.Concat(Enumerable.Range(1, 1001).Select(Function(i) "" & T & "Paper " & i & "." & T & "A" & T & "2010" & T & "J" & i)).ToArray())
        ' The one record to match is the last of those pairs, with the title "Paper 1001.".
        W("2.txt", "DOI" & T & "Title" & T & "Author" & T & "Year" & T & "Journal", "" & T & "Paper 1001." & T & "A" & T & "2010" & T & "J1001")
        WoSandScopus.MatchTitleAuthorYearJournalBetweenFiles(P("1.txt"), 1, 2, 3, 4, 5, P("2.txt"), 1, 2, 3, 4, 5, P("o.txt"), iRecords, iUnmatched, iDoi, iTitle)
        ' A single title match and no DOI match, even though the matching pair is the 1001st in
        ' file 1.
        Assert.Equal({1, 0, 0, 1}, {iRecords, iUnmatched, iDoi, iTitle})
    End Sub

    <Fact>
    Public Sub DistinctEmailsWithTheirFirstRow()
        ' Email addresses sit in the second column, separated by "; ". Address a appears in both
        ' P1 and P2.
        WoSandScopus.ExtractEmailsFromFile(W("w.txt", "TI" & T & "EM", "P1" & T & "a@x.ac.uk; b@y.edu", "P2" & T & "a@x.ac.uk"), 2, P("o.txt"))
        ' There is one line per distinct address, with no header line. Each line holds the address
        ' followed by the whole input row where that address first appears, so a is tied to P1 and
        ' P2 adds nothing new.
        Assert.Equal({"a@x.ac.uk" & T & "P1" & T & "a@x.ac.uk; b@y.edu", "b@y.edu" & T & "P1" & T & "a@x.ac.uk; b@y.edu"}, R("o.txt"))
    End Sub

    <Fact>
    Public Sub GroupSizesFromEmailDomains()
        ' Two addresses share the domain x.ac.uk in one paper, and y.edu appears once.
        WoSandScopus.AnalyseAuthorshipInWosData(W("w.txt", "TI" & T & "EM", "P1" & T & "a@x.ac.uk; b@x.ac.uk", "P2" & T & "c@y.edu"), 2, 1, P("o.txt"))
        ' One row per domain after the header. The last cell is 2 for x.ac.uk and 1 for y.edu,
        ' matching the number of addresses each domain has in the input.
        Assert.Equal({"x.ac.uk" & T & "1" & T & "1" & T & "0" & T & "0" & T & "0" & T & "0" & T & "1.000" & T & "2", "y.edu" & T & "1" & T & "0" & T & "0" & T & "0" & T & "0" & T & "0" & T & "1.000" & T & "1"}, R("o.txt").Skip(1).ToArray())
    End Sub

    <Fact>
    Public Sub VosViewerCsvFromAScopusApiTable()
        ' Tab-separated input is turned into CSV.
        WoSandScopus.ConvertScopusAPItoVoSViewer(W("s.txt", "Query" & T & "Title" & T & "Authors", "q" & T & "A, title" & T & "X|Y"), P("o.csv"))
        ' A cell that holds a comma ("A, title") or a bar ("X|Y") is wrapped in double quotes, and
        ' a plain cell such as "q" is not.
        Assert.Equal({"Query,Title,Authors", "q,""A, title"",""X|Y"""}, R("o.csv"))
    End Sub

    <Fact>
    Public Sub AltmetricAgainstCitationsOneRowAJournal()
        ' Journal, Altmetric score and citations are the first, second and third columns, passed
        ' as 1, 2 and 3.
        WoSandScopus.SummariseAltmetricVsCitations(W("a.txt", "J" & T & "Alt" & T & "Cit", "J1" & T & "1" & T & "2", "J1" & T & "3" & T & "4", "J2" & T & "0" & T & "5"), 1, 2, 3, True, P("o.txt"))
        ' Row 1 belongs to J1, which has two articles; so each journal gets one row, after a
        ' header.
        Assert.Equal("J1" & T & "2" & T & "0" & T & "0" & T & "0" & T & "0", R("o.txt")(1))
    End Sub

    <Fact>
    Public Sub AltmetricExportJoinedByDoi()
        ' The Altmetric table is joined to the Scopus table by DOI.
        WoSandScopus.AddAltmetricToScopus(W("s.txt", "Title" & T & "DOI", "A" & T & "10.1000/abc", "B" & T & "10.1000/none"), W("a.txt", "DOI" & T & "Score", "10.1000/abc" & T & "7"), 1, 2, P("o.txt"), New Search)
        ' The joined row repeats all of the Altmetric columns, DOI included. For B, whose DOI is
        ' missing from the Altmetric table, each of those columns is filled with 0 rather than
        ' left empty.
        Assert.Equal({"Title" & T & "DOI" & T & "DOI" & T & "Score", "A" & T & "10.1000/abc" & T & "10.1000/abc" & T & "7", "B" & T & "10.1000/none" & T & "0" & T & "0"}, R("o.txt"))
    End Sub

    <Fact>
    Public Sub ProquestThesesBecomeTabRows()
        ' The records are separated by a line of underscores; the second record has only a title.
        WoSandScopus.ProquestThesesToTabDelimited(W("p.txt", "Title: A thesis", "Author: Smith, Jo", "Publication year: 2010", "____________________________________________________________", "Title: Another", "____________________________________________________________"), False, P("o.txt"), New Search)
        ' Both rows have 11 tabs, so 12 cells. Row 1: a leading empty cell, author, title, year,
        ' then 8 empty cells. Row 2 has no author or year: 2 tabs before the title and 9 after it.
        ' Missing fields leave empty cells, and every row keeps the same width.
        Assert.Equal({T & "Smith, Jo" & T & "A thesis" & T & "2010" & New String(ChrW(9), 8), T & T & "Another" & New String(ChrW(9), 9)}, R("o.txt").Skip(1).ToArray())
    End Sub

    <Fact>
    Public Sub JournalClassColumnAdded()
        ' The journal is the data table's second column (1, counted from 0). Journal and class are
        ' columns 0 and 1 of the class table.
        WoSandScopus.ScienceMetrixAddColumn(W("d.txt", "T" & T & "Journal", "a" & T & "Nature", "b" & T & "Unknown"), 1, W("c.txt", "Journal" & T & "Class", "Nature" & T & "General"), 0, 1, P("o.txt"))
        ' A column named "SM" is added. A journal missing from the class table gets "NA".
        Assert.Equal({"T" & T & "Journal" & T & "SM", "a" & T & "Nature" & T & "General", "b" & T & "Unknown" & T & "NA"}, R("o.txt"))
    End Sub

    <Fact>
    Public Sub ReferenceFrequencyList()
        ' A second file in the same folder, used only by the all-files run below.
        W("c/t.txt", "T" & T & "Refs", "c" & T & "R2")
        ' With False, only s.txt is read. R1 is cited by a and b, and R2 by a; references are
        ' separated by "; ".
        WoSandScopus.i_ConvertScopusReferenceListToCitationIndex(W("c/s.txt", "T" & T & "Refs", "a" & T & "R1; R2", "b" & T & "R1"), False, 1, P("o.txt"), New Search)
        ' Each row holds a count and a reference, with the higher count first.
        Assert.Equal({"Count" & T & "References", "2" & T & "R1", "1" & T & "R2"}, R("o.txt"))
        ' With True, every file in c is read, so t.txt's R2 raises that reference's count to 2.
        WoSandScopus.i_ConvertScopusReferenceListToCitationIndex(P("c/s.txt"), True, 1, P("all.txt"), New Search)
        Assert.Equal({"Count" & T & "References", "2" & T & "R1", "2" & T & "R2"}, R("all.txt"))
    End Sub

    <Fact>
    Public Sub NamedColumnFromAllFiles()
        ' "Cited by" is the second column in f1 but the first in f2, so the job has to find the
        ' column by its name.
        W("c/f1.txt", "Title" & T & "Cited by", "a" & T & "3")
        W("c/f2.txt", "Cited by" & T & "Title", "5" & T & "b", "6" & T & "c")
        WoSandScopus.ExtractCitationsFromAllFilesInFolder(P("c"), "*.txt", "Cited by", P("o.log"), New Search)
        ' Each file gives one output column: f1's 3 sits beside f2's 5. Row 2 has only f2's 6,
        ' after an empty first cell, because f1 has just one value.
        Assert.Equal({"3" & T & "5", T & "6"}, R("o.log").Skip(1).ToArray())
    End Sub

    <Fact>
    Public Sub DownloadSummariesSummarised()
        ' The only file in folder l holds one query with 10 available records and 8 received.
        W("l/aLogSummary.txt", "Query" & T & "Available" & T & "Got", "q" & T & "10" & T & "8")
        WoSandScopus.SummariseScopusSummaryFiles(P("l"), P("o.log"))
        ' The summary copies the header and adds an "Available-gotFile" column.
        Assert.Equal("Query" & T & "Available" & T & "Got" & T & "Available-gotFile", R("o.log")(0))
    End Sub

    <Fact>
    Public Sub PublicationsPerYearFromSavedPages()
        ' A saved page in which each year follows "title" and its number of publications follows
        ' "count".
        W("y/a.txt", "x ""title"":""2010"",""count"":5 y ""title"":""2011"",""count"":7")
        WoSandScopus.ExtractYearsAndPublicationCountsFromScopusHTML(P("y"), P("o.log"))
        ' Row 1, below a header, pairs 2010 with 5.
        Assert.Equal("2010" & T & "5", R("o.log")(1))
    End Sub

    <Fact>
    Public Sub CitationsFromCitedReferenceDois()
        Dim iMissing As Integer
        ' The papers' DOIs are column 0 and the citing records' reference lists are column 1. A
        ' reference ends in "DOI 10.1000/ABC", which is in upper case.
        WoSandScopus.MatchDOIsOfPapersWithDOIsOfReferences(W("c.txt", "DOI" & T & "Title", "10.1000/abc" & T & "A", "" & T & "B"), 0, W("r.txt", "DI" & T & "CR", "10.5/c" & T & "Smith, 2010, J, V1, P2, DOI 10.1000/ABC; Jones, DOI 10.9/x"), 1, P("o.txt"), iMissing)
        ' Paper A is matched despite the difference in case. It gets a count of 1 and the citing
        ' record's DOI followed by ";". Paper B has no DOI and does not appear in the output.
        Assert.Equal({"DOI" & T & "Title" & T & "CitedRefs" & T & "CitedRefDoiList", "10.1000/abc" & T & "A" & T & "1" & T & "10.5/c;"}, R("o.txt"))
        ' iMissing is a ByRef counter. Here it comes to 1; B has no DOI and 10.9/x matches no
        ' paper, and the assert does not say which of these it counts.
        Assert.Equal(1, iMissing)
    End Sub

    <Fact>
    Public Sub AuthorQueryHitsClassified()
        ' The query names the author Smith J. and the affiliation Oxford.
        Dim sQ As String = "AUTHOR-NAME(Smith, J.) AND AFFIL(Oxford)"
        ' Query, authors, author IDs and affiliations are columns 0 to 3, and lists within a cell
        ' are separated by "|". Row 1 has Smith with Oxford. Row 2 has Smith second, paired with
        ' Leeds. Row 3 has no Smith at all.
        WoSandScopus.ScopusRemoveNonmatchingAuthors(W("s.txt", "Q" & T & "Au" & T & "Id" & T & "Af", sQ & T & "Smith J.|Brown B." & T & "1|2" & T & "University of Oxford|Leeds", sQ & T & "Brown B.|Smith J." & T & "1|2" & T & "University of Oxford|Leeds", sQ & T & "Jones K." & T & "3" & T & "Leeds"), 0, 1, 2, 3, P("m.txt"), P("n.txt"), P("u.txt"), P("p.txt"))
        Assert.StartsWith(sQ & T & "Smith J.", R("m.txt")(1))
        Assert.StartsWith(sQ & T & "Brown B.", R("n.txt")(1))
        Assert.StartsWith(sQ & T & "Jones K.", R("u.txt")(1))
        ' The fourth output file holds all three input rows plus a header, whatever the class of
        ' each row.
        Assert.Equal(4, R("p.txt").Length)
    End Sub

    <Fact>
    Public Sub NarrowFieldsMergedWithoutDuplicates()
        ' Two subject files whose codes share the first two digits, 11, and which both contain ID
        ' 2.
        W("n/1101 Agri.txt", "ID" & T & "T", "1" & T & "a", "2" & T & "b")
        W("n/1102 Food.txt", "ID" & T & "T", "2" & T & "b", "3" & T & "c")
        WoSandScopus.MergeScopusNarrowFields(P("n"), P("b"), New Search)
        ' The merged file is named after those first two digits. Each ID appears once. The assert
        ' sorts the IDs and drops the header, because the test does not fix the row order.
        Assert.Equal({"1", "2", "3"}, R("b/11.txt").Select(Function(s) s.Split(ChrW(9))(0)).Where(Function(s) s <> "ID").OrderBy(Function(s) s).ToArray())
    End Sub

    <Fact>
    Public Sub FilesSplitByFirstAuthorCountryWithFiftyRecords()
        ' A header of 21 cells, H0 to H20.
        Dim sRows As New List(Of String) From {String.Join(T, Enumerable.Range(0, 21).Select(Function(i) "H" & i))}
        For i As Integer = 1 To 53
            ' The last cell, column 20, holds the countries separated by "|". Rows 1 to 50 have
            ' Spain first, row 51 has an empty country cell, and rows 52 and 53 have Peru.
            sRows.Add(String.Join(T, Enumerable.Repeat("x" & i, 20)) & T & If(i <= 50, "Spain|France", If(i = 51, "", "Peru")))
        Next
        W("c/s.txt", sRows.ToArray())
        WoSandScopus.SplitScopusRecordsByFirstAuthorCountry(P("c"), False, New Search)
        ' The Spain file has the header plus its 50 records, 51 lines, and is named after the
        ' input with "FirstAuth" and the country added.
        Assert.Equal(51, R("c/sFirstAuthSpain.txt").Length)
        ' The two Peru records produce no file.
        Assert.False(File.Exists(P("c/sFirstAuthPeru.txt")))
    End Sub

    <Fact>
    Public Sub FilesSplitByFirstAuthorCountryWhenACountryCellStartsWithABar()
        Dim sRows As New List(Of String) From {String.Join(T, Enumerable.Range(0, 21).Select(Function(i) "H" & i))}
        For i As Integer = 1 To 51
            ' Row 51 starts with a bar, so its first country is empty and France comes second.
            sRows.Add(String.Join(T, Enumerable.Repeat("x" & i, 20)) & T & If(i <= 50, "Spain", "|France"))
        Next
        W("c/s.txt", sRows.ToArray())
        WoSandScopus.SplitScopusRecordsByFirstAuthorCountry(P("c"), False, New Search)
        ' The Spain file still has the header plus 50 records, so the row that starts with a bar
        ' is neither counted as Spain nor breaks the split.
        Assert.Equal(51, R("c/sFirstAuthSpain.txt").Length)
    End Sub

    <Fact>
    Public Sub FractionalCountryCountsOfEachFile()
        ' The countries are column 1, counted from 0. Record b has two countries and record c has
        ' none.
        W("f/s.txt", "T" & T & "C", "a" & T & "UK", "b" & T & "UK|France", "c" & T & "")
        WoSandScopus.CountFractionalAffiliationsAllFilesInFolder(P("f"), 1, New Search)
        ' The output is written beside the input, with "_CountryCount" added to the file name.
        Dim sOut As String = File.ReadAllText(P("f/s_CountryCount.txt"))
        Assert.Contains("UK", sOut)
        ' UK counts 1 for record a plus 0.5 for record b, whose credit is split between two
        ' countries: 1.5.
        Assert.Contains("1.5", sOut)
        ' The header cell "C" must not appear as a country row.
        Assert.DoesNotContain(vbLf & "C" & T, sOut)
    End Sub

    <Fact>
    Public Sub CountryCoAffiliationMatrixOfAFile()
        ' The countries are column 1. Records b and c each have more than one country.
        Dim iCount As Integer = WoSandScopus.i_MakeMatrixOfCountryCoAffiliations(W("m/s.txt", "T" & T & "C", "a" & T & "UK", "b" & T & "UK|France", "c" & T & "UK|France|Peru"), False, 1, P("o.txt"), New Search)
        ' The returned count is 2, which equals the number of records with more than one country.
        Assert.Equal(2, iCount)
        ' The UK row comes first after the header.
        Assert.Equal("UK" & T & "1" & T & "1" & T & "0", R("o.txt")(1))
    End Sub

    <Fact>
    Public Sub CorrespondingAuthorPositionsOfAFile()
        ' The author list is column 0 and the reprint address column 1. The country given is
        ' "England". Paper 1 has two authors, and its reprint author is the second; paper 2 has
        ' one author.
        WoSandScopus.CountCorrespondingAuthorsByAuthorshipPosition(W("w/s.txt", "AU" & T & "RP", "Smith, J, Oxford, England; Brown, B, Leeds, England" & T & "Brown, B; Leeds", "Smith, J, Oxford, England" & T & "Smith, J; Oxford"), False, 0, 1, "England", P("o.txt"), New Search)
        ' The middle of the expected row is built as New String(ChrW(9), 18).Replace(T, T & "0"),
        ' which gives 18 cells that each hold 0. The row starts with the input path, exactly as P
        ' gives it, and ends with 0.500.
        Assert.Equal(P("w/s.txt") & T & "2" & T & "1" & T & "1" & New String(ChrW(9), 18).Replace(T, T & "0") & T & "1" & T & "1" & T & "2" & T & "0.500", R("o.txt")(1))
    End Sub

    <Fact>
    Public Sub CountryMovesBetweenTwoAuthorFiles()
        ' The first file gives each author's earlier country and the second file the later one.
        ' The ID is column 0 and the country column 1. Author 1 moves from the UK to France, while
        ' author 2 stays in the UK.
        Dim iCount As Integer = WoSandScopus.i_MakeMatrixOfCountryMoves(W("f.txt", "ID" & T & "C", "1" & T & "UK", "2" & T & "UK"), W("t.txt", "ID" & T & "C", "1" & T & "France", "2" & T & "UK"), 0, 1, P("m.txt"), P("moved.txt"), P("stayed.txt"), New Search)
        ' Two authors are matched between the files.
        Assert.Equal(2, iCount)
        ' The moved file takes its header from the second file and adds FromCountry and ToCountry
        ' columns. Each moved row is the second file's row followed by the two countries.
        Assert.Equal({"ID" & T & "C" & T & "FromCountry" & T & "ToCountry", "1" & T & "France" & T & "UK" & T & "France"}, R("moved.txt"))
        Assert.Equal("2" & T & "UK" & T & "UK", R("stayed.txt")(1))
        ' The matrix has one row per country in the order they appear, UK and then France.
        Assert.Equal({"UK" & T & "1" & T & "1", "France" & T & "0" & T & "0"}, R("m.txt").Skip(1).Take(2))
    End Sub

    <Fact>
    Public Sub AuthorIdsLinkedToTheirPapers()
        ' The author IDs are column 0 of the first file. Each paper's IDs are column 1 of the
        ' second, separated by "|" as the argument says. Author 7 is on T1 and T3 but not T2.
        Dim iCount As Integer = WoSandScopus.i_MatchScopusAuthorIDsToPapers(W("a.txt", "AuID" & T & "Name", "7" & T & "Smith"), 0, W("p/s.txt", "Title" & T & "AuIDs", "T1" & T & "7|8", "T2" & T & "9", "T3" & T & "7"), 1, "|", False, P("o.txt"), New Search)
        ' The returned count is 2, the number of links written.
        Assert.Equal(2, iCount)
        ' Each link row is the author's row followed by the whole paper row.
        Assert.Equal({"AuID" & T & "Name" & T & "Title" & T & "AuIDs", "7" & T & "Smith" & T & "T1" & T & "7|8", "7" & T & "Smith" & T & "T3" & T & "7"}, R("o.txt"))
    End Sub

    <Fact>
    Public Sub AuthorListWithCounts()
        ' IDs are column 1 and names column 2, and each -1 marks a column the input does not have.
        ' Author 1 writes paper a with a co-author and paper b alone.
        WoSandScopus.i_ListAuthorInformation(W("p/s.txt", "T" & T & "IDs" & T & "Names", "a" & T & "1|2" & T & "Smith|Jones", "b" & T & "1" & T & "Smith"), False, 1, 2, -1, -1, -1, -1, P("o.txt"), New Search)
        Assert.Equal("AuthorID" & T & "Count" & T & "Fractional" & T & "LastName", R("o.txt")(0))
        ' The count is 2 papers. The fractional 1.500 is 1/2 for paper a plus 1/1 for paper b.
        Assert.Contains("1" & T & "2" & T & "1.500" & T & "Smith", R("o.txt"))
    End Sub

    <Fact>
    Public Sub FirstAuthorFirstNamesOfACountry()
        ' The first names are column 0 and the affiliations column 1, both lists separated by "|".
        ' Only the first author and that author's first country are looked at.
        WoSandScopus.ExtractFirstAuthorFirstNamesFromAllScopusOrMendeleyFilesInfolder({W("s.txt", "FN" & T & "Aff", "Maria J.|Ann" & T & "Spain|UK", "Jo" & T & "Spain", "Pedro" & T & "UK|Spain")}, 0, 1, "Spain", P("o.txt"))
        ' Only Maria is kept, as the first word of "Maria J.". Pedro's first country is the UK.
        ' "Jo" is in Spain yet is not in the expected output either.
        Assert.Equal({"FirstName", "Maria"}, R("o.txt"))
    End Sub

    <Fact>
    Public Sub GenderColumnAddedFromCountryNameLists()
        ' The name lists are files named "Female names <country>.txt" and "Male names
        ' <country>.txt" inside folder g. One of them holds a name in lower case ("anne").
        W("g/Female names UK.txt", "Mary", "anne")
        W("g/Male names UK.txt", "John", "peter")
        ' The first name is column 0 and the country column 1. The rows say "United Kingdom" while
        ' the lists are named for UK.
        WoSandScopus.AddAuthorGenderColToEndOfFileByCountryAndFirstName(P("g"), W("a.txt", "First" & T & "Country", "Mary" & T & "United Kingdom", "John Paul" & T & "United Kingdom", "Zed" & T & "United Kingdom"), 0, False, 1, New Search)
        ' The file is rewritten in place with a Gender column added: F, M or U. "John Paul" is
        ' recognised by its first word, and Zed, found in neither list, gets U.
        Assert.Equal({"First" & T & "Country" & T & "Gender", "Mary" & T & "United Kingdom" & T & "F", "John Paul" & T & "United Kingdom" & T & "M", "Zed" & T & "United Kingdom" & T & "U"}, R("a.txt"))
        ' A copy of the input with ".bak" added is kept beside it.
        Assert.True(File.Exists(P("a.txt.bak")))
    End Sub

    <Fact>
    Public Sub GenderColumnAddedAfterAShortRow()
        W("g/Female names UK.txt", "Mary")
        W("g/Male names UK.txt", "John")
        ' The third row, "Short", has only one cell.
        WoSandScopus.AddAuthorGenderColToEndOfFileByCountryAndFirstName(P("g"), W("a.txt", "First" & T & "Country", "Mary" & T & "United Kingdom", "Short", "John" & T & "United Kingdom"), 0, False, 1, New Search)
        ' The row after the short one still gets its gender, so a short row does not end the run.
        Assert.Equal("John" & T & "United Kingdom" & T & "M", R("a.txt").Last())
    End Sub

    <Fact>
    Public Sub AuthorGendersByPositionAndUngenderedNames()
        W("f.lst", "Mary", "anne")
        W("m.lst", "John", "peter")
        ' Both rows are UK papers. Row 1 has Mary first and John second. Row 2 has Zed, who is in
        ' neither list, and the initial "J.".
        W("p/s.txt", "FN" & T & "C", "Mary|John" & T & "UK|UK", "Zed|J." & T & "UK|UK")
        WoSandScopus.CountAuthorGendersByAuthorshipPosition(P("p/s.txt"), False, 0, P("f.lst"), P("m.lst"), 1, "UK", P("o.txt"), New Search)
        ' The output row starts with the input path and 2, the number of papers in the file.
        Assert.StartsWith(P("p/s.txt") & T & "2" & T & "1" & T & "0" & T & "1" & T & "0" & T & "1" & T & "1", R("o.txt")(1))
        WoSandScopus.CountAuthorsWithInitialsAndListUngenderedAuthors(P("p/s.txt"), False, 0, P("f.lst"), P("m.lst"), P("o2.txt"), P("u.txt"), New Search)
        ' Names that match no list go to the second file, and Zed is one of them; the test
        ' compares without regard to case.
        Assert.Contains("zed", File.ReadAllText(P("u.txt")).ToLower)
    End Sub

    <Fact>
    Public Sub JournalImpactFactorsByYear()
        ' Citations, source, year and type are columns 1 to 4. The review with 9 citations is
        ' excluded, because only "Article" counts.
        WoSandScopus.CalculateJIFs(W("w.txt", "TC" & T & "SO" & T & "PY" & T & "DT", "3" & T & "J1" & T & "2010" & T & "Article", "1" & T & "J1" & T & "2010" & T & "Article", "9" & T & "J1" & T & "2010" & T & "Review"), 1, 2, 3, 4, "Article", P("o.txt"), New Search)
        ' For J1 in 2010 the expected row holds 2 articles, 2.000 as the mean of 3 and 1, and
        ' 1.828 as the geometric mean exp((ln 4 + ln 2) / 2) − 1 = √8 − 1. A -1 marks each year
        ' without articles.
        Assert.Equal("J1" & T & "0" & T & "0" & T & "0" & T & "2" & T & "-1" & T & "-1" & T & "-1" & T & "2.000" & T & "-1" & T & "-1" & T & "-1" & T & "1.828", R("o.txt")(1))
    End Sub

    <Fact>
    Public Sub GmncsOfSelectedAndUnselectedArticles()
        ' Date, citations and a selection mark are columns 1 to 3; "x" marks a selected article.
        WoSandScopus.CalculateMeanNormalisedCitationArticles(W("s.txt", "Date" & T & "Cited" & T & "Sel", "2010" & T & "3" & T & "x", "2010" & T & "0" & T & "", "2011" & T & "5" & T & "x", "2011" & T & "1" & T & ""), 1, 2, 3, P("o.txt"), New Search)
        ' The last four rows match each count divided by its year's geometric mean, exp(mean ln(1
        ' + c)) − 1. For 2010 that is √(4·1) − 1 = 1, so 3 gives 3.000. For 2011 it is √(6·2) − 1
        ' ≈ 2.464, so 5 gives 2.029 and 1 gives 0.406. The last cell is 1 for selected rows and 0
        ' for the others.
        Assert.Equal({"2010" & T & "3" & T & "3.000" & T & "1", "2010" & T & "0" & T & "0.000" & T & "0", "2011" & T & "5" & T & "2.029" & T & "1", "2011" & T & "1" & T & "0.406" & T & "0"}, R("o.txt").Skip(R("o.txt").Length - 4).ToArray())
    End Sub

    <Fact>
    Public Sub GmncsWithAYearOfUncitedArticles()
        ' Every 2011 article is uncited, so that year's geometric mean, √(1·1) − 1, is 0.
        WoSandScopus.CalculateMeanNormalisedCitationArticles(W("s.txt", "Date" & T & "Cited" & T & "Sel", "2010" & T & "3" & T & "x", "2010" & T & "0" & T & "", "2011" & T & "0" & T & "x", "2011" & T & "0" & T & ""), 1, 2, 3, P("o.txt"), New Search)
        Assert.StartsWith("All" & T & "3.000", R("o.txt")(3))
    End Sub

    <Fact>
    Public Sub MncsOfAnAllDataFile()
        ' The value of each row is divided by the mean of its set's "world" rows. For S1 that mean
        ' is (2 + 4) / 2 = 3, giving 0.666667, 1.333333 and 6 / 3 = 2.000000 for the UK row.
        WoSandScopus.AddMNCSValuesToAllDataFile(W("a.txt", "Set" & T & "Group" & T & "Value", "S1" & T & "world" & T & "2", "S1" & T & "world" & T & "4", "S1" & T & "UK" & T & "6"), P("o.txt"))
        Assert.Equal({"S1" & T & "world" & T & "2" & T & "0.666667", "S1" & T & "world" & T & "4" & T & "1.333333", "S1" & T & "UK" & T & "6" & T & "2.000000"}, R("o.txt").Skip(1).ToArray())
    End Sub

    <Fact>
    Public Sub MncsOfAnAllDataFileWithABlankLine()
        ' The same data with a blank line among the rows.
        WoSandScopus.AddMNCSValuesToAllDataFile(W("a.txt", "Set" & T & "Group" & T & "Value", "S1" & T & "world" & T & "2", "", "S1" & T & "world" & T & "4", "S1" & T & "UK" & T & "6"), P("o.txt"))
        ' The result is the same as without the blank line, so the blank line is skipped and ends
        ' nothing.
        Assert.Equal({"S1" & T & "world" & T & "2" & T & "0.666667", "S1" & T & "world" & T & "4" & T & "1.333333", "S1" & T & "UK" & T & "6" & T & "2.000000"}, R("o.txt").Skip(1).ToArray())
    End Sub

    <Fact>
    Public Sub MalletTopicsByYear()
        ' The document file has no header; names are column 2 and years column 3, counted from 1.
        ' Each topic line gives a document number, a name, and then topic-weight pairs: topic 0 at
        ' 0.7 and topic 1 at 0.3.
        WoSandScopus.ConvertMalletTopicModelIntoTimeSeries(W("d.txt", "x" & T & "doc1" & T & "2010", "y" & T & "doc2" & T & "2011"), 2, 3, W("m.txt", "0" & T & "doc1" & T & "0" & T & "0.7" & T & "1" & T & "0.3"), P("o.txt"))
        ' doc2 has no topic line, so 2011 counts 0 documents and 0.000 for each topic. The
        ' AllYears row averages over the 1 document that has topics. The header takes the topic
        ' numbers 0 and 1.
        Assert.Equal({"Year" & T & "DocsInYear" & T & "0" & T & "1", "2010" & T & "1" & T & "0.700" & T & "0.300", "2011" & T & "0" & T & "0.000" & T & "0.000", "AllYears" & T & "1" & T & "0.700" & T & "0.300"}, R("o.txt"))
    End Sub

    <Fact>
    Public Sub MalletTopicsByYearFromATwoColumnIdAndDateFile()
        ' The same data with only two columns, so the name and year columns become 1 and 2.
        WoSandScopus.ConvertMalletTopicModelIntoTimeSeries(W("d.txt", "doc1" & T & "2010", "doc2" & T & "2011"), 1, 2, W("m.txt", "0" & T & "doc1" & T & "0" & T & "0.7" & T & "1" & T & "0.3"), P("o.txt"))
        Assert.Equal({"Year" & T & "DocsInYear" & T & "0" & T & "1", "2010" & T & "1" & T & "0.700" & T & "0.300", "2011" & T & "0" & T & "0.000" & T & "0.000", "AllYears" & T & "1" & T & "0.700" & T & "0.300"}, R("o.txt"))
    End Sub

    <Fact>
    Public Sub NameTableSplitBySubject()
        ' The first file pairs names with subjects. The table matches names in any case and holds
        ' a name, Carl, that has no subject.
        WoSandScopus.ReadNameSubjectPairsSplitFileBySubject(W("l.txt", "Alice" & T & "Physics", "Bob" & T & "Chemistry"), W("t.txt", "alice" & T & "Carl", "Bob"))
        ' Each subject gets a file named after the table file with "-" and the subject in lower
        ' case. The matched name is written as the list spells it, "Alice", not "alice".
        Assert.Equal({"Alice"}, R("t-physics.txt"))
        ' Names without a subject go to a file whose name ends "- none".
        Assert.Equal({"Carl"}, R("t- none.txt"))
    End Sub

    <Fact>
    Public Sub ScopusQueriesRunAgainstTheStandIn()
        ' Two store records. The author cell "7,Smith,John,60" ends with an affiliation ID, and
        ' the affiliation cell "60,Oxford Univ,United Kingdom" starts with that same ID.
        WriteStore("api.elsevier.com/scopus.tsv", "dc:identifier" & T & "dc:title" & T & "prism:publicationName" & T & "prism:coverDate" & T & "citedby-count" & T & "authors" & T & "affiliations", "SCOPUS_ID:1" & T & "Citation analysis" & T & "J Inf" & T & "2010-01-01" & T & "5" & T & "7,Smith,John,60" & T & "60,Oxford Univ,United Kingdom", "SCOPUS_ID:2" & T & "Other topic" & T & "J Inf" & T & "2011-01-01" & T & "1" & T & "" & T & "")
        Dim sMessage As String = ""
        ' Only the first record's title contains "citation", so one record is saved. The sMessage
        ' argument is ByRef.
        Dim iCount As Integer = WoSandScopus.i_RunScopusQueriesAndSaveResults(W("q.txt", "TITLE-ABS-KEY(citation)"), "key", False, False, P("r.json"), P("r.txt"), False, True, New Search, sMessage)
        Assert.Equal(1, iCount)
        Dim sRow() As String = R("r.txt")(1).Split(ChrW(9))
        Assert.Equal({"SCOPUS_ID:1", "Citation analysis", "J Inf"}, sRow.Take(3).ToArray())
        ' Cells 13 to 16 hold the citations, the author as surname plus initial ("Smith J."), the
        ' first name and the author ID. This is the same layout that Sapi builds below.
        Assert.Equal({"5", "Smith J.", "John", "7"}, sRow.Skip(13).Take(4).ToArray())
        ' Cell 20 is the country, reached through the affiliation ID 60 shared by the author and
        ' affiliation cells.
        Assert.Equal("United Kingdom", sRow(20))
    End Sub

    <Fact>
    Public Sub AltmetricDataForEachIdFromTheStandIn()
        ' The store holds the DOI in upper case.
        WriteStore("api.altmetric.com/articles.tsv", "altmetric_id" & T & "doi" & T & "title" & T & "score", "12" & T & "10.1000/ABC" & T & "A paper" & T & "7.5")
        ' The IDs are DOIs in the second column, passed as 2.
        WoSandScopus.GetAltmetricInfoForFileOfIDs(W("i.txt", "T" & T & "DOI", "a" & T & "10.1000/abc", "b" & T & "10.1000/none"), 2, "key", 1, True, P("o.txt"), New Search)
        Dim sOut() As String = R("o.txt")
        ' The input columns come first, then the ID that was looked up, then the store's fields.
        Assert.StartsWith("T" & T & "DOI" & T & "ID" & T & "title" & T & "doi", sOut(0))
        ' The lower-case input DOI still finds the upper-case record, and the record's own DOI is
        ' written as stored.
        Assert.StartsWith("a" & T & "10.1000/abc" & T & "10.1000/abc" & T & "A paper" & T & "10.1000/ABC", sOut(1))
        Assert.Contains(T & "7.5" & T, sOut(1))
        ' The DOI that is not found keeps its input cells and ID, followed by 57 empty cells.
        Assert.Equal("b" & T & "10.1000/none" & T & "10.1000/none" & New String(ChrW(9), 57), sOut(2))
    End Sub

    <Fact>
    Public Sub AltmetricDataForTheFirstColumnWhenNoIdColumnIsGiven()
        WriteStore("api.altmetric.com/articles.tsv", "altmetric_id" & T & "doi" & T & "title" & T & "score", "12" & T & "10.1000/ABC" & T & "A paper" & T & "7.5")
        ' The file has no header (False) and -1 gives no ID column, so the first cell is used as
        ' the ID.
        WoSandScopus.GetAltmetricInfoForFileOfIDs(W("i.txt", "10.1000/abc" & T & "a"), 2, "key", -1, False, P("o.txt"), New Search)
        Assert.StartsWith("10.1000/abc" & T & "A paper" & T, R("o.txt")(1))
    End Sub

    <Fact>
    Public Sub DoiLookedUpForEachQuery()
        ' Each store line is a DOI, year, title and citation text.
        WriteStore("search.labs.crossref.org/works.tsv", "10.1000/a1" & T & "2010" & T & "Citation analysis of the web" & T & "Smith, J. (2010) Citation analysis of the web", "10.1000/b2" & T & "2011" & T & "Other" & T & "X")
        WoSandScopus.DoiLookup(W("q.txt", "Query", "Smith citation web", "nothing here"), P("o.txt"), New Search)
        ' A found query gives the DOI link, the year, the title, the citation text, two score
        ' cells and the query itself. "nothing here" finds nothing and gives six empty cells
        ' before the query, so both rows keep the query in the same column.
        Assert.Equal({"http://dx.doi.org/10.1000/a1" & T & "2010" & T & "Citation analysis of the web" & T & "Smith, J. (2010) Citation analysis of the web" & T & "3.0" & T & "100" & T & "Smith citation web", New String(ChrW(9), 6) & "nothing here"}, R("o.txt").Skip(1).ToArray())
    End Sub

    <Fact>
    Public Sub DoiQueriesMadeWithoutASourceColumn()
        ' Author is column 1, title 2, year 3, and 0 means there is no source column. The two rows
        ' share a title and year and differ only in author.
        Dim sSummary As String = WoSandScopus.s_MakeDoiLookupSearches(W("r.txt", "Author" & T & "Title" & T & "Year", "Smith" & T & "Citation analysis" & T & "2010", "Jones" & T & "Citation analysis" & T & "2010"), 1, 2, 0, 3, 10, P("o.txt"))
        ' The two rows are merged into one query, as the summary text states.
        Assert.Equal("1 queries made from 2", sSummary)
        ' The query lists both authors alphabetically, then the title in quotes, then the year.
        ' The first row's cells follow the query.
        Assert.Equal({"Jones Smith ""Citation analysis"" 2010" & T & "Smith" & T & "Citation analysis" & T & "2010"}, R("o.txt").Skip(1).ToArray())
    End Sub

    <Fact>
    Public Sub ArXivRecordsHarvestedFromTheStandIn()
        ' One record with its header fields and its arXivRaw fields.
        WriteStore("export.arxiv.org/records.tsv", "id" & T & "datestamp" & T & "setSpec" & T & "submitter" & T & "title" & T & "authors", "0704.0001" & T & "2008-11-13" & T & "physics" & T & "Pavel" & T & "Prompt diphoton" & T & "C. Balazs")
        ' The "" argument sits between the start URL and the output file, and folder x receives
        ' the raw pages.
        WoSandScopus.DownloadArXiV("http://export.arxiv.org/oai2?verb=ListRecords&metadataPrefix=arXivRaw", "", P("a.txt"), P("x"), New Search)
        ' Each row starts with the OAI identifier, then the datestamp, set, ID, submitter, title
        ' and authors.
        Assert.StartsWith("oai:arXiv.org:0704.0001" & T & "2008-11-13" & T & "physics" & T & "0704.0001" & T & "Pavel" & T & "Prompt diphoton" & T & "C. Balazs", R("a.txt")(1))
        ' Each page of the response is saved as a numbered XML file, starting at 1.
        Assert.True(File.Exists(P("x/1.xml")))
    End Sub

    <Fact>
    Public Sub ArchiveFilesOfAFieldCopied()
        ' The archive layout is "<year> in <year>/Scopus/<code> <name> ScopusResults.txt", the
        ' same layout the later archive tests use.
        W("a/2010 in 2019/Scopus/1101 Agri ScopusResults.txt", "x")
        W("a/2010 in 2019/Scopus/1201 Arts ScopusResults.txt", "y")
        Directory.CreateDirectory(P("t"))
        ' Code prefix "11" and years 2010 to 2010. The target folder exists before the call.
        WoSandScopus.ScopusApiCopyFilesMatchingCodesToNewFolder(P("a"), {"11"}, 2010, 2010, P("t"), New Search)
        ' Only the 1101 file is copied, under its own name; 1201 does not start with 11.
        Assert.Equal({"1101 Agri ScopusResults.txt"}, Directory.GetFiles(P("t")).Select(Function(s) Path.GetFileName(s)).ToArray())
    End Sub

    <Fact>
    Public Sub DuplicateTitlesInTheArchive()
        ' Two pairs of titles differ only in case. "Short" is unique.
        W("a/2010 in 2019/Scopus/1101 Agri ScopusResults.txt", "ID" & T & "Title", "SCOPUS_ID:1" & T & "A long title here", "SCOPUS_ID:2" & T & "A Long Title here", "SCOPUS_ID:3" & T & "Short", "SCOPUS_ID:45" & T & "Another long title", "SCOPUS_ID:5" & T & "Another long title")
        ' Years 2010 to 2010; the 3 is a numeric argument whose role this data does not show.
        WoSandScopus.ScopusApiListDuplicateTitles(P("a"), 2010, 2010, 3, P("o.txt"), New Search)
        ' Each duplicate gets its frequency, its IDs without the "SCOPUS_ID:" prefix joined by "|"
        ' in file order, and the title in lower case.
        Assert.Equal({"Freq" & T & "ScopusIDList" & T & "Title", "2" & T & "1|2" & T & "a long title here", "2" & T & "45|5" & T & "another long title"}, R("o.txt"))
    End Sub

    ''' <summary>A row of the 25-column Scopus API table (IDs, names and countries separated by "|").</summary>
    Private Function Sapi(ByVal sId As String, ByVal sTitle As String, ByVal sSource As String, ByVal sDate As String, ByVal sCites As String, ByVal sAuthors As String, ByVal sFirst As String, ByVal sAuthorIds As String, ByVal sCountries As String, Optional ByVal sAffilNames As String = "") As String
        ' 25 cells, indexes 0 to 24. Cells that are not set stay Nothing, which String.Join writes
        ' as empty, so every row has 24 tabs. The indexes used here (0, 1, 2, 10, 13, 14, 15, 16,
        ' 19, 20, 21) are the column numbers the archive tests pass to the jobs.
        Dim sCols(24) As String
        sCols(0) = sId : sCols(1) = sTitle : sCols(2) = sSource : sCols(10) = sDate : sCols(13) = sCites
        sCols(14) = sAuthors : sCols(15) = sFirst : sCols(16) = sAuthorIds : sCols(19) = sAffilNames : sCols(20) = sCountries : sCols(21) = "q"
        Return String.Join(T, sCols)
    End Function

    ''' <summary>
    ''' A header of the same width, c0 to c24, so row and header line up.
    ''' </summary>
    Private ReadOnly sSapiHeader As String = String.Join(ChrW(9), Enumerable.Range(0, 25).Select(Function(i) "c" & i))

    <Fact>
    Public Sub RecordsWithTwoAuthorsCopied()
        ' IDs are column 1 and names column 2. Row a has two IDs, row b one. Row c has no IDs but
        ' two names.
        W("c/s.txt", "T" & T & "IDs" & T & "Names", "a" & T & "1|2" & T & "X", "b" & T & "1" & T & "Y", "c" & T & "" & T & "Smith J.|Jones K.")
        ' The 2 means two authors.
        WoSandScopus.CopyFilesWithMatchingAuthorCounts(P("c"), 1, 2, 2, New Search)
        ' The output is named after the input with the count added. Row c is copied, so when the
        ' ID cell is empty the names decide the count.
        Assert.Equal({"T" & T & "IDs" & T & "Names", "a" & T & "1|2" & T & "X", "c" & T & "" & T & "Smith J.|Jones K."}, R("c/s2.txt"))
    End Sub

    <Fact>
    Public Sub MatchesByFirstAuthorCountry()
        ' The first author's country is the first one in column 1. A non-empty cell in column 2
        ' counts as a match.
        W("m/s.txt", "Aff" & T & "M", "UK|France" & T & "x", "UK" & T & "", "Peru" & T & "x")
        WoSandScopus.SummariseMatchesByFirstAuthorCountry(P("m"), "*.txt", 1, 2, P("o.log"))
        ' One pair of columns per country in the order met: the UK has 2 records of which 1
        ' matches, and Peru 1 of which 1 matches. The file is named without its folder.
        Assert.Equal({"File" & T & "UK_total" & T & "UK_matches" & T & "Peru_total" & T & "Peru_matches", "s.txt" & T & "2" & T & "1" & T & "1" & T & "1"}, R("o.log"))
    End Sub

    <Fact>
    Public Sub AuthorPaperLinkFiles()
        W("k/a_ScopusResults.txt", sSapiHeader, Sapi("SCOPUS_ID:1", "T1", "J", "2010-01-01", "3", "Smith J.|Brown B.", "John|Bo", "7|8", "UK|France"), Sapi("SCOPUS_ID:2", "T2", "J", "2012-01-01", "1", "Smith J.", "John", "7", "Spain"))
        ' Columns passed counting from 0: ID 0, author IDs 16, first names 15, countries 20, date
        ' 10, query 21, matching Sapi. The outputs are named after the prefix "o" with "_authors"
        ' and "_AuthIdScopusId" added.
        WoSandScopus.i_CareersListPapersByAuthors(P("k/a_ScopusResults.txt"), False, False, 0, 16, 15, 20, 10, 21, P("o"), New Search, False)
        ' Author 7 has two papers and is given Spain, the country of the later 2012 paper, rather
        ' than the UK of 2010.
        Assert.Equal({"AuthorID" & T & "Articles" & T & "FirstName" & T & "Country", "7" & T & "2" & T & "John" & T & "Spain", "8" & T & "1" & T & "Bo" & T & "France"}, R("o_authors.txt"))
        ' Links use the Scopus number without its prefix, and author 7's 2012 paper comes before
        ' the 2010 one.
        Assert.Equal({"AuthorId" & T & "ScopusId", "7" & T & "2", "7" & T & "1", "8" & T & "1"}, R("o_AuthIdScopusId.txt"))
    End Sub

    <Fact>
    Public Sub GeometricMeanSeriesByYear()
        ' Citations, journal, date and type are columns 1 to 4, and only "Article" counts. The 2
        ' before the form is a numeric argument this data does not explain.
        WoSandScopus.CalculateGeometricMeanTimeSeries(W("g.txt", "Cites" & T & "Journal" & T & "Date" & T & "Type", "3" & T & "J" & T & "2010-05-12" & T & "Article", "1" & T & "J" & T & "2010-03-01" & T & "Article", "7" & T & "J" & T & "2011-01-01" & T & "Article", "9" & T & "J" & T & "2011-01-01" & T & "Review"), 1, 2, 3, 4, "Article", P("o.txt"), 2, New Search)
        Dim sOut() As String = R("o.txt")
        ' The 2010 and 2011 articles give one row per year under a header: 3 lines.
        Assert.Equal(3, sOut.Length)
        ' 2010 has citations 3 and 1, whose geometric mean is exp((ln 4 + ln 2) / 2) − 1 = 1.828.
        ' It is the second cell.
        Assert.StartsWith("1.828" & T, sOut(1).Split({ChrW(9)}, 2)(1))
        Assert.EndsWith(T & "2", sOut(1))
        ' 2011 has only the one article with 7 citations, since the review is dropped. Its row
        ' ends with 7, two NA cells and the count 1.
        Assert.EndsWith(T & "7" & T & "NA" & T & "NA" & T & "1", sOut(2))
    End Sub

    <Fact>
    Public Sub PmcXmlOfTheChosenFileToARecord()
        ' Two articles in one folder; only b has references.
        W("n/a.nxml", "<article article-type=""research-article"">", "<front><journal-title>J Test</journal-title><article-id pub-id-type=""pmid"">111</article-id><article-title>First</article-title></front>", "</article>")
        W("n/b.nxml", "<article article-type=""research-article"">", "<front><journal-title>J Test</journal-title><article-id pub-id-type=""pmid"">222</article-id><article-title>Second</article-title></front>", "<back><ref-list>", "<ref><pub-id pub-id-type=""doi"">10.1/r1</pub-id></ref>", "<ref><pub-id pub-id-type=""doi"">10.1/r2</pub-id></ref>", "</ref-list></back>", "</article>")
        ' Only the chosen file b is processed, so a's record does not appear.
        WoSandScopus.PublicationRecordsFromPubMed(P("n/b.nxml"), False, True, "research-article", P("o.txt"), New Search)
        Assert.Equal(2, R("o.txt").Length)
        ' The row starts with the PMID, the title and the journal.
        Assert.StartsWith("222" & T & "Second" & T & "J Test", R("o.txt")(1))
        ' The reference DOIs are joined with spaces into one cell. Adding T to the row lets the
        ' match work even when that cell is the last one.
        Assert.Contains(T & "10.1/r1 10.1/r2" & T, R("o.txt")(1) & T)
    End Sub

    <Fact>
    Public Sub CitationContextsOfTheChosenPmcFile()
        ' An article without citations, in the same folder as b.
        W("c/a.nxml", "<?xml version=""1.0""?>", "<article article-type=""research-article"">", "<body><p>No citation here.</p></body>", "</article>")
        W("c/b.nxml", "<?xml version=""1.0""?>", "<article article-type=""research-article"">", "<body><p>Plain sentence here. Cited work shows this <xref ref-type=""bibr"">1</xref> clearly. End of the text here.</p></body>", "</article>")
        WoSandScopus.ExtractCitationContexts(P("c/b.nxml"), False, False, False, True, "research-article", "", P("o.txt"), New Search)
        ' Only the chosen file is read. The context is the sentence that holds the citation, with
        ' the xref text kept inline and the final full stop removed. The row has a single cell
        ' because the reference itself has no DOI.
        Assert.Equal({"CitationContext" & T & "Reference", "Cited work shows this 1 clearly"}, R("o.txt"))
    End Sub

    <Fact>
    Public Sub TextMatchRowsWithHitsCopied()
        ' Counting from 0, position 2 is the first text-count column. Row a has no hits and row b
        ' has 3 under t2. The returned 1 is the number of rows copied.
        Assert.Equal(1, WoSandScopus.i_PmcCopySearchMatchHits(W("h.txt", "F" & T & "Y" & T & "t1" & T & "t2", "a" & T & "2010" & T & "0" & T & "0", "b" & T & "2011" & T & "0" & T & "3"), 2, P("o.txt"), New Search))
        ' The copy keeps the header and row b unchanged.
        Assert.Equal({"F" & T & "Y" & T & "t1" & T & "t2", "b" & T & "2011" & T & "0" & T & "3"}, R("o.txt"))
    End Sub

    <Fact>
    Public Sub AffiliationsOfEachAuthorInTheArchive()
        ' Author 7 is at Oxford on paper 1 and at Leeds on paper 2. Author 8 is at Leeds.
        W("r/2010 in 2019/Scopus/1101 a_ScopusResults.txt", sSapiHeader, Sapi("SCOPUS_ID:1", "T1", "J", "2010-01-01", "3", "Smith J.|Brown B.", "John|Bo", "7|8", "UK|UK", "Oxford|Leeds"), Sapi("SCOPUS_ID:2", "T2", "J", "2010-02-01", "1", "Smith J.", "John", "7", "UK", "Leeds"))
        WoSandScopus.CareersListAffiliations(P("r"), P("o.txt"), New Search)
        ' Each author's distinct affiliations are joined by "|" in the order met, after a header.
        Assert.Equal({"AuthorId" & T & "Affiliations", "7" & T & "Oxford|Leeds", "8" & T & "Leeds"}, R("o.txt"))
    End Sub

    <Fact>
    Public Sub CitationAltmetricCorrelationsByJournalAndYear()
        ' Five J1 rows from 2010 whose Altmetric value is twice the citations, so the two measures
        ' correlate perfectly.
        Dim sRows As New List(Of String) From {"Cites" & T & "Alt" & T & "J" & T & "Y" & T & "Type"}
        For i As Integer = 1 To 5
            sRows.Add(i & T & (i * 2) & T & "J1" & T & "2010" & T & "Article")
        Next
        Dim swLog As New StreamWriter(P("o.log"))
        ' Citations, Altmetric, journal, year and type are columns 1 to 5, counted from 1. The log
        ' writer belongs to the test and is closed right after the call.
        WoSandScopus.CalculateMultiYearCorrelations(W("c.txt", sRows.ToArray()), 1, 2, 3, 4, 5, "Article", True, P("o.txt"), swLog, New Search)
        swLog.Close()
        ' The row has four count cells (0, 0, 0, 5), three -9 cells, and then the correlation
        ' 1.000.
        Assert.StartsWith("J1" & T & "0" & T & "0" & T & "0" & T & "5" & T & "-9" & T & "-9" & T & "-9" & T & "1.000" & T, R("o.txt")(1))
    End Sub

    <Fact>
    Public Sub CitationAltmetricCorrelationsWithTheJournalInTheFirstColumn()
        Dim sRows As New List(Of String) From {"J" & T & "Cites" & T & "Alt" & T & "Y" & T & "Type"}
        For i As Integer = 1 To 6
            ' Odd rows go to J1 and even rows to J2, so each journal has three rows.
            sRows.Add(If(i Mod 2 = 1, "J1", "J2") & T & i & T & (i * 2) & T & "2010" & T & "Article")
        Next
        ' Here the journal is column 1, citations 2 and Altmetric 3. Nothing is passed for the log
        ' writer.
        WoSandScopus.CalculateMultiYearCorrelations(W("c.txt", sRows.ToArray()), 2, 3, 1, 4, 5, "Article", True, P("o.txt"), Nothing, New Search)
        ' J1 is built from rows 1, 3 and 5, so its count is 3, and it still correlates at 1.000.
        Assert.StartsWith("J1" & T & "0" & T & "0" & T & "0" & T & "3" & T & "-9" & T & "-9" & T & "-9" & T & "1.000" & T, R("o.txt")(1))
    End Sub

    <Fact>
    Public Sub CitationAltmetricCorrelationsWhenNoDocumentIsDated()
        ' Both rows have an empty year cell.
        WoSandScopus.CalculateMultiYearCorrelations(W("c.txt", "Cites" & T & "Alt" & T & "J" & T & "Y" & T & "Type", "1" & T & "2" & T & "J1" & T & T & "Article", "3" & T & "4" & T & "J1" & T & T & "Article"), 1, 2, 3, 4, 5, "Article", True, P("o.txt"), Nothing, New Search)
        ' The two undated documents appear as the third count cell of J1's row, so rows without a
        ' year are still counted.
        Assert.StartsWith("J1" & T & "0" & T & "0" & T & "2" & T, R("o.txt")(1))
    End Sub

    <Fact>
    Public Sub SavedJournalPagesToReferenceTable()
        ' A saved page under a subfolder. The abstract follows an "Abstract" heading, and the
        ' references follow the "references" heading, one paragraph each.
        W("j/v1/a.htm", "<html><head><meta name=""x"" content=""http://www.digitalstudies.org/a""></head><body>", "<h2>Abstract</h2><p>An abstract text</p></div>", "<h2 id=""references"">Works Cited</h2><p>Ref one.</p><p>Ref two.</p></div></body></html>")
        WoSandScopus.ExtractCitationAndReferencesFromSocSciBotSavedOnlineJournal(P("j"), P("o.txt"))
        Dim sRow() As String = R("o.txt")(1).Split(ChrW(9))
        ' Cell 7 is the abstract's paragraph text.
        Assert.Equal("An abstract text", sRow(7).Trim)
        ' Cell 9 holds each reference paragraph followed by "|", so it ends with a bar.
        Assert.Equal("Ref one.|Ref two.|", sRow(9).Trim)
    End Sub

    <Fact>
    Public Sub PmcTreeTextCounts()
        W("p/x/a.nxml", "<article article-type=""research-article""><front><article-title>A study</article-title></front>", "<body><p>We used Open Data in this study.</p></body></article>")
        ' Mode 4 counts each "|"-separated phrase in each article. The article text says "Open
        ' Data" while the phrase is "open data".
        WoSandScopus.PmcExtractSpecifiedInfoFromAllXmlFilesInFolderAndSubfolders(P("p"), 4, P("o.txt"), P("o.jinfo.txt"), "open data|closed", "research-article", 4, New Search)
        ' The header has eight fixed columns and then one column per phrase.
        Assert.Equal("File" & T & "Folder" & T & "JournalTitle" & T & "ArticleTitle" & T & "PubYear" & T & "PmID" & T & "Doi" & T & "Type" & T & "open data" & T & "closed", R("o.txt")(0))
        ' The file name without its extension and the subfolder come first.
        Assert.StartsWith("a" & T & "x" & T, R("o.txt")(1))
        ' "open data" is counted once despite the difference in case, and "closed" is 0.
        Assert.EndsWith(T & "1" & T & "0", R("o.txt")(1))
    End Sub

    <Fact>
    Public Sub PmcSectionsAfterAPreambleKeepTheirHeadings()
        ' Text before the first sec element cites r1, and the Introduction section cites r2.
        W("p/x/a.nxml", "<article article-type=""research-article""><front><article-id pub-id-type=""pmc"">9</article-id></front>", "<body><p>A preamble cites <xref ref-type=""bibr"" rid=""r1"">1</xref> first.</p><sec><title>Introduction</title><p>Intro cites <xref ref-type=""bibr"" rid=""r2"">2</xref> here.</p></sec></body>", "<back><ref-list><ref id=""r1""><pub-id pub-id-type=""doi"">10.1/a</pub-id></ref><ref id=""r2""><pub-id pub-id-type=""doi"">10.1/b</pub-id></ref></ref-list></back></article>")
        WoSandScopus.PmcExtractSpecifiedInfoFromAllXmlFilesInFolderAndSubfolders(P("p"), 2, P("o2.txt"), P("o2.jinfo.txt"), "", "research-article", 4, New Search)
        Assert.Equal({"9" & T & T & "[nosection]" & T & "10.1/a", "9" & T & T & "introduction" & T & "10.1/b"}, R("o2.txt").Skip(1).ToArray())
        WoSandScopus.PmcExtractSpecifiedInfoFromAllXmlFilesInFolderAndSubfolders(P("p"), 3, P("o3.txt"), P("o3.jinfo.txt"), "", "research-article", 4, New Search)
        ' Mode 3 gives "[preamble]" with 25, the length of "A preamble cites 1 first.", and
        ' "introduction" with 31, which is 12 for the title plus 19 for "Intro cites 2 here.".
        Assert.EndsWith(T & "[preamble]" & T & "25" & T & "introduction" & T & "31", R("o3.txt")(1))
    End Sub

    <Fact>
    Public Sub ResultsCheckedAgainstTheirWholeIssue()
        ' IDs other than the Scopus download test's: a run skips the records that it has already got.
        WriteStore("api.elsevier.com/scopus.tsv", "dc:identifier" & T & "dc:title" & T & "prism:publicationName" & T & "prism:volume" & T & "prism:issueIdentifier" & T & "prism:coverDate" & T & "citedby-count", "SCOPUS_ID:11" & T & "T1" & T & "J Inf" & T & "4" & T & "2" & T & "2010-01-01" & T & "5", "SCOPUS_ID:12" & T & "T2" & T & "J Inf" & T & "4" & T & "2" & T & "2010-01-01" & T & "1", "SCOPUS_ID:13" & T & "T3" & T & "J Inf" & T & "4" & T & "2" & T & "2010-01-01" & T & "0", "SCOPUS_ID:14" & T & "T4" & T & "J Inf" & T & "5" & T & "1" & T & "2011-01-01" & T & "9")
        ' A 25-cell row in the Sapi layout, with volume 4 and issue 2 at cells 4 and 5.
        Dim sRow(24) As String
        sRow(0) = "SCOPUS_ID:11" : sRow(1) = "T1" : sRow(2) = "J Inf" : sRow(4) = "4" : sRow(5) = "2" : sRow(10) = "2010-01-01" : sRow(13) = "5" : sRow(14) = "Smith J."
        W("s/r.txt", sSapiHeader, String.Join(T, sRow))
        ' The issues folder must exist before the call.
        Directory.CreateDirectory(P("issues"))
        ' Source, volume, issue, date, citations and authors are passed as columns 2, 4, 5, 10, 13
        ' and 14. The remaining arguments are 1, an API key, the issues folder and an empty list.
        WoSandScopus.i_CompareScopusResultsWithWholeIssue({P("s/r.txt")}, 2, 4, 5, 10, 13, 14, 1, "key", P("issues"), {}, New Search)
        ' The stats file is named after the input with "_stats" added. Issue 4/2 holds three
        ' articles with 5, 1 and 0 citations, which gives the 6 and the 3 found in the row.
        Assert.Contains(T & "6" & T & "3" & T & "1" & T & "1.0" & T & "1" & T, R("s/r_stats.txt")(1))
        ' The issue file holds a header plus the three articles of volume 4, issue 2. Record 14 is
        ' from another issue and is left out.
        Assert.Equal(4, File.ReadAllLines(Directory.GetFiles(P("issues"), "Issues *.txt")(0)).Length)
    End Sub

    <Fact>
    Public Sub MendeleyReadersByReaderCountry()
        ' The reader counts per country are the last two columns, from position 6 counted from 0.
        ' Only row A is from 2014.
        Dim sIn As String = W("m.txt", "Authors" & T & "Countries" & T & "Cites" & T & "Readers" & T & "Year" & T & "Type" & T & "UnitedStates" & T & "Canada", "A" & T & "USA" & T & "3" & T & "10" & T & "2014" & T & "Article" & T & "4" & T & "2", "B" & T & "USA" & T & "1" & T & "5" & T & "2013" & T & "Article" & T & "5" & T & "0")
        WoSandScopus.CalculateTotalMendeleyReadersFromCountries({sIn}, 3, 4, 5, "2014", 1, 2, 6, "Article", P("o.txt"), New Search)
        ' Row A is copied and two cells are added: 6, which is the 4 + 2 of its country columns,
        ' and 10, its readers.
        Assert.StartsWith(sIn & T & "6" & T & "10" & T, R("o.txt")(1))
    End Sub

    <Fact>
    Public Sub FractionalAuthorContributions()
        ' A Score column (25) is added after the 25 Sapi cells. Paper 1 scores 4 and has two
        ' authors; paper 2 scores 2 and has author 7 alone.
        W("f/s.txt", sSapiHeader & T & "Score", Sapi("SCOPUS_ID:1", "T1", "J", "2010-01-01", "3", "Smith J.|Brown B.", "John|Bo", "7|8", "UK|France", "Oxford|Paris") & T & "4", Sapi("SCOPUS_ID:2", "T2", "J", "2012-01-01", "1", "Smith J.", "John", "7", "UK", "Oxford") & T & "2")
        ' Columns counted from 0 include 16 for author IDs, 15 first names, 14 names, 19
        ' affiliations, 20 countries, 25 score and 21 query. The -1 marks a column that is not
        ' used.
        WoSandScopus.i_ListAuthorsAndFractionalContributionsByAuthorIdFolder(P("f/s.txt"), False, False, 0, 16, 15, 14, 19, 20, 25, -1, 21, New Search)
        ' Author 7's fractional count is 1/2 + 1 = 1.5 and the score cell is (4 × 0.5 + 2 × 1) /
        ' 1.5 = 2.667, a mean weighted by those shares. Author 8 has only the half share of paper
        ' 1, so 0.5 and 4. The output is named after the input with "AuthorStats" added.
        Assert.Equal({"7" & T & "Smith" & T & "John" & T & "Oxford" & T & "UK" & T & "3" & T & "2" & T & "2.66666666666667" & T & "1.5" & T & "4/2/1|2/1/2", "8" & T & "Brown" & T & "Bo" & T & "Paris" & T & "France" & T & "4" & T & "1" & T & "4" & T & "0.5" & T & "4/2/1"}, R("f/sAuthorStats.txt").Skip(1).ToArray())
    End Sub

    <Fact>
    Public Sub ArticleTypesByJournalOfAPmcTree()
        For Each sName As String In {"a", "b", "c"}
            ' Three articles in journal folder J1. Article b is a review and the others are
            ' research articles.
            W("t/J1/" & sName & ".nxml", "<article article-type=""" & If(sName = "b", "review-article", "research-article") & """><front><journal-title>J One</journal-title><article-title>Article " & sName & "</article-title></front><body><p>x</p></body></article>")
        Next
        WoSandScopus.PmcSummariseTypesByJournal(P("t"), P("o.txt"), New Search)
        ' The journal row gives its title, its total of 3, an empty cell, and then each type with
        ' its count.
        Assert.EndsWith(T & "J One" & T & "3" & T & T & "research-article" & T & "2" & T & "review-article" & T & "1", R("o.txt")(1))
    End Sub

    <Fact>
    Public Sub ReferencesCountedBySection()
        ' Section names are given in a fixed order separated by "|". Each row is one paper section
        ' and lists its reference DOIs separated by spaces.
        WoSandScopus.PmcAverageCitationCountBySection(W("r.txt", "SourcePmcID" & T & "SourceDoi" & T & "Section" & T & "RefDoiList", "P1" & T & "10.1/a" & T & "Introduction" & T & "10.9/x 10.9/y", "P1" & T & "10.1/a" & T & "Methods" & T & "10.9/z", "P2" & T & "10.1/b" & T & "Discussion" & T & "10.9/x"), "Introduction|Background|Methods|Results|Discussion|Conclusion", P("o.txt"), New Search)
        ' After the two IDs there is one leading cell and then one cell per listed section. P1's
        ' two Introduction DOIs land in the second cell and its Methods DOI in the fourth. P2's
        ' Discussion DOI is in the sixth.
        Assert.Equal({"P1" & T & "10.1/a" & T & "0" & T & "2" & T & "0" & T & "1" & T & "0" & T & "0" & T & "0", "P2" & T & "10.1/b" & T & "0" & T & "0" & T & "0" & T & "0" & T & "0" & T & "1" & T & "0"}, R("o.txt").Skip(1).ToArray())
    End Sub

    <Fact>
    Public Sub AuthorNamesByCountryInTheArchive()
        ' Author 7 (John Smith) is in both UK papers, and author 8 (Bo Brown) is in the French
        ' one.
        W("r/2010 in 2019/Scopus/1101 a_ScopusResults.txt", sSapiHeader, Sapi("SCOPUS_ID:1", "T1", "J", "2010-01-01", "3", "Smith J.|Brown B.", "John|Bo", "7|8", "United Kingdom|France"), Sapi("SCOPUS_ID:2", "T2", "J", "2010-02-01", "1", "Smith J.", "John", "7", "United Kingdom"))
        ' The countries are given separated by "|", for the archive years 2010 to 2010. The first
        ' output file counts first names and the second counts last names.
        WoSandScopus.CountAuthorNamesByCountry("United Kingdom|France", False, False, False, "", P("r"), 2010, 2010, P("f.txt"), P("l.txt"), New Search)
        ' John counts 1 even though he is on two papers. The table has no row for Bo.
        Assert.Equal({"Name\Country" & T & "United Kingdom" & T & "France", "John" & T & "1" & T & "0"}, R("f.txt"))
        ' The last names are Smith for the UK and Brown for France.
        Assert.Equal({"Smith" & T & "1" & T & "0", "Brown" & T & "0" & T & "1"}, R("l.txt").Skip(1).ToArray())
    End Sub

    <Fact>
    Public Sub CountryAuthorshipShares()
        ' Countries are separated by "|"; record 1 is shared between two countries and record 2
        ' has one.
        Dim sIn As String = W("a.txt", "ID" & T & "Authors" & T & "Countries" & T & "Cites" & T & "Readers" & T & "Year" & T & "Type", "1" & T & "Smith|Jones" & T & "United Kingdom|United States" & T & "4" & T & "10" & T & "2014" & T & "Article", "2" & T & "Brown" & T & "United Kingdom" & T & "2" & T & "5" & T & "2014" & T & "Article")
        ' The output is named after the input with "_NatShar" added.
        WoSandScopus.CalculateAuthorshipSharesForCountries({sIn}, 1, 4, 5, 6, "2014", 2, 3, 7, "Article", "", New Search)
        ' Record 1 shows citations 4 and readers 10, then ln(1 + 4) = 1.6094 and ln(1 + 10) =
        ' 2.3979. Its two countries get 0.5 each in the share columns.
        Assert.StartsWith("1" & T & "4" & T & "10" & T & "10" & T & "1.6094" & T & "2.3979" & T & "0.5" & T & "0" & T & "0" & T & "0" & T & "0.5" & T, R("a_NatShar.txt")(1))
        ' Record 2 shows ln 3 = 1.0986 and ln 6 = 1.7918, and its single country takes the whole
        ' share, 1.
        Assert.StartsWith("2" & T & "2" & T & "5" & T & "5" & T & "1.0986" & T & "1.7918" & T & "1" & T, R("a_NatShar.txt")(2))
    End Sub

    <Fact>
    Public Sub DoiInOtherCaseIsADuplicateAndAShortDoiIsNoDoi()
        ' Row b repeats a's DOI in upper case. Row d's "10.1000/xy" is shorter than the others.
        WoSandScopus.FilterOutDOIandPubmedDuplicatesFromScopus(W("s.txt", "T" & T & "DOI" & T & "PMID", "a" & T & "10.1000/xyz123" & T & "", "b" & T & "10.1000/XYZ123" & T & "", "c" & T & "10.1000/xyz456" & T & "", "d" & T & "10.1000/xy" & T & ""), 2, 3, P("o.txt"))
        ' The DOI comparison ignores case, so b is dropped as a duplicate of a.
        Assert.Equal({"a", "c"}, R("o.txt").Select(Function(s) s.Split(ChrW(9))(0)).ToArray())
        ' The short DOI is treated as no DOI, so d goes to the no-info file with the header.
        Assert.Equal({"T", "d"}, R("o_noInfo.txt").Select(Function(s) s.Split(ChrW(9))(0)).ToArray())
    End Sub

    <Fact>
    Public Sub DimensionsJsonToTabRows()
        ' The file's first line is the query and the second line the JSON reply.
        W("d.json", "search publications for ""citation"" return publications limit 49", "{""_stats"": {""total_count"": 1, ""limit"": 49, ""offset"": 0}, ""publications"": [{""id"": ""pub.1000001"", ""title"": ""Citation analysis"", ""journal"": {""id"": ""jour.1"", ""title"": ""J Inf""}, ""year"": 2010, ""volume"": ""4"", ""issue"": ""2"", ""pages"": ""1-10"", ""doi"": ""10.1000/abc"", ""type"": ""article"", ""times_cited"": 5, ""author_affiliations"": [[{""first_name"": ""John"", ""last_name"": ""Smith"", ""researcher_id"": ""ur.1"", ""affiliations"": []}]]}]}")
        WoSandScopus.DimensionsConvertJsonToTabDelimited(P("d.json"), "citation", P("o.txt"), False, New Search)
        ' The cells are the ID, title, journal title, journal ID, volume, issue, pages, type, an
        ' empty cell, the DOI, the year, two empty cells, the times cited, the full name, the
        ' first name and the researcher ID. Then come 11 empty cells and finally the query text
        ' given as the second argument.
        Assert.Equal(String.Join(T, "pub.1000001", "Citation analysis", "J Inf", "jour.1", "4", "2", "1-10", "article", "", "10.1000/abc", "2010", "", "", "5", "John Smith", "John", "ur.1") & New String(ChrW(9), 11) & "citation", R("o.txt")(1))
    End Sub

    <Fact>
    Public Sub DimensionsJsonFirstAuthorWithoutFirstNameKept()
        ' The first author has an empty first name.
        W("d.json", "search publications for ""citation"" return publications limit 49", "{""_stats"": {""total_count"": 1, ""limit"": 49, ""offset"": 0}, ""publications"": [{""id"": ""pub.1000001"", ""title"": ""Citation analysis"", ""year"": 2010, ""author_affiliations"": [[{""first_name"": """", ""last_name"": ""Smith"", ""researcher_id"": ""ur.1"", ""affiliations"": []}, {""first_name"": ""Mary"", ""last_name"": ""Jones"", ""researcher_id"": ""ur.2"", ""affiliations"": []}]]}]}")
        WoSandScopus.DimensionsConvertJsonToTabDelimited(P("d.json"), "citation", P("o.txt"), False, New Search)
        ' Names are first name + " " + last name, so the first author becomes " Smith". The
        ' first-name cell starts with an empty entry before "|Mary", so the author keeps the
        ' position in every list.
        Assert.Equal({" Smith|Mary Jones", "|Mary", "ur.1|ur.2"}, R("o.txt")(1).Split(ChrW(9)).Skip(14).Take(3).ToArray())
    End Sub

    <Fact>
    Public Sub DimensionsSearchesRunAgainstTheStandIn()
        ' The JSON lines file holds two publications, and only the first mentions open data.
        WriteStore("app.dimensions.ai/publications.jsonl", "{""id"": ""pub.1"", ""title"": ""Open data in science"", ""journal"": {""id"": ""jour.1"", ""title"": ""J Inf""}, ""year"": 2019, ""doi"": ""10.1000/od1"", ""times_cited"": 3}", "{""id"": ""pub.2"", ""title"": ""Closed doors"", ""year"": 2018}")
        WoSandScopus.DimensionsRunSearches("https://app.dimensions.ai/", "user", "secret", W("q.txt", "Queries", "search publications for ""open data"" return publications"), False, P("dim.txt"), New Search)
        ' The header plus the one publication found.
        Assert.Equal(2, R("dim.txt").Length)
        Assert.StartsWith("pub.1" & T & "Open data in science" & T & "J Inf" & T & "jour.1", R("dim.txt")(1))
        ' The log is named after the output with ".log" and its last line ends with two counts of
        ' 1.
        Assert.EndsWith(T & "1" & T & "1", R("dim.log").Last())
    End Sub

    <Fact>
    Public Sub RePEcPublicationsWithCitations()
        ' Each line is a cited handle followed by its citing handles, which are separated by "#".
        ' Paper 1 has two citations and paper 2 none.
        W("iscited.txt", "repec:abc:wpaper:1 repec:x:y:2#repec:x:y:3", "repec:abc:wpaper:2")
        ' Each ReDIF record is a block of "Field: value" lines ending with a blank line. Paper 9
        ' is not cited.
        W("rdf/s/a.rdf", "Template-Type: ReDIF-Paper 1.0", "Title: Money, C+ and banks", "Year: 2010", "Handle: RePEc:abc:wpaper:1", "", "Template-Type: ReDIF-Paper 1.0", "Title: Uncited paper", "Handle: RePEc:abc:wpaper:9", "")
        WoSandScopus.RePEcMatchPubAndCitationInformation(P("iscited.txt"), P("rdf"), P("o.txt"), New Search)
        Dim sOut() As String = R("o.txt")
        ' The header plus the two records found under rdf.
        Assert.Equal(3, sOut.Length)
        ' The handle is written without its "RePEc:" prefix, and a title that holds a comma stays
        ' in one cell. Paper 1's citation count, 2, follows the template type.
        Assert.StartsWith("abc:wpaper:1" & T & T & "Money, C+ and banks" & T & T & "2010" & T & T & T & T & "ReDIF-Paper 1.0" & T & "2" & T, sOut(1))
        Assert.StartsWith("abc:wpaper:9" & T & T & "Uncited paper" & T, sOut(2))
        ' Paper 9 is not listed in the citation file and gets 0.
        Assert.Contains(T & "ReDIF-Paper 1.0" & T & "0" & T, sOut(2))
    End Sub

    <Fact>
    Public Sub RePEcCitationFileWithAnEmptyLineIsReadToTheEnd()
        ' A blank line separates paper 1's entry from paper 9's.
        W("iscited.txt", "repec:abc:wpaper:1 repec:x:y:2#repec:x:y:3", "", "repec:abc:wpaper:9 repec:x:y:4")
        W("rdf/s/a.rdf", "Template-Type: ReDIF-Paper 1.0", "Title: Money, C+ and banks", "Year: 2010", "Handle: RePEc:abc:wpaper:1", "", "Template-Type: ReDIF-Paper 1.0", "Title: Cited once", "Handle: RePEc:abc:wpaper:9", "")
        WoSandScopus.RePEcMatchPubAndCitationInformation(P("iscited.txt"), P("rdf"), P("o.txt"), New Search)
        Dim sOut() As String = R("o.txt")
        Assert.Contains(T & "ReDIF-Paper 1.0" & T & "2" & T, sOut(1))
        ' Paper 9's single citation is still found after the blank line.
        Assert.Contains(T & "ReDIF-Paper 1.0" & T & "1" & T, sOut(2))
    End Sub

    <Fact>
    Public Sub CitationIndexDocumentsToYears()
        ' The index keeps the ID in column 0 and the year in column 3. The nine tabs pad out the
        ' cells that are not used.
        W("ci/CitationIndex.txt", "ID" & T & "Doi" & T & "Title" & T & "Year", "1" & T & "10.1/a" & T & "A" & T & "2001" & New String(ChrW(9), 9) & "k1" & T & "1" & T & "1", "2" & T & "10.1/b" & T & "B" & T & "2005" & New String(ChrW(9), 9) & "k2" & T & "1" & T & "2")
        ' The last column of each reference row holds IDs separated by spaces.
        WoSandScopus.PmcCitationIndexConvertDocumentsToYears(P("ci/CitationIndex.txt"), W("r.txt", "P" & T & "D" & T & "S" & T & "X" & T & "IDs", "P1" & T & "D1" & T & "Intro" & T & "x" & T & "1 2 9", "P1" & T & "D1" & T & "Methods" & T & "x" & T & "2"), False, P("o.txt"), New Search)
        ' Each ID is replaced by its year, 1 → 2001 and 2 → 2005. ID 9, which is missing from the
        ' index, becomes -1, and the other cells stay as they were.
        Assert.Equal({"P" & T & "D" & T & "S" & T & "X" & T & "IDs", "P1" & T & "D1" & T & "Intro" & T & "x" & T & "2001 2005 -1", "P1" & T & "D1" & T & "Methods" & T & "x" & T & "2005"}, R("o.txt"))
    End Sub

    <Fact>
    Public Sub CareerPatternsFromAuthorPaperFiles()
        W("k/a_ScopusResults.txt", sSapiHeader, Sapi("SCOPUS_ID:1", "T1", "J", "2010-01-01", "3", "Smith J.|Brown B.", "John|Bo", "7|8", "United Kingdom|France"), Sapi("SCOPUS_ID:2", "T2", "J", "2012-01-01", "1", "Smith J.", "John", "7", "Spain"))
        Directory.CreateDirectory(P("c"))
        ' This writes the author-paper files that AnalyseCareers reads from the same folder;
        ' AuthPaperDetails is the prefix of their names.
        WoSandScopus.i_CareersListPapersByAuthors(P("k/a_ScopusResults.txt"), False, False, 0, 16, 15, 20, 10, 21, P("c/AuthPaperDetails"), New Search, False)
        WoSandScopus.AnalyseCareers(P("c"), P("c/careers"), New Search)
        ' The count of files is 5 × 4 × 6 = 120, named "careers art…".
        Assert.Equal(5 * 4 * 6, Directory.GetFiles(P("c"), "careers art*.txt").Length)
        Assert.StartsWith("For each field, the number is United Kingdom authors (all positions), first publishing since 2001", R("c/careers art1 y2001United Kingdom.txt")(0))
        Assert.Equal("Leave Male" & String.Concat(Enumerable.Repeat(T & "0", 27)), R("c/careers art1 y2001United Kingdom.txt")(3))
    End Sub

    <Fact>
    Public Sub CareerTrajectoriesAveragedByGender()
        W("m.lst", "john")
        W("f.lst", "mary")
        ' Each year has three measures: AuthsGeomean, MNLCS and Pubs. Al, found in neither name
        ' list, has 0 publications in 2010.
        W("tr.txt", "ID" & T & "FirstName" & T & "LastName" & T & "Country" & T & "2010AuthsGeomean" & T & "2011AuthsGeomean" & T & "2010MNLCS" & T & "2011MNLCS" & T & "2010Pubs" & T & "2011Pubs", "1" & T & "John" & T & "Smith" & T & "UK" & T & "2" & T & "3" & T & "1" & T & "1.5" & T & "2" & T & "1", "2" & T & "Mary" & T & "Jones" & T & "UK" & T & "4" & T & "5" & T & "0.5" & T & "2.5" & T & "1" & T & "1", "3" & T & "Al" & T & "X" & T & "UK" & T & "1" & T & "1" & T & "1" & T & "1" & T & "0" & T & "1")
        ' The arguments are 2 and 100, followed by the male list, the female list and the stats
        ' file; the gendered stats files are named after it with "Male" and "Female" added.
        WoSandScopus.CareersAverageTrajectoriesSelectAndStats(P("tr.txt"), 2, 100, P("m.lst"), P("f.lst"), P("st.txt"))
        ' In 2010, 1.5000 is the mean of John's 2 and Mary's 1 publications, and 3.0000 is the
        ' mean of their author geomeans 2 and 4. Al's values do not enter these means.
        Assert.StartsWith("2010" & T & "1.5000" & T & "3.0000" & T, R("st.txt")(1))
        ' 0.7500 is the mean of the MNLCS values 1 and 0.5. The limits are 0.75 ∓ 3.1775, which is
        ' 12.71 (the t value for one degree of freedom) times the standard error 0.25. The 2 is
        ' the number of authors.
        Assert.EndsWith(T & "0.7500" & T & "-2.4275" & T & "3.9275" & T & "2" & T & "0.0000" & T & "1.0000", R("st.txt")(1))
        ' The male 2011 line comes from John alone: 1 publication, author geomean 3, MNLCS 1.5.
        Assert.StartsWith("2011" & T & "1.0000" & T & "3.0000" & T & "3.0000" & T & "3.0000" & T & "1.5000", R("stMale.txt")(2))
        ' The female 2010 line comes from Mary: 1 publication, author geomean 4.
        Assert.StartsWith("2010" & T & "1.0000" & T & "4.0000", R("stFemale.txt")(1))
    End Sub

    <Fact>
    Public Sub ScopusResultsPastOnePageAreFetchedByCursorOrByStart()
        Dim sRows As New List(Of String) From {"dc:identifier" & T & "dc:title" & T & "prism:coverDate"}
        For i As Integer = 1 To 27
            ' 27 records with IDs 501 to 527; these IDs appear in no other test.
            sRows.Add("SCOPUS_ID:" & (500 + i) & T & "Paging study " & i & T & "2015-01-01")
        Next
        WriteStore("api.elsevier.com/scopus.tsv", sRows.ToArray())
        ' The first request fails with a 500: the cursor run waits a minute and tries it again.
        WriteStore("api.elsevier.com/fail.txt", "500")
        Dim sMessage As String = ""
        ' The last Boolean before the form is True for this run and False for the second run, and
        ' the two runs write to different files.
        WoSandScopus.i_RunScopusQueriesAndSaveResults(W("q.txt", "TITLE(paging)"), "key", True, False, P("c.json"), P("c.txt"), False, True, New Search, sMessage)
        ' The header plus all 27 records, so the run goes past its first page.
        Assert.Equal(28, R("c.txt").Length)
        WoSandScopus.i_RunScopusQueriesAndSaveResults(W("q2.txt", "TITLE(paging)"), "key", True, False, P("s.json"), P("s.txt"), False, False, New Search, sMessage)
        ' The second way of paging returns the same 27 records.
        Assert.Equal(28, R("s.txt").Length)
    End Sub

    <Fact>
    Public Sub ScopusResultsOneRecordPastAPageAreFetchedByStart()
        Dim sRows As New List(Of String) From {"dc:identifier" & T & "dc:title" & T & "prism:coverDate"}
        For i As Integer = 1 To 26
            ' 26 records with IDs 601 to 626.
            sRows.Add("SCOPUS_ID:" & (600 + i) & T & "Paging study " & i & T & "2015-01-01")
        Next
        WriteStore("api.elsevier.com/scopus.tsv", sRows.ToArray())
        Dim sMessage As String = ""
        WoSandScopus.i_RunScopusQueriesAndSaveResults(W("q.txt", "TITLE(paging)"), "key", True, False, P("s.json"), P("s.txt"), False, False, New Search, sMessage)
        ' The header plus 26 records, so a single record past the first page is not lost.
        Assert.Equal(27, R("s.txt").Length)
    End Sub

    <Fact>
    Public Sub ArticlesMatchedToTheirArchiveRecords()
        ' Two archive records in field 1101.
        W("r/2010 in 2019/Scopus/1101 a_ScopusResults.txt", sSapiHeader, Sapi("SCOPUS_ID:1", "T1", "J", "2010-01-01", "3", "Smith J.", "John", "7", "United Kingdom"), Sapi("SCOPUS_ID:2", "T2", "J", "2010-02-01", "1", "Smith J.", "John", "7", "United Kingdom"))
        ' The list's IDs are column 0 and are plain numbers, without "SCOPUS_ID:". The archive
        ' years are 2010 to 2010, followed by False.
        WoSandScopus.MatchArticlesWithScopusAPIFilesSaveLine(W("l.txt", "ID" & T & "Note", "2" & T & "x", "9" & T & "y"), 0, P("r"), 2010, 2010, False, P("o.txt"), New Search)
        ' ID 2 is matched by its number. Its row gets the whole archive record and the field codes
        ' that hold it, each followed by "|". ID 9 is not found and its row stays unchanged.
        Assert.Equal({"2" & T & "x" & T & Sapi("SCOPUS_ID:2", "T2", "J", "2010-02-01", "1", "Smith J.", "John", "7", "United Kingdom") & T & "1101|", "9" & T & "y"}, R("o.txt").Skip(1).ToArray())
        ' The second file adds only the "Field(s)" column to each list row.
        Assert.Equal({"ID" & T & "Note" & T & "Field(s)", "2" & T & "x" & T & "1101|", "9" & T & "y"}, R("oFields.txt"))
    End Sub

    <Fact>
    Public Sub RegressionCovariatesForArticles()
        ' The list's IDs as the archive writes them.
        W("f.lst", "Name", "mary")
        ' The list files start with a "Name" header line.
        W("m.lst", "Name", "john")
        ' Paper 1 has John in the UK and Mary in France. Paper 2 has John alone.
        W("r/2010 in 2019/Scopus/1101 a_ScopusResults.txt", sSapiHeader, Sapi("SCOPUS_ID:1", "T1", "J", "2010-01-01", "3", "Smith J.|Jones M.", "John|Mary", "7|9", "United Kingdom|France", "Oxford|Paris"), Sapi("SCOPUS_ID:2", "T2", "J", "2010-02-01", "1", "Smith J.", "John", "7", "United Kingdom", "Oxford"))
        ' The list holds the full "SCOPUS_ID:1" form, and its IDs are column 0.
        WoSandScopus.MatchArticlesWithScopusAPIFilesAddRegressionCovariates({W("l.txt", "ID" & T & "Note", "SCOPUS_ID:1" & T & "x")}, 0, P("r"), 2010, 2010, P("f.lst"), P("m.lst"), New Search)
        ' The covariate file is named after the list with "_cov" added. Its row starts with the
        ' list row followed by three cells of 2.
        Assert.StartsWith("SCOPUS_ID:1" & T & "x" & T & "2" & T & "2" & T & "2" & T, R("l_cov.txt")(1))
        ' The record file (named with "_covRec" added) ends with the matched archive record,
        ' unchanged.
        Assert.EndsWith(T & Sapi("SCOPUS_ID:1", "T1", "J", "2010-01-01", "3", "Smith J.|Jones M.", "John|Mary", "7|9", "United Kingdom|France", "Oxford|Paris"), R("l_covRec.txt")(1))
    End Sub

    <Fact>
    Public Sub ArticlesFoundByQueryCountryAndGender()
        W("f.lst", "Name", "mary")
        W("m.lst", "Name", "john")
        ' Paper 1 has a UK first author, John. Paper 2 has Mary, who is female. Paper 3's title
        ' lacks "study".
        W("r/2010 in 2019/Scopus/1101 a_ScopusResults.txt", sSapiHeader, Sapi("SCOPUS_ID:1", "Citation study", "J", "2010-01-01", "3", "Smith J.|Brown B.", "John|Bo", "7|8", "United Kingdom|France", "Oxford|Paris"), Sapi("SCOPUS_ID:2", "Citation study two", "J", "2010-02-01", "1", "Jones M.", "Mary", "9", "United Kingdom", "Oxford"), Sapi("SCOPUS_ID:3", "Other work", "J", "2010-02-01", "1", "Smith J.", "John", "7", "United Kingdom", "Oxford"))
        ' The country is the UK, the gender "M", the field 1101 and the title text "study", for
        ' the years 2010 to 2010.
        WoSandScopus.FindArticlesWithinScopusAPIFilesFirstNames("United Kingdom", "M", P("f.lst"), P("m.lst"), 1101, "study", P("r"), 2010, 2010, P("o.txt"), New Search)
        ' Only paper 1's first author qualifies, written in lower case under a "Name" header.
        Assert.Equal({"Name", "john"}, R("o.txt"))
        ' The frequency file is named after the output with "_freq" added.
        Assert.Equal({"Text" & T & "Frequency", "john" & T & "1"}, R("o_freq.txt"))
    End Sub

    <Fact>
    Public Sub ScoreFilesToRInput()
        ' A 77-cell header, c0 to c76.
        Dim sRows As New List(Of String) From {String.Join(T, Enumerable.Range(0, 77).Select(Function(i) "c" & i))}
        For Each sValues() As String In {({"2010", "4", "1.5", "UK|France", "7"}), ({"2011", "2", "0.5", "UK", "3"})}
            Dim sCols(76) As String
            ' Year, citations, NLCS, countries and score are placed in cells 10, 13, 18, 20 and
            ' 76.
            sCols(10) = sValues(0) : sCols(13) = sValues(1) : sCols(18) = sValues(2) : sCols(20) = sValues(3) : sCols(76) = sValues(4)
            sRows.Add(String.Join(T, sCols))
        Next
        W("rr/a_ScopusResults.txt", sRows.ToArray())
        ' Every file in the folder is converted; the 0 is a numeric argument whose role this data
        ' does not show.
        WoSandScopus.ScopusApiConvertToRInputAllFiles(P("rr"), 0, New Search)
        ' The output is named after the input with " R" added. LogAuthors matches ln of the number
        ' of country entries: ln 2 = 0.693147180559945 for "UK|France" and ln 1 = 0 for "UK". Each
        ' country column holds that row's share: 0.5 and 0.5, or 1.
        Assert.Equal({"Score" & T & "NLCS" & T & "Citations" & T & "LogAuthors" & T & "Year" & T & "UK" & T & "France" & T & "Other", "7" & T & "1.5" & T & "4" & T & "0.693147180559945" & T & "2010" & T & "0.5" & T & "0.5" & T & "0", "3" & T & "0.5" & T & "2" & T & "0" & T & "2011" & T & "1" & T & "0" & T & "0"}, R("rr/a_ScopusResults R.txt"))
    End Sub

    <Fact>
    Public Sub CountryMnlcsByField()
        W("r/2010 in 2019/Scopus/1101 a_ScopusResults.txt", sSapiHeader, Sapi("SCOPUS_ID:1", "T1", "J", "2010-01-01", "3", "Smith J.|Brown B.", "John|Bo", "7|8", "UK|France"), Sapi("SCOPUS_ID:2", "T2", "J", "2010-02-01", "1", "Smith J.", "John", "7", "UK"))
        ' The mean log for field 1101 is 1, so each normalised value equals its own ln(1 + c).
        W("r/2010 in 2019/publicationNlcsAll_fields.txt", "Field" & T & "Name" & T & "MeanLog", "1101" & T & "Agri" & T & "1")
        ' Archive years 2010 to 2010.
        WoSandScopus.ScopusApiCalculateCountryMnlcs(P("r"), 2010, 2010, P("o.txt"), New Search)
        Dim sOut() As String = R("o.txt")
        Assert.Equal({"UK" & T & "0.924196240746594" & T & "0.924196240746594", "France" & T & "1.38629436111989" & T & "1.38629436111989"}, sOut.Skip(2).Take(2).ToArray())
        ' The last two rows hold the fractional counts: the UK 0.5 + 1 = 1.5, and France 0.5.
        Assert.Equal({"UK" & T & "1.5" & T & "1.5", "France" & T & "0.5" & T & "0.5"}, sOut.Skip(sOut.Length - 2).ToArray())
    End Sub

    <Fact>
    Public Sub ArticleNlcsFilesOfTheArchive()
        ' The field means come from the year's MNLCS report (column 8 of its field rows).
        W("r/2010 in 2019/Scopus/1101 a_ScopusResults.txt", sSapiHeader, Sapi("SCOPUS_ID:1", "T1", "J", "2010-01-01", "3", "Smith J.", "John", "7", "UK"), Sapi("SCOPUS_ID:2", "T2", "J", "2010-02-01", "1", "Smith J.", "John", "7", "UK"))
        ' The field row of the report puts the mean 2 in its eighth cell, and a "========" line
        ' follows.
        W("r/2010 in 2019/Report 2010.txt", "MNLCS report", "Set (e.g.,Field/Year)" & T & "a", "1101 Agri" & T & "0" & T & "0" & T & "0" & T & "0" & T & "0" & T & "0" & T & "2", "========")
        WoSandScopus.ScopusApiMakeArticleIdTabNlcsFiles(P("r"), New Search)
        ' The IDs are written without their "SCOPUS_ID:" prefix, under a header.
        Assert.Equal({"ScopusId", "1", "2"}, R("r/2010 in 2019/publicationIDs.txt"))
        ' Each row holds the field mean 2.000 and the normalised value ln(1 + c) / 2: 1.386 / 2 =
        ' 0.693 for 3 citations and 0.693 / 2 = 0.347 for 1 citation. Then come the year, the
        ' field code, 1, the field's full name and the raw citations.
        Assert.Equal({"1" & T & "2.000" & T & "0.693" & T & "2010" & T & "1101" & T & "1" & T & "Agricultural and Biological Sciences (miscellaneous)" & T & "3", "2" & T & "2.000" & T & "0.347" & T & "2010" & T & "1101" & T & "1" & T & "Agricultural and Biological Sciences (miscellaneous)" & T & "1"}, R("r/2010 in 2019/publicationNlcs.txt").Skip(1).ToArray())
    End Sub

    <Fact>
    Public Sub CountsPerYearByFieldOfTheArchive()
        W("r/2010 in 2019/Scopus/1101 a_ScopusResults.txt", sSapiHeader, Sapi("SCOPUS_ID:1", "T1", "J", "2010-01-01", "3", "Smith J.|Brown B.", "John|Bo", "7|8", "United Kingdom|France", "Oxford|Paris"), Sapi("SCOPUS_ID:2", "T2", "J", "2010-02-01", "1", "Smith J.", "John", "7", "United Kingdom", "Oxford"))
        W("r/2010 in 2019/Report 2010.txt", "MNLCS report", "Set (e.g.,Field/Year)" & T & "a", "1101 Agri" & T & "0" & T & "0" & T & "0" & T & "0" & T & "0" & T & "0" & T & "2", "========")
        ' The first ten arguments are 0, empty strings and False flags. The output prefix "c"
        ' makes the file "cBroad.txt" in the test folder.
        WoSandScopus.ScopusApiCountAuthorsCountriesInstitutionsCitationsPerYearByField(0, "", False, False, "", "", "", "", "", "", P("r"), 2010, 2010, P("c"), New Search)
        Dim sHead() As String = R("cBroad.txt")(0).Split(ChrW(9)), sRow() As String = R("cBroad.txt")(1).Split(ChrW(9))
        ' Columns are looked up by their header names, so the test does not depend on their
        ' position.
        Assert.Equal("2", sRow(Array.IndexOf(sHead, "Agricultural and Biological Sciences_articles")))
        ' 1.414214 = √(2 × 1), the geometric mean of the author counts 2 and 1.
        Assert.Equal("1.414214", sRow(Array.IndexOf(sHead, "Agricultural and Biological Sciences_GeomeanAuthors")))
        ' 0.520000 is the mean of the two normalised values 0.693 and 0.347.
        Assert.Equal("0.520000", sRow(Array.IndexOf(sHead, "Agricultural and Biological Sciences_MNLCS")))
        ' Another file is written in the archive's year folder, with the ID in lower case.
        Assert.StartsWith("scopus_id:1" & T & "2.000" & T & "0.693" & T, R("r/2010 in 2019/publicationNlcsAll.txt")(1))
    End Sub

    <Fact>
    Public Sub JournalsWithManyUncitedArticlesDropped()
        For iYear As Integer = 1996 To 2018
            ' Archive folders cover the years 1996 to 2018, named "in 2018" before 2015 and "in
            ' 2020" from 2015 on. Each year J1 has two uncited articles and J2 one article with 4
            ' citations.
            W("a/" & iYear & " in " & If(iYear < 2015, "2018", "2020") & "/Scopus/1101 a_ScopusResults.txt", sSapiHeader, Sapi("SCOPUS_ID:1", "T1", "J1", iYear & "-01-01", "0", "A", "B", "1", "UK"), Sapi("SCOPUS_ID:2", "T2", "J1", iYear & "-01-01", "0", "A", "B", "1", "UK"), Sapi("SCOPUS_ID:3", "T3", "J2", iYear & "-01-01", "4", "A", "B", "1", "UK"))
        Next
        ' A later file meeting its journals in another order must not take the earlier file's counts.
        W("a/2011 in 2018/Scopus/1101 a_ScopusResults.txt", sSapiHeader, Sapi("SCOPUS_ID:3", "T3", "J2", "2011-01-01", "4", "A", "B", "1", "UK"), Sapi("SCOPUS_ID:1", "T1", "J1", "2011-01-01", "0", "A", "B", "1", "UK"), Sapi("SCOPUS_ID:2", "T2", "J1", "2011-01-01", "0", "A", "B", "1", "UK"))
        ' The arguments are 2 and 0.5, and the new file set goes to folder n.
        WoSandScopus.RemoveJournalsWithTooManyUncitedArticlesAndMakeNewScopusApiFileset(P("a"), 2, 0.5, P("n"), New Search)
        ' J1 is dropped and J2's article is kept, in a file with the same relative path under n.
        Assert.Equal({sSapiHeader, Sapi("SCOPUS_ID:3", "T3", "J2", "2010-01-01", "4", "A", "B", "1", "UK")}, R("n/2010 in 2018/Scopus/1101 a_ScopusResults.txt"))
        Assert.Equal({sSapiHeader, Sapi("SCOPUS_ID:3", "T3", "J2", "2011-01-01", "4", "A", "B", "1", "UK")}, R("n/2011 in 2018/Scopus/1101 a_ScopusResults.txt"))
        ' The AllData file has a single row for the field file's J2 article: an empty group, raw
        ' data 4 and 1.000000.
        Assert.Equal({"Set" & T & "Group" & T & "RawData" & T & "RawDataNormLogTrans", "1101 a_ScopusResults" & T & T & "4" & T & "1.000000"}, R("n/2010 in 2018/AllData 2010.txt"))
        ' A report is also written in folders named "in 2020".
        Assert.True(File.Exists(P("n/2016 in 2020/Report 2016.txt")))
    End Sub

    <Fact>
    Public Sub LaterYearsWithinTheEarlierYearsInterval()
        ' The test owns the writer and closes it after the call.
        Dim swOut As New StreamWriter(P("o.txt"))
        ' Each row is a journal and year followed by a geometric mean with its 95% limits. 2011's
        ' 2.5 lies inside 2010's range 1 to 3, while 2012's 5 lies outside 2011's range 1.5 to
        ' 3.5. 2015 is passed as the year.
        WoSandScopus.ConfidenceIntervalInCitationTimeSeries(W("t.txt", "Row (type)" & T & "Arithmetic mean of raw data" & T & "Geomean" & T & "L95" & T & "U95", "J1 2010" & T & "Group" & T & "2" & T & "1" & T & "3", "J1 2011" & T & "Group" & T & "2.5" & T & "1.5" & T & "3.5", "J1 2012" & T & "Group" & T & "5" & T & "4" & T & "6"), "Geomean", 2015, swOut)
        swOut.Close()
        ' The row begins with the input path and then the counts and ratios that the job derives
        ' from those comparisons.
        Assert.StartsWith(P("t.txt") & T & "1" & T & "0.50" & T & "1" & T & "0.50" & T & "2" & T & "0" & T & "0.00" & T & "1" & T & "1.00" & T & "1" & T & "0" & T, R("o.txt")(0))
    End Sub

    <Fact>
    Public Sub PubMedMetadataByDoiAndRowsWithoutAnyIdLeftOut()
        ' The DOI table maps 10.1000/pm1 to PMC77, and the store holds the XML of that article.
        WriteStore("eutils.ncbi.nlm.nih.gov/pmc/doi.tsv", "10.1000/pm1" & T & "PMC77")
        WriteStore("eutils.ncbi.nlm.nih.gov/pmc/PMC77.xml", "<article><front><journal-meta><journal-title>J Med</journal-title></journal-meta><article-meta><title-group><article-title>Open data study</article-title></title-group></article-meta></front></article>")
        ' DOI and PMCID are positions 1 and 2 counted from 0. Row b has neither ID, and row c's
        ' DOI is unknown.
        WoSandScopus.PubMedGetArticleMetadata(W("a.txt", "Title" & T & "DOI" & T & "PMCID", "a" & T & "10.1000/pm1" & T & "", "b" & T & "" & T & "", "c" & T & "10.1000/none" & T & ""), "pmc", 1, 2, "me@example.org", P("o.txt"), New Search)
        Dim sOut() As String = R("o.txt")
        ' The header plus rows a and c; b, which has no ID at all, is left out.
        Assert.Equal(3, sOut.Length)
        Assert.StartsWith("a" & T & "10.1000/pm1" & T & T & "Open data study" & T & T & "J Med" & T, sOut(1))
        Assert.StartsWith("c" & T & "10.1000/none" & T & T & T & T & T, sOut(2))
    End Sub

    <Fact>
    Public Sub PubMedMetadataTakesThePrintYearBeforeTheOnlineYear()
        WriteStore("eutils.ncbi.nlm.nih.gov/pmc/doi.tsv", "10.1000/pm2" & T & "PMC78")
        ' The online year is 2019 and the print year 2020.
        WriteStore("eutils.ncbi.nlm.nih.gov/pmc/PMC78.xml", "<article><front><journal-meta><journal-title>J Med</journal-title></journal-meta><article-meta><title-group><article-title>Open data study</article-title></title-group><pub-date pub-type=""epub""><year>2019</year></pub-date><pub-date pub-type=""ppub""><year>2020</year></pub-date></article-meta></front></article>")
        WoSandScopus.PubMedGetArticleMetadata(W("a.txt", "Title" & T & "DOI" & T & "PMCID", "a" & T & "10.1000/pm2" & T & ""), "pmc", 1, 2, "me@example.org", P("o.txt"), New Search)
        ' The year cell holds 2020, the print year.
        Assert.StartsWith("a" & T & "10.1000/pm2" & T & T & "Open data study" & T & T & "J Med" & T & T & T & T & "2020" & T, R("o.txt")(1))
    End Sub

    <Fact>
    Public Sub MenuItemsAskForTheirFilesAndRunTheirJobs()
        Using frm As New Search
            ' The form is shown before its menu items are clicked.
            frm.Show()
            ' Both dialogs open in the test folder.
            frm.ofdOpenFileDialog.InitialDirectory = sFolder
            frm.sfdSaveFileDialog.InitialDirectory = sFolder
            ' Answers are queued before each click, in the order that item's dialogs ask: the
            ' input file and then the save file.
            dlg.FileNames.Enqueue(W("j.txt", "JournalTitle: Journal of Tests", "MedAbbr: J Tests"))
            dlg.FileNames.Enqueue(P("o.txt"))
            frm.mnuWaPmcAbbreviations.PerformClick()
            ' The arXiv item takes the reply "No", then the saved response page, then the save
            ' file.
            dlg.Replies.Enqueue("No")
            dlg.FileNames.Enqueue(W("x.xml", "<OAI-PMH><ListRecords><record><header><identifier>oai:arXiv.org:1</identifier><datestamp>2020-01-01</datestamp></header><metadata><arXivRaw><id>1</id><title>A title</title></arXivRaw></metadata></record><resumptionToken>tok9</resumptionToken></ListRecords></OAI-PMH>"))
            dlg.FileNames.Enqueue(P("a.txt"))
            frm.mnuWaArXiv.PerformClick()
        End Using
        ' The checks come after the form is disposed.
        Assert.Equal("J Tests" & T & "Journal of Tests", R("o.txt")(1))
        Assert.StartsWith("oai:arXiv.org:1" & T & "2020-01-01" & T & T & "1", R("a.txt")(1))
        ' The resumption token of the page reaches the user as a message.
        Assert.Contains("tok9 is resumption token", dlg.Messages)
    End Sub

    <Fact>
    Public Sub SplitHalfMnlcsCheckOfAllDataFiles()
        Dim sRows As New List(Of String) From {"Set" & T & "Group" & T & "Value"}
        ' 90 rows in one set: rows 1 to 10 are UK and the rest world, with values i Mod 7, so from
        ' 0 to 6.
        For i As Integer = 1 To 90
            sRows.Add("1101 2010" & T & If(i <= 10, "UK", "world") & T & (i Mod 7))
        Next
        W("m/a AllData.txt", sRows.ToArray())
        ' The 0.5 is passed between the folder and the output file.
        WoSandScopus.CalculateAndAssessMNLCSsplitsAllFiles(P("m"), 0.5, P("o.txt"), New Search)
        ' The halves are drawn at random, so only the number of tests is fixed: one set with enough world articles.
        Dim sRow() As String = R("o.txt")(1).Split(ChrW(9))
        ' The first cell ends with the name of the AllData file.
        Assert.EndsWith("a AllData.txt", sRow(0))
        Assert.Equal("1", sRow(2))
    End Sub

    <Fact>
    Public Sub CitationCountsByReferencePosition()
        ' Year is cell 3, DOI cell 6 and citations cell 7. 10.9/x has 3 citations and 10.9/y has
        ' 1.
        W("ext.txt", String.Join(T, Enumerable.Range(0, 14).Select(Function(i) "h" & i)), String.Join(T, {"a", "b", "c", "2010", "d", "e", "10.9/x", "3", "0", "0", "0", "0", "0", "0"}), String.Join(T, {"a", "b", "c", "2011", "d", "e", "10.9/y", "1", "0", "0", "0", "0", "0", "0"}))
        ' P1 cites x before y, and P2 cites y before x.
        WoSandScopus.PmcAverageCitationCountByReferencePosition(W("r.txt", "P" & T & "D" & T & "Section" & T & "Refs", "P1" & T & "D1" & T & "Introduction" & T & "10.9/x 10.9/y", "P2" & T & "D2" & T & "Introduction" & T & "10.9/y 10.9/x"), P("ext.txt"), "Introduction", P("o.txt"))
        ' Each reference position has 3 and 1, and exp((ln 4 + ln 2) / 2) − 1 = 1.828 for both
        ' positions. The row is named "ext", after the extension file.
        Assert.StartsWith("ext" & T & "Introduction" & T & "1.828" & T & "1.828" & T & "0.000" & T, R("o.txt")(1))
    End Sub

    <Fact>
    Public Sub RecordsFromACountryWithAllowedFirstNamesCopied()
        ' Ann and Carl are UK first authors, and Dee is in China.
        W("c/s.txt", sSapiHeader, Sapi("SCOPUS_ID:1", "T1", "J", "2010", "1", "Smith A.", "Ann", "1", "United Kingdom"), Sapi("SCOPUS_ID:2", "T2", "J", "2010", "1", "Wu C.", "Carl", "2", "United Kingdom"), Sapi("SCOPUS_ID:3", "T3", "J", "2010", "1", "Ray D.", "Dee", "3", "China"))
        ' The country is "United Kingdom", followed by four flags, 20 and the allowed first names
        ' Ann and Dee.
        WoSandScopus.CopyFilesWithMatchingCountryAffiliationsMultiple(P("c"), "United Kingdom", False, True, True, True, 20, {"Ann", "Dee"}, New Search)
        ' Only Ann's record qualifies: Carl is not allowed and Dee is not in the UK. The file is
        ' named with "-FirstAuthUk" added.
        Assert.Equal({sSapiHeader, Sapi("SCOPUS_ID:1", "T1", "J", "2010", "1", "Smith A.", "Ann", "1", "United Kingdom")}, R("c/s-FirstAuthUk.txt"))
    End Sub

    <Fact>
    Public Sub StabilityOfEachAllDataFileOfAFolder()
        ' One set (JA 2014) holds world values 0 and 1 and one UK value, 0.
        W("ad/a AllData.txt", "Set" & T & "Group" & T & "RawData", "JA 2014" & T & "world" & T & "0", "JA 2014" & T & "world" & T & "1", "JA 2014" & T & "UK" & T & "0")
        WoSandScopus.TestConfidenceIntervalInPublicationsTimeSeriesAllFiles(P("ad"), False, False, P("ad/st.log"), New Search)
        ' The rows file is named after the save file with "_rows" added. It ends with 0.5000 (the
        ' mean of 0 and 1), 0.9055, and then 1 and 2.
        Assert.EndsWith(T & "0.5000" & T & "0.9055" & T & "1" & T & "2", R("ad/st_rows.txt")(1))
        ' A second run with the same save file replaces the files of the first.
        WoSandScopus.TestConfidenceIntervalInPublicationsTimeSeriesAllFiles(P("ad"), False, False, P("ad/st.log"), New Search)
        Assert.EndsWith(T & "0.5000" & T & "0.9055" & T & "1" & T & "2", R("ad/st_rows.txt")(1))
        ' Prediction limits for 1 in 3: (2.2805 -/+ 2.9684) / (1 + 3 z² / (3 (3 + 3))) / 3.
        W("ap/a AllData.txt", "Set" & T & "Group" & T & "RawData", "JA 2014" & T & "world" & T & "0", "JA 2014" & T & "world" & T & "1", "JA 2014" & T & "world" & T & "2", "JA 2014" & T & "UK" & T & "0")
        ' The True in the third position switches to prediction limits.
        WoSandScopus.TestConfidenceIntervalInPublicationsTimeSeriesAllFiles(P("ap"), False, True, P("ap/st.log"), New Search)
        ' The numbers at the end are the two limits around 0.3333, the UK's 1 of 3, then 1 and 3.
        Assert.EndsWith(T & "-0.1398" & T & "0.3333" & T & "1.0667" & T & "1" & T & "3", R("ap/st_rows.txt")(1))
    End Sub

    <Fact>
    Public Sub DataFilesSplitByJournalClassIntoANewFolder()
        ' The classification file holds the journal in column 0 and the class in column 1.
        W("c.txt", "Journal" & T & "Class", "Nature" & T & "General")
        ' The data files' journal is column 1, and the output goes to a new folder cl.
        WoSandScopus.SplitBibliometricDataByJournal(P("c.txt"), 0, 1, {W("d.txt", "T" & T & "Journal", "a" & T & "Nature", "b" & T & "Unknown")}, 1, P("cl"), New Search)
        ' Each class gets a file named after it, holding the header and the rows of that class.
        ' "Unknown" belongs to no class.
        Assert.Equal({"T" & T & "Journal", "a" & T & "Nature"}, R("cl/General.txt"))
    End Sub

    Private Function Nxml(ByVal sPmc As String, ByVal sSection As String) As String
        ' Builds one PMC article with epub year 2015 and a single section titled sSection. The
        ' section cites r1, a journal reference (Smith, "Networks", Nature, 2010) with DOI
        ' 10.1000/ref1. The tests below change it with Replace, so those exact substrings must
        ' stay in this text.
        Return "<article article-type=""research-article""><front><journal-title>J</journal-title><article-id pub-id-type=""pmc"">" & sPmc & "</article-id>" &
            "<pub-date pub-type=""epub""><year>2015</year></pub-date></front>" & vbLf & "<body><sec><title>" & sSection & "</title><p>See <xref ref-type=""bibr"" rid=""r1"">1</xref>.</p></sec></body>" & vbLf &
            "<back><ref-list>" & vbLf & "<ref id=""r1""><element-citation publication-type=""journal""><person-group person-group-type=""author""><name><surname>Smith</surname><given-names>Ann</given-names></name></person-group><article-title>Networks</article-title><source>Nature</source><year>2010</year><volume>1</volume><fpage>1</fpage><pub-id pub-id-type=""doi"">10.1000/ref1</pub-id></element-citation></ref>" & vbLf & "</ref-list></back></article>"
    End Function

    <Fact>
    Public Sub CitationCountsOfTheReferencesOfEachSection()
        ' Two articles in the same subfolder both cite 10.1000/ref1.
        W("p/a/PMC101.nxml", Nxml("101", "Introduction"))
        W("p/a/PMC102.nxml", Nxml("102", "Methods"))
        ' Mode 6 also writes a citation count file named after the output with "CitationCounts"
        ' added.
        WoSandScopus.PmcExtractSpecifiedInfoFromAllXmlFilesInFolderAndSubfolders(P("p"), 6, P("o.txt"), P("o.jinfo.txt"), "", "research-article", 4, New Search)
        ' Article 101's Introduction row carries 2, the number of citing articles of its reference
        ' across the tree.
        Assert.Contains("101" & T & "J" & T & "2015" & T & "introduction" & T & "2", R("oCitationCounts.txt"))
    End Sub

    <Fact>
    Public Sub ReferencesWithoutDoiYearsApartAreCountedApart()
        ' A long shared title, with the DOI removed from both references.
        Dim sTitle As String = "<article-title>A long study of the networks of citations between journals of one field</article-title>"
        W("p/a/PMC101.nxml", Nxml("101", "Introduction").Replace("<article-title>Networks</article-title>", sTitle).Replace("<pub-id pub-id-type=""doi"">10.1000/ref1</pub-id>", ""))
        ' The second copy also moves the reference year from 2010 to 2005.
        W("p/a/PMC102.nxml", Nxml("102", "Introduction").Replace("<article-title>Networks</article-title>", sTitle).Replace("<pub-id pub-id-type=""doi"">10.1000/ref1</pub-id>", "").Replace("<year>2010</year>", "<year>2005</year>"))
        WoSandScopus.PmcExtractSpecifiedInfoFromAllXmlFilesInFolderAndSubfolders(P("p"), 6, P("o.txt"), P("o.jinfo.txt"), "", "research-article", 4, New Search)
        ' Without DOIs the references are years apart, so each is counted once, not twice.
        Assert.Contains("101" & T & "J" & T & "2015" & T & "introduction" & T & "1", R("oCitationCounts.txt"))
    End Sub

    <Fact>
    Public Sub GeometricMeanSeriesOfSeveralCountColumnsFromTheMenu()
        Using frm As New Search
            frm.Show()
            ' Two count columns, citations and readers, with journal, date and type after them.
            dlg.FileNames.Enqueue(W("g.txt", "Cites" & T & "Readers" & T & "Journal" & T & "Date" & T & "Type", "3" & T & "0" & T & "J" & T & "2010-05-12" & T & "Article", "1" & T & "0" & T & "J" & T & "2010-03-01" & T & "Article"))
            ' The answers in order: the count columns "1|2", the journal 3, the date 4, the type
            ' 5, "Article", and 2.
            For Each sText As String In {"1|2", "3", "4", "5", "Article", "2"} : dlg.Texts.Enqueue(sText) : Next
            dlg.FileNames.Enqueue(P("gm.txt"))
            ' After the save file, the item asks a Yes/No question and then for one more text, 0.
            dlg.Replies.Enqueue("No")
            dlg.Texts.Enqueue("0")
            frm.mnuWaGeomeanSeries.PerformClick()
        End Using
        ' The first date cell is "01/01/2010", and 1.828 is the geometric mean of the citations 3
        ' and 1.
        Assert.StartsWith("01/01/2010" & T & "1.828" & T, R("gm.txt")(1))
    End Sub

End Class
