Imports PelneRel

''' <summary>
''' The Scopus, PubMed, CrossRef and WorldCat jobs of WoSandScopus.45 to .88, CrossRef and WorldCat:
''' each test writes its input in a temp folder (and the web jobs' data stores under
''' PELNEREL_WEB_ROOT/&lt;host&gt;/) and runs the job's Sub with a real Search form.
''' </summary>
Public Class WoSandScopusBTests
    Implements IDisposable

    Private ReadOnly sFolder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "wb" & Guid.NewGuid.ToString("N"))).FullName
    Private ReadOnly dlg As New DialogAnswers

    Public Sub Dispose() Implements IDisposable.Dispose
        dlg.Dispose()
    End Sub

    Private Function s_In(ByVal sName As String, ByVal ParamArray sLines() As String) As String
        Dim sFile As String = Path.Combine(sFolder, sName)
        File.WriteAllLines(sFile, sLines)
        Return sFile
    End Function

    Private Shared Sub WriteStore(ByVal sHostAndFile As String, ByVal ParamArray sLines() As String)
        Dim sFile As String = Path.Combine(Environment.GetEnvironmentVariable("PELNEREL_WEB_ROOT"), sHostAndFile)
        Directory.CreateDirectory(Path.GetDirectoryName(sFile))
        File.WriteAllLines(sFile, sLines)
    End Sub

    <Fact>
    Public Sub ClassesForIsbnsComeFromOclcAndUnknownIsbnsGetEmptyClasses()
        WriteStore("classify.oclc.org/books.tsv", "123456789" & vbTab & "025.04" & vbTab & "025.04" & vbTab & "Z699" & vbTab & "Z699.5")
        Dim sIn As String = s_In("isbn.txt", "Title" & vbTab & "ISBN", "Book A" & vbTab & "0123456789", "Book B" & vbTab & "222222222", "No ISBN" & vbTab & "")
        Dim sOut As String = Path.Combine(sFolder, "classes.txt")
        WoSandScopus.GetCategoriesForISBNFromOCLC(sIn, 2, sOut, New Search)
        Dim sLines() As String = File.ReadAllLines(sOut)
        Assert.Equal(3, sLines.Length)
        Assert.StartsWith("Title" & vbTab & "ISBN" & vbTab & "DDC_MostPopular_a", sLines(0))
        Assert.Equal("Book A" & vbTab & "0123456789" & vbTab & "025.04" & vbTab & "025.04" & vbTab & "Z699" & vbTab & "Z699.5", sLines(1))
        Assert.Equal("Book B" & vbTab & "222222222" & vbTab & vbTab & vbTab & vbTab, sLines(2))
    End Sub

    <Fact>
    Public Sub WorldCatBookInfoWritesTheMetadataOfEachIsbnAndEmptyFieldsWhenUnknown()
        WriteStore("xisbn.worldcat.org/books.tsv", "9780000000001" & vbTab & "123" & vbTab & "lc1" & vbTab & "BA" & vbTab & "2001" & vbTab & "eng" & vbTab & "2nd" & vbTab & "It's a Book" & vbTab & "Smith, J." & vbTab & "Pub Co" & vbTab & "Leeds" & vbTab & "http://www.worldcat.org/oclc/123")
        Dim sIn As String = s_In("isbns.txt", "ISBN", "978-0000000001", "", "9789999999999")
        Dim sOut As String = Path.Combine(sFolder, "info.txt")
        WorldCat.WorldCatBookInfoFromISBN(sIn, True, "user", sOut, New Search)
        Dim sLines() As String = File.ReadAllLines(sOut)
        Assert.Equal(3, sLines.Length)
        Assert.Equal("978-0000000001" & vbTab & "123" & vbTab & "lc1" & vbTab & "BA" & vbTab & "2001" & vbTab & "eng" & vbTab & "2nd" & vbTab & "It's a Book" & vbTab & "Smith, J." & vbTab & "Pub Co" & vbTab & "Leeds" & vbTab & "http://www.worldcat.org/oclc/123" & vbTab & "9780000000001", sLines(1))
        Assert.Equal("9789999999999" & New String(ChrW(9), 12), sLines(2))
        Assert.True(File.Exists(Path.Combine(sFolder, "info_log.txt")))
    End Sub

    <Fact>
    Public Sub WorldCatHoldingsCountsLibrariesOverPagesOfAHundred()
        Dim sLibs As New List(Of String)
        For i As Integer = 1 To 150 : sLibs.Add("9780000000002" & vbTab & "Library " & i) : Next
        sLibs.Add("9780000000003" & vbTab & "Only library")
        WriteStore("www.worldcat.org/holdings.tsv", sLibs.ToArray)
        Dim sIn As String = s_In("isbns.txt", "978-0000000002", "9780000000003", "9780000000004")
        Dim sOut As String = Path.Combine(sFolder, "holdings.txt")
        WorldCat.WorldCatBookHoldingsFromISBN(sIn, "key", sOut, New Search)
        Assert.Equal(New String() {"InputISBN" & vbTab & "Holdings", "9780000000002" & vbTab & "150", "9780000000003" & vbTab & "1", "9780000000004" & vbTab & "0"}, File.ReadAllLines(sOut))
    End Sub

    <Fact>
    Public Sub FieldCodesAreReplacedByNamesOnlyForWholeFourDigitCodes()
        Dim sIn As String = s_In("codes.txt", "Code" & vbTab & "1000", "1000" & vbTab & "12.5" & vbTab & "4000" & vbTab & "1102")
        Dim sOut As String = Path.Combine(sFolder, "names.txt")
        WoSandScopus.ScopusReplaceFieldCodesWithNamesInTabFile(sIn, sOut)
        Assert.Equal(New String() {"Code" & vbTab & "1000", "Multidisciplinary" & vbTab & "12.5" & vbTab & "4000" & vbTab & "Agronomy and Crop Science"}, File.ReadAllLines(sOut))
    End Sub

    <Fact>
    Public Sub DoisBecomeDimensionsQueriesAndArePooledByPublisherPrefix()
        Dim sIn As String = s_In("dois.txt", "DOI", " 10.1000/abc ", "10.1000/def", "10.2000/x", "10.")
        Dim sQueries As String = Path.Combine(sFolder, "queries.txt")
        WoSandScopus.MakeDimensionsDoiQueries(sIn, sQueries)
        Dim sLines() As String = File.ReadAllLines(sQueries)
        Assert.Equal("DOI queries", sLines(0))
        Assert.Equal("search publications where doi = [""10.1000/abc""] return publications[basics+extras+categories]", sLines(1))
        Dim sTally As String = Path.Combine(sFolder, "tally.txt")
        WoSandScopus.DoiTallyArticlesByPublisher(sIn, sTally)
        Dim sCounts() As String = File.ReadAllLines(sTally)
        Assert.Contains("10.2000" & vbTab & "1", sCounts)
        Assert.Equal(2, sCounts.Where(Function(s) s.Contains("10.1000")).Select(Function(s) CInt(s.Split(vbTab)(1))).Sum)
    End Sub

    <Fact>
    Public Sub PubMedRecordsBecomeOneRowEachWithContinuationLinesJoined()
        Dim sIn As String = s_In("pubmed.nbib", "PMID- 111", "TI  - A first", "      title.", "DP  - 2020 Jan", "", "", "PMID- 222", "TI  - Second.", "")
        Dim sOut As String = Path.Combine(sFolder, "pubmed.txt")
        WoSandScopus.ConvertPubMedMetadataToTabDelimited(sIn, sOut, New Search)
        Dim sLines() As String = File.ReadAllLines(sOut)
        Assert.Equal(3, sLines.Length)
        Assert.Equal("A first title.", sLines(1).Split(vbTab)(1))
        Assert.Equal("2020 Jan", sLines(1).Split(vbTab)(10))
        Assert.Equal("222", sLines(2).Split(vbTab)(21))
    End Sub

    <Fact>
    Public Sub MendeleyReaderDataForDoisAfterSigningInWithTheTypedCode()
        WriteStore("api-oauth2.mendeley.com/documents.tsv", "m1" & vbTab & "10.1000/a.b" & vbTab & "11" & vbTab & "12" & vbTab & "Biology" & vbTab & "UK" & vbTab & "Student" & vbTab & "" & vbTab & "PMC1")
        dlg.Texts.Enqueue("http://redirect.example/?code=typed") : dlg.Texts.Enqueue("http://redirect.example/?code=typed")
        Dim sIn As String = s_In("dois.txt", "10.1000/a.b", "", "10.1000/none")
        Dim sOut As String = Path.Combine(sFolder, "readers.txt")
        Mendeley.GetPaperInfo(sIn, sOut, New Search, 1)
        Dim sLines() As String = File.ReadAllLines(sOut)
        Assert.Equal("ID" & vbTab & "Status" & vbTab & "Country" & vbTab & "Discipline" & vbTab & "Readers" & vbTab & "nihms_id" & vbTab & "pmid" & vbTab & "pmc_id" & vbTab & "doi", sLines(0))
        Assert.Equal("10.1000/a.b" & vbTab & "Student" & vbTab & "UK" & vbTab & "Biology" & vbTab & "12" & vbTab & vbTab & "11" & vbTab & "PMC1" & vbTab & "10.1000/a.b", sLines(1))
        Assert.Equal("10.1000/none" & vbTab & vbTab & vbTab & vbTab & "0" & vbTab & vbTab & vbTab & vbTab, sLines(2))
    End Sub

    <Fact>
    Public Sub NamesOfACountryAreRankedByTheirShareAndAMissingCountryIsReported()
        Dim sIn As String = s_In("names.txt", "Name" & vbTab & "UK" & vbTab & "FR", "Ann" & vbTab & "1" & vbTab & "3", "Bob" & vbTab & "6" & vbTab & "2", "Cyd" & vbTab & "0" & vbTab & "5")
        Dim sOut As String = Path.Combine(sFolder, "uk.txt")
        WoSandScopus.ListNamesAssociatingWithCountry(sIn, "UK", sOut)
        Assert.Equal(New String() {"UK" & vbTab & "Authors in UK" & vbTab & "Proportion in UK" & vbTab & "Authors total", "Bob" & vbTab & "6" & vbTab & "0.750" & vbTab & "8", "Ann" & vbTab & "1" & vbTab & "0.250" & vbTab & "4"}, File.ReadAllLines(sOut))
        WoSandScopus.ListNamesAssociatingWithCountry(sIn, "DE", Path.Combine(sFolder, "de.txt"))
        Assert.Contains("DE not found in " & sIn, dlg.Messages)
        Assert.False(File.Exists(Path.Combine(sFolder, "de.txt")))
    End Sub

    <Fact>
    Public Sub ArticlesAreCountedByQueryAndYearFrom2010()
        Dim sIn As String = s_In("scopus.txt", "Date" & vbTab & "Query", "2011-05-01" & vbTab & "q1", "2012-01-01" & vbTab & "q1", "2009-01-01" & vbTab & "q2", "2011-02-02" & vbTab & "q1", "short")
        Dim sOut As String = Path.Combine(sFolder, "years.txt")
        WoSandScopus.CountScopusArticlesByQueryAndYear(sIn, 0, 1, sOut)
        Dim sLines() As String = File.ReadAllLines(sOut)
        Assert.Equal("Query\Year" & vbTab & "2010" & vbTab & "2011" & vbTab & "2012", sLines(0))
        Assert.Contains("q1" & vbTab & "0" & vbTab & "2" & vbTab & "1", sLines)
        Assert.Contains("q2" & vbTab & "0" & vbTab & "0" & vbTab & "0", sLines)
        Assert.Equal(3, sLines.Length)
    End Sub

    <Fact>
    Public Sub CitedReferencesContainingATextAreCopiedOneLineEach()
        Dim sIn As String = s_In("refs.txt", "Smith J, ""Web"" Metrics, 2001; Jones K, Biology, 2002", "", "Brown A, WEBOMETRICS, 2003")
        Dim sOut As String = Path.Combine(sFolder, "matches.txt")
        WoSandScopus.ExtractMatchingReferencesFromScopus(sIn, 0, "web", True, sOut)
        Dim sLines() As String = File.ReadAllLines(sOut)
        Assert.Equal("Smith J, 'Web' Metrics, 2001" & vbTab, sLines(0))
        Assert.Equal("Brown A, WEBOMETRICS, 2003" & vbTab, sLines(sLines.Length - 1))
    End Sub

    Private Shared Function s_ScopusApiLine(ByVal ParamArray sPairs() As String) As String
        Dim sCols(21) As String
        For i As Integer = 0 To sCols.Length - 1 : sCols(i) = "" : Next
        For i As Integer = 0 To sPairs.Length - 1 Step 2 : sCols(CInt(sPairs(i))) = sPairs(i + 1) : Next
        Return String.Join(vbTab, sCols)
    End Function

    Private Shared Function s_Run(ByVal sProgram As String, ByVal sArgs As String) As String
        Dim psi As New ProcessStartInfo(sProgram, sArgs) With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
        Dim p As Process = Process.Start(psi)
        Dim sOut As String = p.StandardOutput.ReadToEnd & p.StandardError.ReadToEnd
        p.WaitForExit()
        Assert.True(p.ExitCode = 0, sProgram & ": " & sOut)
        Return sOut.Trim
    End Function

    <Fact>
    Public Sub ScopusApiTreeBecomesTablesAndScriptsThatSqliteAndMariaDbLoad()
        Dim sScopus As String = Directory.CreateDirectory(Path.Combine(sFolder, "api", "2020", "Scopus")).FullName
        File.WriteAllLines(Path.Combine(sScopus, "q_ScopusResults.txt"), New String() {s_ScopusApiLine("0", "ID", "1", "Title"), _
            s_ScopusApiLine("0", "SCOPUS_ID:1", "1", "Paper one", "2", "J Tests", "3", "12345678", "9", "10.1/a", "10", "2020-01-02", "11", "Abstract one", "12", "web|metrics", "13", "3", "14", "Smith A.|Jones B.", "15", "Ann|Bob", "16", "11|12", "17", "21", "19", "Uni A", "20", "UK"), _
            s_ScopusApiLine("0", "SCOPUS_ID:2", "1", "Paper two", "2", "J Tests", "3", "12345678", "9", "10.1/b", "10", "2020-03-04", "11", "Abstract two", "13", "0", "14", "Smith A.", "15", "Ann", "16", "11", "17", "22", "19", "Uni B", "20", "FR")})
        For iType As Integer = 1 To 2
            Dim sSave As String = Directory.CreateDirectory(Path.Combine(sFolder, "sql" & iType)).FullName & "/"
            Call New ConvertToMySql().ConvertScopusApiFolderStructureToSQL(Path.Combine(sFolder, "api"), 0, False, False, 2024, iType, "wb" & Guid.NewGuid.ToString("N"), sSave, sSave, New Search)
            Dim sScript As String = sSave & "LOAD INFILE.sql"
            If iType = 2 Then
                Assert.EndsWith("2" & vbTab & "Paper one" & vbTab & "j tests" & vbTab & "3", s_Run("sqlite3", "-bail """ & sFolder & "/db.sqlite"" "".read '" & sScript & "'"" ""SELECT COUNT(*), MIN(title), journal_name, (SELECT COUNT(*) FROM author_article) FROM articles JOIN journals USING (journal_id);"""))
            ElseIf Environment.GetEnvironmentVariable("PELNEREL_MARIADB_PORT") IsNot Nothing Then
                Dim sDb As String = File.ReadAllLines(sScript)(1).Substring(4).TrimEnd(";"c)
                Dim sMy As String = "--local-infile=1 -h 127.0.0.1 -P " & Environment.GetEnvironmentVariable("PELNEREL_MARIADB_PORT") & " -u root "
                ' MariaDB 10.11 lacks MySQL 8's default collation that the script's tables name: the copy names MariaDB's.
                File.WriteAllText(sScript & ".maria", File.ReadAllText(sScript).Replace("utf8mb4_0900_ai_ci", "utf8mb4_unicode_ci"))
                s_Run("sh", "-c ""mysql " & sMy & "< '" & sScript & ".maria'""")
                Assert.Equal("2" & vbTab & "Paper one" & vbTab & "j tests" & vbTab & "3", s_Run("mysql", sMy & "-N -e ""SELECT COUNT(*), MIN(title), journal_name, (SELECT COUNT(*) FROM author_article) FROM articles JOIN journals USING (journal_id)"" " & sDb))
                s_Run("mysql", sMy & "-e ""DROP DATABASE " & sDb & """")
            End If
        Next
    End Sub

End Class
