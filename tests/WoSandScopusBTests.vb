' Runs xUnit facts against the PelneRel bibliometric jobs: WoSandScopus, WorldCat, Mendeley,
' CrossRef, ScopusApiIndex, ConvertToMySql and Stats. Each fact builds small tab-delimited inputs
' or folder trees, calls one shared Sub or Function, and compares the output files or the returned
' message with exact expected rows. The private helpers build rows in the fixed column layouts the
' jobs read, such as the 22-column Scopus API line and the 48-column REF line. Jobs that would
' call web services read canned records written by WriteStore. Jobs that ask the user questions
' take answers queued in dlg, and the facts read back the messages those jobs showed.
Imports PelneRel

''' <summary>
''' The Scopus, PubMed, CrossRef and WorldCat jobs of WoSandScopus, CrossRef and WorldCat:
''' each test writes its input in a temp folder (and the web jobs' data stores under
''' PELNEREL_WEB_ROOT/&lt;host&gt;/) and runs the job's Sub with a real Search form.
''' </summary>
Public Class WoSandScopusBTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit makes a new class instance for each fact, so every fact gets its own empty folder.
    ''' Facts reuse the same file names, such as "isbns.txt", "names.txt" and "ref.txt", and they
    ''' never see each other's outputs. The "N" format gives 32 hex digits with no hyphens or
    ''' braces, so the folder name needs no escaping when it is passed to sqlite3 or sh.
    ''' </summary>
    Private ReadOnly sFolder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "wb" & Guid.NewGuid.ToString("N"))).FullName
    ''' <summary>
    ''' Facts queue answers before calling a job. Replies answers yes/no questions and Texts answers
    ''' typed prompts. After the job, facts read Messages to check what it reported. Each fact's
    ''' DialogAnswers is released in Dispose.
    ''' </summary>
    Private ReadOnly dlg As New DialogAnswers

    Public Sub Dispose() Implements IDisposable.Dispose
        dlg.Dispose()
    End Sub

    ''' <summary>
    ''' Writes the lines as given, one per array element, and returns the full path so a call can be
    ''' passed straight to a job as its input file. An empty string writes an empty line, which
    ''' several facts use to check that blank input lines are skipped.
    ''' </summary>
    Private Function s_In(ByVal sName As String, ByVal ParamArray sLines() As String) As String
        Dim sFile As String = Path.Combine(sFolder, sName)
        File.WriteAllLines(sFile, sLines)
        Return sFile
    End Function

    ''' <summary>
    ''' The store goes under the folder named by PELNEREL_WEB_ROOT, in a subfolder per host such as
    ''' "classify.oclc.org". The variable must be set before these facts run: if it is unset,
    ''' GetEnvironmentVariable returns Nothing and Path.Combine throws.
    ''' </summary>
    Private Shared Sub WriteStore(ByVal sHostAndFile As String, ByVal ParamArray sLines() As String)
        Dim sFile As String = Path.Combine(Environment.GetEnvironmentVariable("PELNEREL_WEB_ROOT"), sHostAndFile)
        ' File.WriteAllLines does not create folders, so the host folder is made first. Calling
        ' CreateDirectory on a folder that already exists is harmless, so several facts can write
        ' the same store.
        Directory.CreateDirectory(Path.GetDirectoryName(sFile))
        File.WriteAllLines(sFile, sLines)
    End Sub

    <Fact>
    Public Sub ClassesForIsbnsComeFromOclcAndUnknownIsbnsGetEmptyClasses()
        ' Holds one OCLC record: the key, then four class fields that the expected output copies
        ' in the same order after the input row's own columns.
        WriteStore("classify.oclc.org/books.tsv", "123456789" & vbTab & "025.04" & vbTab & "025.04" & vbTab & "Z699" & vbTab & "Z699.5")
        ' The three data rows cover the three cases: a known ISBN, an ISBN absent from the store,
        ' and a row whose ISBN cell is empty.
        Dim sIn As String = s_In("isbn.txt", "Title" & vbTab & "ISBN", "Book A" & vbTab & "0123456789", "Book B" & vbTab & "9782222222222", "No ISBN" & vbTab & "")
        Dim sOut As String = Path.Combine(sFolder, "classes.txt")
        ' The column argument 2 selects the ISBN column, which is the second column. Column
        ' numbers in this call therefore count from 1.
        WoSandScopus.GetCategoriesForISBNFromOCLC(sIn, 2, sOut, New Search)
        Dim sLines() As String = File.ReadAllLines(sOut)
        ' Three lines are expected: the header and the two rows that have an ISBN. The "No ISBN"
        ' row is dropped rather than written with empty classes.
        Assert.Equal(3, sLines.Length)
        Assert.StartsWith("Title" & vbTab & "ISBN" & vbTab & "DDC_MostPopular_a", sLines(0))
        Assert.Equal("Book A" & vbTab & "0123456789" & vbTab & "025.04" & vbTab & "025.04" & vbTab & "Z699" & vbTab & "Z699.5", sLines(1))
        ' An unknown ISBN keeps its row with four empty class fields. Every data row therefore has
        ' the same width as the header that begins with DDC_MostPopular_a.
        Assert.Equal("Book B" & vbTab & "9782222222222" & vbTab & vbTab & vbTab & vbTab, sLines(2))
    End Sub

    <Fact>
    Public Sub IsbnRowsWithAnEmptyFirstColumnGetTheirClasses()
        WriteStore("classify.oclc.org/books.tsv", "123456789" & vbTab & "025.04" & vbTab & "025.04" & vbTab & "Z699" & vbTab & "Z699.5")
        ' The data line starts with a tab. An empty title cell must not make the row look blank or
        ' short, or the job would skip it.
        Dim sIn As String = s_In("isbn2.txt", "Title" & vbTab & "ISBN", vbTab & "0123456789")
        Dim sOut As String = Path.Combine(sFolder, "classes2.txt")
        WoSandScopus.GetCategoriesForISBNFromOCLC(sIn, 2, sOut, New Search)
        Assert.Equal(vbTab & "0123456789" & vbTab & "025.04" & vbTab & "025.04" & vbTab & "Z699" & vbTab & "Z699.5", File.ReadAllLines(sOut)(1))
    End Sub

    <Fact>
    Public Sub HyphenatedIsbnsAreSentWhole()
        WriteStore("classify.oclc.org/books.tsv", "9780141439518" & vbTab & "823.7" & vbTab & "823" & vbTab & "PR4034" & vbTab & "PR4034 .P7")
        ' The ISBN is given with hyphens, but the store key has only the digits. The expected row
        ' still shows the ISBN exactly as typed, followed by the stored classes.
        Dim sIn As String = s_In("isbn3.txt", "Title" & vbTab & "ISBN", "Pride and Prejudice" & vbTab & "978-0-14-143951-8")
        Dim sOut As String = Path.Combine(sFolder, "classes3.txt")
        WoSandScopus.GetCategoriesForISBNFromOCLC(sIn, 2, sOut, New Search)
        Assert.Equal("Pride and Prejudice" & vbTab & "978-0-14-143951-8" & vbTab & "823.7" & vbTab & "823" & vbTab & "PR4034" & vbTab & "PR4034 .P7", File.ReadAllLines(sOut)(1))
    End Sub

    <Fact>
    Public Sub WorldCatBookInfoWritesTheMetadataOfEachIsbnAndEmptyFieldsWhenUnknown()
        ' One WorldCat record: the key ISBN, then eleven metadata fields ending with the record
        ' URL.
        WriteStore("xisbn.worldcat.org/books.tsv", "9780000000001" & vbTab & "123" & vbTab & "lc1" & vbTab & "BA" & vbTab & "2001" & vbTab & "eng" & vbTab & "2nd" & vbTab & "It's a Book" & vbTab & "Smith, J." & vbTab & "Pub Co" & vbTab & "Leeds" & vbTab & "http://www.worldcat.org/oclc/123")
        ' The input has a header, an ISBN with a hyphen, a blank line, and an ISBN the store
        ' lacks.
        Dim sIn As String = s_In("isbns.txt", "ISBN", "978-0000000001", "", "9789999999999")
        Dim sOut As String = Path.Combine(sFolder, "info.txt")
        WorldCat.WorldCatBookInfoFromISBN(sIn, True, "user", sOut, New Search)
        Dim sLines() As String = File.ReadAllLines(sOut)
        ' The blank input line writes no row, so only the header and two rows remain.
        Assert.Equal(3, sLines.Length)
        ' The row is the input ISBN as typed, the eleven stored fields, and finally the
        ' hyphen-free ISBN under which the record was found.
        Assert.Equal("978-0000000001" & vbTab & "123" & vbTab & "lc1" & vbTab & "BA" & vbTab & "2001" & vbTab & "eng" & vbTab & "2nd" & vbTab & "It's a Book" & vbTab & "Smith, J." & vbTab & "Pub Co" & vbTab & "Leeds" & vbTab & "http://www.worldcat.org/oclc/123" & vbTab & "9780000000001", sLines(1))
        ' An unknown ISBN gets twelve tab-prefixed empty fields, matching the eleven metadata
        ' columns plus the normalised ISBN column of a found record.
        Assert.Equal("9789999999999" & New String(ChrW(9), 12), sLines(2))
        ' A log file is written beside the output; its name is the output's base name with "_log"
        ' added.
        Assert.True(File.Exists(Path.Combine(sFolder, "info_log.txt")))
    End Sub

    <Fact>
    Public Sub WorldCatHoldingsCountsLibrariesOverPagesOfAHundred()
        Dim sLibs As New List(Of String)
        ' 150 holdings for one ISBN means the job must read the store over two pages of up to a
        ' hundred entries, 100 + 50. If only the first page were read, the count would be 100.
        For i As Integer = 1 To 150 : sLibs.Add("9780000000002" & vbTab & "Library " & i) : Next
        sLibs.Add("9780000000003" & vbTab & "Only library")
        WriteStore("www.worldcat.org/holdings.tsv", sLibs.ToArray)
        ' This input has no header line. It holds an ISBN with a hyphen, an ISBN with one library,
        ' and one with none.
        Dim sIn As String = s_In("isbns.txt", "978-0000000002", "9780000000003", "9780000000004")
        Dim sOut As String = Path.Combine(sFolder, "holdings.txt")
        WorldCat.WorldCatBookHoldingsFromISBN(sIn, "key", sOut, New Search)
        ' The output adds its own header and writes the ISBNs without hyphens. The counts are 150
        ' summed over both pages, 1, and 0 for an ISBN with no holdings rows.
        Assert.Equal(New String() {"InputISBN" & vbTab & "Holdings", "9780000000002" & vbTab & "150", "9780000000003" & vbTab & "1", "9780000000004" & vbTab & "0"}, File.ReadAllLines(sOut))
    End Sub

    <Fact>
    Public Sub FieldCodesAreReplacedByNamesOnlyForWholeFourDigitCodes()
        ' The header's second cell is 1000, and the data row mixes codes with "12.5" and "4000".
        Dim sIn As String = s_In("codes.txt", "Code" & vbTab & "1000", "1000" & vbTab & "12.5" & vbTab & "4000" & vbTab & "1102")
        Dim sOut As String = Path.Combine(sFolder, "names.txt")
        WoSandScopus.ScopusReplaceFieldCodesWithNamesInTabFile(sIn, sOut)
        ' The header is left untouched even though it holds 1000. In the data row, 1000 and 1102
        ' become names, while "12.5" (not a whole number) and "4000" stay as they are.
        Assert.Equal(New String() {"Code" & vbTab & "1000", "Multidisciplinary" & vbTab & "12.5" & vbTab & "4000" & vbTab & "Agronomy and Crop Science"}, File.ReadAllLines(sOut))
    End Sub

    <Fact>
    Public Sub DoisBecomeDimensionsQueriesAndArePooledByPublisherPrefix()
        ' The input has a DOI with spaces around it, two DOIs with prefix 10.1000, one with
        ' 10.2000, and the bare "10.".
        Dim sIn As String = s_In("dois.txt", "DOI", " 10.1000/abc ", "10.1000/def", "10.2000/x", "10.")
        Dim sQueries As String = Path.Combine(sFolder, "queries.txt")
        WoSandScopus.MakeDimensionsDoiQueries(sIn, sQueries)
        Dim sLines() As String = File.ReadAllLines(sQueries)
        Assert.Equal("DOI queries", sLines(0))
        ' The first query uses the trimmed DOI inside quotes and brackets, so the spaces around "
        ' 10.1000/abc " do not reach the query.
        Assert.Equal("search publications where doi = [""10.1000/abc""] return publications[basics+extras+categories]", sLines(1))
        Dim sTally As String = Path.Combine(sFolder, "tally.txt")
        ' Reads the same input as the query step, so the tally can be checked against the same
        ' four DOIs.
        WoSandScopus.DoiTallyArticlesByPublisher(sIn, sTally)
        Dim sCounts() As String = File.ReadAllLines(sTally)
        Assert.Contains("10.2000" & vbTab & "1", sCounts)
        ' The 10.1000 counts are summed over every line containing that prefix. The result, 2 from
        ' abc and def, therefore holds however the tally splits or orders its rows.
        Assert.Equal(2, sCounts.Where(Function(s) s.Contains("10.1000")).Select(Function(s) CInt(s.Split(vbTab)(1))).Sum)
    End Sub

    <Fact>
    Public Sub PubMedRecordsBecomeOneRowEachWithContinuationLinesJoined()
        ' Records use PubMed's "TAG - value" lines. An indented line continues the previous tag,
        ' and a blank line ends a record. The two blank lines after record 111 test that an extra
        ' blank line does not create an empty record.
        Dim sIn As String = s_In("pubmed.nbib", "PMID- 111", "TI  - A first", "      title.", "DP  - 2020 Jan", "", "", "PMID- 222", "TI  - Second.", "")
        Dim sOut As String = Path.Combine(sFolder, "pubmed.txt")
        WoSandScopus.ConvertPubMedMetadataToTabDelimited(sIn, sOut, New Search)
        Dim sLines() As String = File.ReadAllLines(sOut)
        ' The file has a header plus one row for each of PMID 111 and 222.
        Assert.Equal(3, sLines.Length)
        ' The continuation line "      title." is trimmed and joined to "A first" with a single
        ' space.
        Assert.Equal("A first title.", sLines(1).Split(vbTab)(1))
        ' Column 10 holds DP and column 21 holds PMID. Fixed positions let each record fill its
        ' own cells whatever order its tags come in.
        Assert.Equal("2020 Jan", sLines(1).Split(vbTab)(10))
        Assert.Equal("222", sLines(2).Split(vbTab)(21))
    End Sub

    <Fact>
    Public Sub PubMedAuthorCountriesGiveUsaForAUsStateName()
        Dim sIn As String = s_In("pubmedus.nbib", "PMID- 333", "AD  - Dept, Lexington, Kentucky", "")
        WoSandScopus.ConvertPubMedMetadataToTabDelimited(sIn, s_Out("pubmedus.txt"), New Search)
        ' Column 20 holds the author country. A US state name at the end of the AD address,
        ' Kentucky here, gives USA.
        Assert.Equal("USA", File.ReadAllLines(s_Out("pubmedus.txt"))(1).Split(vbTab)(20))
    End Sub

    <Fact>
    Public Sub MendeleyReaderDataForDoisAfterSigningInWithTheTypedCode()
        ' Stored fields after the Mendeley id: DOI, 11, 12, discipline, country, status, an empty
        ' field, and PMC1. The expected row shows 11 in the pmid column and 12 in the Readers
        ' column.
        WriteStore("api-oauth2.mendeley.com/documents.tsv", "m1" & vbTab & "10.1000/a.b" & vbTab & "11" & vbTab & "12" & vbTab & "Biology" & vbTab & "UK" & vbTab & "Student" & vbTab & "" & vbTab & "PMC1")
        ' Each queued text answers one typed prompt of the sign-in step; two are queued.
        dlg.Texts.Enqueue("http://redirect.example/?code=typed") : dlg.Texts.Enqueue("http://redirect.example/?code=typed")
        Dim sIn As String = s_In("dois.txt", "10.1000/a.b", "", "10.1000/none")
        Dim sOut As String = Path.Combine(sFolder, "readers.txt")
        Mendeley.GetPaperInfo(sIn, sOut, New Search, 1)
        Dim sLines() As String = File.ReadAllLines(sOut)
        ' The header has nine fixed columns, from the input ID to the DOI.
        Assert.Equal("ID" & vbTab & "Status" & vbTab & "Country" & vbTab & "Discipline" & vbTab & "Readers" & vbTab & "nihms_id" & vbTab & "pmid" & vbTab & "pmc_id" & vbTab & "doi", sLines(0))
        ' The stored record's fields are reordered into the header's columns, for example country
        ' UK before discipline Biology, with an empty nihms_id.
        Assert.Equal("10.1000/a.b" & vbTab & "Student" & vbTab & "UK" & vbTab & "Biology" & vbTab & "12" & vbTab & vbTab & "11" & vbTab & "PMC1" & vbTab & "10.1000/a.b", sLines(1))
        ' A DOI with no record keeps a full row with Readers 0 and empty fields. The blank input
        ' line produces no row.
        Assert.Equal("10.1000/none" & vbTab & vbTab & vbTab & vbTab & "0" & vbTab & vbTab & vbTab & vbTab, sLines(2))
    End Sub

    <Fact>
    Public Sub NamesOfACountryAreRankedByTheirShareAndAMissingCountryIsReported()
        ' Ann has 1 UK and 3 FR names, Bob 6 and 2, and Cyd 0 and 5.
        Dim sIn As String = s_In("names.txt", "Name" & vbTab & "UK" & vbTab & "FR", "Ann" & vbTab & "1" & vbTab & "3", "Bob" & vbTab & "6" & vbTab & "2", "Cyd" & vbTab & "0" & vbTab & "5")
        Dim sOut As String = Path.Combine(sFolder, "uk.txt")
        WoSandScopus.ListNamesAssociatingWithCountry(sIn, "UK", sOut)
        ' The share is UK count over row total. Bob has 6/8 = 0.750 and Ann 1/4 = 0.250. Rows are
        ' sorted by share, highest first. Cyd, with no UK names, is left out.
        Assert.Equal(New String() {"UK" & vbTab & "Authors in UK" & vbTab & "Proportion in UK" & vbTab & "Authors total", "Bob" & vbTab & "6" & vbTab & "0.750" & vbTab & "8", "Ann" & vbTab & "1" & vbTab & "0.250" & vbTab & "4"}, File.ReadAllLines(sOut))
        WoSandScopus.ListNamesAssociatingWithCountry(sIn, "DE", Path.Combine(sFolder, "de.txt"))
        ' When the country is not a header column, the job only reports this message and writes no
        ' output file.
        Assert.Contains("DE not found in " & sIn, dlg.Messages)
        Assert.False(File.Exists(Path.Combine(sFolder, "de.txt")))
    End Sub

    <Fact>
    Public Sub ArticlesAreCountedByQueryAndYearFrom2010()
        ' Column 0 holds the date and column 1 the query. The rows include two q1 articles in
        ' 2011, one q1 article in 2012, one q2 article in 2009, and a one-column "short" line.
        Dim sIn As String = s_In("scopus.txt", "Date" & vbTab & "Query", "2011-05-01" & vbTab & "q1", "2012-01-01" & vbTab & "q1", "2009-01-01" & vbTab & "q2", "2011-02-02" & vbTab & "q1", "short")
        Dim sOut As String = Path.Combine(sFolder, "years.txt")
        WoSandScopus.CountScopusArticlesByQueryAndYear(sIn, 0, 1, sOut)
        Dim sLines() As String = File.ReadAllLines(sOut)
        ' Year columns start at 2010 even though no article falls in that year. They end at the
        ' latest year in the data, 2012.
        Assert.Equal("Query\Year" & vbTab & "2010" & vbTab & "2011" & vbTab & "2012", sLines(0))
        Assert.Contains("q1" & vbTab & "0" & vbTab & "2" & vbTab & "1", sLines)
        ' q2's only article, from 2009, is before 2010 and is not counted. q2 still gets a row of
        ' zeros.
        Assert.Contains("q2" & vbTab & "0" & vbTab & "0" & vbTab & "0", sLines)
        ' Three lines: the header, q1 and q2. The "short" line adds no query.
        Assert.Equal(3, sLines.Length)
    End Sub

    <Fact>
    Public Sub MoreThanTwoHundredQueriesAreAllCounted()
        Dim sRows As New List(Of String) From {"Date" & vbTab & "Query"}
        ' 201 distinct queries, each with one 2011 article, test that the query table grows past
        ' 200 entries.
        For i As Integer = 1 To 201 : sRows.Add("2011-05-01" & vbTab & "q" & i) : Next
        WoSandScopus.CountScopusArticlesByQueryAndYear(s_In("scopus201.txt", sRows.ToArray), 0, 1, s_Out("years201.txt"))
        Dim sLines() As String = File.ReadAllLines(s_Out("years201.txt"))
        ' One header line plus a row for each of the 201 queries. The last query, q201, still has
        ' its single 2011 article counted.
        Assert.Equal(202, sLines.Length)
        Assert.Contains("q201" & vbTab & "0" & vbTab & "1", sLines)
    End Sub

    <Fact>
    Public Sub CitedReferencesContainingATextAreCopiedOneLineEach()
        ' The first cell holds two references separated by "; ". The middle line is empty, and the
        ' last line is upper case.
        Dim sIn As String = s_In("refs.txt", "Smith J, ""Web"" Metrics, 2001; Jones K, Biology, 2002", "", "Brown A, WEBOMETRICS, 2003")
        Dim sOut As String = Path.Combine(sFolder, "matches.txt")
        ' 0 is the reference column, "web" is the text to find, and True matches it regardless of
        ' case, as the WEBOMETRICS line shows.
        WoSandScopus.ExtractMatchingReferencesFromScopus(sIn, 0, "web", True, sOut)
        Dim sLines() As String = File.ReadAllLines(sOut)
        ' Each matching reference gets its own line ending in a tab, and its double quotes become
        ' single quotes. "Jones K, Biology" has no match and is not written.
        Assert.Equal("Smith J, 'Web' Metrics, 2001" & vbTab, sLines(0))
        Assert.Equal("Brown A, WEBOMETRICS, 2003" & vbTab, sLines(sLines.Length - 1))
    End Sub

    ''' <summary>
    ''' Builds a 22-column Scopus API line (indexes 0 to 21) from index/value pairs, leaving the
    ''' other columns empty. An index above 21, a non-numeric index, or an odd number of arguments
    ''' throws.
    ''' </summary>
    Private Shared Function s_ScopusApiLine(ByVal ParamArray sPairs() As String) As String
        Dim sCols(21) As String
        For i As Integer = 0 To sCols.Length - 1 : sCols(i) = "" : Next
        For i As Integer = 0 To sPairs.Length - 1 Step 2 : sCols(CInt(sPairs(i))) = sPairs(i + 1) : Next
        Return String.Join(vbTab, sCols)
    End Function

    ''' <summary>
    ''' UseShellExecute must be False to redirect the streams. The assertion message carries the
    ''' combined output, so a failing sqlite3, mysql or sh call shows its error text. Standard
    ''' output is read before standard error, and the trimmed text is returned for comparison.
    ''' </summary>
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
        ' Two articles in the same journal, with two authors and one author, are expected to give
        ' 2 articles and 3 author_article rows after loading.
        File.WriteAllLines(Path.Combine(sScopus, "q_ScopusResults.txt"), New String() {s_ScopusApiLine("0", "ID", "1", "Title"), _
            s_ScopusApiLine("0", "SCOPUS_ID:1", "1", "Paper one", "2", "J Tests", "3", "12345678", "9", "10.1/a", "10", "2020-01-02", "11", "Abstract one", "12", "web|metrics", "13", "3", "14", "Smith A.|Jones B.", "15", "Ann|Bob", "16", "11|12", "17", "21", "19", "Uni A", "20", "UK"), _
            s_ScopusApiLine("0", "SCOPUS_ID:2", "1", "Paper two", "2", "J Tests", "3", "12345678", "9", "10.1/b", "10", "2020-03-04", "11", "Abstract two", "13", "0", "14", "Smith A.", "15", "Ann", "16", "11", "17", "22", "19", "Uni B", "20", "FR")})
        ' A 2018 folder whose file has only its header adds no articles. It checks that an empty
        ' year still converts.
        File.WriteAllLines(Path.Combine(Directory.CreateDirectory(Path.Combine(sFolder, "api", "2018", "Scopus")).FullName, "q_ScopusResults.txt"), {s_ScopusApiLine("0", "ID", "1", "Title")})
        For iType As Integer = 1 To 2
            ' The trailing "/" is needed because the script path is built by concatenating "LOAD
            ' INFILE.sql" onto this folder.
            Dim sSave As String = Directory.CreateDirectory(Path.Combine(sFolder, "sql" & iType)).FullName & "/"
            ' The database name gets a fresh GUID on each pass, so repeated runs against the same
            ' MariaDB server do not meet a database left by an earlier run.
            Call New ConvertToMySql().ConvertScopusApiFolderStructureToSQL(Path.Combine(sFolder, "api"), 2018, False, False, 2024, iType, "wb" & Guid.NewGuid.ToString("N"), sSave, sSave, New Search)
            Dim sScript As String = sSave & "LOAD INFILE.sql"
            If iType = 2 Then
                ' sqlite3 runs the generated script with -bail, which stops at the first error,
                ' and then runs the query. EndsWith allows for any other output the script prints
                ' first. The journal name comes back lower case as "j tests".
                Assert.EndsWith("2" & vbTab & "Paper one" & vbTab & "j tests" & vbTab & "3", s_Run("sqlite3", "-bail """ & sFolder & "/db.sqlite"" "".read '" & sScript & "'"" ""SELECT COUNT(*), MIN(title), journal_name, (SELECT COUNT(*) FROM author_article) FROM articles JOIN journals USING (journal_id);"""))
            ElseIf Environment.GetEnvironmentVariable("PELNEREL_MARIADB_PORT") IsNot Nothing Then
                ' The second script line names the database. Dropping its first four characters
                ' and the final semicolon leaves the name used by the query and the DROP below.
                Dim sDb As String = File.ReadAllLines(sScript)(1).Substring(4).TrimEnd(";"c)
                ' --local-infile=1 lets the mysql client send local files, which the script's data
                ' loading needs.
                Dim sMy As String = "--local-infile=1 -h 127.0.0.1 -P " & Environment.GetEnvironmentVariable("PELNEREL_MARIADB_PORT") & " -u root "
                ' MariaDB 10.11 lacks MySQL 8's default collation that the script's tables name: the copy names MariaDB's.
                File.WriteAllText(sScript & ".maria", File.ReadAllText(sScript).Replace("utf8mb4_0900_ai_ci", "utf8mb4_unicode_ci"))
                ' mysql reads the script through a shell redirect, so the command runs under sh
                ' -c.
                s_Run("sh", "-c ""mysql " & sMy & "< '" & sScript & ".maria'""")
                Assert.Equal("2" & vbTab & "Paper one" & vbTab & "j tests" & vbTab & "3", s_Run("mysql", sMy & "-N -e ""SELECT COUNT(*), MIN(title), journal_name, (SELECT COUNT(*) FROM author_article) FROM articles JOIN journals USING (journal_id)"" " & sDb))
                ' Dropping the database keeps the server free of test data.
                s_Run("mysql", sMy & "-e ""DROP DATABASE " & sDb & """")
            End If
        Next
    End Sub

    Private Function s_Out(ByVal sName As String) As String
        Return Path.Combine(sFolder, sName)
    End Function

    ''' <summary>
    ''' Joins cells with tabs; many expected rows are written with it so they match the jobs'
    ''' tab-delimited output.
    ''' </summary>
    Private Shared Function s_Row(ByVal ParamArray sCols() As String) As String
        Return String.Join(vbTab, sCols)
    End Function

    <Fact>
    Public Sub ColumnsAreAveragedByTypeSubtypeAndYearSkippingValueErrors()
        ' Rows a/x/2020 appear twice, and the second has "#VALUE!" in column B.
        Dim sIn As String = s_In("types.txt", s_Row("Type", "Sub", "Year", "W", "A", "B"), s_Row("a", "x", "2020", "1", "2", "4"), s_Row("a", "x", "2020", "0.5", "4", "#VALUE!"), s_Row("b", "y", "2021", "1", "3", "3"))
        WoSandScopus.AverageColumnsByTypeAndYear(sIn, s_Out("av.txt"))
        Dim sLines() As String = File.ReadAllLines(s_Out("av.txt"))
        Assert.Equal(3, sLines.Length)
        ' The first three values, 1.500, 6.000 and 4.000, equal 1+0.5, 2+4, and 4 alone. The
        ' #VALUE! cell is left out of column B rather than failing the row.
        Assert.StartsWith(s_Row("a", "x", "2020", "1.500", "6.000", "4.000", "2", "1", "1.500", "1.000"), sLines(1))
    End Sub

    <Fact>
    Public Sub AlphabeticalAuthorOrderIsTheShareOfAscendingPairsInEachPaper()
        ' p1 has pairs Adams-Brown, Brown-Brown and Brown-Clark. p2 has Clark-Baker. p3 has one
        ' author.
        Dim sIn As String = s_In("papers.txt", s_Row("ID", "Authors"), s_Row("p1", "Adams|Brown|Brown|Clark"), s_Row("p2", "Clark|Baker"), s_Row("p3", "Solo"))
        WoSandScopus.AlphabeticalOrderOfAuthorPairsByPaper(New String() {sIn}, 1, s_Out("alpha.txt"), New Search)
        ' The expected values are 2 papers, a minimum share of 0, a maximum of 1 and a mean of
        ' 0.5. For p1 to score 1.000, the tied pair Brown-Brown must count as in order alongside
        ' the two ascending pairs. p2 scores 0, and the one-author paper p3 is not counted.
        Assert.Equal(s_Row(sIn, "2", "0.000", "1.000", "0.500"), File.ReadAllLines(s_Out("alpha.txt"))(1))
    End Sub

    <Fact>
    Public Sub DataAvailabilityStatementsGetScopeSourceAndReason()
        ' The last row "3" has no statement column.
        Dim sIn As String = s_In("das.txt", s_Row("ID", "Statement"), s_Row("1", "All relevant data are within the paper and its Supporting Information files."), s_Row("2", "Not applicable."), "3")
        WoSandScopus.DataAvailabilityStatementClassification(sIn, 1, s_Out("das out.txt"))
        Dim sLines() As String = File.ReadAllLines(s_Out("das out.txt"))
        ' Only the header and the two full rows are written; the row without a statement is
        ' skipped.
        Assert.Equal(3, sLines.Length)
        Assert.Equal(s_Row("1", "All relevant data are within the paper and its Supporting Information files.", "All", "Suppl", "None"), sLines(1))
        ' "Not applicable." is classed as scope None, source Unspec and reason None.
        Assert.Equal(s_Row("2", "Not applicable.", "None", "Unspec", "None"), sLines(2))
    End Sub

    ''' <summary>
    ''' Places the author count in column 1, cluster id in 2, journal in 4, title in 5, date in 13
    ''' and names in 17, in a 24-column row.
    ''' </summary>
    Private Shared Function s_ClusterRow(ByVal sCluster As String, ByVal sAuthors As String, ByVal sJournal As String, ByVal sTitle As String, ByVal sDate As String, ByVal sNames As String) As String
        Dim sCols(23) As String
        For i As Integer = 0 To 23 : sCols(i) = "" : Next
        sCols(1) = sAuthors : sCols(2) = sCluster : sCols(4) = sJournal : sCols(5) = sTitle : sCols(13) = sDate : sCols(17) = sNames
        Return String.Join(vbTab, sCols)
    End Function

    <Fact>
    Public Sub ConsortiumClustersAreSummarisedWithTheirJournalsTitlesAndYears()
        Dim sIn As String = s_In("clusters.txt", "header", s_ClusterRow("1", "10", "J A", "Early", "2010-01-01", "Ann"), s_ClusterRow("1", "20", "J A", "Late", "2012-01-01", "Bob"), s_ClusterRow("1", "30", "J B", "Middle", "2011-01-01", "Cyd"), s_ClusterRow("2", "5", "J C", "Only", "2015-01-01", "Dee"))
        WoSandScopus.ConsortiaSummariseJournalsAndYears(sIn, s_Out("sum.txt"))
        Dim sLines() As String = File.ReadAllLines(s_Out("sum.txt"))
        Assert.Equal(3, sLines.Length)
        ' Cluster 1 has three rows. Authors 10, 20 and 30 give mean 20.00, minimum 10 and maximum
        ' 30. Years 2010 to 2012 give mean 2011.00. The earliest title is Early and the latest is
        ' Late. J A has 2 of 3 papers (66.7%) and J B 1 (33.3%).
        Assert.StartsWith(s_Row("1", "3", "Ann", "Bob", "20.00", "10", "30", "2011.00", "2010", "2012", "Early", "Late", "J A", "66.7%", "J B", "33.3%"), sLines(1))
    End Sub

    <Fact>
    Public Sub FirstEmailOfEachWosRecordIsAppendedFromEveryFileOfTheFolder()
        Dim sWos As String = Directory.CreateDirectory(s_Out("wos")).FullName
        ' Column 1 is EM. The rows hold two emails with a leading space, an empty EM, and a line
        ' with only PT.
        File.WriteAllLines(Path.Combine(sWos, "a.txt"), {s_Row("PT", "EM"), s_Row("J", " a@x.org; b@y.org"), s_Row("J", ""), "J"})
        File.WriteAllLines(Path.Combine(sWos, "b.txt"), {s_Row("PT", "EM"), s_Row("J", "c@z.org")})
        ' The output file already exists, so the new lines must be appended after "old" rather
        ' than replacing it.
        File.WriteAllLines(s_Out("emails.txt"), {"old"})
        WoSandScopus.EmailWosExtract(sWos, 1, s_Out("emails.txt"))
        Dim sLines() As String = File.ReadAllLines(s_Out("emails.txt"))
        ' "old" stays first, followed by the new "Email" header.
        Assert.Equal(New String() {"old", "Email"}, sLines.Take(2))
        ' Only the first trimmed email of each record is written, from both files. Records with an
        ' empty or absent EM add nothing. The order across files is not fixed, so the emails are
        ' sorted before comparing.
        Assert.Equal(New String() {"a@x.org", "c@z.org"}, sLines.Skip(2).OrderBy(Function(x) x))
    End Sub

    <Fact>
    Public Sub GoogleBooksMatchesAreCountedPerResultAndUnmatchedOnesSetAside()
        Dim sRes As String = s_In("res.txt", s_Row("Name", "X"), s_Row("""Book A""", "1"), s_Row("Book B", "2"))
        ' "Book A " with a trailing space and "Book A" both match the quoted "Book A" result.
        ' "Book C" matches no result.
        Dim sMatches As String = s_In("matches.txt", "Name", s_Row("Book A ", "m1"), s_Row("Book A", "m2"), s_Row("Book C", "m3"))
        Dim sMsg As String = WoSandScopus.s_AddGBSFilteredMatchesToOriginalResults1(sRes, sMatches, True, s_Out("ext.txt"))
        ' Two of the three match lines matched a result name.
        Assert.Equal("2 matched lines saved out of 3", sMsg)
        ' Each result gains a "Filtered matches" count: 2 for Book A and 0 for Book B.
        Assert.Equal(New String() {s_Row("Name", "X", "Filtered matches"), s_Row("""Book A""", "1", "2"), s_Row("Book B", "2", "0")}, File.ReadAllLines(s_Out("ext.txt")))
        ' The unmatched line goes to a file named after the output with "_bad" added.
        Assert.Equal(New String() {s_Row("Book C", "m3")}, File.ReadAllLines(s_Out("ext_bad.txt")))
    End Sub

    <Fact>
    Public Sub AuthorshipIncreaseRunsFromTheFirstToTheFinalNonzeroYear()
        ' Bio is zero in 2000 and 2003, and Chem is zero in 2001 and 2003.
        Dim sIn As String = s_In("authors.txt", s_Row("Year", "Bio", "Chem"), s_Row("2000", "0", "1.5"), s_Row("2001", "2.1", "0"), s_Row("2002", "3.4", "2.5"), s_Row("2003", "0", "0"))
        WoSandScopus.AuthorshipIncreaseCalculations(sIn, s_Out("inc.txt"))
        Dim sLines() As String = File.ReadAllLines(s_Out("inc.txt"))
        ' Bio's first nonzero year is 2001 (2.1) and its final nonzero year is 2002 (3.4), an
        ' increase of 1.3. The trailing zero year 2003 is ignored.
        Assert.Equal(s_Row("Bio", "2001", "2002", "2.100000", "3.400000", "1.300000"), sLines(1))
        ' Chem's first nonzero year is 2000 (1.5) and its final one is 2002 (2.5), an increase of
        ' 1.0. The zero in 2001 between them does not move either end.
        Assert.Equal(s_Row("Chem", "2000", "2002", "1.500000", "2.500000", "1.000000"), sLines(2))
    End Sub

    <Fact>
    Public Sub WosRecordsOfAFolderBecomeMendeleyQueriesOfTitleAuthorsAndYear()
        Dim sWos As String = Directory.CreateDirectory(s_Out("wosq")).FullName
        File.WriteAllLines(Path.Combine(sWos, "a.txt"), {s_Row("PT", "AU", "TI", "PY"), s_Row("J", "Smith, A", "A title", "2001"), s_Row("J", "Jones, B", "", ""), "", "J"})
        ' The numbers 2, 4 and 3 pick AU, PY and TI when columns count from 1. The output order is
        ' title, authors, year.
        Mendeley.ConvertWoSToMendeleyQueriesAllFiles(sWos, 2, 4, 3, s_Out("mq.txt"))
        ' A record with empty TI and PY still gives a query with its authors. The empty line and
        ' the PT-only "J" line give none.
        Assert.Equal(New String() {s_Row("", "A title", "Smith, A", "2001"), s_Row("", "", "Jones, B", "")}, File.ReadAllLines(s_Out("mq.txt")))
    End Sub

    <Fact>
    Public Sub ScopusRecordsAreCopiedByWomenMenAndPeopleWordsInTitleOrAbstract()
        ' Record 1 has "Women" in its title. Record 2's abstract has both men and women. Record
        ' 3's abstract has people only. The "short" line is not a record.
        Dim sIn As String = s_In("scop.txt", "header", s_ScopusApiLine("0", "1", "1", "Women in science", "11", "x"), s_ScopusApiLine("0", "2", "1", "Title", "11", "The men and women."), s_ScopusApiLine("0", "3", "1", "Cells", "11", "Some people."), "short")
        WoSandScopus.CopyScopusFileByMetadataTermMatch(sIn, New Search)
        ' The output files sit beside the input, named with the input's base name and a suffix,
        ' and f lists the IDs each one holds.
        Dim f As Func(Of String, String()) = Function(sEnd) File.ReadAllLines(s_Out("scop_" & sEnd & ".txt")).Skip(1).Select(Function(x) x.Split(vbTab)(0)).ToArray
        Assert.Equal(New String() {"1", "2"}, f("womenTA"))
        Assert.Equal(New String() {"2"}, f("menTA"))
        ' Record 1 alone mentions women without men; record 2 mentions both.
        Assert.Equal(New String() {"1"}, f("womenNotMenTA"))
        Assert.Equal(New String() {"3"}, f("peopleTA"))
        ' Records 1 and 2 mention women, and record 3 mentions no men, so all three records are
        ' kept here.
        Assert.Equal(New String() {"1", "2", "3"}, f("womenOrNoMenTA"))
        Assert.Empty(f("noneTA"))
    End Sub

    <Fact>
    Public Sub CrossRefJsonRecordsBecomeTableRows()
        Dim sJson As String = Directory.CreateDirectory(s_Out("cr")).FullName
        ' The file holds a full CrossRef record, a blank line, and a record with only title, DOI
        ' and an empty author list.
        File.WriteAllLines(Path.Combine(sJson, "q1.json"), {"{""indexed"":{""date-time"":""2020-01-01T00:00:00Z""},""title"":[""A Title""],""DOI"":""10.1/x"",""type"":""journal-article"",""container-title"":[""J X""],""ISSN"":[""1234-5678""],""volume"":""3"",""issue"":""2"",""page"":""1-10"",""author"":[{""given"":""Ann"",""family"":""Smith"",""sequence"":""first"",""affiliation"":[{""name"":""Uni A""}]}],""is-referenced-by-count"":5,""source"":""Crossref"",""published-print"":{""date-parts"":[[2019,3,15]]}}", "", "{""title"":[""Second""],""DOI"":""10.1/y"",""author"":[]}"})
        ' The returned count is 2, one for each record. The blank line is not counted.
        Assert.Equal(2, CrossRef.i_CrossRefJsonConvertFolderToText(sJson, "*.json", "q", s_Out("cr.txt"), New Search))
        Dim sLines() As String = File.ReadAllLines(s_Out("cr.txt"))
        Assert.Equal(3, sLines.Length)
        ' Date parts 2019, 3 and 15 are written as "2019-3-15" without zero padding. The author is
        ' written "family, given", and the indexed date-time is copied as it is.
        Assert.Equal(s_Row("", "A Title", "J X", "1234-5678", "3", "2", "1-10", "journal-article", "1", "10.1/x", "2019-3-15", "", "", "5", "Smith, Ann", "Uni A", "", "2020-01-01T00:00:00Z", "", ""), sLines(1))
        Assert.Equal("10.1/y", sLines(2).Split(vbTab)(9))
    End Sub

    <Fact>
    Public Sub ScopusResultsAreCountedByTheGaleStatusOfTheirInstitutions()
        ' Institutions 60001 and 60003 are subscribers, and 60002 has an empty status. 60009 is
        ' not in the file at all.
        Dim sSubs As String = s_In("subs.txt", s_Row("ID", "Subscriber"), s_Row("60001|60003", "1"), s_Row("60002", ""))
        ' Column 10 holds the date, 17 the affiliation IDs and 21 the query.
        Dim sIn As String = s_In("res.txt", "header", s_ScopusApiLine("10", "2005-01-01", "17", "60001", "21", "q1"), s_ScopusApiLine("10", "2006-01-01", "17", "60001|60009", "21", "q1"), _
            s_ScopusApiLine("10", "1990-01-01", "17", "60001", "21", "q1"), s_ScopusApiLine("10", "2007-01-01", "17", "60002", "21", "q2"))
        ' 2000 is the first year counted, so q1's 1990 record drops out.
        WoSandScopus.CountScopusResultsByGaleStatus(sIn, 2000, sSubs, 0, 1, s_Out("gale.txt"))
        ' q1's 2005 record (60001) is a subscriber under both "any" and "all". Its 2006 record
        ' includes the unknown 60009, so it only adds to Unknown(any). q2's single record (60002)
        ' is known but is not a subscriber.
        Assert.Equal(New String() {s_Row("Citations", "Subscribers(any, with all known)", "Subscribers(all, with all known)", "Unknown(any)", "Query"), s_Row("2", "1", "1", "1", "q1"), s_Row("1", "0", "0", "0", "q2")}, File.ReadAllLines(s_Out("gale.txt")))
    End Sub

    <Fact>
    Public Sub MostAccurateLargestTrainingSetIsReportedForEachUnitOfAssessment()
        ' UoA 3 has sizes 100 and 200, with two methods at 200.
        Dim sIn As String = s_In("acc.txt", s_Row("UoA", "Size", "Method", "Accuracy"), s_Row("3", "100", "rf", "0.5"), s_Row("3", "200", "rf", "0.4"), s_Row("3", "200", "svm", "0.6"), s_Row("7", "50", "nb", "0.3"))
        WoSandScopus.ReportMostAccurateLargestInputSetPerUoA(sIn, s_Out("best.txt"))
        ' Of UoA 3's largest sets (size 200), svm at 0.6 beats rf at 0.4. The 100-set rf at 0.5
        ' loses because its size is smaller, even though its accuracy is higher than rf at 200.
        ' UoA 7 has one row, which is kept.
        Assert.Equal(New String() {s_Row("UoA", "Size", "Method", "Accuracy"), s_Row("3", "200", "svm", "0.6"), s_Row("7", "50", "nb", "0.3")}, File.ReadAllLines(s_Out("best.txt")))
    End Sub

    <Fact>
    Public Sub OutputsAreTabulatedByUnitOfAssessmentPagesAndScore()
        ' UoA 2 has two score-4 outputs of 10 and 30 pages and one score-3 output of 10 pages.
        Dim sIn As String = s_In("ref.txt", s_Row("UoA", "Score", "Pages"), s_Row("2", "4", "10"), s_Row("2", "4", "30"), s_Row("2", "3", "10"), s_Row("5", "1", "0"))
        WoSandScopus.RutraUoAByPagesByScore(sIn, 1, 2, 0, s_Out("pages.txt"), New Search)
        Dim sLines As List(Of String) = File.ReadAllLines(s_Out("pages.txt")).ToList
        Dim iUoA2 As Integer = sLines.IndexOf("UoA 2")
        ' Twelve lines below the "UoA 2" heading is the 10-page row, counting scores 0 to 4: one
        ' score 3 and one score 4.
        Assert.Equal(s_Row("10", "0", "0", "0", "1", "1"), sLines(iUoA2 + 12))
        ' The 30-page output is counted on the row labelled 21, with one score 4.
        Assert.Equal(s_Row("21", "0", "0", "0", "0", "1"), sLines(iUoA2 + 23))
    End Sub

    <Fact>
    Public Sub PrincipalInvestigatorsAreMatchedWithTheirScopusAuthorIdAndEmail()
        ' Ann's address holds her email. Bob has no email. Cy Smith appears nowhere in the Info
        ' author list.
        Dim sIn As String = s_In("pi.txt", s_Row("First", "Last", "Orcid", "Authors", "Info", "Address"), s_Row("Ann", "Smith", "", "Smith A.; Jones B.", "Smith, Ann (111); Jones, Bob (222)", "Smith A., Uni; email: ann.smith@uni.ac.uk"), _
            s_Row("Bob", "Smith", "", "", "Smith, Ann (111); Smith, Bob (333)", "Uni"), s_Row("Cy", "Smith", "", "", "Smith, Ann (111); Smith, Bob (333)", "Uni"))
        WoSandScopus.MatchPiNameWithScopusAuthorInCombinedFile(sIn, 0, 1, 2, 3, 4, 5, s_Out("pi out.txt"))
        Dim sLines() As String = File.ReadAllLines(s_Out("pi out.txt"))
        Assert.EndsWith(s_Row("Smith, Ann", "111", "ann.smith@uni.ac.uk"), sLines(1))
        Assert.EndsWith(s_Row("Uni", "Smith, Bob", "333", ""), sLines(2))
        ' Cy matches no "Smith, X (id)" entry, so the three added cells are empty.
        Assert.EndsWith(s_Row("Uni", "", "", ""), sLines(3))
    End Sub

    <Fact>
    Public Sub APrincipalInvestigatorGetsNoOtherAuthorsIdOrEmail()
        ' Dan Brown is not in the author list. Ann's address holds only other people's emails.
        Dim sIn As String = s_In("pi other.txt", s_Row("First", "Last", "Orcid", "Authors", "Info", "Address"), s_Row("Dan", "Brown", "", "", "Smith, Ann (111)", "Uni"), _
            s_Row("Ann", "Smith", "", "", "Smith, Ann (111)", "Uni; email: bob@x.org; email: cy@y.org"))
        WoSandScopus.MatchPiNameWithScopusAuthorInCombinedFile(sIn, 0, 1, 2, 3, 4, 5, s_Out("pi other out.txt"))
        Dim sLines() As String = File.ReadAllLines(s_Out("pi other out.txt"))
        ' Dan gets no id, even though the list has a single author.
        Assert.EndsWith(s_Row("Uni", "", "", ""), sLines(1))
        Assert.EndsWith(s_Row("Smith, Ann", "111", ""), sLines(2))
    End Sub

    <Fact>
    Public Sub AffiliationIdsAreListedWithTheirNamesAndCountries()
        ' The first record has two affiliations. The second repeats 60001. The third has an empty
        ' ID column.
        Dim sIn As String = s_In("aff_ScopusResults.txt", "header", s_ScopusApiLine("17", "60001|60002", "19", "Uni A|Uni B", "20", "UK|FR"), s_ScopusApiLine("17", "60001", "19", "Uni A", "20", "UK"), s_ScopusApiLine("17", "", "20", "UK"))
        ' Two institutions are found: a repeated ID is listed once, and an empty ID adds none.
        Assert.Equal("2 institutions found", WoSandScopus.s_ListScopusAffiliationIDs(sIn, s_Out("inst.txt")))
        Assert.Equal(New String() {s_Row("Institution", "Country", "ID"), s_Row("Uni A", "UK", "60001"), s_Row("Uni B", "FR", "60002")}, File.ReadAllLines(s_Out("inst.txt")))
    End Sub

    <Fact>
    Public Sub QueryMatchesAreCountedByAffiliationWithFractionalArticles()
        ' Column 21 holds the query. q1 has a two-affiliation record and a 60001 record, and q2
        ' has one record.
        Dim sIn As String = s_In("q_ScopusResults.txt", "header", s_ScopusApiLine("17", "60001|60002", "19", "Uni A|Uni B", "20", "UK|FR", "21", "q1"), s_ScopusApiLine("17", "60001", "19", "Uni A", "20", "UK", "21", "q1"), s_ScopusApiLine("17", "60003", "19", "Uni C", "20", "DE", "21", "q2"))
        Assert.Equal("2 matching records saved from 3 matches", WoSandScopus.s_ScopusApiCountQueryMatchesByAffiliation(sIn, s_Out("qa.txt")))
        ' Each record's weight is shared equally among its affiliations. In q1, 60001 gets 0.5 + 1
        ' = 1.50 over 2 records and 60002 gets 0.50 over 1. Entries are joined with "#", and each
        ' entry's fields with "|".
        Assert.Equal(New String() {s_Row("q1", "2", "60001|Uni A|UK|2|1.50#60002|Uni B|FR|1|0.50"), s_Row("q2", "1", "60003|Uni C|DE|1|1.00")}, File.ReadAllLines(s_Out("qa.txt")).Skip(1))
    End Sub

    <Fact>
    Public Sub UniversityNamesAreMatchedWithTheAffiliationIdsOfTheirCountry()
        ' "Université" has an accented e, while the ID file spells it without. "Nowhere" has no
        ' country.
        Dim sNames As String = s_In("unis.txt", s_Row("Name", "Country"), s_Row("University of Leeds", "UK"), s_Row("Universit" & ChrW(233) & " de Lyon", "France"), s_Row("Nowhere", ""))
        Dim sIds As String = s_In("ids.txt", s_Row("ID", "Name", "Country"), s_Row("60001", "University of Leeds", "UK"), s_Row("60002", "Leeds Beckett University", "UK"), s_Row("60003", "Universite de Lyon", "France"))
        WoSandScopus.s_ScopusApiMatchUniversityNamesWithScopusIDs(sNames, 0, 1, sIds, 0, 1, 2, s_Out("unis ids.txt"), New Search)
        Dim sLines() As String = File.ReadAllLines(s_Out("unis ids.txt"))
        ' Only the header and the two named universities are written; "Nowhere", with no country,
        ' gives no line.
        Assert.Equal(3, sLines.Length)
        ' The exact name matches 60001, not Leeds Beckett University, which also contains Leeds.
        Assert.StartsWith("60001#University of Leeds" & vbTab, sLines(1))
        ' The accented and unaccented spellings of Lyon match.
        Assert.StartsWith("60003#Universite de Lyon" & vbTab, sLines(2))
    End Sub

    <Fact>
    Public Sub GaleBooksBecomeScopusReferenceQueriesOrGetTheReasonWhyNot()
        ' The rows test, in turn, a valid book, the same book with different case and author form,
        ' a short title, volume 2, and no author.
        Dim sIn As String = s_In("gale.tsv", s_Row("Author", "Title", "Volume"), s_Row("Smith, John", "A History of Leeds", "1"), s_Row("Smith, J.", "A history of Leeds", "0"), s_Row("Jones", "Short", "1"), s_Row("Brown", "Collected Works", "2"), s_Row("", "A Book of Days", "1"))
        Dim sMsg As String = WoSandScopus.s_MakeScopusQueriesForGale(sIn, 0, 1, 2, 10, 100, s_Out("galeq.txt"))
        Dim sLines() As String = File.ReadAllLines(s_Out("galeq.txt"))
        ' Two of the five rows give queries: 2/5 = 40.0%.
        Assert.Equal("2/5 valid queries built: 40.0%", sMsg)
        ' Each line keeps its query and the following tab, or, when the query cell is empty, the
        ' tab and the reason. "Smith, J." repeats "Smith, John" with a title differing only in
        ' case, so it is a duplicate. With no author, the query holds the title alone.
        Assert.Equal(New String() {"REF(Smith AND ""A History of Leeds"")" & vbTab, vbTab & "Duplicate query", vbTab & "Title too short", vbTab & "Volume other than 1 or 0", "REF(""A Book of Days"")" & vbTab}, sLines.Skip(1).Select(Function(x) x.Substring(0, x.IndexOf(vbTab, 1) + If(x.StartsWith(vbTab), 0, 1))))
    End Sub

    ''' <summary>Writes root\&lt;year&gt; in 2024\Scopus\&lt;file&gt; with a header line and the rows; returns the root.</summary>
    Private Function s_Tree(ByVal sRoot As String, ByVal iYear As Integer, ByVal sFile As String, ByVal ParamArray sRows() As String) As String
        ' Calls that pass the same root and different years build one shared tree, because
        ' CreateDirectory leaves existing folders in place.
        Dim sScopus As String = Directory.CreateDirectory(Path.Combine(sFolder, sRoot, iYear & " in 2024", "Scopus")).FullName
        File.WriteAllLines(Path.Combine(sScopus, sFile), {"header"}.Concat(sRows))
        Return Path.Combine(sFolder, sRoot)
    End Function

    <Fact>
    Public Sub ArticlesAreCountedByFirstAuthorCountryAndYearOncePerScopusId()
        ' Record 1 appears twice. Record 3 has no country.
        Dim sRoot As String = s_Tree("c", 2015, "a_ScopusResults.txt", s_ScopusApiLine("0", "1", "20", "UK|FR"), s_ScopusApiLine("0", "2", "20", "UK"), s_ScopusApiLine("0", "1", "20", "UK|FR"), s_ScopusApiLine("0", "3"))
        WoSandScopus.ScopusApiCountArticlesByFirstAuthorCountryByYear(sRoot, True, 0, s_Out("ctry.txt"), New Search)
        Dim sLines() As String = File.ReadAllLines(s_Out("ctry.txt"))
        ' The header holds counts by first-author country, then fractional shares per country.
        Assert.Equal(s_Row("Year", "None", "UK", "FR", "UK", "FR"), sLines(0))
        Assert.Equal(s_Row("2015", "1", "2", "0", "1.5", "0.5"), sLines(116))
    End Sub

    <Fact>
    Public Sub JournalsAreCountedOncePerYearIgnoringCaseAndShortAbstracts()
        ' "j a " differs from "J A" only in case and a trailing space. J C's abstract "short" has
        ' 5 characters.
        Dim sRoot As String = s_Tree("j", 2016, "a_ScopusResults.txt", s_ScopusApiLine("2", "J A", "11", "long abstract"), s_ScopusApiLine("2", "j a ", "11", "long abstract"), s_ScopusApiLine("2", "J B", "11", "long abstract"), s_ScopusApiLine("2", "J C", "11", "short"))
        WoSandScopus.ScopusApiCountUniqueJournalsByYear(sRoot, 10, s_Out("journals.txt"), New Search)
        ' J A and J B are counted: case and the trailing space are ignored, and J C's abstract is
        ' shorter than the limit 10.
        Assert.Equal(New String() {s_Row("Year", "Journals"), s_Row("2016", "2")}, File.ReadAllLines(s_Out("journals.txt")))
    End Sub

    <Fact>
    Public Sub UniqueArticlesPerYearAreTheLinesOfEachYearsAllDataFile()
        Dim sYear As String = Directory.CreateDirectory(Path.Combine(sFolder, "u", "2017 in 2024")).FullName
        ' The AllData file has a header and two article lines.
        File.WriteAllLines(Path.Combine(sYear, "AllData.txt"), {"header", "a", "b"})
        Directory.CreateDirectory(Path.Combine(sFolder, "u", "2018 in 2024"))
        ' The 2018 folder has no AllData.txt.
        WoSandScopus.ScopusApiCountUniqueArticlesPerYear(Path.Combine(sFolder, "u"), s_Out("years.txt"), New Search)
        Dim sLines() As String = File.ReadAllLines(s_Out("years.txt"))
        Assert.Equal(2, sLines.Length)
        ' The count is the AllData line count minus the header, 2. Only the 2017 folder is listed.
        Assert.EndsWith("AllData.txt" & vbTab & "2017" & vbTab & "2", sLines(1))
    End Sub

    <Fact>
    Public Sub AMergedScopusFileIsSplitIntoYearFoldersAndOtherYears()
        ' The records fall in 2015 (two), 2016 and 1850.
        Dim sIn As String = s_In("merged_ScopusResults.txt", "header", s_ScopusApiLine("0", "1", "10", "2015-01-01"), s_ScopusApiLine("0", "2", "10", "2016-05-01"), s_ScopusApiLine("0", "3", "10", "2015-07-01"), s_ScopusApiLine("0", "4", "10", "1850-01-01"))
        WoSandScopus.ExtractMultiyearScopusFileIntoSeparateYears(sFolder, sIn, New Search)
        ' Year folders are named "<year> in <current year>". Each one gets a copy of the file
        ' under its original name.
        Dim f As Func(Of Integer, String()) = Function(iYear) File.ReadAllLines(Path.Combine(sFolder, iYear & " in " & Now.Year, "Scopus", "merged_ScopusResults.txt")).Select(Function(x) x.Split(vbTab)(0)).ToArray
        Assert.Equal(New String() {"header", "1", "3"}, f(2015))
        Assert.Equal(New String() {"header", "2"}, f(2016))
        ' The 1850 record is written to Other.text beside the year folders.
        Assert.Equal("4", File.ReadAllLines(s_Out("Other.text"))(0).Split(vbTab)(0))
    End Sub

    <Fact>
    Public Sub OnlyTheRecordsOfTheYearRangeAreCopiedBesideEachFile()
        Dim sApi As String = Directory.CreateDirectory(s_Out("range")).FullName
        File.WriteAllLines(Path.Combine(sApi, "q_ScopusResults.txt"), {"header", s_ScopusApiLine("0", "1", "10", "2009-12-31"), s_ScopusApiLine("0", "2", "10", "2010-01-01"), s_ScopusApiLine("0", "3", "10", "2012-06-01"), s_ScopusApiLine("0", "4", "10", "2013-01-01")})
        WoSandScopus.CopyLinesOfFilesInFolderByScopusYears(sApi, 2010, 2012, New Search)
        ' Both ends of the range are inclusive. The 2009-12-31 and 2013 records drop out, and the
        ' header is kept. The new file's name inserts the range before "_ScopusResults".
        Assert.Equal(New String() {"header", "2", "3"}, File.ReadAllLines(Path.Combine(sApi, "q2010-2012_ScopusResults.txt")).Select(Function(x) x.Split(vbTab)(0)))
    End Sub

    <Fact>
    Public Sub AuthorsAreCountedForEachArticleAndAveragedByJournal()
        ' Column 16 lists author IDs: 3 for J A, 1 for "j a", and 2 for J B.
        Dim sIn As String = s_In("AllData.txt", "header", s_ScopusApiLine("2", "J A", "16", "1|2|3"), s_ScopusApiLine("2", "j a", "16", "4"), s_ScopusApiLine("2", "J B", "16", "5|6"))
        WoSandScopus.ScopusApiCountAuthorsByJournalForFile(sIn, s_Out("authors.txt"))
        ' Each article gets its author count as a new last column.
        Assert.Equal(New String() {"3", "1", "2"}, File.ReadAllLines(s_Out("authors.txt")).Skip(1).Select(Function(x) x.Split(vbTab).Last))
        Dim sTable() As String = File.ReadAllLines(s_Out("authorsTable.txt"))
        ' J A and "j a" are one journal with 2 articles. 1.732051 is √3, the geometric mean of 3
        ' and 1 authors. The journal name is written lower case.
        Assert.StartsWith(s_Row("j a", "2", "1.732051"), sTable(1))
        Assert.StartsWith(s_Row("J B", "1", "2.000000"), sTable(2))
    End Sub

    <Fact>
    Public Sub CountryMentionsAreSummarisedByPercentileOfNamesFromTheCountry()
        ' Ann has 6 UK and 4 FR names in the general file. Bob has 2 and 1.
        Dim sGeneral As String = s_In("general.txt", s_Row("Name", "UK", "FR"), s_Row("Ann", "6", "4"), s_Row("Bob", "2", "1"))
        Dim sMentions As String = s_In("mentions.txt", s_Row("Name", "UK", "FR"), s_Row("Ann", "1", "2"))
        WoSandScopus.SummariseCountryMentionsByAuthorNationality(sGeneral, sMentions, "UK", s_Out("nat.txt"))
        Assert.Equal(s_Row("60", "Ann", "1", "10", "4", "2", "0.500000"), File.ReadAllLines(s_Out("nat 10f.txt"))(61))
        ' In the 100f file the percentile-60 row is empty: Ann, with 10 names, is not included
        ' there.
        Assert.Equal(s_Row("60", "", "0", "0", "0", "0", ""), File.ReadAllLines(s_Out("nat 100f.txt"))(61))
    End Sub

    <Fact>
    Public Sub NameCountsAreSharedOutByTheWholePercentileOfTheirCountry()
        Dim sIn As String = s_In("names.txt", s_Row("Name", "UK", "FR"), s_Row("Ann", "29", "71"))
        WoSandScopus.ProportionOfNamesByPercentile(sIn, s_Out("pc.txt"))
        Assert.Equal(s_Row("29", "1.000000", "1.000000"), File.ReadAllLines(s_Out("pc.txt"))(72))
    End Sub

    <Fact>
    Public Sub RecordsWithTheSameIdAreMergedAddingTheirKnownCounts()
        ' Record a appears twice, once with -1 for 2011. There is also an empty line.
        Dim sIn As String = s_In("cot.txt", s_Row("ID", "Title", "2010", "2011"), s_Row("b", "T2", "5", "5"), s_Row("a", "T1", "1", "-1"), "", s_Row("a", "", "2", "3"))
        Mendeley.ConsolidateRecordsWithTheSameID(sIn, 1, 2, -1, s_Out("merged.txt"))
        ' For a, 2010 adds 1 + 2 = 3. For 2011 the -1 is left out, so the sum is the known 3. The
        ' title comes from the row that has one. Rows are sorted by ID.
        Assert.Equal(New String() {s_Row("ID", "Title", "2010", "2011"), s_Row("a", "T1", "3", "3"), s_Row("b", "T2", "5", "5")}, File.ReadAllLines(s_Out("merged.txt")))
    End Sub

    <Fact>
    Public Sub RecordsAreMergedByTheGivenIdColumn()
        Dim sIn As String = s_In("cot2.txt", s_Row("Title", "ID", "2010"), s_Row("T", "b", "2"), s_Row("T", "a", "1"))
        ' With 2 as the ID argument, the second column is the ID, so this column number counts
        ' from 1.
        Mendeley.ConsolidateRecordsWithTheSameID(sIn, 2, 2, -1, s_Out("merged2.txt"))
        Assert.Equal(New String() {s_Row("Title", "ID", "2010"), s_Row("T", "a", "1"), s_Row("T", "b", "2")}, File.ReadAllLines(s_Out("merged2.txt")))
    End Sub

    <Fact>
    Public Sub SitemapUrlsOfEveryXmlFileAreListed()
        Dim sMaps As String = Directory.CreateDirectory(s_Out("maps")).FullName
        ' The three loc elements are spread over two lines, and one line holds two of them.
        File.WriteAllLines(Path.Combine(sMaps, "a.xml"), {"<urlset><url><loc>http://x/1</loc></url><url><loc>http://x/2</loc></url>", "<url><loc>http://x/3</loc></url></urlset>"})
        Mendeley.ExtractURLsFromMendeleySitemaps(sMaps, s_Out("urls.txt"), New Search)
        Assert.Equal(New String() {"http://x/1", "http://x/2", "http://x/3"}, File.ReadAllLines(s_Out("urls.txt")))
        ' The job reports how many URLs it extracted through the dialog messages.
        Assert.Contains("3 profile URLs extracted", dlg.Messages)
    End Sub

    <Fact>
    Public Sub RefScoresAreCountedByYearUnitAndCovidMarkerFromTheChosenFile()
        Dim sRow() As String = Enumerable.Repeat("", 55).ToArray
        ' The row has UoA 3 in column 1, a marker 1 in column 16, year 2019 in column 28 and score
        ' 4 in column 54.
        sRow(1) = "3" : sRow(16) = "1" : sRow(28) = "2019" : sRow(54) = "4"
        ' The output name is the input's base name plus " scores by year and uoA and covid".
        WoSandScopus.DraneliaSummariseScoresByYear(s_In("covid.txt", "header", String.Join(vbTab, sRow)))
        ' The summary row for UoA 3, 2019, with a single count in its last column, appears twice
        ' in the output.
        Assert.Equal(2, File.ReadAllLines(s_Out("covid scores by year and uoA and covid.txt")).Count(Function(x) x = s_Row("3", "2019", "0", "0", "0", "0", "1")))
    End Sub

    <Fact>
    Public Sub UnitOfAssessmentFilesAreMergedIntoTheFourMainPanelFiles()
        Dim sRef As String = Directory.CreateDirectory(s_Out("panels")).FullName
        For i As Integer = 1 To 34
            ' There are 34 unit files, REF-1 to REF-34, each with a header and one line.
            File.WriteAllLines(Path.Combine(sRef, "REF-" & i & "-2014_ScopusResults.txt"), {"header", "uoa " & i})
        Next
        WoSandScopus.RutraMergeMainPanelFiles(sFolder, New Search)
        ' Panel A takes units 1 to 6, one header, and the lines in unit order.
        Assert.Equal(New String() {"header", "uoa 1", "uoa 2", "uoa 3", "uoa 4", "uoa 5", "uoa 6"}, File.ReadAllLines(Path.Combine(sRef, "REF-A-2014_ScopusResults.txt")))
        ' Panel D has one header and ten unit lines.
        Assert.Equal(11, File.ReadAllLines(Path.Combine(sRef, "REF-D-2014_ScopusResults.txt")).Length)
    End Sub

    <Fact>
    Public Sub PmcXmlArticlesGiveTheirIdsDatesAndCorrespondingAuthor()
        ' One article with journal title, pmc and doi ids, title and an epub year.
        Dim sIn As String = s_In("pmc.xml", "<articles>", "<article>", "<front>", "<journal-title>J X</journal-title>", "<article-id pub-id-type=""pmc"">123</article-id>", "<article-id pub-id-type=""doi"">10.1/x</article-id>", _
            "<article-title>A title</article-title>", "<pub-date pub-type=""epub"">", "<year>2019</year>", "</pub-date>", "</front>", "</article>", "</articles>")
        WoSandScopus.PmcExtractPublicationDatesFromXML(sIn, s_Out("pmc.txt"), New Search)
        Dim sLines() As String = File.ReadAllLines(s_Out("pmc.txt"))
        Assert.Equal(2, sLines.Length)
        ' The row begins pmc id, doi, year, title and journal.
        Assert.StartsWith(s_Row("123", "10.1/x", "2019", "A title", "J X"), sLines(1))
    End Sub

    <Fact>
    Public Sub PmcCorrespondingCountriesGiveUsaForAUsStateCodeAfterTheCity()
        Dim sIn As String = s_In("pmcus.xml", "<articles>", "<article>", "<front>", "<aff>Dept, Newark NJ</aff>", "</front>", "</article>", "</articles>")
        WoSandScopus.PmcExtractPublicationDatesFromXML(sIn, s_Out("pmcus.txt"), New Search)
        ' Column 9 holds the corresponding country. A two-letter US state code after the city
        ' ("Newark NJ") gives USA.
        Assert.Equal("USA", File.ReadAllLines(s_Out("pmcus.txt"))(1).Split(ChrW(9))(9))
    End Sub

    <Fact>
    Public Sub PmcCorrespondingCountriesGiveUkForAnEnglishCountyAfterTheCity()
        Dim sIn As String = s_In("pmcuk.xml", "<articles>", "<article>", "<front>", "<aff>Dept, Durham, County Durham</aff>", "</front>", "</article>", "</articles>")
        WoSandScopus.PmcExtractPublicationDatesFromXML(sIn, s_Out("pmcuk.txt"), New Search)
        ' An English county after the city gives UK.
        Assert.Equal("UK", File.ReadAllLines(s_Out("pmcuk.txt"))(1).Split(ChrW(9))(9))
    End Sub

    ''' <summary>
    ''' Builds a 48-column REF row with every cell "x" except UoA (1), DOI (19), year (21) and score
    ''' (47). The filled cells keep the row free of blank-field complaints, so only the four chosen
    ''' fields can be reported.
    ''' </summary>
    Private Shared Function s_RefRow(ByVal sUoA As String, ByVal sDoi As String, ByVal sYear As String, ByVal sScore As String) As String
        Dim sCols(47) As String
        For i As Integer = 0 To 47 : sCols(i) = "x" : Next
        sCols(1) = sUoA : sCols(19) = sDoi : sCols(21) = sYear : sCols(47) = sScore
        Return String.Join(vbTab, sCols)
    End Function

    <Fact>
    Public Sub RefDataCheckReportsEachBadScoreYearDoiAndUnitUntilTheUserQuits()
        ' The third line has four bad fields. The fourth is a one-cell line. The last row is
        ' valid.
        Dim sIn As String = s_In("ref.txt", s_RefRow("UoA", "DOI", "Year", "Score"), s_RefRow("3", "10.1/a", "2015", "4"), s_RefRow("35", "10.1/'b", "2013", "5"), "short", s_RefRow("3", "10.1/c", "2016", "2"))
        ' Each "No" lets the check continue to the next problem. The fifth reply, "Yes", stops it.
        dlg.Replies.Enqueue("No") : dlg.Replies.Enqueue("No") : dlg.Replies.Enqueue("No") : dlg.Replies.Enqueue("No") : dlg.Replies.Enqueue("Yes")
        WoSandScopus.CheckRutraDataFormat(sIn, False)
        Assert.Equal(5, dlg.Messages.Count)
        ' Score 5 is outside 0 to 4.
        Assert.StartsWith("Line 3 with 49 cols has score 5 instead of 0,1,2,3,4", dlg.Messages(0))
        ' Year 2013 is outside 2014-21.
        Assert.StartsWith("Line 3 with 49 cols has year 2013 instead of 2014-21", dlg.Messages(1))
        ' The apostrophe in the DOI is reported.
        Assert.StartsWith("Line 3 with 49 cols has illegal chars in DOI 10.1/'b", dlg.Messages(2))
        ' UoA 35 is reported; the 34 unit files above show units run from 1 to 34.
        Assert.StartsWith("Line 3 with 49 cols has illegal UoA 35", dlg.Messages(3))
        Assert.StartsWith("Line 4 has 2 cols instead of 49", dlg.Messages(4))
    End Sub

    <Fact>
    Public Sub SavedPmcPagesGiveTheirIdsAndDates()
        Dim sPages As String = Directory.CreateDirectory(s_Out("pages")).FullName
        ' The page gives metadata through meta tags, the PMC id through the canonical link, and
        ' dates through JSON in the body.
        File.WriteAllText(Path.Combine(sPages, "a.htm"), "<html><head><meta name=""citation_title"" content=""A title"" /><meta name=""citation_doi"" content=""10.1/x"" /><meta name=""citation_journal_title"" content=""J X"" />" & _
            "<meta name=""citation_pmid"" content=""999"" /><link rel=""canonical"" href=""https://www.ncbi.nlm.nih.gov/pmc/articles/PMC123/"" /></head><body>{""dates"":{""Received"":""1 May 2019"",""Accepted"":""2 June 2019"",""Publication date"":""2019""}}</body></html>")
        WoSandScopus.ExtractDatesFromHtmlJsonFolder(sPages, s_Out("dates.txt"), New Search)
        Dim sLines() As String = File.ReadAllLines(s_Out("dates.txt"))
        Assert.Equal(2, sLines.Length)
        ' After the first cell come the journal, title, DOI, PMC id from the link, PMID, and the
        ' Received, Accepted and Publication dates. Absent fields are empty.
        Assert.Equal(New String() {"J X", "", "", "A title", "10.1/x", "PMC123", "999", "", "1 May 2019", "", "2 June 2019", "2019"}, sLines(1).Split(vbTab).Skip(1).Take(12))
    End Sub

    <Fact>
    Public Sub JournalsOfOneFieldAreListedWithTheirArticlesInEachYear()
        ' The 2015 file names J A twice, once with a trailing space.
        s_Tree("f", 2015, "1000 Multi_ScopusResults.txt", s_ScopusApiLine("2", "J A"), s_ScopusApiLine("2", "J A "))
        Dim sRoot As String = s_Tree("f", 2016, "1000 Multi_ScopusResults.txt", s_ScopusApiLine("2", "J B"), s_ScopusApiLine("2", "J A"))
        WoSandScopus.ScopusApiListJournalsByYear(sRoot, 1000, 2015, 2016, s_Out("jy.txt"), New Search)
        ' J A counts 2 in 2015 because the trailing space is ignored, and 1 in 2016. J B has 0 in
        ' 2015.
        Assert.Equal(New String() {s_Row("Journal1000Year", "2015", "2016"), s_Row("J A", "2", "1"), s_Row("J B", "0", "1")}, File.ReadAllLines(s_Out("jy.txt")))
    End Sub

    <Fact>
    Public Sub FieldCodesOfEachScopusIdAreListedFromTheFileNamesOfAFolderTree()
        ' Record 123 is in files for 1000 (root) and 1102 (subfolder). Record 45 is only in the
        ' 1102 file.
        Dim sApi As String = Directory.CreateDirectory(Path.Combine(sFolder, "ids", "sub")).FullName
        File.WriteAllLines(Path.Combine(sFolder, "ids", "1000 Multi_ScopusResults.txt"), {"header", s_ScopusApiLine("0", "SCOPUS_ID:123")})
        File.WriteAllLines(Path.Combine(sApi, "1102 Agronomy_ScopusResults.txt"), {"header", s_ScopusApiLine("0", "SCOPUS_ID:123"), s_ScopusApiLine("0", "SCOPUS_ID:45")})
        WoSandScopus.ListFieldCodesForEachScopusId(Path.Combine(sFolder, "ids"), s_Out("fields.txt"), New Search)
        ' IDs are written reversed (123 becomes 321) after the "SCOPUS_ID:" prefix is removed.
        ' Codes come from the numbers at the start of the file names, joined with "|".
        Assert.Equal(New String() {s_Row("ScopusIdRev", "Fields"), s_Row("321", "1000|1102"), s_Row("54", "1102")}, File.ReadAllLines(s_Out("fields.txt")))
    End Sub

    <Fact>
    Public Sub PagesOfEachScopusIdAreAddedFromAReversedIdLookup()
        ' The lookup is keyed by reversed IDs, so record 123 is found under 321.
        Dim sLookup As String = s_In("lookup.txt", s_Row("ScopusIdRev", "Pages"), s_Row("321", "12"))
        Dim sIn As String = s_In("ids.txt", s_Row("ID", "a", "b", "c", "d", "e", "f"), s_Row("123", "", "", "", "", "", ""), s_Row("999", "", "", "", "", "", ""), "123")
        WoSandScopus.ScopusIdAddInfoColMatchingScopusReverseId(sIn, sLookup, s_Out("with pages.txt"), New Search)
        ' 123 gets 12 pages and 999 gets an empty cell. The one-cell last line "123" writes no
        ' output.
        Assert.Equal(New String() {s_Row("ID", "a", "b", "c", "d", "e", "f", "Pages"), s_Row("123", "", "", "", "", "", "", "12"), s_Row("999", "", "", "", "", "", "", "")}, File.ReadAllLines(s_Out("with pages.txt")))
    End Sub

    <Fact>
    Public Sub CitationsAreAveragedByJournalVolumeAndIssueCarryingMissingYearsForward()
        ' The first line "Vol1" comes before the header. J A's second row differs from the first
        ' only in case. A Review row and a blank line are included.
        Dim sIn As String = s_In("issues.txt", "Vol1", s_Row("Type", "Journal", "Vol", "Issue", "2010", "2011"), s_Row("Article", "J A", "1", "2", "2", "-1"), s_Row("Article", "j a", "1", "2", "4", "6"), _
            s_Row("Review", "J A", "1", "2", "9", "9"), "", s_Row("Article", "J B", "3", "1", "1", "1"))
        Mendeley.AverageCitationsByPublicationVolumeAndIssue(sIn, 0, "Article", 1, 2, 3, 4, False, s_Out("issue av.txt"))
        ' Only Article rows count, and "J A" and "j a" join. For 2010, (2 + 4) / 2 = 3.000. For
        ' 2011, the -1 takes the 2010 value 2, so (2 + 6) / 2 = 4.000. Each row shows 2 articles.
        Assert.Equal(New String() {s_Row("J A", "1", "2", "2", "3.000", "4.000"), s_Row("J B", "3", "1", "1", "1.000", "1.000")}, File.ReadAllLines(s_Out("issue av.txt")).Skip(1))
    End Sub

    <Fact>
    Public Sub MeshTreeNumbersLookUpTheirHeadingIdAndDescriptor()
        Dim sIn As String = s_In("super.txt", s_Row("ID", "Descriptor", "Tree"), s_Row("D1", "Cells", "A11|A11.1"), s_Row("D2", "Body", "A01"), s_Row("D3", "None", ""))
        WoSandScopus.MeshMakeTreeLookup(sIn, 0, 1, 2, s_Out("tree.txt"), New Search)
        ' Each "|"-separated tree number gets its own row. D3, with an empty tree, gives none.
        Assert.Equal(New String() {s_Row("Tree", "MatchingTermId", "TermDescription"), s_Row("A11", "D1", "Cells"), s_Row("A11.1", "D1", "Cells"), s_Row("A01", "D2", "Body")}, File.ReadAllLines(s_Out("tree.txt")))
    End Sub

    <Fact>
    Public Sub ScopusApiFilesAreCopiedAsAiFriendlyFilesWithLogCounts()
        Dim sScopus As String = Directory.CreateDirectory(Path.Combine(sFolder, "ai", "2018 in 2024", "Scopus")).FullName
        File.WriteAllLines(Path.Combine(sScopus, "q_ScopusResults.txt"), {s_ScopusApiLine("0", "ID"), s_ScopusApiLine("0", "1", "1", "Caf" & ChrW(233), "11", "Background: Text. " & ChrW(169) & " 2018 Elsevier", "16", "1|2|2", "17", "5|6", "20", "UK|UK", "21", "subjmain(1000)%20AND%20DOCTYPE(ar)%20AND%20SRCTYPE(j)&date=2018"), "short"})
        WoSandScopus.ScopusApiConvertToAiFriendly(Path.Combine(sFolder, "ai"), 2018, 2018, True, True, s_Out("ai out"), New Search)
        ' Converted files go to the output folder under the same year folder and file name.
        Dim sLines() As String = File.ReadAllLines(Path.Combine(sFolder, "ai out", "2018 in 2024", "q_ScopusResults.txt"))
        Assert.Equal(2, sLines.Length)
        Assert.Equal(s_ScopusApiLine("0", "1", "1", "Caf", "7", "1.099", "8", "0.693", "11", "Text.  2018 Elsevier", "16", "1|2|2", "17", "1.099", "18", "1", "20", "UK|UK", "21", "1000:2018"), sLines(1))
    End Sub

    <Fact>
    Public Sub FieldTermFrequencyFilesGiveAFieldByFieldCosineMatrix()
        Dim sFields As String = Directory.CreateDirectory(s_Out("fieldterms")).FullName
        File.WriteAllLines(Path.Combine(sFields, "A.txt"), {"ID", s_Row("1", "cell", "2"), s_Row("2", "gene", "1")})
        File.WriteAllLines(Path.Combine(sFields, "B.txt"), {"ID", s_Row("1", "cell", "2"), s_Row("3", "rock", "1")})
        File.WriteAllLines(Path.Combine(sFields, "C.txt"), {"ID", s_Row("3", "rock", "1"), s_Row("4", "star", "1")})
        ScopusApiIndex.CalculateSimilarityBetweenFields(sFields, s_Out("fieldcos.txt"), New Search)
        ' The matrix is symmetric with a zero diagonal. A and C share no term and score 0. B
        ' shares cell with A and rock with C.
        Assert.Equal(New String() {s_Row("", "A", "B", "C"), s_Row("A", "0.000000", "0.531179", "0.000000"), s_Row("B", "0.531179", "0.000000", "0.154844"), s_Row("C", "0.000000", "0.154844", "0.000000")}, File.ReadAllLines(s_Out("fieldcos.txt")))
    End Sub

    <Fact>
    Public Sub ATermIndexOfAFolderOfFieldFilesIsSavedAndReloadedToRemakeItsFieldTables()
        Dim sIdx As String = Directory.CreateDirectory(s_Out("idx")).FullName
        File.WriteAllLines(Path.Combine(sIdx, "1000 Multi_ScopusResults.txt"), {"header", s_ScopusApiLine("0", "SCOPUS_ID:1", "1", "Cell growth", "2", "J A", "11", "Cells grow fast."), s_ScopusApiLine("0", "SCOPUS_ID:2", "1", "Star light", "2", "J B", "11", "Stars shine.")})
        File.WriteAllLines(Path.Combine(sIdx, "1102 Agronomy_ScopusResults.txt"), {"header", s_ScopusApiLine("0", "SCOPUS_ID:3", "1", "Crop growth", "2", "J C", "11", "Crops grow.")})
        Call New ScopusApiIndex().InitialiseClassWithFolderAndAllSubfolders(sIdx, False, False, False, 1, s_Out("index"), New Search)
        ' The readme's second line sums up the index of the three articles over both field files.
        Assert.StartsWith("11 1grams, 3 articles, 3 journals, and 13 term-article connections.", File.ReadAllLines(s_Out("index_readme.txt"))(1))
        ' "growth" appears in two articles (Cell growth, Crop growth), and the last two columns
        ' are both 2.
        Assert.Contains(File.ReadAllLines(s_Out("index_terms.txt")), Function(x) x.EndsWith(vbTab & "growth" & vbTab & "2" & vbTab & "2"))
        Assert.Equal(4, File.ReadAllLines(s_Out("index_field_term_chisq.txt")).Length - 1)
        Dim oReloaded As New ScopusApiIndex
        oReloaded.InitialiseClassWithSavedData(s_Out("index"), New Search)
        ' Reloading the saved index and rebuilding from its journal table must reproduce the field
        ' table written on the first pass.
        oReloaded.MakeFieldTermFrequencyTableAgain(s_Out("index_journal_term_freq.txt"), s_Out("again_field_term_freq.txt"), s_Out("again_field_term_chisq.txt"), New Search)
        Assert.Equal(File.ReadAllLines(s_Out("index_field_term_freq.txt")), File.ReadAllLines(s_Out("again_field_term_freq.txt")))
    End Sub

    <Fact>
    Public Sub TheOneAndTwoGramIndexesOfAFolderAreMergedIntoAnIndexThatReloadsToRemakeItsFieldTables()
        Dim sIdx As String = Directory.CreateDirectory(s_Out("idxm")).FullName
        File.WriteAllLines(Path.Combine(sIdx, "1000 Multi_ScopusResults.txt"), {"header", s_ScopusApiLine("0", "SCOPUS_ID:1", "1", "Cell growth", "2", "J A", "11", "Cells grow fast."), s_ScopusApiLine("0", "SCOPUS_ID:2", "1", "Cell growth", "2", "J B", "11", "Stars shine.")})
        Dim sSaved As String = Directory.CreateDirectory(s_Out("saved")).FullName
        ' The same folder is indexed with 1-grams into "a" and 2-grams into "b" in the saved
        ' folder, which MergeIndexes then reads.
        Call New ScopusApiIndex().InitialiseClassWithFolderAndAllSubfolders(sIdx, False, False, False, 1, Path.Combine(sSaved, "a"), New Search)
        Call New ScopusApiIndex().InitialiseClassWithFolderAndAllSubfolders(sIdx, False, False, False, 2, Path.Combine(sSaved, "b"), New Search)
        ScopusApiIndex.MergeIndexes(sSaved, s_Out("merged"), New Search)
        Dim oMerged As New ScopusApiIndex
        ' The merged index reloads with an extra False argument, and its field table must rebuild
        ' to the same lines.
        oMerged.InitialiseClassWithSavedData(s_Out("merged"), New Search, False)
        oMerged.MakeFieldTermFrequencyTableAgain(s_Out("merged_journal_term_freq.txt"), s_Out("again_field_term_freq.txt"), s_Out("again_field_term_chisq.txt"), New Search)
        Assert.Equal(File.ReadAllLines(s_Out("merged_field_term_freq.txt")), File.ReadAllLines(s_Out("again_field_term_freq.txt")))
    End Sub

    <Fact>
    Public Sub AFiveGramTermIndexJoinsFiveWordsInEachTerm()
        Dim sIdx As String = Directory.CreateDirectory(s_Out("idx5")).FullName
        File.WriteAllLines(Path.Combine(sIdx, "1000 Multi_ScopusResults.txt"), {"header", s_ScopusApiLine("0", "SCOPUS_ID:1", "1", "Cells grow very fast every day", "2", "J A", "11", "Stars shine.")})
        Call New ScopusApiIndex().InitialiseClassWithFolderAndAllSubfolders(sIdx, False, False, False, 5, s_Out("index5"), New Search)
        ' With n = 5 the first five title words, lower case, are joined with underscores.
        Assert.Contains(File.ReadAllLines(s_Out("index5_terms.txt")), Function(x) x.Contains(vbTab & "cells_grow_very_fast_every" & vbTab))
    End Sub

    <Fact>
    Public Sub MaleAndFemaleRegressionFilesAreJoinedIntoTheBothFile()
        ' The M and F files share a header whose long second column name becomes "NLCS".
        Dim sM As String = s_In("setM2015_cov.txt", s_Row("ID", "ln(1+c)/MLCS (NLCS: average for MNLCS)"), s_Row("1", "0.5"))
        s_In("setF2015_cov.txt", s_Row("ID", "ln(1+c)/MLCS (NLCS: average for MNLCS)"), s_Row("2", "1.5"))
        WoSandScopus.MatchArticlesWithScopusAPIFilesAddRegressionCovariates(New String() {sM, s_Out("setF2015_cov.txt")})
        ' Both files are joined into the set name with B in place of M or F, and the IDs are kept
        ' in file order.
        Assert.Equal(New String() {s_Row("ID", "NLCS"), s_Row("1", "0.5"), s_Row("2", "1.5")}, File.ReadAllLines(s_Out("setB2015_cov.txt")))
    End Sub

    ''' <summary>
    ''' Like s_ScopusApiLine, but builds 48 empty columns for REF data rows.
    ''' </summary>
    Private Shared Function s_RefLine(ByVal ParamArray sPairs() As String) As String
        Dim sCols(47) As String
        For i As Integer = 0 To 47 : sCols(i) = "" : Next
        For i As Integer = 0 To sPairs.Length - 1 Step 2 : sCols(CInt(sPairs(i))) = sPairs(i + 1) : Next
        Return String.Join(vbTab, sCols)
    End Function

    <Fact>
    Public Sub InstitutionGpaIsComparedWithItsAuthorWeightedGpaInEachUnit()
        ' Uni A appears twice, the second time with a trailing space and a 1 in column 24. Uni B
        ' appears once.
        Dim sIn As String = s_In("tara.txt", "header", s_RefLine("1", "3", "4", "Uni A", "24", "0", "47", "4"), s_RefLine("1", "3", "4", "Uni A ", "24", "1", "47", "2"), s_RefLine("1", "3", "4", "Uni B", "24", "0", "47", "3"))
        WoSandScopus.TaraWeightedGpaVsGpa(sIn, s_Out("gpa.txt"), New Search)
        Dim sLines As List(Of String) = File.ReadAllLines(s_Out("gpa.txt")).ToList
        Dim iUoA3 As Integer = sLines.FindIndex(Function(x) x.StartsWith("UoA 3 "))
        ' "Uni A " joins "Uni A" and the name is written lower case. Its plain GPA is (4 + 2) / 2
        ' = 3.000.
        Assert.Equal(s_Row("uni a", "3.000000", "3.333333", "-0.333333", "0.500000", "0.666667", "-0.166667"), sLines(iUoA3 + 2))
        Assert.Equal(s_Row("uni b", "3.000000", "3.000000", "0.000000", "0.250000", "0.250000", "0.000000"), sLines(iUoA3 + 3))
    End Sub

    <Fact>
    Public Sub PartialScoringIsSimulatedForEachUnitAndSampleSize()
        Dim sIn As String = s_In("partial.txt", "header", s_RefLine("1", "3", "4", "Uni A", "47", "4"), s_RefLine("1", "3", "4", "Uni A", "47", "2"), s_RefLine("1", "3", "4", "Uni B", "47", "3"), s_RefLine("1", "3", "4", "Uni B", "47", "0"))
        WoSandScopus.RutraSimulatePartialScoring(sIn, New Search)
        ' The two outputs per institution give shares 0.500 for uni a and 0.125 for uni b in the
        ' 50% sample file for UoA 3.
        Assert.Equal(New String() {s_Row("uni a", "2", "0.500"), s_Row("uni b", "2", "0.125")}, File.ReadAllLines(s_Out("partial 50 sample10UoA3.txt")).Skip(1).Select(Function(x) String.Join(vbTab, x.Split(vbTab).Take(3))))
        ' A file is written for unit 34 even without data, so each unit and sample size gets its
        ' file.
        Assert.True(File.Exists(s_Out("partial 10 sample10UoA34.txt")))
    End Sub

    <Fact>
    Public Sub ArticlesAreCountedByFieldAndYearSharingThoseInSeveralFields()
        ' Article 2 is in both the 1000 and 1102 files.
        s_Tree("fy", 2015, "1000 Multi_ScopusResults.txt", s_ScopusApiLine("0", "SCOPUS_ID:1"), s_ScopusApiLine("0", "SCOPUS_ID:2"))
        Dim sRoot As String = s_Tree("fy", 2015, "1102 Agronomy_ScopusResults.txt", s_ScopusApiLine("0", "SCOPUS_ID:2"), s_ScopusApiLine("0", "SCOPUS_ID:3"), s_ScopusApiLine("0", "SCOPUS_ID:4"))
        WoSandScopus.ScopusApiCountArticlesByFieldAndYear(sRoot, 2015, 2015, s_Out("fields by year.txt"), New Search)
        Dim sLines() As String = File.ReadAllLines(s_Out("fields by year.txt"))
        Assert.Equal(3, sLines.Length)
        ' Field 1000 counts 2 articles. Shared article 2 counts as a half, giving 1 + 0.5 = 1.500.
        Assert.Contains(s_Row("1000", "2015", "2", "1.500"), sLines)
        ' Field 1102 counts 3 articles: 0.5 + 1 + 1 = 2.500.
        Assert.Contains(s_Row("1102", "2015", "3", "2.500"), sLines)
    End Sub

    <Fact>
    Public Sub ArticlesAndJournalsAreCountedForEachFieldFileAndTabulated()
        ' J B appears twice in 2015.
        s_Tree("fj", 2015, "1000 Multi_ScopusResults.txt", s_ScopusApiLine("2", "J A", "10", "2015-01-01", "11", "abstract"), s_ScopusApiLine("2", "J B", "10", "2015-02-01", "11", "abstract"), s_ScopusApiLine("2", "J B", "10", "2015-02-01", "11", "abstract"))
        Dim sRoot As String = s_Tree("fj", 2016, "1000 Multi_ScopusResults.txt", s_ScopusApiLine("2", "J A", "10", "2016-01-01", "11", "abstract"), s_ScopusApiLine("2", "J C", "10", "2016-01-01", "11", "no"))
        WoSandScopus.ScopusApiCountFieldJournalArticlesByYear(sRoot, 5, s_Out("fj.txt"), s_Out("fj journals.txt"), New Search)
        Dim sLines() As String = File.ReadAllLines(s_Out("fj.txt"))
        Assert.Equal(3, sLines.Length)
        Assert.Contains(s_Row("1000 Multi", "2015", "3", "2"), sLines)
        ' In 2016, J C's abstract "no" is shorter than 5, so only J A counts.
        Assert.Contains(s_Row("1000 Multi", "2016", "1", "1"), sLines)
        Dim sTable() As String = File.ReadAllLines(s_Out("fj_journals.txt"))
        ' The journals table takes its name from the second output with "_" in place of the space.
        ' Its year column order may vary, so the expected row follows the header.
        Assert.Equal(If(sTable(0).EndsWith("2015"), s_Row("1000 Multi", "1", "2"), s_Row("1000 Multi", "2", "1")), sTable(1))
    End Sub

    <Fact>
    Public Sub GeometricMeanCitationsPerYearComeFromEachYearsUniqueArticles()
        ' Article 1 appears twice in one file and once more in file b.
        s_Tree("g", 2015, "a_ScopusResults.txt", s_ScopusApiLine("0", "SCOPUS_ID:1", "11", "one two", "13", "3"), s_ScopusApiLine("0", "SCOPUS_ID:2", "11", "one", "13", "0"), s_ScopusApiLine("0", "SCOPUS_ID:1", "11", "one two", "13", "3"))
        s_Tree("g", 2015, "b_ScopusResults.txt", s_ScopusApiLine("0", "SCOPUS_ID:1", "11", "one two", "13", "3"))
        Dim sRoot As String = s_Tree("g", 2016, "a_ScopusResults.txt", s_ScopusApiLine("0", "SCOPUS_ID:5", "11", "x", "13", "7"))
        WoSandScopus.ScopusApiListUniqueIdsAndCitationCountsByYear(sRoot, True, New Search)
        ' Each year's unique ids and citation counts go into that year's folder, with the
        ' "SCOPUS_ID:" prefix removed.
        Assert.Equal(New String() {"1" & vbTab & "3", "2" & vbTab & "0"}, File.ReadAllLines(Path.Combine(sRoot, "2015 in 2024", "AllUniqueScopusIdsAndCitations.txt")).Skip(1).Select(Function(x) String.Join(vbTab, x.Split(vbTab).Take(2))))
        WoSandScopus.ScopusApiGeomeanCitationsPerYear(sRoot, True, 0, s_Out("geo.txt"), New Search)
        Dim sLines() As String = File.ReadAllLines(s_Out("geo.txt"))
        ' 2015 has 2 unique articles with 3 and 0 citations. The mean is 1.5, and the geometric
        ' mean √(4 × 1) - 1 = 1.000, using citations plus one.
        Assert.Contains(sLines, Function(x) x.StartsWith(s_Row("2015", "2", "1.500", "1.000")))
        Assert.Contains(sLines, Function(x) x.StartsWith(s_Row("2016", "1", "7.000", "7.000")))
    End Sub

    <Fact>
    Public Sub RefOutputsAreMergedWithScopusRecordsOfTheSameDoi()
        ' DOI 10.1/A differs only in case from the Scopus 10.1/a. UoA 5 has no DOI.
        Dim sRef As String = s_In("refdoi.txt", s_Row("UoA", "DOI"), s_Row("3", "10.1/A"), s_Row("4", "10.1/b"), s_Row("5", ""))
        Dim sApi As String = Directory.CreateDirectory(Path.Combine(sFolder, "doiapi", "sub")).FullName
        File.WriteAllLines(Path.Combine(sApi, "q_ScopusResults.txt"), {s_ScopusApiLine("0", "ID"), s_ScopusApiLine("0", "SCOPUS_ID:1", "9", "10.1/a"), s_ScopusApiLine("0", "SCOPUS_ID:2", "9", "10.1/z")})
        ' One REF row matches by DOI, ignoring case.
        Assert.Equal(1, WoSandScopus.i_MergeRutraWithScopusByDoi(sRef, 1, Path.Combine(sFolder, "doiapi"), 9, New Search))
        ' Matched rows are the Scopus line followed by the REF row, and the headers are joined the
        ' same way.
        Assert.Equal(New String() {s_ScopusApiLine("0", "ID") & vbTab & s_Row("UoA", "DOI"), s_ScopusApiLine("0", "SCOPUS_ID:1", "9", "10.1/a") & vbTab & s_Row("3", "10.1/A")}, File.ReadAllLines(s_Out("refdoiScopus.txt")))
        ' Unmatched rows keep the original header, in input order.
        Assert.Equal(New String() {s_Row("UoA", "DOI"), s_Row("4", "10.1/b"), s_Row("5", "")}, File.ReadAllLines(s_Out("refdoiNoScopus.txt")))
    End Sub

    <Fact>
    Public Sub RefOutputsWhoseTitlesHaveNoLettersAreLeftUnmerged()
        Dim sRows As New List(Of String) From {s_Row("UoA", "Title")}
        ' 102 titles made only of digits.
        For i As Integer = 1 To 102 : sRows.Add(s_Row("3", CStr(10000 + i))) : Next
        Dim sRef As String = s_In("reftitle.txt", sRows.ToArray)
        ' Titles with no letters are not matched, so the result is 0 even with an empty Scopus
        ' folder.
        Assert.Equal(0, WoSandScopus.i_MergeRutraWithScopusByTitle(sRef, 1, Directory.CreateDirectory(s_Out("titleapi")).FullName, 1, New Search))
        ' All rows, header included, go unchanged to the "NoScopusT" file.
        Assert.Equal(sRows.ToArray, File.ReadAllLines(s_Out("reftitleNoScopusT.txt")))
    End Sub

    <Fact>
    Public Sub FundedRecordsAreFlaggedWhenTheirFirstFunderIsAUniversity()
        Dim sUnis As String = s_In("unis list.txt", "University of Leeds", "Harvard University")
        Dim sIn As String = s_In("funded.txt", s_Row("ID", "Funder"), s_Row("1", "University of Leeds|Wellcome"), s_Row("2", "Wellcome|University of Leeds"), s_Row("3", ""), "4")
        WoSandScopus.ScopusFundingColumnIfUni(sIn, sUnis, 1, s_Out("unifund.txt"))
        ' Only a university as the first "|" funder counts. Wellcome first gives 0 even with Leeds
        ' second. An empty funder gives 0, and the one-cell row "4" is dropped.
        Assert.Equal(New String() {s_Row("ID", "Funder", "Unifunder"), s_Row("1", "University of Leeds|Wellcome", "1"), s_Row("2", "Wellcome|University of Leeds", "0"), s_Row("3", "", "0")}, File.ReadAllLines(s_Out("unifund.txt")))
    End Sub

    <Fact>
    Public Sub IndicatorsAndTheirConfidenceLimitsAreTabulatedByFieldAndYearFromTheReports()
        Dim s2015 As String = Directory.CreateDirectory(Path.Combine(sFolder, "rep", "2015 in 2024")).FullName
        Dim s2016 As String = Directory.CreateDirectory(Path.Combine(sFolder, "rep", "2016 in 2024")).FullName
        ' Rows after the "========" line are ignored, so 3000 does not appear.
        File.WriteAllLines(Path.Combine(s2015, "Report1.txt"), {"MNLCS", s_Row("Set (e.g.,Field/Year)", "MNLCS", "L95", "U95"), s_Row("1000 Multi", "1.2", "1.0", "1.4"), s_Row("1102 Agro", "0.8", "0.7", "0.9"), "========", s_Row("3000 x", "9", "9", "9")})
        File.WriteAllLines(Path.Combine(s2016, "Report1.txt"), {s_Row("Set (e.g.,Field/Year)", "MNLCS"), s_Row("1000 Multi", "1.5", "1.3", "1.7")})
        WoSandScopus.MakeFileOfResultsFileIndicatorsFromFoldersOfScopusApiFiles(1, Path.Combine(sFolder, "rep"), 2015, 2016, s_Out("ind.txt"), New Search)
        ' Codes get names. 1102 has no 2016 report row, so its 2016 values are 0.000.
        Assert.Equal(New String() {s_Row("Field", "Name", "2015", "2016", "2015L95", "2015U95", "2016L95", "2016U95"), s_Row("1000", "Multidisciplinary", "1.200", "1.500", "1.000", "1.400", "1.300", "1.700"), _
            s_Row("1102", "Agronomy and Crop Science", "0.800", "0.000", "0.700", "0.900", "0.000", "0.000")}, File.ReadAllLines(s_Out("ind.txt")))
    End Sub

    <Fact>
    Public Sub MnlcsIsCalculatedForTheFilesOfEachFieldFolder()
        ' The field folder holds a year folder with two files and citations 3, 0 and 1.
        Dim sYear As String = Directory.CreateDirectory(Path.Combine(sFolder, "mnlcs", "1000 Multi", "2015")).FullName
        File.WriteAllLines(Path.Combine(sYear, "a_ScopusResults.txt"), {s_ScopusApiLine("0", "ID"), s_ScopusApiLine("0", "SCOPUS_ID:1", "13", "3"), s_ScopusApiLine("0", "SCOPUS_ID:2", "13", "0")})
        File.WriteAllLines(Path.Combine(sYear, "b_ScopusResults.txt"), {s_ScopusApiLine("0", "ID"), s_ScopusApiLine("0", "SCOPUS_ID:3", "13", "1")})
        WoSandScopus.ScopusApiFilesInfoldersCalculateMNLCS(Path.Combine(sFolder, "mnlcs"), True, New Search)
        Dim sField As String = Path.Combine(sFolder, "mnlcs", "1000 Multi")
        Dim sData() As String = File.ReadAllLines(Path.Combine(sField, "AllData.txt"))
        Assert.Equal(s_Row("Set", "Group", "RawData", "RawDataNormLogTrans"), sData(0))
        ' RawDataNormLogTrans divides ln(1+c) by the field mean of ln(1+c). (ln 4 + 0 + ln 2) / 3
        ' = ln 2, so the citations 3, 0 and 1 give 2, 0 and 1.
        Assert.Equal(New String() {s_Row("a_ScopusResults", "", "0", "0.000000"), s_Row("a_ScopusResults", "", "3", "2.000000"), s_Row("b_ScopusResults", "", "1", "1.000000")}, sData.Skip(1).OrderBy(Function(x) x))
        Assert.Contains(File.ReadAllLines(Path.Combine(sField, "Report.txt")), Function(x) x.StartsWith(s_Row("a_ScopusResults ", "", "2", "1.500000", "0.500000")))
    End Sub

    <Fact>
    Public Sub TheIndexJournalChisquareFileIsSplitIntoOneFileForEachJournalOfAField()
        Dim sIx As String = Directory.CreateDirectory(Path.Combine(sFolder, "ix")).FullName
        File.WriteAllLines(Path.Combine(sIx, "1000 Multidisciplinary_ScopusResults.txt"), {s_ScopusApiLine("0", "ScopusId"), s_ScopusApiLine("0", "SCOPUS_ID:1", "2", "J A", "11", "growth rates"), s_ScopusApiLine("0", "SCOPUS_ID:2", "2", "J B", "11", "growth data")})
        Call New ScopusApiIndex().InitialiseClassWithFolderAndAllSubfolders(sIx, False, False, False, 1, Path.Combine(sIx, "index"), New Search)
        ' The journal chi-square file is split for field 1000. Each journal gets a file named with
        ' the field and journal.
        ScopusApiIndex.SplitJournalChisquareFileIntoJournalFiles(Path.Combine(sIx, "index_journal_term_chisq.txt"), 1000, New Search)
        Assert.Equal(2, File.ReadAllLines(Path.Combine(sIx, "index_journal_term_chisq1000 J A.txt")).Length)
    End Sub

    <Fact>
    Public Sub AJournalChisquareFileSplitForAFieldWithoutJournalsWritesNoFile()
        Dim sIx As String = Directory.CreateDirectory(Path.Combine(sFolder, "ix")).FullName
        File.WriteAllLines(Path.Combine(sIx, "1000 Multidisciplinary_ScopusResults.txt"), {s_ScopusApiLine("0", "ScopusId"), s_ScopusApiLine("0", "SCOPUS_ID:1", "2", "J A", "11", "growth rates"), s_ScopusApiLine("0", "SCOPUS_ID:2", "2", "J B", "11", "growth data")})
        Call New ScopusApiIndex().InitialiseClassWithFolderAndAllSubfolders(sIx, False, False, False, 1, Path.Combine(sIx, "index"), New Search)
        ' Field 1102 has no journals in the index, so no split files are written.
        ScopusApiIndex.SplitJournalChisquareFileIntoJournalFiles(Path.Combine(sIx, "index_journal_term_chisq.txt"), 1102, New Search)
        Assert.Empty(Directory.GetFiles(sIx, "index_journal_term_chisq1102*"))
    End Sub

    <Fact>
    Public Sub AFieldChisquareFileIsSplitIntoOneFileForEachField()
        Dim sIn As String = s_In("ix_field_term_chisq.txt", s_Row("Field", "TermId", "Term", "Freq", "Chisq", "Field-terms count", "3"), s_Row("1000", "4", "growth", "1.000", "0.500"), s_Row("1000", "2", "grow", "1.000", "0.250"), s_Row("1102", "4", "growth", "2.000", "0.100"), "")
        ScopusApiIndex.SplitFieldChisquareFileIntoFieldFiles(sIn, New Search)
        ' Field 1000's file keeps the header without the Field column and its two rows. The field
        ' name comes from the code. The empty last line is skipped.
        Assert.Equal(New String() {s_Row("TermId", "Term", "Freq", "Chisq", "Field-terms count", "3"), s_Row("4", "growth", "1.000", "0.500"), s_Row("2", "grow", "1.000", "0.250")}, File.ReadAllLines(s_Out("ix_field_term_chisq1000 Multidisciplinary.txt")))
        Assert.Equal(s_Row("4", "growth", "2.000", "0.100"), File.ReadAllLines(s_Out("ix_field_term_chisq1102 Agronomy and Crop Science.txt"))(1))
    End Sub

    <Fact>
    Public Sub NarrowFieldFilesArePooledIntoBroadFieldFilesOfOneCountrysArticles()
        Dim sNarrow As String = Directory.CreateDirectory(s_Out("narrow")).FullName
        ' Article 2 has a French co-affiliation.
        File.WriteAllLines(Path.Combine(sNarrow, "1000 Multi_ScopusResults.txt"), {s_ScopusApiLine("0", "ID", "1", "Title"), s_ScopusApiLine("0", "SCOPUS_ID:1", "1", "A", "20", "UK"), s_ScopusApiLine("0", "SCOPUS_ID:2", "1", "B", "20", "UK|FR")})
        File.WriteAllLines(Path.Combine(sNarrow, "1102 Agronomy_ScopusResults.txt"), {s_ScopusApiLine("0", "ID", "1", "Title"), s_ScopusApiLine("0", "SCOPUS_ID:1", "1", "A", "20", "UK"), s_ScopusApiLine("0", "SCOPUS_ID:3", "1", "C", "20", "UK|UK")})
        ' "1,2" and 11 are passed unchanged; 2 broad files are written.
        Assert.Equal(2, WoSandScopus.i_MakeBroadFieldFilesFromStandardNamedNarrowFiles(sNarrow, "*_ScopusResults.txt", "UK", "1,2", 11, 0, False, New Search))
        ' Only all-UK articles are kept. Article 2, UK|FR, is left out of UK0.
        Assert.Equal(New String() {s_Row("ID", "Title"), s_Row("SCOPUS_ID:1", "A")}, File.ReadAllLines(Path.Combine(sNarrow, "UK0.txt")))
        ' UK|UK counts as all UK, so article 3 joins article 1.
        Assert.Equal(New String() {s_Row("ID", "Title"), s_Row("SCOPUS_ID:1", "A"), s_Row("SCOPUS_ID:3", "C")}, File.ReadAllLines(Path.Combine(sNarrow, "UK1.txt")))
    End Sub

    <Fact>
    Public Sub AJifColumnIsAddedToEveryScopusFileOfTheFolderTree()
        Dim sJif As String = s_In("jifs.txt", s_Row("Journal", "JIF"), s_Row("J A", "2.5"))
        Dim sSub As String = Directory.CreateDirectory(Path.Combine(sFolder, "jiftree", "2015")).FullName
        File.WriteAllLines(Path.Combine(sSub, "q_ScopusResults.txt"), {s_ScopusApiLine("0", "ID"), s_ScopusApiLine("0", "1", "2", "J A"), s_ScopusApiLine("0", "2", "2", "J B")})
        WoSandScopus.ScopusAddJifColumnToFileEndsAllFilesInFolderAndSubfolders(sJif, Path.Combine(sFolder, "jiftree"), New Search)
        ' Each file gains a column named after the JIF file. J A gets 2.500000. J B has no JIF and
        ' gets an empty cell after its tab.
        Assert.Equal(New String() {s_ScopusApiLine("0", "ID") & vbTab & "jifs", s_ScopusApiLine("0", "1", "2", "J A") & vbTab & "2.500000", s_ScopusApiLine("0", "2", "2", "J B") & vbTab}, File.ReadAllLines(Path.Combine(sSub, "q_ScopusResults.txt")))
    End Sub

    ''' <summary>
    ''' Builds a row of iLast + 1 empty columns from index/value pairs, for layouts wider than 22
    ''' columns.
    ''' </summary>
    Private Shared Function s_Cols(ByVal iLast As Integer, ByVal ParamArray sPairs() As String) As String
        Dim sCols(iLast) As String
        For i As Integer = 0 To iLast : sCols(i) = "" : Next
        For i As Integer = 0 To sPairs.Length - 1 Step 2 : sCols(CInt(sPairs(i))) = sPairs(i + 1) : Next
        Return String.Join(vbTab, sCols)
    End Function

    <Fact>
    Public Sub ScoreMinusPredictionIsSummarisedByJournalAndInstitution()
        Dim sPred As String = Directory.CreateDirectory(s_Out("pred")).FullName
        ' Column 2 holds the journal, 33 the institution, 84 the score and 85 the prediction.
        File.WriteAllLines(Path.Combine(sPred, "x_predIdsScop.txt"), {s_Cols(85, "0", "ID"), s_Cols(85, "2", "J A", "33", "Uni A", "84", "3", "85", "2"), s_Cols(85, "2", "J A", "33", "Uni B", "84", "2", "85", "2"), s_Cols(85, "2", "J B", "33", "Uni A", "84", "1", "85", "2")})
        WoSandScopus.RutraCompareActualAndPredictedScoreByJournalJifEtc(sPred)
        Dim sJournals() As String = File.ReadAllLines(Path.Combine(sPred, "x_predIdsScopJnl.txt"))
        Assert.StartsWith(s_Row("J A", "2", "0", "1", "1", "0", "2", "0", "0", "1", "1"), sJournals(1))
        Assert.StartsWith(s_Row("J B", "1", "1", "0", "0", "0", "1", "0", "1", "0", "0"), sJournals(2))
        Assert.StartsWith(s_Row("Uni A", "2", "1", "0", "1", "0", "2", "0", "1", "0", "1"), File.ReadAllLines(Path.Combine(sPred, "x_predIdsScopHei.txt"))(1))
        ' Both institutions have GPA 2.000, so they tie on rank 1.500.
        Assert.Equal(New String() {s_Row("Text", "ActualGpa", "PredictedGpa", "ActualGpaRank", "PredictedGpaRank"), s_Row("Uni A", "2.000", "2.000", "1.500", "1.500"), s_Row("Uni B", "2.000", "2.000", "1.500", "1.500")}, File.ReadAllLines(Path.Combine(sPred, "x_predIdsScopHeiRanks.txt")))
    End Sub

    <Fact>
    Public Sub RefRecordsAreSplitByUnitOrPanelAndYear()
        Dim sIn As String = s_In("refsplit.txt", s_Row("ID", "Year", "UoA", "Score"), s_Row("SCOPUS_ID:1", "2015", "3", "4"), s_Row("SCOPUS_ID:2", "2015", "3", "3"), s_Row("SCOPUS_ID:3", "2015", "8", "2"), s_Row("SCOPUS_ID:4", "2020", "8", "1"))
        WoSandScopus.RutraSplitRawDataFileByYearAndPanel(sIn, 0, 0, 1, 2, 3, s_Out("split"), New Search)
        ' Substring(10) removes "SCOPUS_ID:" to leave the number.
        Dim f As Func(Of String, String()) = Function(sEnd) File.ReadAllLines(Path.Combine(s_Out("split"), "refsplit-" & sEnd & "_ScopusResults.txt")).Skip(1).Select(Function(x) x.Split(vbTab)(0).Substring(10)).ToArray
        Assert.Equal(New String() {"1", "2"}, f("3-2015"))
        Assert.Equal(New String() {"3"}, f("8-2015"))
        ' UoA 8 falls in panel B.
        Assert.Equal(New String() {"4"}, f("B-2020"))
        Assert.Equal(New String() {"3"}, f("8-2014-18"))
        ' Range files hold all their years' rows, so B-2014-20 gets 3 and 4.
        Assert.Equal(New String() {"3", "4"}, f("B-2014-20"))
    End Sub

    <Fact>
    Public Sub UniqueDoisOfAFolderTreeAreListedOnce()
        Dim sSub As String = Directory.CreateDirectory(Path.Combine(sFolder, "dois", "sub")).FullName
        File.WriteAllLines(Path.Combine(sFolder, "dois", "a.txt"), {s_Row("ID", "DOI"), s_Row("1", "10.1/a"), s_Row("2", ""), s_Row("3", "10.1/b")})
        File.WriteAllLines(Path.Combine(sSub, "b.txt"), {s_Row("ID", "DOI"), s_Row("4", "10.1/a"), s_Row("5", "10.1/c")})
        ' The DOIs 10.1/a (twice), 10.1/b and 10.1/c give 3 unique values; the empty DOI is
        ' skipped.
        Assert.Equal(3, WoSandScopus.i_DoiListUniqueDoisInFolderAndSubfolders(Path.Combine(sFolder, "dois"), "*.txt", 1, s_Out("unique dois.txt"), New Search))
        ' Only lines starting "10." are compared, so any header or summary line is ignored.
        Assert.Equal(New String() {"10.1/a", "10.1/b", "10.1/c"}, File.ReadAllLines(s_Out("unique dois.txt")).Where(Function(x) x.StartsWith("10.")).OrderBy(Function(x) x))
    End Sub

    <Fact>
    Public Sub MendeleyReadersOfEachIdAreTabulatedOverTheFilesDates()
        Dim sMend As String = Directory.CreateDirectory(s_Out("mendtime")).FullName
        File.WriteAllLines(Path.Combine(sMend, "a_colsXpercent_SRmerged.txt"), {s_Row("ID", "Readers"), s_Row("x1", "3"), s_Row("x2", "5")})
        File.WriteAllLines(Path.Combine(sMend, "b_colsXpercent_SRmerged.txt"), {s_Row("ID", "Readers"), s_Row("x1", "4"), s_Row("x3", "1")})
        ' The write times set the file order, so a counts as earlier than b.
        File.SetLastWriteTime(Path.Combine(sMend, "a_colsXpercent_SRmerged.txt"), New Date(2020, 1, 1))
        File.SetLastWriteTime(Path.Combine(sMend, "b_colsXpercent_SRmerged.txt"), New Date(2021, 1, 1))
        Mendeley.CompareMendeleyOverTime(sMend, 1, 0, s_Out("readers over time.txt"))
        ' x1 goes from 3 to 4 and x3 from 0 to 1. x2 is only in the earlier file, giving 5 and 0.
        Assert.Equal(New String() {s_Row("x1", "3", "4", "x1", "4"), s_Row("x3", "0", "1", "x3", "1"), s_Row("x2", "5", "0")}, File.ReadAllLines(s_Out("readers over time.txt")).Skip(2))
    End Sub

    <Fact>
    Public Sub ScopusCitationsAreCorrelatedWithMendeleyReadersForEachFile()
        Dim sSm As String = Directory.CreateDirectory(s_Out("scopmend")).FullName
        ' The 2011 row and the row with no readers are not counted for 2010.
        File.WriteAllLines(Path.Combine(sSm, "x_pubsFound_nodup_colsXpercent_SRmerged.txt"), {s_Row("Year", "Readers", "Cited by"), s_Row("2010", "1", "2"), s_Row("2010", "5", "9"), s_Row("2010", "3", "4"), s_Row("2011", "7", "1"), s_Row("2010", "", "6")})
        Mendeley.CompareScopusAndMendeleyFolder(sSm, 2010, "Year", "Readers", "", "", "Cited by", s_Out("sm.txt"), New Search)
        Assert.EndsWith("SRmerged.txt" & vbTab & s_Row("0.4000", "4", "1", "1.0000", "3", "2"), File.ReadAllLines(s_Out("sm.txt"))(1))
        Assert.Equal(New String() {s_Row("2", "1", "2", "1", ""), s_Row("6", "0", "", "", "")}, File.ReadAllLines(s_Out("sm_table.txt")).Where(Function(x, i) i = 1 OrElse i = 4))
    End Sub

    <Fact>
    Public Sub AiFilesBecomeLibsvmNgramFilesWithTheirKeys()
        Dim sAi As String = Directory.CreateDirectory(s_Out("libsvm")).FullName
        File.WriteAllLines(Path.Combine(sAi, "q_ScopusResults.txt"), {s_ScopusApiLine("0", "ID", "1", "Title", "11", "Abstract", "13", "Score"), s_ScopusApiLine("0", "SCOPUS_ID:1", "1", "Cell growth", "11", "Cells grow.", "13", "4"), s_ScopusApiLine("0", "SCOPUS_ID:2", "1", "Star light", "11", "Cells shine.", "13", "2")})
        WoSandScopus.ScopusApiConvertScopusFolderAndSubfoldersToLibsvm(sAi, "*_ScopusResults.txt", 0, New Integer() {13}, 1, 1, False, True, New Search)
        Dim sOut As String = Path.Combine(sAi, "libsvmCh0Ng1WdM1 13")
        ' Score 4 becomes class 3 and score 2 becomes class 1. Terms are numbered in order of
        ' first use: cell 1, growth 2, cells 3, grow 4, star 5, light 6, shine 7.
        Assert.Equal(New String() {"3 1:1 2:1 3:1 4:1", "1 3:1 5:1 6:1 7:1"}, File.ReadAllLines(Path.Combine(sOut, "q_ScopusResultsLibsvm.txt")))
        ' The ids file lists each line's Scopus ID in the same order.
        Assert.Equal(New String() {"SCOPUS_ID:1", "SCOPUS_ID:2"}, File.ReadAllLines(Path.Combine(sOut, "q_ScopusResultsLibsvm_ScopusIDs.txt")))
        Assert.Equal(New String() {s_Row("0", "Score"), s_Row("1", "cell"), s_Row("2", "growth"), s_Row("3", "cells")}, File.ReadAllLines(Path.Combine(sOut, "q_ScopusResultsLibsvm_key.text")).Take(4))
    End Sub

    <Fact>
    Public Sub LibsvmFeaturesAreRankedByChisquareAgainstTheClassesAndTheTopOnesSummarised()
        Dim sSvm As String = Directory.CreateDirectory(s_Out("chisq")).FullName
        ' Classes are 3 and 1. cell appears only in class 3 and star only in class 1. grow appears
        ' in three of four lines.
        File.WriteAllLines(Path.Combine(sSvm, "qLibsvm.txt"), {"3 1:1 2:1", "3 1:1 2:1", "1 3:1 2:1", "1 3:1"})
        File.WriteAllLines(Path.Combine(sSvm, "qLibsvm_key.text"), {s_Row("0", "Score"), s_Row("1", "cell"), s_Row("2", "grow"), s_Row("3", "star")})
        WoSandScopus.ScopusApiAiCalculateChisquareForLibsvm(sFolder, "*Libsvm.txt", 3, New Search)
        ' The "All" row gives the class counts 2, 0 and 2. Term rows are ordered by chi-square.
        Assert.Equal(New String() {s_Row("ID", "Term", "Chisq", "1", "2", "3"), s_Row("All", "NA", "NA", "2", "0", "2"), s_Row("1", "cell", "1.0", "0", "0", "2"), s_Row("3", "star", "1.0", "2", "0", "0"), s_Row("2", "grow", "0.0", "1", "0", "2")}, File.ReadAllLines(Path.Combine(sSvm, "qLibsvmchisq.text")))
        WoSandScopus.ScopusApiSummariseTopNChisquareFilesInFolderAndAllSubfolders(sFolder, "*chisq.text", 2, New Search)
        ' Each file's top 2 terms, cell and star, appear with their counts.
        Assert.Equal(s_Row("qLibsvmchisq.text", "cell", "star", "2", "0", "2", "cell", "1.0", "0", "0", "2", "star", "1.0", "2", "0", "0"), File.ReadAllLines(Path.Combine(sSvm, "Chi squared all top 2.txt"))(1))
    End Sub

    <Fact>
    Public Sub PredictionsAreJoinedToTheirScopusIdsAndFullScopusRecords()
        Dim sPred As String = Directory.CreateDirectory(s_Out("p1")).FullName, sIds As String = Directory.CreateDirectory(s_Out("p2")).FullName, sApi As String = Directory.CreateDirectory(Path.Combine(sFolder, "p3", "2015")).FullName
        File.WriteAllLines(Path.Combine(sPred, "q_pred.txt"), {s_Row("DocID", "Actual", "Pred"), s_Row("1", "3", "2"), s_Row("2", "1", "1")})
        File.WriteAllLines(Path.Combine(sIds, "q_ScopusResultsLibsvm_ScopusIDs.txt"), {"SCOPUS_ID:11", "SCOPUS_ID:12"})
        File.WriteAllLines(Path.Combine(sApi, "q_ScopusResults.txt"), {s_ScopusApiLine("0", "ID", "1", "Title"), s_ScopusApiLine("0", "SCOPUS_ID:12", "1", "Twelve"), s_ScopusApiLine("0", "SCOPUS_ID:11", "1", "Eleven")})
        dlg.Replies.Enqueue("No") : dlg.Replies.Enqueue("No")
        WoSandScopus.MatchPredictionsWithScopusIdsAndFullScopusFiles_AllFiles(sPred, sIds, Path.Combine(sFolder, "p3"), sPred, New Search)
        ' DocID 1 is the first id in the ids file (SCOPUS_ID:11) and DocID 2 is the second.
        Assert.Equal(New String() {s_Row("ScopusID", "DocID", "Actual", "Pred"), s_Row("SCOPUS_ID:11", "1", "3", "2"), s_Row("SCOPUS_ID:12", "2", "1", "1")}, File.ReadAllLines(Path.Combine(sPred, "q_predIds.txt")))
        ' Each joined row is the full Scopus line followed by the prediction row. Here Eleven is
        ' first.
        Assert.Equal(s_ScopusApiLine("0", "SCOPUS_ID:11", "1", "Eleven") & vbTab & s_Row("SCOPUS_ID:11", "1", "3", "2"), File.ReadAllLines(Path.Combine(sPred, "q_predIdsScop.txt"))(1))
    End Sub

    <Fact>
    Public Sub ScopusAiPredictionsAreJoinedInTheOrderOfTheFullScopusFile()
        Dim sPred As String = Directory.CreateDirectory(s_Out("ScopusAI")).FullName, sIds As String = Directory.CreateDirectory(s_Out("s2")).FullName, sApi As String = Directory.CreateDirectory(s_Out("s3")).FullName
        File.WriteAllLines(Path.Combine(sPred, "q_pred.txt"), {s_Row("DocID", "Actual", "Pred"), s_Row("1", "3", "2"), s_Row("2", "1", "1")})
        File.WriteAllLines(Path.Combine(sIds, "q_ScopusResultsLibsvm_ScopusIDs.txt"), {"SCOPUS_ID:11", "SCOPUS_ID:12"})
        File.WriteAllLines(Path.Combine(sApi, "q_ScopusResults.txt"), {s_ScopusApiLine("0", "ID", "1", "Title"), s_ScopusApiLine("0", "SCOPUS_ID:12", "1", "Twelve"), s_ScopusApiLine("0", "SCOPUS_ID:11", "1", "Eleven")})
        WoSandScopus.MatchPredictionsWithScopusIdsAndFullScopusFiles_AllFiles(sPred, sIds, sApi, sPred, New Search)
        ' In this run the first joined row is Twelve, in the Scopus file's order rather than the
        ' prediction order.
        Assert.Equal(s_ScopusApiLine("0", "SCOPUS_ID:12", "1", "Twelve") & vbTab & s_Row("SCOPUS_ID:12", "2", "1", "1"), File.ReadAllLines(Path.Combine(sPred, "q_predIdsScop.txt"))(1))
    End Sub

    <Fact>
    Public Sub ASecondConversionContinuesTheIdsAndJournalsOfTheFirstAndCanLeaveAbstractsOut()
        Dim sSave As String = Directory.CreateDirectory(s_Out("sqlrun")).FullName & "/"
        For Each iYear As Integer In {2020, 2021}
            Dim sScopus As String = Directory.CreateDirectory(Path.Combine(sFolder, "run" & iYear, iYear.ToString, "Scopus")).FullName
            File.WriteAllLines(Path.Combine(sScopus, "q_ScopusResults.txt"), {s_ScopusApiLine("0", "ID"), s_ScopusApiLine("0", "SCOPUS_ID:" & iYear, "1", "Paper " & iYear, "2", "J Tests", "10", iYear & "-01-01", "11", "Text", "14", "Smith A.", "15", "Ann", "16", "11")})
            ' The second run passes True. It adds ids and journals after those of the first run,
            ' written to the same folder.
            Call New ConvertToMySql().ConvertScopusApiFolderStructureToSQL(Path.Combine(sFolder, "run" & iYear), 0, iYear = 2021, False, 2024, 2, "scopus", sSave, sSave, New Search)
        Next
        ' The 2021 article has an empty abstract column.
        Assert.Equal(s_Row("2021", "Paper 2021", "1", "2021", ""), String.Join(vbTab, File.ReadAllLines(sSave & "Scopus 2021_1articles.txt")(1).Split(vbTab).Take(5)))
        ' The 2020 run kept "Text".
        Assert.Equal("Text", File.ReadAllLines(sSave & "Scopus 2020_1articles.txt")(1).Split(vbTab)(4))
        ' J Tests was already written by the 2020 run, so the 2021 journals file has only its
        ' header.
        Assert.Single(File.ReadAllLines(sSave & "Scopus 2021_0journals.txt"))
        ' The authors file has only its header.
        Assert.Single(File.ReadAllLines(sSave & "Scopus 2021_2authors.txt"))
    End Sub

    <Fact>
    Public Sub ExtraColumnFilesAreAddedToTheirScopusFilesWithNegativesAsZero()
        Dim sAi As String = Directory.CreateDirectory(Path.Combine(sFolder, "extra", "sub")).FullName
        File.WriteAllLines(Path.Combine(sAi, "q_ScopusResults.txt"), {s_Row("ID", "T"), s_Row("1", "A"), s_Row("2", "B")})
        File.WriteAllLines(Path.Combine(sAi, "q_ScopusResults.txt.extra"), {s_Row("ID", "Readability"), s_Row("1", "5.5"), s_Row("2", "-3")})
        WoSandScopus.ScopusApiAddExtraColumnsToScopusAiFilesInFolderAndSubfolder(Path.Combine(sFolder, "extra"), "*.extra", New Search)
        ' Rows match by ID. The -3 becomes 0, and 5.5 is kept.
        Assert.Equal(New String() {s_Row("ID", "T", "Readability"), s_Row("1", "A", "5.5"), s_Row("2", "B", "0")}, File.ReadAllLines(Path.Combine(sAi, "q_ScopusResults.txt")))
        ' The .extra file is removed once its columns are added.
        Assert.False(File.Exists(Path.Combine(sAi, "q_ScopusResults.txt.extra")))
    End Sub

    <Fact>
    Public Sub ScopusFileKeepsItsNameWhenTheExtraColumnFileHasOnlyItsHeader()
        Dim sAi As String = Directory.CreateDirectory(Path.Combine(sFolder, "extra1")).FullName
        File.WriteAllLines(Path.Combine(sAi, "q_ScopusResults.txt"), {s_Row("ID", "T")})
        File.WriteAllLines(Path.Combine(sAi, "q_ScopusResults.txt.extra"), {s_Row("ID", "Readability")})
        WoSandScopus.ScopusApiAddExtraColumnsToScopusAiFilesInFolderAndSubfolder(sAi, "*.extra", New Search)
        ' An .extra file with only a header leaves the Scopus file's lines and name unchanged.
        Assert.Equal(New String() {s_Row("ID", "T")}, File.ReadAllLines(Path.Combine(sAi, "q_ScopusResults.txt")))
    End Sub

    <Fact>
    Public Sub FirstNamesAreAnnotatedWithTheGenderOfTheirNameInTheirCountry()
        Dim sGenders As String = Directory.CreateDirectory(s_Out("genders")).FullName
        File.WriteAllLines(Path.Combine(sGenders, "Female names UK.txt"), {"Ann"})
        File.WriteAllLines(Path.Combine(sGenders, "Male names UK.txt"), {"Bob"})
        Dim sAi As String = Directory.CreateDirectory(s_Out("gendered")).FullName
        ' Record 1 has three UK authors, one with two first names. Record 2 is in France.
        File.WriteAllLines(Path.Combine(sAi, "q_ScopusResults.txt"), {s_ScopusApiLine("0", "ID"), s_ScopusApiLine("0", "1", "15", "Ann|Bob Jo|Cy", "20", "United Kingdom|United Kingdom|United Kingdom"), s_ScopusApiLine("0", "2", "15", "Ann", "20", "France")})
        WoSandScopus.ScopusApiAnnotateFirstNamesWithGendersAllFilesInFolderAndSubfolder(sAi, "*_ScopusResults.txt", sGenders, 20, 15, New Search)
        Dim sLines() As String = File.ReadAllLines(Path.Combine(sAi, "q_ScopusResults.txt"))
        ' United Kingdom uses the UK name files. "Bob Jo" takes its tag from Bob, and Cy is left
        ' untagged.
        Assert.Equal("Ann [F]|Bob Jo [M]|Cy", sLines(1).Split(vbTab)(15))
        ' There is no France file, so the name is unchanged.
        Assert.Equal("Ann", sLines(2).Split(vbTab)(15))
    End Sub

    <Fact>
    Public Sub AuthorsAndScoresAreCorrelatedForEachFileOfTheYears()
        Dim sCor As String = Directory.CreateDirectory(s_Out("authcor")).FullName
        File.WriteAllLines(Path.Combine(sCor, "x_ScopusResults.txt"), {s_Row("Year", "Authors", "Score"), s_Row("2015", "1", "1"), s_Row("2015", "2", "2"), s_Row("2016", "3", "3"), s_Row("2016", "4", "5"), s_Row("2013", "9", "0")})
        WoSandScopus.AuthorsVsScoreCorrelateByFile(sCor, "*_ScopusResults.txt", 0, 2014, 2016, 1, 2, s_Out("authcor.txt"), New Search)
        ' The rows from 2014 to 2016 are authors 1 to 4 against scores 1, 2, 3 and 5. The rank
        ' correlation is 1.000 and Pearson's r is 6.5 / √(5 × 8.75) = 0.983. The 2013 row is left
        ' out.
        Assert.EndsWith("x_ScopusResults.txt" & vbTab & s_Row("4", "1.000", "0.000", "0.000", "0.983", "0.593", "0.017"), File.ReadAllLines(s_Out("authcor.txt"))(1))
        Assert.True(File.Exists(s_Out("authcorDistr.txt")))
    End Sub

    <Fact>
    Public Sub RecordsAreCopiedToTheBroadFieldFilesOfTheirScopusIds()
        ' Keys are reversed IDs: 321 is 123 and 54 is 45.
        Dim sLookup As String = s_In("idfields.txt", s_Row("ScopusIdRev", "Fields"), s_Row("321", "1000|1102|1105"), s_Row("54", "1102"))
        Dim sBroad As String = Directory.CreateDirectory(s_Out("broad")).FullName
        Dim sIn As String = Path.Combine(sBroad, "in.txt")
        File.WriteAllLines(sIn, {s_Row("ID", "a", "b", "c", "d", "e", "f"), s_Row("SCOPUS_ID:123", "x", "", "", "", "", ""), s_Row("SCOPUS_ID:45", "y", "", "", "", "", ""), s_Row("SCOPUS_ID:9", "z", "", "", "", "", "")})
        ' Field codes are pooled by their first two digits: 1000 gives 10, and 1102 and 1105 give
        ' 11. Two files are written.
        Assert.Equal(2, WoSandScopus.i_MakeBroadFieldFilesFromSingleFileByScopusIds(sIn, sLookup, New Search))
        ' Record 123 goes to both 10 and 11, and record 9, which is not in the lookup, goes to
        ' neither.
        Assert.Equal(New String() {"ID", "SCOPUS_ID:123"}, File.ReadAllLines(Path.Combine(sBroad, "10 in.txt")).Select(Function(x) x.Split(vbTab)(0)))
        Assert.Equal(New String() {"ID", "SCOPUS_ID:123", "SCOPUS_ID:45"}, File.ReadAllLines(Path.Combine(sBroad, "11 in.txt")).Select(Function(x) x.Split(vbTab)(0)))
    End Sub

    <Fact>
    Public Sub JournalImpactFilesAreMadeForEachFolderOfScopusFiles()
        Dim sYear As String = Directory.CreateDirectory(Path.Combine(sFolder, "mkjif", "ai", "2015")).FullName
        File.WriteAllLines(Path.Combine(sYear, "1000 a_ScopusResults.txt"), {s_ScopusApiLine("0", "ID"), s_ScopusApiLine("0", "1", "2", "J A", "6", "2.5"), s_ScopusApiLine("0", "2", "2", "J A", "6", "2.5"), s_ScopusApiLine("0", "3", "2", "J B", "6", "1")})
        File.WriteAllLines(Path.Combine(sYear, "1102 b_ScopusResults.txt"), {s_ScopusApiLine("0", "ID"), s_ScopusApiLine("0", "4", "2", "J A", "6", "3.5")})
        ' The path is given with "\" separators.
        WoSandScopus.MakeJifsForScopusApiFiles(Path.Combine(sFolder, "mkjif").Replace("/", "\"), New Search)
        ' J A averages 2.5 in field 1000 and 3.5 in field 1102. The mean of the field means is
        ' 3.000000, over 2 fields. J B's value 1 is written as it is.
        Assert.Equal(New String() {s_Row("JournalLc", "Jif2015", "Fields"), s_Row("j a", "3.000000", "2"), s_Row("j b", "1", "1")}, File.ReadAllLines(Path.Combine(sFolder, "mkjif", "ai", "2015_JIFs.txt")))
    End Sub

    <Fact>
    Public Sub InstitutionSizesAreAddedToTheInstitutionPredictionFiles()
        Dim sFreq As String = s_In("heifreq.txt", s_Row("HEI", "Articles"), s_Row("Uni A", "120"), s_Row("Uni B", "30"))
        Dim sHei As String = Directory.CreateDirectory(s_Out("heis")).FullName
        File.WriteAllLines(Path.Combine(sHei, "Q_Outputs3ScopusDoiOrTitle-3_I.txt"), {s_Row("HEI", "Score", "Note: x"), s_Row("Uni A", "3.1"), s_Row("Uni C", "2.0")})
        ' The queued "No" answers the job's question.
        dlg.Replies.Enqueue("No")
        WoSandScopus.ScopusAiRutraAnnotateInstitutionSizesOnInstitutionFiles(sFreq, sHei, "*I.txt", "*Hei.txt", New Search)
        ' Sizes are added after the Score column. Uni C is not in the frequency file and gets an
        ' empty cell. The output name is the part after the final "-" with "Sz".
        Assert.Equal(New String() {s_Row("HEI", "Score", "HeiArticles", "Note: x"), s_Row("Uni A", "3.1", "120"), s_Row("Uni C", "2.0", "")}, File.ReadAllLines(Path.Combine(sHei, "3_ISz.txt")))
    End Sub

    <Fact>
    Public Sub TheFundedShareOfEachJournalIsSavedBesideEachFile()
        Dim sFund As String = Directory.CreateDirectory(s_Out("fundpc")).FullName
        File.WriteAllLines(Path.Combine(sFund, "s.txt"), {s_Row("Journal", "Funder"), s_Row("J A", "Wellcome"), s_Row("J A ", ""), s_Row("J B", "NSF"), s_Row("J A", "ab")})
        WoSandScopus.FundingPercentByJournalAllFiles(sFund, 1, 0, New Search)
        ' "J A " joins J A. Of its three rows only Wellcome counts as funded; the empty cell and
        ' "ab" do not, so 1/3 = 0.333333.
        Assert.Equal(New String() {s_Row("Journal", "Percent funded", "Articles", "Funded"), s_Row("J A", "0.333333", "3", "1"), s_Row("J B", "1.000000", "1", "1")}, File.ReadAllLines(Path.Combine(sFund, "sJournFundPc.txt")))
    End Sub

    <Fact>
    Public Sub MeshHeadingsAreListedWithTheirBroaderHeadingsFromTheRdfTriples()
        Dim m As String = "<http://id.nlm.nih.gov/mesh/"
        Dim sIn As String = s_In("mesh.nt", s_Row(m & "D1>", m & "vocab#active>", """true""^^<x> ."), s_Row(m & "D1>", "<http://www.w3.org/2000/01/rdf-schema#label>", """Cells""@en ."), _
            s_Row(m & "D2>", m & "vocab#broaderDescriptor>", m & "D1> ."), s_Row(m & "D2>", "<http://www.w3.org/2000/01/rdf-schema#label>", """Neurons""@en ."), s_Row(m & "D3>", m & "vocab#broaderDescriptor>", m & "D2> ."))
        WoSandScopus.MeshSummariseHeadingsAboveTerms(sIn, s_Out("super.txt"), New Search)
        ' D2's broader heading is D1. D3's nested list is D2|D1, following D2 up to D1. D3 has no
        ' label.
        Assert.Equal(New String() {s_Row("D1", "", "True", "Cells", "", "", "", ""), s_Row("D2", "", "False", "Neurons", "D1", "Cells", "D1", ""), s_Row("D3", "", "False", "", "D2", "Neurons", "D2|D1", "")}, File.ReadAllLines(s_Out("super.txt")).Skip(1))
    End Sub

    <Fact>
    Public Sub ArticleMeshHeadingsAreAnnotatedWithTheirNestedBroaderHeadings()
        Dim sSuper As String = s_In("superh.txt", s_Row("ID", "Type", "Active", "Descriptor", "BroaderIDs", "BroaderIdDescriptors", "Nested", "Trees"), s_Row("D1", "vocab#TopicalDescriptor", "True", "Cells", "", "", "", "A11"), _
            s_Row("D2", "vocab#TopicalDescriptor", "True", "Neurons", "D1", "Cells", "D1", "A11.1"))
        Dim sIn As String = s_In("articles.txt", s_Row("PMID", "MeSH"), s_Row("1", "Neurons;Major|Unknown"), s_Row("2", ""))
        WoSandScopus.MeshAnnotateHeadingsWithNestedDescriptors(sIn, 1, sSuper, 0, 1, 2, 3, 4, 5, 6, 7, s_Out("annotated.txt"), New Search)
        ' "Neurons;Major" gives D2 once the part after ";" is removed, with its nested D1 first:
        ' D1|D2. "Unknown" matches nothing. Article 2, with no headings, is not written.
        Assert.Equal(New String() {s_Row("PMID", "MeSH", "DescriptorIDListNested", "DescriptorNameListNested", "Trees"), s_Row("1", "Neurons;Major|Unknown", "D1|D2", "Cells|Neurons", "A11.1")}, File.ReadAllLines(s_Out("annotated.txt")))
    End Sub

    <Fact>
    Public Sub ActiveLearningSummaryAsksForItsFilesWhenTheFolderHasNone()
        WoSandScopus.ActiveLearningResultsSummarise(Directory.CreateDirectory(s_Out("noactive")).FullName, New Search)
        ' When the folder holds no Active learning*.txt files, the job reports this message and
        ' does nothing else.
        Assert.Contains("Files should be named Active learning*.txt in " & s_Out("noactive"), dlg.Messages)
    End Sub

    <Fact>
    Public Sub ArticlesSharingEnoughAuthorIdsAreClusteredAndSmallClustersDropped()
        Dim sCl As String = Directory.CreateDirectory(s_Out("clust")).FullName
        ' Papers 1, 2 and 4 share authors 11 and 12. Paper 5 has only those two authors. Paper 3
        ' shares none.
        File.WriteAllLines(Path.Combine(sCl, "a_ScopusResults.txt"), {s_ScopusApiLine("0", "ID"), s_ScopusApiLine("0", "SCOPUS_ID:1", "16", "11|12|13"), s_ScopusApiLine("0", "SCOPUS_ID:2", "16", "11|12|14"), _
            s_ScopusApiLine("0", "SCOPUS_ID:3", "16", "21|22|23"), s_ScopusApiLine("0", "SCOPUS_ID:4", "16", "11|12|13|15"), s_ScopusApiLine("0", "SCOPUS_ID:5", "16", "11|12")})
        WoSandScopus.ClusterScopusAuthorIDs(sCl, 3, 0.5, 2, s_Out("clusters.txt"), New Search)
        ' Papers 1, 2 and 4 form cluster 1, with their author counts. Papers 3 and 5 are not in
        ' it.
        Assert.Equal(New String() {s_Row("SCOPUS_ID:1", "3", "1"), s_Row("SCOPUS_ID:2", "3", "1"), s_Row("SCOPUS_ID:4", "4", "1")}, File.ReadAllLines(s_Out("clusters.txt")).Skip(1).OrderBy(Function(x) x))
    End Sub

    <Fact>
    Public Sub JournalAndArticleScoreAgreementIsReportedForTheRefOutputs()
        Dim sIn As String = s_In("agree.txt", "header", s_RefLine("1", "3", "4", "Uni A", "12", "J A", "18", "1111", "19", "10.1/a", "47", "4"), s_RefLine("1", "3", "4", "Uni B", "12", "J A", "18", "1111", "19", "10.1/A ", "47", "3"), _
            s_RefLine("1", "5", "4", "Uni B", "12", "J A", "18", "1111", "19", "10.1/b", "47", "4"), s_RefLine("1", "5", "4", "Uni A", "12", "J B", "18", "2222", "19", "10.1/c", "47", "0"))
        WoSandScopus.RutraCheckJournalAndArticleScoreAgreement(sIn, True, False, s_Out("agree journals.txt"), s_Out("agree articles.txt"), New Search)
        Dim sLines() As String = File.ReadAllLines(s_Out("agree articles.txt"))
        ' DOIs 10.1/a and "10.1/A " are one article with a trailing space, scored 4 and 3.
        Assert.Equal(s_Row("1111", "J A", "3", "10.1/a", "0", "0", "0", "1", "1", "0.000000"), sLines(1))
        ' Three distinct articles are checked.
        Assert.Contains(s_Row("Articles checked:", "3"), sLines)
        Assert.StartsWith(s_Row("3:Allied Health Professions, Dentistry, Nursing and Pharmacy", "2", "3.500000", "2", "2"), File.ReadAllLines(s_Out("agree articlesWithinUoaDisagreements.txt"))(3))
    End Sub

    <Fact>
    Public Sub JournalAgreementOfEachUnitIsHeadedAndCountedUnderItsOwnUnit()
        Dim sIn As String = s_In("agree3.txt", "header", s_RefLine("1", "3", "4", "Uni A", "12", "J A", "18", "1234-5678", "19", "10.1/a", "47", "4"), s_RefLine("1", "3", "4", "Uni B", "12", "J A", "18", "1234-5678", "19", "10.1/b", "47", "3"))
        WoSandScopus.RutraCheckJournalAndArticleScoreAgreement(sIn, True, False, s_Out("agree3 journals.txt"), s_Out("agree3 articles.txt"), New Search)
        Dim sLines() As String = File.ReadAllLines(s_Out("agree3 journals.txt"))
        Assert.Contains("UoA 3", sLines)
        Assert.DoesNotContain("UoA 1", sLines)
        ' UoA 3's two outputs count 2 under its own unit. Units 1 and 34 count 0.
        Assert.Equal(New String() {"2", "0", "0"}, {"3", "1", "34"}.Select(Function(u) sLines.Last(Function(x) x.StartsWith(u & vbTab)).Split(vbTab)(2)))
    End Sub

    <Fact>
    Public Sub CareersAreFilteredByTheirLastYearAndCountry()
        Dim sIn As String = s_In("careers.txt", s_Cols(11, "0", "ID"), s_Cols(11, "0", "a1", "8", "UK", "11", "2012"), s_Cols(11, "0", "a2", "8", "UK", "11", "2005"), s_Cols(11, "0", "a3", "8", "FR", "11", "2015"), "a4")
        ' a1 meets both the 2010 last year and UK. a2 ends in 2005 and a3 is FR. The one-cell row
        ' "a4" is dropped.
        Assert.Equal(1, WoSandScopus.i_CreateAuthorSampleFromCareerFileFilter(sIn, 2010, "UK", s_Out("careers uk.txt"), New Search))
        Assert.Equal(New String() {"ID", "a1"}, File.ReadAllLines(s_Out("careers uk.txt")).Select(Function(x) x.Split(vbTab)(0)))
    End Sub

    <Fact>
    Public Sub CareerAuthorsAreSubsampledFromEveryScopusFileOfTheirField()
        Dim sApi As String = Directory.CreateDirectory(s_Out("subsample api")).FullName
        For Each sName As String In {"1000a", "1000b"}
            File.WriteAllLines(Path.Combine(sApi, sName & "_ScopusResults.txt"), {"header", s_ScopusApiLine("16", "a1|a9")})
        Next
        Assert.Equal(1, WoSandScopus.i_CreateSubsampleOfCareerFileAuthors(s_In("subsample careers.txt", "ID", "a1", "a2"), sApi, {"1000"}, s_Out("subsample.txt"), New Search))
        ' a1 is found in both 1000 files and gets one code for each. a2 is found in neither.
        Assert.Equal(New String() {s_Row("a1", "1000|1000")}, File.ReadAllLines(s_Out("subsample.txt")).Skip(1))
    End Sub

    <Fact>
    Public Sub MendeleyQueryResultsAreComparedOverTheFilesDates()
        Dim sQ As String = Directory.CreateDirectory(s_Out("mq time")).FullName
        Dim sHead As String = s_Row("Query", "ID", "Title", "Outlet", "Year", "Vol", "Part", "Type", "URL", "Readers")
        File.WriteAllLines(Path.Combine(sQ, "a.txt"), {sHead, s_Row("q1", "m1", "T1", "J", "2010", "1", "2", "Article", "u1", "3"), s_Row("q1", "m2", "T2", "J", "2010", "1", "2", "Article", "u2", "1")})
        File.WriteAllLines(Path.Combine(sQ, "b.txt"), {sHead, s_Row("q1", "m1", "T1", "J", "2010", "1", "2", "Article", "u1", "5")})
        File.SetLastWriteTime(Path.Combine(sQ, "a.txt"), New Date(2020, 1, 1)) : File.SetLastWriteTime(Path.Combine(sQ, "b.txt"), New Date(2021, 1, 1))
        ' An empty folder returns False.
        Assert.False(Mendeley.b_CompareMendeleyQueriesOverTime(Directory.CreateDirectory(s_Out("mendtime0")).FullName, 0, 1, 2, 3, 4, 5, 6, 7, 8, 9, False, "*.txt", s_Out("none"), New Search))
        Assert.True(Mendeley.b_CompareMendeleyQueriesOverTime(sQ, 0, 1, 2, 3, 4, 5, 6, 7, 8, 9, False, "*.txt", s_Out("over time"), New Search))
        ' Rows are headed by their query. m1's readers go from 3 to 5, and m2, missing from the
        ' later file, gets -1.
        Assert.Equal(New String() {s_Row("q1", "m1", "T1", "J", "2010", "1", "2", "Article", "u1", "3", "5"), s_Row("q1", "m2", "T2", "J", "2010", "1", "2", "Article", "u2", "1", "-1")}, File.ReadAllLines(s_Out("over time q1.txt")).Skip(2))
    End Sub

    <Fact>
    Public Sub MendeleyProfilePagesOfACrawlGiveTheirAuthorsLocationsAndFields()
        Dim sCrawl As String = Directory.CreateDirectory(s_Out("crawl")).FullName
        File.WriteAllText(Path.Combine(sCrawl, "a.htm"), "<DOCHDR>x Date: 2012" & vbLf & "<a href=""http://www.mendeley.com/profiles/ann-smith/"">x</a><div class=""profile_main_info_right""><h1 class=""underlined"">Ann Smith</h1></div>" & _
            "<span class=""location_name"">Leeds, UK</span><span class=""bold"">Research field: Biology</span>")
        File.WriteAllText(Path.Combine(sCrawl, "b.htm"), "<html>not a profile</html>")
        Mendeley.ExtractMendeleySocSciBotCrawlAuthorInfoFromSocSciBotCrawl(sCrawl, s_Out("profiles.txt"), New Search)
        ' Only the profile page gives a row. The name, location and field come from their
        ' elements, and b.htm adds nothing.
        Assert.Equal(New String() {s_Row("x", "Ann Smith", "Leeds, UK", "Biology", "", "", "")}, File.ReadAllLines(s_Out("profiles.txt")).Skip(1))
    End Sub

    <Fact>
    Public Sub BiasGainsAreAveragedPerGroupTrainsetAndActiveSetOfTheChosenFiles()
        Dim sBias As String = Directory.CreateDirectory(s_Out("bias")).FullName
        File.WriteAllLines(Path.Combine(sBias, "HeiDiffPredictions.txt"), {"Head", s_Cols(9, "0", "A", "8", "0.2", "9", "m1 tr500 act20 a.txt"), s_Cols(9, "0", "A", "8", "0.6", "9", "m1 tr500 act20 b.txt"), s_Cols(9, "0", "A", "8", "9", "9", "m2 tr500 act20 c.txt")})
        WoSandScopus.RutraBiasMeansAndRanges(sBias, {"m1"}, New Search)
        Dim sLines() As String = File.ReadAllLines(Path.Combine(sBias, "HeiDiffPredictionsSum.txt"))
        Assert.Equal(2, sLines.Length)
        ' Only m1 rows count: 0.2 and 0.6 give mean 0.400000, minimum 0.2, maximum 0.6 and n = 2.
        Assert.StartsWith(s_Row("A", "m1", "500", "20", "0.400000", "0.200000", "0.600000", "2"), sLines(1))
    End Sub

    <Fact>
    Public Sub CountryPredictionsArePooledOverTheFilesOfEachMethod()
        Dim sPred As String = Directory.CreateDirectory(s_Out("bycountry")).FullName
        File.WriteAllLines(Path.Combine(sPred, "a_RF 1_predIdsScopByC.txt"), {"Head", s_Cols(8, "0", "UK", "2", "2", "3", "3", "4", "3.5", "8", "1")})
        File.WriteAllLines(Path.Combine(sPred, "b_RF 2_predIdsScopByC.txt"), {"Head", s_Cols(8, "0", "UK", "2", "2", "3", "1", "4", "1.5", "8", "0.5")})
        WoSandScopus.ScopusAiSummariseCountryInstitutionAllFilesAndSubfolders(sPred, New Search)
        ' The method comes from the file name with the number after "RF" dropped, so both files
        ' pool into RF.
        Assert.Equal(s_Row("UK", "RF", "4", "1.000", "1.250", "0.250", "2"), File.ReadAllLines(Path.Combine(sPred, "CountrySum.txt"))(1))
    End Sub

    <Fact>
    Public Sub ScoreVsPredictionCorrelationsKeepOnlyRowsAboveEachAccuracyThreshold()
        Dim sPred As String = Directory.CreateDirectory(s_Out("scorepred")).FullName
        File.WriteAllLines(Path.Combine(sPred, "p1.txt"), {"Head", s_Row("x", "1", "1", "0.9", "0", "0"), s_Row("x", "2", "2", "0", "0.96", "0"), s_Row("x", "3", "1", "0.5", "0", "0"), "short"})
        WoSandScopus.RutraCorrelateScoreVsPredictionByMethodAndDataset(sPred, "p*.txt", s_Out("cor.txt"), New Search)
        Dim sLines() As String = File.ReadAllLines(s_Out("cor.txt"))
        Assert.Equal(2, sLines.Length)
        ' Only rows whose accuracy passes each threshold are kept. The one-cell "short" line is
        ' not read.
        Assert.Equal(New String() {"3", "2", "2", "2", "1", "0.000000", "1.000000"}, sLines(1).Split(vbTab).Skip(7).Take(7))
    End Sub

    <Fact>
    Public Sub CorrespondingEmailsGoToMatchingAuthorsAndUnknownIdsToTheExtraFile()
        Dim sAuthors As String = s_In("authors.txt", s_Row("ID", "Name"), s_Row("111", "Smith"), s_Row("222", "Jones"))
        Dim sCsv As String = Directory.CreateDirectory(s_Out("csv")).FullName
        File.WriteAllLines(Path.Combine(sCsv, "a.csv"), {"Authors,Corresponding", """Smith, J. (111); Brown, K. (333)"",""Smith J.; Leeds; email: js@x.ac.uk""", """Brown, K. (333)"",""Brown K.; York; brown@y.ac.uk"""})
        Assert.Equal(1, WoSandScopus.i_CareersAddCorrespondingEmailsFromScopusWebToAuthorFile(sAuthors, 0, sCsv, 1, 0, s_Out("emails.txt"), New Search))
        ' Smith's email is matched by id 111. Jones has no row in the CSV and gets an empty email.
        Assert.Equal(New String() {s_Row("js@x.ac.uk", "111", "111", "Smith"), s_Row("", "222", "222", "Jones")}, File.ReadAllLines(s_Out("emails.txt")).Skip(1))
        ' Brown (333) is not in the author file, so the email goes to the "extra" file with the
        ' source text.
        Assert.Equal(New String() {s_Row("brown@y.ac.uk", "333", "Brown, K. (333) -> Brown K.;  York;  brown@y.ac.uk")}, File.ReadAllLines(s_Out("emails extra.txt")).Skip(1))
    End Sub

    <Fact>
    Public Sub ActualAndPredictedClassesAreScoredPerInstitution()
        Dim sAi As String = Directory.CreateDirectory(s_Out("aivp")).FullName
        File.WriteAllLines(Path.Combine(sAi, "x_predIdsScop.txt"), {s_Cols(25, "0", "ID"), s_Cols(25, "15", "Ann", "19", "Uni A", "20", "P1", "24", "3", "25", "2"), s_Cols(25, "15", "Bob", "19", "Uni A", "20", "P1", "24", "1", "25", "3")})
        WoSandScopus.ScopusAiActualVsPredicted(sAi, "*_predIdsScop.txt", False, New Search)
        ' Ann (3 vs 2) and Bob (1 vs 3) give Uni A 2 outputs.
        Assert.StartsWith(s_Row("Uni A", "P1", "2", "1.00", "1.25", "0.25", "0.500000", "0.625000", "0.125000"), File.ReadAllLines(Path.Combine(sAi, "HeiDiffPredictions.txt"))(1))
        Assert.StartsWith(s_Row("P1", "", "2", "1.00", "1.25"), File.ReadAllLines(Path.Combine(sAi, "x_predIdsScopByC.txt"))(1))
    End Sub

    <Fact>
    Public Sub PredictionSummariesOfOneUoaMethodAndSettingArePooled()
        Dim sAi As String = Directory.CreateDirectory(s_Out("sets")).FullName
        File.WriteAllLines(Path.Combine(sAi, "aa DoiOrTitle-5-2019_2020_RF ft2 tr500 it0@x_predIdsScopByG.txt"), {"Head", s_Row("F", "", "1", "1", "0"), s_Row("M", "", "1")})
        File.WriteAllLines(Path.Combine(sAi, "x DoiOrTitle-5-2019_2020_RF ft2 tr100 it0@x_predIdsScopByG.txt"), {"Head", s_Row("F", "", "2", "1.5", "2.5"), s_Row("F", "", "2", "0.5", "0.5")})
        WoSandScopus.ScopusRutraAiSummariseEcrInstitutionActualVsPredictedAcrossSetsOfFiles(sAi, "G", New Search)
        ' trainSize-1 holds the tr100 file, whose two F rows of 2 give 4.
        Assert.Equal(s_Row("F", "4", "0.500000", "0.750000", "0.250000"), File.ReadAllLines(Path.Combine(sAi, "SummaryG UoA5 method-RF ft-2 trainSize-1.txt"))(1))
        ' trainSize-2 holds the tr500 file's single F row.
        Assert.Equal(s_Row("F", "1", "1.000000", "0.000000", "-1.000000"), File.ReadAllLines(Path.Combine(sAi, "SummaryG UoA5 method-RF ft-2 trainSize-2.txt"))(1))
        ' UoA 6 has no files, so its summary has only a header.
        Assert.Single(File.ReadAllLines(Path.Combine(sAi, "SummaryG UoA6 method-RF ft-2 trainSize-1.txt")))
    End Sub

    <Fact>
    Public Sub OldLayoutSummariesSkipUoasWithoutFiles()
        Dim sAi As String = Directory.CreateDirectory(s_Out("setsold")).FullName
        File.WriteAllLines(Path.Combine(sAi, "x DoiOrTitle-5-2019_2020_RF ft2 tr100 it0@x_predIdsScopByEcr.txt"), {"Head", s_Row("Early", "", "2", "3", "4")})
        File.WriteAllLines(Path.Combine(sAi, "x DoiOrTitle-5-2019_2020_RF ft2 tr100 it0@x_predIdsScopByI.txt"), {"Head", s_Row("Uni A", "", "2", "2", "3")})
        WoSandScopus.ScopusRutraAiSummariseEcrInstitutionActualVsPredictedAcrossSetsOfFiles_OLD(sAi, New Search)
        Assert.Equal(s_Row("Early", "2", "1.500000", "2.000000", "0.500000"), File.ReadAllLines(Path.Combine(sAi, "SummaryEcr UoA5 method-RF.txt"))(1))
        Assert.Equal(s_Row("Uni A", "2", "1.000000", "1.500000", "0.500000"), File.ReadAllLines(Path.Combine(sAi, "SummaryInstitution UoA5 method-RF.txt"))(1))
        ' No UoA 4 files exist, so no summary is written for it.
        Assert.False(File.Exists(Path.Combine(sAi, "SummaryEcr UoA4 method-RF.txt")))
    End Sub

    <Fact>
    Public Sub OldLayoutSummariesKeepEachMethodApart()
        Dim sAi As String = Directory.CreateDirectory(s_Out("setsold2")).FullName
        File.WriteAllLines(Path.Combine(sAi, "x DoiOrTitle-5-2019_2020_RF ft2 tr100 it0@x_predIdsScopByEcr.txt"), {"Head", s_Row("Early", "", "2", "3", "4")})
        File.WriteAllLines(Path.Combine(sAi, "x DoiOrTitle-5-2019_2020_NB ft2 tr100 it0@x_predIdsScopByEcr.txt"), {"Head", s_Row("Early", "", "1", "1", "3")})
        WoSandScopus.ScopusRutraAiSummariseEcrInstitutionActualVsPredictedAcrossSetsOfFiles_OLD(sAi, New Search)
        Assert.Equal(s_Row("Early", "2", "1.500000", "2.000000", "0.500000"), File.ReadAllLines(Path.Combine(sAi, "SummaryEcr UoA5 method-RF.txt"))(1))
        ' RF and NB files give separate summaries.
        Assert.Equal(s_Row("Early", "1", "1.000000", "3.000000", "2.000000"), File.ReadAllLines(Path.Combine(sAi, "SummaryEcr UoA5 method-NB.txt"))(1))
    End Sub

    <Fact>
    Public Sub ArticlesAboveEachAccuracyAreAveragedOverTheIterationsOfOneSetting()
        Dim sProb As String = Directory.CreateDirectory(s_Out("probs")).FullName
        ' Predicted class 1 throughout, documents in falling order of confidence; sTrue holds the true classes.
        Dim f As Action(Of String, String) = Sub(sName, sTrue) File.WriteAllLines(Path.Combine(sProb, "Ref-3-2014_" & sName & "@a_DocProbPred.txt"), {"Head"}.Concat(sTrue.Select(Function(c, i) s_Row("d", c, "1", "0", CStr(i - 200), "-1000"))))
        ' The NB file has 80 class-1 documents, then 20 class-2.
        f("NB tr50 ft100 it1", New String("1"c, 80) & New String("2"c, 20))
        f("RF tr50 ft100 it1", "1111")
        f("RF tr50 ft100 it2", "121")
        WoSandScopus.ScopusApiSummarisePredictionProbabilitiesAllFilesAndSubfolders(sProb, New Search)
        ' The file sits beside the folder, named by its path. NB has one iteration and RF two.
        Assert.Equal(New String() {s_Row("NB", "2014", "3", "50", "100", "1", "100.00", "94.00", "88.00", "84.00"), s_Row("RF", "2014", "3", "50", "100", "2", "2.50", "2.50", "2.50", "2.50")}, File.ReadAllLines(sProb & " prob4percentiles.txt").Skip(1).Select(Function(x) x.Substring(x.IndexOf(vbTab) + 1)))
        Dim sNb As String = Path.Combine(sProb, "Ref-3-2014_NB tr50 ft100 it1@a_DocProbPred")
        ' All 100 documents give accuracy 80/100 = 0.80000.
        Assert.Contains("100" & vbTab & "0.80000", File.ReadAllLines(sNb & " PredVsAccuracyByDoc.txt"))
        ' The first 85% give 80/85 = 0.94118.
        Assert.Contains("0.850" & vbTab & "0.94118", File.ReadAllLines(sNb & " PredVsAccuracyByPercent.txt"))
    End Sub

    <Fact>
    Public Sub QuantilesAreRecalculatedInPlaceInTheFilesOfSubfolders()
        Dim sSub As String = Directory.CreateDirectory(s_Out("quant/sub")).FullName
        File.WriteAllLines(Path.Combine(sSub, "a_AI.txt"), {s_Row("ID", "Nlcs", "Jif", "NlcsQ", "JifQ"), s_Row("1", "1", "4", "9", "9"), s_Row("2", "2", "3", "9", "9"), s_Row("3", "3", "2", "9", "9"), s_Row("4", "4", "1", "9", "9"), "5"})
        WoSandScopus.ScopusApiRecalculateQuantiles(s_Out("quant"), "*_AI.txt", 1, 2, 3, 4, 2, New Search)
        ' Quantile columns are rewritten in place. The one-cell "5" line stays.
        Assert.Equal(New String() {s_Row("ID", "Nlcs", "Jif", "NlcsQ", "JifQ"), s_Row("1", "1", "4", "1", "2"), s_Row("2", "2", "3", "2", "2"), s_Row("3", "3", "2", "2", "2"), s_Row("4", "4", "1", "2", "1"), "5"}, File.ReadAllLines(Path.Combine(sSub, "a_AI.txt")))
    End Sub

    <Fact>
    Public Sub QuantileThresholdsRunFromTheSmallestToTheLargestValue()
        Dim fData() As Double = {0, 5, 3, 9, 1}
        Dim fQuantile(2) As Double
        Stats.QuantileThresholdsAndSortData(fData, 4, fQuantile, 2)
        ' Thresholds 1, 3 and 9 come from the first 4 values.
        Assert.Equal(New Double() {1, 3, 9}, fQuantile)
    End Sub

    <Fact>
    Public Sub CovFilePapersAreCountedByAuthorNumbersWithTheGeometricMeanOfAuthors()
        Dim sCov As String = s_In("x1102_cov.txt", "Head", s_Cols(12, "0", "2-s2.0-000A", "2", "1", "3", "2015", "8", "1"), s_Cols(12, "0", "2-s2.0-000B", "2", "3", "3", "2015", "8", "1"), _
            s_Cols(12, "0", "2-s2.0-000C", "2", "2", "3", "2015", "8", "3"), s_Cols(12, "0", "2-s2.0-000D", "2", "2", "3", "2016", "8", "1"), s_Cols(12, "0", "short", "3", "2015", "8", "1"))
        WoSandScopus.AverageMNLCSandReportSampleSizesFromCovFiles({sCov}, 2015, 2015, 0, 2, 0, 0, 1, s_Out("mnlcs.txt"), New Search)
        Dim sCells() As String = File.ReadAllLines(s_Out("mnlcs.txt"))(1).Split(vbTab)
        Assert.Equal(New String() {"1102-1102", "2015", "2015", "2", "0", "1"}, sCells.Take(6))
        ' The second year range row gives the geometric mean 1.4422.
        Assert.Equal("1.4422", sCells.Last)
    End Sub

    <Fact>
    Public Sub ScoresAreCorrelatedWithIndicatorsByBroadFieldForBothYearRanges()
        Dim sLookup As String = s_In("fields.txt", s_Row("ID", "Fields"), s_Row("101", "1102"), s_Row("201", "1105"), s_Row("301", "1101"), s_Row("401", "1102"))
        Dim sRef As String = s_In("ref.txt", "Head", s_Cols(76, "0", "SCOPUS_ID:101", "6", "5", "10", "2016-01-01", "76", "3"), s_Cols(76, "0", "SCOPUS_ID:102", "6", "1", "10", "2016-02-01", "76", "1"), _
            s_Cols(76, "0", "SCOPUS_ID:103", "6", "3", "10", "2017-01-01", "76", "2"), s_Cols(76, "0", "SCOPUS_ID:104", "6", "4", "10", "2019-01-01", "76", "2"))
        WoSandScopus.RutraScoreCorrelations(sRef, sLookup, New Search)
        ' Broad field 11 has 3 articles in 2014-18 with correlation 1.000000.
        Assert.Equal(New String() {"11", "3", "1.000000"}, File.ReadAllLines(s_Out("refScopusBroadCor2014-18.txt"))(1).Split(vbTab).Skip(1).Take(3))
        ' 2014-20 adds the 2019 article, giving 4.
        Assert.Equal(New String() {"11", "4"}, File.ReadAllLines(s_Out("refScopusBroadCor2014-20.txt"))(1).Split(vbTab).Skip(1).Take(2))
    End Sub

    <Fact>
    Public Sub BiasFromBibliometricsCountsArticlesOfTheYearsAndGivesPooledLimitsOfTheFemaleGain()
        Dim sBias As String = Directory.CreateDirectory(s_Out("bibbias")).FullName
        File.WriteAllLines(Path.Combine(sBias, "x_R.txt"), {"Head", s_Cols(76, "6", "1", "15", "Ann", "18", "0.5", "33", "U1", "50", "2015", "58", "TRUE", "76", "3"), s_Cols(76, "6", "1", "15", "Bob", "18", "1", "33", "U1", "50", "2015", "76", "2"), _
            s_Cols(76, "6", "2", "15", "Ann", "18", "2", "33", "U2", "50", "2015", "58", "TRUE", "76", "1"), s_Cols(76, "6", "2", "15", "Bob", "18", "1.5", "33", "U2", "50", "2015", "76", "2"), s_Cols(76, "33", "U3", "50", "2016", "76", "2")})
        WoSandScopus.RutraBiasFromBibliometricsByHeiEtc(sBias, "*_R.txt", 2015, 2015, s_In("female.txt", "ann"), s_In("male.txt", "bob"), s_Out("bias.txt"), New Search)
        Dim sCells() As String = File.ReadAllLines(s_Out("bias.txt"))(1).Split(vbTab)
        Assert.Equal(New String() {"2015", "2015", "2"}, sCells.Skip(1).Take(3))
        Assert.Equal(New String() {"2", "2", "4"}, sCells.Skip(6).Take(3))
        Assert.Equal(New String() {"0.000000", "-8.600000", "8.600000"}, sCells.Skip(12).Take(3))
        ' A prediction file is written beside the input for the year.
        Assert.True(File.Exists(Path.Combine(sBias, "x_R2015NlcsPredict.txt")))
    End Sub

    <Fact>
    Public Sub BroadFieldSamplesKeepAllEligibleArticlesWhenFewerThanAsked()
        Dim sSample As String = Directory.CreateDirectory(s_Out("sample")).FullName
        Dim sRows() As String = {"Head", s_Cols(11, "0", "a1", "2", "J1", "11", "a long abstract"), s_Cols(11, "0", "a2", "2", "J1", "11", "another abstract"), s_Cols(11, "0", "a3", "2", "J2", "11", "x"), "short"}
        File.WriteAllLines(Path.Combine(sSample, "Broad11 a.txt"), sRows)
        WoSandScopus.SampleJournalsInUniqueBroadFieldsInSetOfYearsContinued(sSample, "*.txt", 10, 5, 100, 0, 0, New Search)
        ' With fewer eligible articles than asked, all three are kept. The "short" line is
        ' dropped.
        Assert.Equal(sRows.Take(3), File.ReadAllLines(Path.Combine(sSample, "Broad11 a_sample.txt")).OrderBy(Function(x) x.Length))
    End Sub

    <Fact>
    Public Sub JournalsAreCategorisedByTheirScopusFieldAgainstTheTopTextMatches()
        Dim sSim As String = s_In("similarity.txt", "Title", "Head", s_Cols(36, "2", "5", "3", "1102", "4", "0", "15", "0.9", "27", "1102 a", "28", "1103 b", "29", "1104 c", "30", "1105 d", "31", "1106 e", "32", "0.9", "33", "0.5", "34", "0.4", "35", "0.3", "36", "0.2"), _
            s_Cols(36, "2", "1", "3", "1200"))
        ScopusApiIndex.CategoriseJournalsInEachField(sSim, 2, s_Out("classes.txt"))
        Dim sLines() As String = File.ReadAllLines(s_Out("classes.txt"))
        Assert.Equal(6, sLines.Length)
        Assert.Equal(New String() {"1102", "1", "1", "0"}, sLines(1).Split(vbTab).Where(Function(x, i) i = 0 OrElse i = 2 OrElse i = 3 OrElse i = 4))
        ' 1103 is one of the top matches.
        Assert.Equal(New String() {"1103", "1", "1"}, sLines(2).Split(vbTab).Where(Function(x, i) i = 0 OrElse i = 2 OrElse i = 13))
    End Sub

    <Fact>
    Public Sub PredictedScoresAreComparedWithTheRefProfileOfEachHeiForAOneIterationGroup()
        Dim sPred As String = Directory.CreateDirectory(s_Out("gpa")).FullName
        Dim sProfile As String = s_In("profile.txt", "Head", s_Cols(17, "0", "10007", "1", "Uni A", "4", "5", "9", "Outputs", "10", "4", "13", "50", "14", "50"), s_Cols(17, "0", "10008", "1", "Uni B", "4", "5", "9", "Outputs", "10", "4", "14", "100"))
        File.WriteAllLines(Path.Combine(sPred, "Q DoiOrTitle-5-2014-18_RF ft1 tr100 it1@x_predIdsScop.txt"), {"Head", s_Cols(81, "32", "10007", "80", "3", "81", "3"), s_Cols(81, "32", "10007", "80", "2", "81", "3"), s_Cols(81, "32", "10008", "80", "2", "81", "2")})
        Dim sOut(7) As String
        For i As Integer = 0 To 7 : sOut(i) = s_Out("gpa" & i & ".txt") : Next
        WoSandScopus.RutraCompareActualAndPredictedScoreByHeiWithAllOutputs(sPred, sProfile, sOut(0), sOut(1), sOut(2), sOut(3), sOut(4), sOut(5), sOut(6), sOut(7), New Search)
        ' Uni A's predictions 3 and 2 give 2.0 and its profile 3.500000.
        Assert.Equal(New String() {s_Row("5", "100", "RF", "0.666667", "Uni A", "10", "2.0", "3.500000", "0.500000", "0.500000", "0.500000"), s_Row("5", "100", "RF", "0.666667", "Uni B", "10", "1.0", "3.000000", "0.000000", "0.000000", "0.000000")}, File.ReadAllLines(sOut(0)).Skip(1))
    End Sub

    <Fact>
    Public Sub AuthorStatsOfTheYearsAreAppendedForTheFirstAndMostProlificAuthor()
        Dim sApi As String = s_Out("authorapi")
        Directory.CreateDirectory(Path.Combine(sApi, "2015 in x")) : Directory.CreateDirectory(Path.Combine(sApi, "2016 in x"))
        File.WriteAllLines(Path.Combine(sApi, "2015 in x", "AuthorMnlcs.txt"), {"Head", s_Row("a1", "4", "2", "1.5"), s_Row("a2", "1", "1", "3")})
        File.WriteAllLines(Path.Combine(sApi, "2016 in x", "AuthorMnlcs.txt"), {"Head", s_Row("a1", "6", "3", "1.0")})
        Dim sFiles As String = Directory.CreateDirectory(s_Out("authorfiles")).FullName
        Dim sRows() As String = {"Head", s_Cols(16, "16", "a2|a1"), s_Cols(16, "16", "zz")}
        File.WriteAllLines(Path.Combine(sFiles, "x_ScopusResults.txt"), sRows)
        WoSandScopus.i_ScopusApiAddAuthorStatsColsToEndOfFiles(sApi, 2015, 2016, sFiles, New Search)
        ' a2 is first and a1 is most prolific. a1 has 4 + 6 = 10 articles, 2 + 3 = 5, and (4 × 1.5
        ' + 6 × 1.0) / 10 = 1.200. a2 has 1, 1.000 and 3.000. Unknown "zz" gets 1s.
        Assert.Equal(New String() {sRows(1) & vbTab & s_Row("10", "5.000", "1.200", "1", "1.000", "3.000"), sRows(2) & vbTab & s_Row("1", "1", "1", "1", "1", "1")}, File.ReadAllLines(Path.Combine(sFiles, "x_ScopusResults.txt")).Skip(1))
        ' A marker file "author info added" is written in the folder.
        Assert.True(File.Exists(Path.Combine(sFiles, "author info added")))
    End Sub

    <Fact>
    Public Sub PythonAccuracyFilesAreCompiledByDatasetMethodAndYear()
        Dim sAcc As String = Directory.CreateDirectory(s_Out("pyacc")).FullName
        File.WriteAllLines(Path.Combine(sAcc, "All files and methods accuracy 2019.txt"), {s_Row("Method", "Articles", "x", "Baseline", "Dataset", "F1"), s_Row("Method", "", "", "", "", "100"), s_Row("RF", "50", "x", "0.4", "Bio12345", "0.7")})
        WoSandScopus.AnalysePythonScopusAiAccuracyFilesInFolderAndSubfolders(sAcc, False, True, New Search)
        Dim sLines() As String = File.ReadAllLines(Path.Combine(sAcc, "Ai 100t F1f compiled accuracy.txt"))
        Assert.Equal(s_Row("Bio", "50", "0.400000", "0.700000", "RF"), sLines(Array.IndexOf(sLines, "2019") + 2))
        ' The 2018 block has a row of zeros for Bio and RF.
        Assert.Equal(s_Row("Bio", "0", "0.000000", "", "RF"), sLines(Array.IndexOf(sLines, "2018") + 2))
    End Sub

    <Fact>
    Public Sub PythonMadTablesHoldTheMadOfEachFeatureSetAndTrainingSize()
        Dim sAcc As String = Directory.CreateDirectory(s_Out("pymad")).FullName
        File.WriteAllLines(Path.Combine(sAcc, "All files and methods accuracy 2019.txt"), {s_Row("Features", "", "", "", "", "F1"), s_Row("Method", "Articles", "x", "Baseline", "Dataset", "50"), s_Row("RF", "50", "x", "0.4", "Bio_2019", "0.7")})
        File.WriteAllLines(Path.Combine(sAcc, "All files and methods mad 2019.txt"), {s_Row("Features", "", "", "", "", "F1"), s_Row("Method", "Articles", "x", "Baseline", "Dataset", "50"), s_Row("RF", "50", "x", "0.8", "Bio_2019", "0.5")})
        WoSandScopus.PythonScopusAiAccuracySummariseFeaturesAndTrainsizeByDataSetAndMethodFromFilesInFolderAndSubfolders(sAcc, False, True, New Search)
        Assert.Equal(New String() {"", s_Row("RF", "2019", "Bio", "mad"), s_Row("Training size\Features", "F1"), s_Row("50", "0.500000"), ""}, File.ReadAllLines(Path.Combine(sAcc, "MAD for methods and datasets by features and trainset sizes.txt")))
        ' MAD 0.5 against baseline 0.8 gives 0.375000.
        Assert.Contains(s_Row("50", "0.375000"), File.ReadAllLines(Path.Combine(sAcc, "MAD below baseline prop for methods and datasets by features and trainset sizes.txt")))
    End Sub

    <Fact>
    Public Sub PythonTopAccuracyAndTopMadComeFromTheirOwnSearches()
        Dim sAcc As String = Directory.CreateDirectory(s_Out("pytop")).FullName
        File.WriteAllLines(Path.Combine(sAcc, "All files and methods accuracy 2019.txt"), {s_Row("Features", "", "", "", "", "F1"), s_Row("Method", "Articles", "x", "Baseline", "Dataset", "50"), s_Row("RF", "50", "x", "0.4", "Bio_2019", "0.7"), s_Row("SVM", "50", "x", "0.4", "Bio_2019", "0.6"), s_Row("RF", "30", "x", "0.4", "Eco_2019", "0.5")})
        File.WriteAllLines(Path.Combine(sAcc, "All files and methods mad 2019.txt"), {s_Row("Features", "", "", "", "", "F1"), s_Row("Method", "Articles", "x", "Baseline", "Dataset", "50"), s_Row("RF", "50", "x", "0.8", "Bio_2019", "0.5"), s_Row("SVM", "50", "x", "0.8", "Bio_2019", "0.4")})
        WoSandScopus.PythonScopusAiAccuracyFindTopByDataSetAndMethodFromFilesInFolderAndSubfolders(sAcc, False, True, New Search)
        Assert.Contains(s_Row("Bio", "50", "0.400000", "0.700000", "0.600000", "0.700000", "RF", "F1", "50"), File.ReadAllLines(Path.Combine(sAcc, "top features and trainset sizes accuracy.txt")))
        Assert.Contains(s_Row("Bio", "50", "0.800000", "0.500000", "0.400000", "0.400000", "SVM", "F1", "50"), File.ReadAllLines(Path.Combine(sAcc, "top features and trainset sizes mad.txt")))
        ' Eco has no MAD row, so its best MAD cells are empty.
        Assert.Contains(File.ReadAllLines(Path.Combine(sAcc, "top features and trainset sizes mad.txt")), Function(x) x.StartsWith(s_Row("Eco", "30", "0.000000", "", "") & vbTab))
    End Sub

End Class
