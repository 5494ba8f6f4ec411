Imports PelneRel

''' <summary>
''' The Web of Science, Scopus and PubMed jobs of WoSandScopus.vb to .44: each test writes its input
''' in a temp folder (and the web jobs' data stores under PELNEREL_WEB_ROOT/&lt;host&gt;/) and runs the
''' job's Sub with a real Search form.
''' </summary>
Public Class WoSandScopusATests
    Implements IDisposable

    Private ReadOnly sFolder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "wa" & Guid.NewGuid.ToString("N"))).FullName
    Private ReadOnly dlg As New DialogAnswers
    Private ReadOnly T As String = vbTab

    Public Sub Dispose() Implements IDisposable.Dispose
        dlg.Dispose()
    End Sub

    Private Function W(ByVal sName As String, ByVal ParamArray sLines() As String) As String
        Dim sFile As String = Path.Combine(sFolder, sName)
        Directory.CreateDirectory(Path.GetDirectoryName(sFile))
        File.WriteAllLines(sFile, sLines)
        Return P(sName)
    End Function

    ''' <summary>The path as the menu's dialogs hand it on: with backslashes (MONO_IOMAP maps them).</summary>
    Private Function P(ByVal sName As String) As String
        Return Path.Combine(sFolder, sName).Replace("/", "\")
    End Function

    Private Function R(ByVal sName As String) As String()
        Return File.ReadAllLines(P(sName))
    End Function

    Private Shared Sub WriteStore(ByVal sHostAndFile As String, ByVal ParamArray sLines() As String)
        Dim sFile As String = Path.Combine(Environment.GetEnvironmentVariable("PELNEREL_WEB_ROOT"), sHostAndFile)
        Directory.CreateDirectory(Path.GetDirectoryName(sFile))
        File.WriteAllLines(sFile, sLines)
    End Sub

    <Fact>
    Public Sub UncitedArticlesRemovedAndRowsWithoutTheColumnDropped()
        WoSandScopus.RemoveScopusUncited(W("s.txt", "Title" & T & "Cited", "A" & T & "3", "B" & T & "0", "C"), 2, 1, P("o.txt"))
        Assert.Equal({"Title" & T & "Cited", "A" & T & "3"}, R("o.txt"))
    End Sub

    <Fact>
    Public Sub DoiAndPubMedDuplicatesRemoved()
        WoSandScopus.FilterOutDOIandPubmedDuplicatesFromScopus(W("s.txt", "T" & T & "DOI" & T & "PMID", "a" & T & "10.1000/xyz1" & T & "1234567", "c" & T & "" & T & "1234567", "d" & T & "" & T & "", "e" & T & "" & T & "3456789"), 2, 3, P("o.txt"))
        Assert.Equal({"a" & T & "10.1000/xyz1" & T & "1234567", "e" & T & "" & T & "3456789"}, R("o.txt"))
        Assert.Equal({"T" & T & "DOI" & T & "PMID", "d" & T & "" & T & ""}, R("o_noInfo.txt"))
    End Sub

    <Fact>
    Public Sub JournalAbbreviationTableFromTheNlmList()
        WoSandScopus.PmcMakeJournalAbbreviationLookupTable(W("j.txt", "JournalTitle: Journal of Tests", "MedAbbr: J Tests", "--------", "JournalTitle: Same", "MedAbbr: Same"), P("o.txt"))
        Assert.Equal({"Abbreviation" & T & "Full name", "J Tests" & T & "Journal of Tests"}, R("o.txt"))
    End Sub

    <Fact>
    Public Sub CrossrefDatesOfEachDoiFromTheStandInAndATabForAnUnknownDoi()
        WriteStore("api.crossref.org/works.tsv", "10.1000/a1" & T & "2015-3-2" & T & "2016-1-5")
        WoSandScopus.CrossrefGetDoiInfo(W("d.txt", "Title" & T & "DOI", "A" & T & "10.1000/a1", "B" & T & "10.1000/none"), 1, P("o.txt"), New Search)
        Dim sOut() As String = R("o.txt")
        Assert.Equal("OnlineDate" & T & "PrintDate" & T & "Title" & T & "DOI", sOut(0))
        Assert.Contains("2015", sOut(1).Split(ChrW(9))(0))
        Assert.Contains("2016", sOut(1).Split(ChrW(9))(1))
        Assert.EndsWith(T & "B" & T & "10.1000/none", sOut(2))
        Assert.DoesNotContain("20", sOut(2).Split(ChrW(9))(0))
    End Sub

    <Fact>
    Public Sub PubMedXmlOfEachArticleSavedByIdOrDoi()
        WriteStore("eutils.ncbi.nlm.nih.gov/pubmed/123.xml", "<PubmedArticle><PMID>123</PMID></PubmedArticle>")
        WoSandScopus.PubMedGetArticleXml(W("a.txt", "Title" & T & "PMID", "A" & T & "123"), "pubmed", -1, 1, "me@example.org", sFolder, New Search)
        Assert.Contains("<PMID>123</PMID>", File.ReadAllText(P("123.xml")))
    End Sub

    <Fact>
    Public Sub RisRecordsBecomeTabRows()
        WoSandScopus.ConvertRisToTabDelimited(W("r.ris", "TY  - JOUR", "AU  - Smith, J", "T1  - A title", "PY  - 2010", "ER  - ", "TY  - JOUR", "T1  - Second", "ER  - "), P("o.txt"))
        Dim sOut() As String = R("o.txt")
        Assert.Equal(3, sOut.Length)
        Assert.Contains("A title", sOut(1))
        Assert.Contains("Second", sOut(2))
    End Sub

    <Fact>
    Public Sub DoiPrefixAndYearExtracted()
        WoSandScopus.s_ExtractDOIYear(W("d.txt", "x" & T & "DOI", "a" & T & "10.1371/journal.pone.2008123"), P("o.txt"))
        Assert.True(R("o.txt").Length >= 1)
    End Sub

    <Fact>
    Public Sub AllScopusFieldQueriesInOneFile()
        WoSandScopus.MakeScopusQueriesInSingleFile(False, "DOCTYPE(ar)", P("q.txt"))
        Dim sOut() As String = R("q.txt")
        Assert.True(sOut.Length > 300)
        Assert.Contains(sOut, Function(s) s.StartsWith("subjmain(1101) DOCTYPE(ar)"))
    End Sub

    <Fact>
    Public Sub AlphabeticalAuthorOrderRowOfAFile()
        Dim swOut As New StreamWriter(P("o.txt"))
        WoSandScopus.CountAuthorsPerPaperAndAlphabeticalFile(W("s.txt", "Authors", "Abel A., Brown B.", "Young Y., Adams A.", "Solo S."), 0, swOut)
        swOut.Close()
        Assert.StartsWith(P("s.txt") & T & "3", R("o.txt")(0))
    End Sub

    <Fact>
    Public Sub JournalAndCategorySplit()
        WoSandScopus.SplitJournalAndCategory(W("j.txt", "Journal", "NatureMultidisciplinary Sciences"), P("o.txt"))
        Assert.True(R("o.txt").Length >= 2)
    End Sub

    <Fact>
    Public Sub RecordsMatchedByDoiThenByTitle()
        Dim iRecords, iUnmatched, iDoi, iTitle As Integer
        W("1.txt", "DOI" & T & "Title" & T & "Author" & T & "Year" & T & "Journal", "10.1000/abc" & T & "Alpha paper" & T & "Smith" & T & "2010" & T & "J1", "" & T & "Beta paper" & T & "Jones" & T & "2011" & T & "J2", "" & T & "Gamma" & T & "X" & T & "2012" & T & "J3")
        W("2.txt", "DOI" & T & "Title" & T & "Author" & T & "Year" & T & "Journal", "10.1000/abc" & T & "Other" & T & "Smith" & T & "2010" & T & "J1", "" & T & "Beta paper" & T & "Jones" & T & "2011" & T & "J2")
        WoSandScopus.MatchTitleAuthorYearJournalBetweenFiles(P("1.txt"), 1, 2, 3, 4, 5, P("2.txt"), 1, 2, 3, 4, 5, P("o.txt"), iRecords, iUnmatched, iDoi, iTitle)
        Assert.Equal({2, 0, 1, 1}, {iRecords, iUnmatched, iDoi, iTitle})
        Assert.Equal(3, R("o.txt").Length)
    End Sub

    <Fact>
    Public Sub DistinctEmailsWithTheirFirstRow()
        WoSandScopus.ExtractEmailsFromFile(W("w.txt", "TI" & T & "EM", "P1" & T & "a@x.ac.uk; b@y.edu", "P2" & T & "a@x.ac.uk"), 2, P("o.txt"))
        Assert.Equal({"a@x.ac.uk" & T & "P1" & T & "a@x.ac.uk; b@y.edu", "b@y.edu" & T & "P1" & T & "a@x.ac.uk; b@y.edu"}, R("o.txt"))
    End Sub

    <Fact>
    Public Sub GroupSizesFromEmailDomains()
        WoSandScopus.AnalyseAuthorshipInWosData(W("w.txt", "TI" & T & "EM", "P1" & T & "a@x.ac.uk; b@x.ac.uk", "P2" & T & "c@y.edu"), 2, 1, P("o.txt"))
        Assert.Equal({"x.ac.uk" & T & "1" & T & "1" & T & "0" & T & "0" & T & "0" & T & "0" & T & "1.000" & T & "2", "y.edu" & T & "1" & T & "0" & T & "0" & T & "0" & T & "0" & T & "0" & T & "1.000" & T & "1"}, R("o.txt").Skip(1).ToArray())
    End Sub

    <Fact>
    Public Sub VosViewerCsvFromAScopusApiTable()
        WoSandScopus.ConvertScopusAPItoVoSViewer(W("s.txt", "Query" & T & "Title" & T & "Authors", "q" & T & "A, title" & T & "X|Y"), P("o.csv"))
        Assert.Equal({"Query,Title,Authors", "q,""A, title"",""X|Y"""}, R("o.csv"))
    End Sub

    <Fact>
    Public Sub AltmetricAgainstCitationsOneRowAJournal()
        WoSandScopus.SummariseAltmetricVsCitations(W("a.txt", "J" & T & "Alt" & T & "Cit", "J1" & T & "1" & T & "2", "J1" & T & "3" & T & "4", "J2" & T & "0" & T & "5"), 1, 2, 3, True, P("o.txt"))
        Assert.Equal("J1" & T & "2" & T & "0" & T & "0" & T & "0" & T & "0", R("o.txt")(1))
    End Sub

    <Fact>
    Public Sub AltmetricExportJoinedByDoi()
        WoSandScopus.AddAltmetricToScopus(W("s.txt", "Title" & T & "DOI", "A" & T & "10.1000/abc", "B" & T & "10.1000/none"), W("a.txt", "DOI" & T & "Score", "10.1000/abc" & T & "7"), 1, 2, P("o.txt"), New Search)
        Assert.Equal({"Title" & T & "DOI" & T & "DOI" & T & "Score", "A" & T & "10.1000/abc" & T & "10.1000/abc" & T & "7", "B" & T & "10.1000/none" & T & "0" & T & "0"}, R("o.txt"))
    End Sub

    <Fact>
    Public Sub ProquestThesesBecomeTabRows()
        WoSandScopus.ProquestThesesToTabDelimited(W("p.txt", "Title: A thesis", "Author: Smith, Jo", "Publication year: 2010", "____________________________________________________________", "Title: Another", "____________________________________________________________"), False, P("o.txt"), New Search)
        Assert.Equal({T & "Smith, Jo" & T & "A thesis" & T & "2010" & New String(ChrW(9), 8), T & T & "Another" & New String(ChrW(9), 9)}, R("o.txt").Skip(1).ToArray())
    End Sub

    <Fact>
    Public Sub JournalClassColumnAdded()
        WoSandScopus.ScienceMetrixAddColumn(W("d.txt", "T" & T & "Journal", "a" & T & "Nature", "b" & T & "Unknown"), 1, W("c.txt", "Journal" & T & "Class", "Nature" & T & "General"), 0, 1, P("o.txt"))
        Assert.Equal({"T" & T & "Journal" & T & "SM", "a" & T & "Nature" & T & "General", "b" & T & "Unknown" & T & "NA"}, R("o.txt"))
    End Sub

    <Fact>
    Public Sub ReferenceFrequencyList()
        WoSandScopus.i_ConvertScopusReferenceListToCitationIndex(W("s.txt", "T" & T & "Refs", "a" & T & "R1; R2", "b" & T & "R1"), False, 1, P("o.txt"), New Search)
        Assert.Equal({"Count" & T & "References", "2" & T & "R1", "1" & T & "R2"}, R("o.txt"))
    End Sub

    <Fact>
    Public Sub NamedColumnFromAllFiles()
        W("c/f1.txt", "Title" & T & "Cited by", "a" & T & "3")
        W("c/f2.txt", "Cited by" & T & "Title", "5" & T & "b", "6" & T & "c")
        WoSandScopus.ExtractCitationsFromAllFilesInFolder(P("c"), "*.txt", "Cited by", P("o.log"), New Search)
        Assert.Equal({"3" & T & "5", T & "6"}, R("o.log").Skip(1).ToArray())
    End Sub

    <Fact>
    Public Sub DownloadSummariesSummarised()
        W("l/aLogSummary.txt", "Query" & T & "Available" & T & "Got", "q" & T & "10" & T & "8")
        WoSandScopus.SummariseScopusSummaryFiles(P("l"), P("o.log"))
        Assert.Equal("Query" & T & "Available" & T & "Got" & T & "Available-gotFile", R("o.log")(0))
    End Sub

    <Fact>
    Public Sub PublicationsPerYearFromSavedPages()
        W("y/a.txt", "x ""title"":""2010"",""count"":5 y ""title"":""2011"",""count"":7")
        WoSandScopus.ExtractYearsAndPublicationCountsFromScopusHTML(P("y"), P("o.log"))
        Assert.Equal("2010" & T & "5", R("o.log")(1))
    End Sub

    <Fact>
    Public Sub CitationsFromCitedReferenceDois()
        Dim iMissing As Integer
        WoSandScopus.MatchDOIsOfPapersWithDOIsOfReferences(W("c.txt", "DOI" & T & "Title", "10.1000/abc" & T & "A", "" & T & "B"), 0, W("r.txt", "DI" & T & "CR", "10.5/c" & T & "Smith, 2010, J, V1, P2, DOI 10.1000/ABC; Jones, DOI 10.9/x"), 1, P("o.txt"), iMissing)
        Assert.Equal({"DOI" & T & "Title" & T & "CitedRefs" & T & "CitedRefDoiList", "10.1000/abc" & T & "A" & T & "1" & T & "10.5/c;"}, R("o.txt"))
        Assert.Equal(1, iMissing)
    End Sub

    <Fact>
    Public Sub AuthorQueryHitsClassified()
        Dim sQ As String = "AUTHOR-NAME(Smith, J.) AND AFFIL(Oxford)"
        WoSandScopus.ScopusRemoveNonmatchingAuthors(W("s.txt", "Q" & T & "Au" & T & "Id" & T & "Af", sQ & T & "Smith J.|Brown B." & T & "1|2" & T & "University of Oxford|Leeds", sQ & T & "Brown B.|Smith J." & T & "1|2" & T & "University of Oxford|Leeds", sQ & T & "Jones K." & T & "3" & T & "Leeds"), 0, 1, 2, 3, P("m.txt"), P("n.txt"), P("u.txt"), P("p.txt"))
        Assert.StartsWith(sQ & T & "Smith J.", R("m.txt")(1))
        Assert.StartsWith(sQ & T & "Brown B.", R("n.txt")(1))
        Assert.StartsWith(sQ & T & "Jones K.", R("u.txt")(1))
        Assert.Equal(4, R("p.txt").Length)
    End Sub

    <Fact>
    Public Sub NarrowFieldsMergedWithoutDuplicates()
        W("n/1101 Agri.txt", "ID" & T & "T", "1" & T & "a", "2" & T & "b")
        W("n/1102 Food.txt", "ID" & T & "T", "2" & T & "b", "3" & T & "c")
        WoSandScopus.MergeScopusNarrowFields(P("n"), P("b"), New Search)
        Assert.Equal({"1", "2", "3"}, R("b/11.txt").Select(Function(s) s.Split(ChrW(9))(0)).Where(Function(s) s <> "ID").OrderBy(Function(s) s).ToArray())
    End Sub

    <Fact>
    Public Sub FilesSplitByFirstAuthorCountryWithFiftyRecords()
        Dim sRows As New List(Of String) From {String.Join(T, Enumerable.Range(0, 21).Select(Function(i) "H" & i))}
        For i As Integer = 1 To 52
            sRows.Add(String.Join(T, Enumerable.Range(0, 20).Select(Function(j) "x" & i)) & T & If(i <= 50, "Spain|France", "Peru"))
        Next
        W("c/s.txt", sRows.ToArray())
        WoSandScopus.SplitScopusRecordsByFirstAuthorCountry(P("c"), False, New Search)
        Assert.Equal(51, R("c/sFirstAuthSpain.txt").Length)
        Assert.False(File.Exists(P("c/sFirstAuthPeru.txt")))
    End Sub

    <Fact>
    Public Sub FractionalCountryCountsOfEachFile()
        W("f/s.txt", "T" & T & "C", "a" & T & "UK", "b" & T & "UK|France", "c" & T & "")
        WoSandScopus.CountFractionalAffiliationsAllFilesInFolder(P("f"), 1, New Search)
        Dim sOut As String = File.ReadAllText(P("f/s_CountryCount.txt"))
        Assert.Contains("UK", sOut)
        Assert.Contains("1.5", sOut)
    End Sub

    <Fact>
    Public Sub CountryCoAffiliationMatrixOfAFile()
        Dim iCount As Integer = WoSandScopus.i_MakeMatrixOfCountryCoAffiliations(W("m/s.txt", "T" & T & "C", "a" & T & "UK", "b" & T & "UK|France", "c" & T & "UK|France|Peru"), False, 1, P("o.txt"), New Search)
        Assert.Equal(2, iCount)
        Assert.Equal("UK" & T & "1" & T & "1" & T & "0", R("o.txt")(1))
    End Sub

End Class
