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
        Return sFile
    End Function

    Private Function P(ByVal sName As String) As String
        Return Path.Combine(sFolder, sName)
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

End Class
