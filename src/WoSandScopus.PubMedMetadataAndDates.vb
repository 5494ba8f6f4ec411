' Gathers several bibliometric export routines. They produce yearly per-field article counts from
' Scopus API downloads, a query-by-field cross-tab, metadata and review dates scraped from saved
' article HTML pages, and PubMed tagged records converted to tab-delimited rows with a derived
' country list. Each public routine opens its own StreamWriter on the save path, writes a header
' row, writes one row per item and then closes the writer. Long loops put progress into the
' caption of the passed Search form and call Application.DoEvents so the window keeps repainting.
' The PubMed converter depends on PubMedPublicationHistory and s_CountriesOfAuthorAddresses. The
' HTML path runs from folder to file list to a per-file extractor, all sharing one writer.
Partial Module WoSandScopus
    ''' <summary>
    ''' Works one year at a time. It lists that year's files, registers every publication from all
    ''' of them into shared arrays, and then, for each file's field code, counts the registered
    ''' articles whose field-code text contains that code. Each article adds 1 to the whole count
    ''' and 1 divided by its iAuthorCount entry to the fractional count, so an entry of 4
    ''' contributes 1 and 0.250. One row is written per field per year.
    ''' </summary>
    Public Sub ScopusApiCountArticlesByFieldAndYear(ByRef sScopusApiFolder As String, iFirstYear As Integer, iLastYear As Integer, ByRef sSaveFile As String, frmSearch As Search)
        Dim sFiles() As String
        Dim iArticleCountByFieldFrac(400) As Double, iArticleCountByField(400) As Integer
        Dim f As Double
        Dim s As String
        ' StreamWriter on a path replaces any existing file, so each run starts a fresh table.
        Dim sw As New IO.StreamWriter(sSaveFile)
        Dim y As Integer, iFiles As Integer
        sw.WriteLine("Field" & vbTab & "Year" & vbTab & "Articles" & vbTab & "Articles(frac)")
        For y = iFirstYear To iLastYear
            ' The file list is filled by reference, with the year passed as both the first and
            ' last year of the range.
            Call ScopusApiGetListOfAllFiles(sScopusApiFolder, y, y, sFiles)
            frmSearch.Text = y
            Application.DoEvents()
            'Collect the DUIs of all articles for a given year into an array.
            iFiles = 1000000
            ' These arrays get iFiles + 1 slots and are allocated anew on each pass of the year
            ' loop, so entries from the previous year never leak into this one.
            Dim iPubID(iFiles) As Long 'Raw ID number from the file
            Dim iAuthorCount(iFiles) As Integer 'Special variable used to indicate whether authorless subjects should be counted
            Dim iFileNumber(iFiles) As Integer 'Tracks the file from which information about selected subjects was taken
            Dim iFieldCode(iFiles) As Integer 'Storage ID used by program
            Dim iArticles As Integer
            Dim sFieldCodes(iFiles) As String 'Field names
            ' Registered articles are read back from slot 1 through iArticles, so the count must
            ' start at zero for each year.
            iArticles = 0
            Dim iFile As Integer, iField As Integer
            For iFile = 0 To UBound(sFiles)
                ' Every file of the year appends into the same arrays. An article listed under
                ' several fields is therefore registered once, with all of its field codes
                ' gathered in sFieldCodes.
                Call ScopusApiGetAllPublicationIdsAndCountAndRegisterCode(sFiles(iFile), s_ScopusFileFieldCode(sFiles(iFile)), iPubID, iAuthorCount, sFieldCodes, iFileNumber, iFieldCode, iArticles, iFiles)
                frmSearch.Text = y & " " & s_ScopusFileFieldCode(sFiles(iFile)) & " " & iArticles
                Application.DoEvents()
            Next iFile
            'Count the articles field by field
            For iFile = 0 To UBound(sFiles)
                s = s_ScopusFileFieldCode(sFiles(iFile))
                ' Scans every registered article for each field. The work grows as files times
                ' articles, which is why progress only updates between files.
                For iField = 1 To iArticles
                    ' Matching is by substring containment, so an article carrying several codes
                    ' is counted once under each field whose code appears in its text.
                    If sFieldCodes(iField).IndexOf(s) >= 0 Then
                        iArticleCountByField(iFile) += 1
                        iArticleCountByFieldFrac(iFile) += 1.0# / iAuthorCount(iField) 'Changed to path-dependent analysis 3/2/19
                    End If
                Next iField
                ' Row layout follows the header: field code, year, whole count, fractional count
                ' to three decimals.
                sw.WriteLine(s & vbTab & y & vbTab & iArticleCountByField(iFile) & vbTab & Format(iArticleCountByFieldFrac(iFile), "0.000"))
                ' Counters are indexed by the file's position and are cleared right after output,
                ' so the same slot starts at zero for the next year.
                iArticleCountByField(iFile) = 0
                iArticleCountByFieldFrac(iFile) = 0.0#
            Next iFile
        Next y
        sw.Close()
    End Sub
    ''' <summary>
    ''' Writes a table with queries as rows (1 to iQueryCount) and fields as columns. Each field f
    ''' is stored at column f - iFieldMin of the count tables. The integer table is used whenever it
    ''' is not Nothing; otherwise the fractional table is used. Only fields flagged in bUseField get
    ''' a column.
    ''' </summary>
    Private Sub ScopusFieldQueryCrossTab(ByRef sQuery() As String, iQueryCount As Integer, iFieldMin As Integer, iFieldMax As Integer, ByRef bUseField() As Boolean, ByRef iArticleCountTotal(,) As Integer, ByRef fArticleCountTotal(,) As Double, ByRef bUsePercentages As Boolean, ByRef sSaveFile As String)
        'Simple but long.
        Dim iArticleTotal(iQueryCount) As Integer, fArticleTotal(iQueryCount) As Double
        Dim q As Integer, f As Integer
        ' For percentages, each row total is the sum over every field in the range, including
        ' fields whose columns are hidden. With counts 30 and 10 the cells read 75.00% and 25.00%,
        ' and hidden fields can make the visible cells sum below 100%.
        If bUsePercentages Then
            If iArticleCountTotal IsNot Nothing Then
                For q = 1 To iQueryCount
                    For f = iFieldMin To iFieldMax
                        iArticleTotal(q) += iArticleCountTotal(q, f - iFieldMin)
                    Next f
                    ' A zero total is replaced by 1, so an all-zero row prints 0.00% in every
                    ' column instead of dividing by zero.
                    If iArticleTotal(q) = 0 Then iArticleTotal(q) = 1
                Next q
            Else
                For q = 1 To iQueryCount
                    For f = iFieldMin To iFieldMax
                        fArticleTotal(q) += fArticleCountTotal(q, f - iFieldMin)
                    Next f
                    If fArticleTotal(q) = 0 Then fArticleTotal(q) = 1.0#
                Next q
            End If
        End If
        Dim sw As New IO.StreamWriter(sSaveFile)
        sw.Write("Query/Field")
        For f = iFieldMin To iFieldMax
            ' Column headers join the field number and its category name with an underscore.
            If bUseField(f - iFieldMin) Then sw.Write(vbTab & f & "_" & s_ScopusCategoryName(f))
        Next f
        sw.WriteLine()
        For q = 1 To iQueryCount
            ' Query text is taken from index 1 onward, matching the row loop; slot 0 is not
            ' written.
            sw.Write(sQuery(q))
            For f = iFieldMin To iFieldMax
                If bUseField(f - iFieldMin) Then
                    If iArticleCountTotal IsNot Nothing Then
                        If bUsePercentages Then
                            ' In VB, / on two Integers yields a Double, so the fraction is not
                            ' truncated before it is formatted as a percentage.
                            sw.Write(vbTab & Format(iArticleCountTotal(q, f - iFieldMin) / iArticleTotal(q), "0.00%")) '10/21/19 made more logically straightforward
                        Else
                            sw.Write(vbTab & iArticleCountTotal(q, f - iFieldMin))
                        End If
                    Else
                        If bUsePercentages Then
                            sw.Write(vbTab & Format(fArticleCountTotal(q, f - iFieldMin) / fArticleTotal(q), "0.00%"))
                        Else
                            sw.Write(vbTab & Format(fArticleCountTotal(q, f - iFieldMin), "0.000"))
                        End If
                    End If
                End If
            Next f
            sw.WriteLine()
        Next q
        sw.Close()
        ' Lets the form repaint after a table that may be wide.
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Returns the text inside the first parenthesised group of a query, with surrounding double
    ''' quotes removed. For TITLE("was born in") AND X the result is was born in. Nothing or
    ''' anything shorter than three characters gives "". If there is no "(", or no ")" after it, the
    ''' whole query comes back unchanged.
    ''' </summary>
    Public Function s_FirstPartOfScopusQuery(ByRef sFullQuery As String) As String
        'Typically used to identify a passive voice verb such as "was born in"
        'Returns just that part.
        Dim iStart, iEnd As Integer
        If sFullQuery Is Nothing OrElse sFullQuery.Length < 3 Then Return ""
        iStart = sFullQuery.IndexOf("(")
        If iStart < 0 Then Return sFullQuery
        ' The search for ")" starts at the opening bracket, so a ")" appearing earlier in the
        ' query is ignored.
        iEnd = sFullQuery.IndexOf(")", iStart)
        If iEnd < 0 Then Return sFullQuery
        ' Trim with a character argument strips quotes only at the two ends; quotes inside the
        ' phrase stay.
        Return sFullQuery.Substring(iStart + 1, iEnd - iStart - 1).Trim(""""c)
    End Function
    ''' <summary>
    ''' Writes one header row and then one row per HTML file found in the folder. The header column
    ''' order must stay in step with the WriteLine in ExtractDatesFromHtmlJsonFile.
    ''' </summary>
    Public Sub ExtractDatesFromHtmlJsonFolder(ByRef sFolder As String, ByRef sSaveFile As String, ByRef frmSearch As Search)
        Dim sFiles() As String
        Dim sw As New IO.StreamWriter(sSaveFile)
        sw.WriteLine("Filename" + vbTab + "Journal" + vbTab + "Type" + vbTab + "DocType" + vbTab + "Title" + vbTab + "Doi" + vbTab + "PmcId" +
                     vbTab + "PubMedId" + vbTab + "AvailableOnline" + vbTab + "Received" + vbTab + "Revised" + vbTab + "Accepted" +
                     vbTab + "Publication" + vbTab + "DatesFullInfo")
        sFiles = IO.Directory.GetFiles(sFolder, "*.htm")
        ' Both extension passes write to the same open writer, so all rows land under the single
        ' header.
        Call ExtractDatesFromHtmlJsonFiles(sFiles, sw, frmSearch)
        sFiles = IO.Directory.GetFiles(sFolder, "*.html")
        Call ExtractDatesFromHtmlJsonFiles(sFiles, sw, frmSearch)
        sw.Close()
    End Sub
    ''' <summary>
    ''' A Nothing list is ignored. Progress shows after every hundredth file, so iFile 99 displays
    ''' "100/N" where N is the file count.
    ''' </summary>
    Private Sub ExtractDatesFromHtmlJsonFiles(ByRef sHTMLFiles() As String, ByRef swOut As IO.StreamWriter, ByRef frmSearch As Search)
        If sHTMLFiles Is Nothing Then Exit Sub
        Dim iFile As Integer
        For iFile = 0 To UBound(sHTMLFiles)
            Call ExtractDatesFromHtmlJsonFile(sHTMLFiles(iFile), swOut)
            If iFile Mod 100 = 99 Then
                frmSearch.Text = (iFile + 1) & "/" & UBound(sHTMLFiles) + 1
                Application.DoEvents()
            End If
        Next iFile
    End Sub
    ''' <summary>
    ''' Reads the whole page into one string. Citation meta tags supply title, DOI, journal and
    ''' types, and the embedded "dates" JSON object supplies the date fields. A less structured
    ''' "fm-pubdate" block, if present, then overrides received, accepted and revised, and the
    ''' volume/issue span is a fallback for the publication date.
    ''' </summary>
    Private Sub ExtractDatesFromHtmlJsonFile(ByRef sHTMLFilename As String, ByRef swOut As IO.StreamWriter)
        Dim s As String
        s = s_ReadFile(sHTMLFilename)
        Dim sPubDatesFull, sPubTitle, sPubDOI, sPubJournal, sType, sDocType, sPMC, sPMID, sOnline, sReceived, sRevised, sAccepted, sPublication As String
        Dim sDatesJson, sDatesSimplified, sPubDatesSimplified As String
        ' The JSON slice ends at the first closing brace after "dates":{, and the date keys below
        ' are searched only within that slice.
        sDatesJson = s_TextInMiddle(s, """dates"":{", "}")
        If sDatesJson.IndexOf("""") > 0 Then sDatesJson = sDatesJson
        sPubTitle = s_TextInMiddle(s, "<meta name=""citation_title"" content=""", """ />")
        sPubDOI = s_TextInMiddle(s, "<meta name=""citation_doi"" content=""", """")
        sPMID = ""
        sPubJournal = s_TextInMiddle(s, "<meta name=""citation_journal_title"" content=""", """ />")
        sType = s_TextInMiddle(s, "<meta name=""citation_type"" content=""", """")
        sDocType = s_TextInMiddle(s, "<meta name=""citation_article_type"" content=""", """")
        sOnline = s_TextInMiddle(sDatesJson, """Available online"":""", """")
        sReceived = s_TextInMiddle(sDatesJson, """Received"":""", """")
        ' Revised is a JSON array, so its marker includes "[" and it ends at "]. With several
        ' revisions, everything between those markers stays in one field.
        sRevised = s_TextInMiddle(sDatesJson, """Revised"":[""", """]")
        sAccepted = s_TextInMiddle(sDatesJson, """Accepted"":""", """")
        sPublication = s_TextInMiddle(sDatesJson, """Publication date"":""", """")
        ' When this block exists, all three dates are replaced even if the JSON had them, and a
        ' label missing from the block leaves that date empty.
        If s.IndexOf("fm-pubdate") > 0 Then 'Sometimes dates are listed in the head section in a less structured way
            sPubDatesSimplified = s_TextInMiddle(s, "fm-pubdate", "<")
            ' Each date is the text after its label up to the next semicolon. In "Received X;
            ' Accepted Y", Accepted gives Y, which runs to the end because no semicolon follows.
            sReceived = s_FindReceivedDateInHtmlExtract(sPubDatesSimplified, "Received ", ";")
            sAccepted = s_FindReceivedDateInHtmlExtract(sPubDatesSimplified, "Accepted ", ";")
            sRevised = s_FindReceivedDateInHtmlExtract(sPubDatesSimplified, "Revised ", ";")
        End If
        ' Only used when the JSON gave no publication date. The span text has whitespace and then
        ' periods trimmed from both ends.
        If sPublication = "" Then sPublication = s_TextInMiddle(s, "<span class=""fm-vol-iss-date"">", "</span>").Trim.Trim("."c)
        sPMID = s_TextInMiddle(s, "citation_pmid"" content=""", """").Trim 'This seems to be the PubMed Identifier, same as found for links
        ' The PMC identifier is the path segment right after the articles/ prefix of the canonical
        ' link, ending at the next slash.
        sPMC = s_TextInMiddle(s, "<link rel=""canonical"" href=""https://www.ncbi.nlm.nih.gov/pmc/articles/", "/")
        ' The last column keeps the raw dates JSON, so values can be checked against what was
        ' parsed.
        swOut.WriteLine(sHTMLFilename & vbTab & sPubJournal & vbTab & sType & vbTab & sDocType & vbTab & sPubTitle & vbTab & sPubDOI & vbTab & sPMC & vbTab & sPMID & vbTab & sOnline & vbTab & sReceived & vbTab & sRevised & vbTab & sAccepted & vbTab & sPublication & vbTab & sDatesJson)
    End Sub
    ''' <summary>
    ''' Returns the text after sStartText up to sEndText, or to the end of the string when no end
    ''' marker follows. "" means the start text is absent. For "Received A; Revised B" with start
    ''' "Revised " and end ";", the result is B.
    ''' </summary>
    Private Function s_FindReceivedDateInHtmlExtract(ByRef sPubDateList As String, ByRef sStartText As String, ByRef sEndText As String) As String
        'Just moved this from ConvertPubMedPMCMetadataToTabDelimited.
        Dim iStart, iEnd As Integer
        iStart = sPubDateList.IndexOf(sStartText)
        If iStart < 0 Then Return ""
        iStart = iStart + sStartText.Length
        ' The search starts after the label, so an end marker inside the label or before it cannot
        ' cut the value short.
        iEnd = sPubDateList.IndexOf(sEndText, iStart)
        If iEnd > 0 Then
            Return sPubDateList.Substring(iStart, iEnd - iStart)
        Else
            Return sPubDateList.Substring(iStart)
        End If
    End Function
    ''' <summary>
    ''' Parses MEDLINE-style tagged text in which a blank line ends a record. A tag line has its tag
    ''' in the first four columns and "- " at index 4, with the value from index 6. A line without
    ''' that marker is a continuation and is filed under the previous tag. Finished records become
    ''' one tab-delimited row whose column order must match WritePmcTableHeader.
    ''' </summary>
    Public Sub ConvertPubMedMetadataToTabDelimited(ByRef sSourceFile As String, ByRef sTargetFile As String, ByRef frmSearch As Search)
        'This reads the older .nbib PubMed format which continues to be supported by the Entrez system
        'Different search function looks at .csv file download, which can include abstracts (but not the MeSH terms)
        'Significantly revised 4/17/24 to use fewer variables and include new PubMed triplet txt format
        Dim sr As New IO.StreamReader(sSourceFile)
        Dim sw As New IO.StreamWriter(sTargetFile)
        Dim s, pub_pmid, pub_doi, c As String, z As Boolean
        Dim pub_title, pub_journal, pub_pmc, pub_abstract, pub_authors, pub_firstauthor, pub_affiliations, pub_vernacularaffiliations, pub_language As String
        Dim pub_doctype, pub_otherdoctypes, pub_year, pub_volume, pub_issue, pub_pages, pub_issn, pub_authorid As String
        Dim pub_meshterms, pub_grants, pub_keywords As String
        Dim pub_accepteddate, pub_receiveddate, pub_revisedate, pub_pubmeddate As String
        Call WritePmcTableHeader(sw, "")
        Dim iArticles As Integer
        Dim sTag As String
        Dim aC() As String
        iArticles = 0
        ' ReadLine returns Nothing only at end of stream, which ends the loop; blank lines come
        ' back as "".
        s = sr.ReadLine
        Do Until s Is Nothing
            If s = "" Then
                ' A record is written only if it has a title, PMC ID or PMID, so stray blank lines
                ' produce no empty rows.
                If (pub_title <> "" Or pub_pmc <> "") Or pub_pmid <> "" Then 'Output when a complete record has been processed
                    sw.WriteLine(pub_pmc & vbTab & pub_title & vbTab & pub_journal & vbTab & pub_issn & vbTab & pub_volume & vbTab &
                                 pub_issue & vbTab & pub_pages & vbTab & pub_doctype & vbTab & pub_otherdoctypes & vbTab & pub_doi & vbTab & pub_year & vbTab &
                                 pub_abstract & vbTab & pub_language & vbTab & pub_meshterms & vbTab & pub_firstauthor & vbTab & pub_authors & vbTab &
                                 pub_authorid & vbTab & pub_grants & vbTab & pub_keywords & vbTab & pub_affiliations & vbTab & s_CountriesOfAuthorAddresses(pub_affiliations) & vbTab &
                                 pub_pmid & vbTab & pub_receiveddate & vbTab & pub_revisedate & vbTab & pub_accepteddate & vbTab & pub_pubmeddate)
                    iArticles += 1
                End If
                ' Fields are cleared on every blank line, whether or not a row was written, so
                ' repeated blank lines are harmless and nothing spills into the next record.
                pub_pmc = "" : pub_pmid = "" : pub_title = "" : pub_journal = "" : pub_issn = "" : pub_volume = "" : pub_issue = ""
                pub_pages = "" : pub_doctype = "" : pub_otherdoctypes = "" : pub_doi = "" : pub_year = "" : pub_abstract = "" : pub_language = ""
                pub_meshterms = "" : pub_firstauthor = "" : pub_authors = "" : pub_authorid = "" : pub_grants = "" : pub_keywords = ""
                pub_affiliations = "" : pub_vernacularaffiliations = ""
                pub_receiveddate = "" : pub_revisedate = "" : pub_accepteddate = "" : pub_pubmeddate = "" 'Was added reset of these values in May of 2023.  Minor impact on records with abstracts.
                ' iArticles counts written rows, so the caption updates once per hundred records,
                ' and also on blank lines before the first record while the count is still 0.
                If iArticles Mod 100 = 0 Then
                    frmSearch.Text = iArticles
                    Application.DoEvents()
                End If
            Else
                ' "PMID- V" and "AU  - V" both have "- " at index 4, giving tags PMID and AU. A
                ' wrapped line indented by six spaces fails the test, so sTag keeps its previous
                ' value and z becomes False.
                If s.IndexOf("- ") = 4 Then
                    sTag = s.Substring(0, s.IndexOf("-")).Trim
                    z = True
                Else
                    z = False 'New flag to indicate an affiliation address following a blank tag space
                End If
                ' Tag lines and continuation lines share the same six-character prefix width, so
                ' one cut fits both.
                s = s.Substring(6) 'Chop off the tag and its associated characters for now
                Select Case sTag
                    ' Multi-valued fields are joined with "|", and wrapped text such as title or
                    ' abstract is joined with a space.
                    Case "PMC" : c = "|" : pub_pmc = s_StartOrAppendString(pub_pmc, c, s) ' PubMed Central ID
                    Case "PMID" : c = "|" : pub_pmid = s_StartOrAppendString(pub_pmid, c, s) ' PubMed Publication-ID
                    Case "Is" : c = " " : pub_issn = s_StartOrAppendString(pub_issn, c, s) ' PubMed's ISSN fields
                    Case "VI" : c = " " : pub_volume = s_StartOrAppendString(pub_volume, c, s)
                    Case "DP" : c = " " : pub_year = s_StartOrAppendString(pub_year, c, s)
                    Case "TI" : c = " " : pub_title = s_StartOrAppendString(pub_title, c, s) ' Pub title
                    Case "PG" : c = " " : pub_pages = s_StartOrAppendString(pub_pages, c, s)
                    Case "AB" : c = " " : pub_abstract = s_StartOrAppendString(pub_abstract, c, s) ' + abstract
                    Case "FAU"
                        ' Keeps the second space-separated token. For a value "A, B C" that is
                        ' "B", and a single-token value is kept whole.
                        aC = s.Split(" "c) : If UBound(aC) > 0 Then s = aC(1) 'Use the short version, chopping off the first name and/or middle initial
                        c = "|" : pub_authors = s_StartOrAppendString(pub_authors, c, s) ' Pub authors
                    ' Each AU line is appended, so this field holds every short-form author name
                    ' joined by "|".
                    Case "AU" : c = "|" : pub_firstauthor = s_StartOrAppendString(pub_firstauthor, c, s) ' Pub first author
                    Case "AD" 'Sometimes the vernacular language affiliation follows the English version without a second line tag
                        ' An AD continuation line is joined with a space, so a vernacular address
                        ' stays in the same "|" element as its English form for the country
                        ' lookup.
                        If z Then c = "|" Else c = " "
                        pub_affiliations = s_StartOrAppendString(pub_affiliations, c, s) ' Affiliations
                    Case "PT" 'Allow for multiple publication types
                        ' In a one-line If, both statements after Else belong to the Else branch.
                        ' The first PT fills pub_doctype and every later one goes to
                        ' pub_otherdoctypes.
                        If pub_doctype = "" Then pub_doctype = s Else c = "|" : pub_otherdoctypes = s_StartOrAppendString(pub_otherdoctypes, c, s)
                    Case "JT" : c = "|" : pub_journal = s_StartOrAppendString(pub_journal, c, s) ' Pub journal
                    ' SO only fills an empty DOI, taking the rest of the line after "doi:" with
                    ' that prefix removed. AID overwrites unconditionally, so an AID "[doi]" value
                    ' wins whenever it appears.
                    Case "SO" : If pub_doi = "" Then If s.IndexOf("doi:") >= 0 Then pub_doi = s.Substring(s.IndexOf("doi:")).Replace("doi:", "")
                    Case "AUID" : c = "|" : pub_authorid = s_StartOrAppendString(pub_authorid, c, s) 'Author identifier
                    Case "AID" : If s.IndexOf("[doi]") >= 0 Then pub_doi = s.Replace("[doi]", "").Trim ' Document Object Indicator
                    Case "PHST" 'Pub history
                        ' Each PHST line sets at most one of the four dates, according to its
                        ' bracketed status.
                        Call PubMedPublicationHistory(s, pub_receiveddate, pub_revisedate, pub_accepteddate, pub_pubmeddate)
                End Select
            End If
            s = sr.ReadLine
        Loop
        ' Covers a file that does not end with a blank line. If it does end with one, the fields
        ' were just cleared and nothing is written twice.
        If (pub_title <> "" Or pub_pmc <> "") Or pub_pmid <> "" Then 'Output final record
            sw.WriteLine(pub_pmc & vbTab & pub_title & vbTab & pub_journal & vbTab & pub_issn & vbTab & pub_volume & vbTab &
                                 pub_issue & vbTab & pub_pages & vbTab & pub_doctype & vbTab & pub_otherdoctypes & vbTab & pub_doi & vbTab & pub_year & vbTab &
                                 pub_abstract & vbTab & pub_language & vbTab & pub_meshterms & vbTab & pub_firstauthor & vbTab & pub_authors & vbTab &
                                 pub_authorid & vbTab & pub_grants & vbTab & pub_keywords & vbTab & pub_affiliations & vbTab & s_CountriesOfAuthorAddresses(pub_affiliations) & vbTab &
                                 pub_pmid & vbTab & pub_receiveddate & vbTab & pub_revisedate & vbTab & pub_accepteddate & vbTab & pub_pubmeddate)
        End If
        sr.Close()
        sw.Close()
    End Sub
    ''' <summary>
    ''' A history value holds a date first, then other space-separated parts and a bracketed status.
    ''' The first token is stored in the argument that matches the status, and the other arguments
    ''' are left unchanged.
    ''' </summary>
    Private Sub PubMedPublicationHistory(ByRef sLine As String, ByRef sDateReceived As String, ByRef sDateRevised As String, ByRef sDateAccepted As String, ByRef sDatePubMed As String)
        Dim aC() As String
        ' Trim before Split keeps aC(0) from being an empty string when the value has leading
        ' spaces.
        aC = sLine.Trim.Split(" "c)
        If sLine.IndexOf("[received]") > 0 Then sDateReceived = aC(0)
        If sLine.IndexOf("[revised]") > 0 Then sDateRevised = aC(0)
        If sLine.IndexOf("[accepted]") > 0 Then sDateAccepted = aC(0)
        If sLine.IndexOf("[pubmed]") > 0 Then sDatePubMed = aC(0)
    End Sub
    ''' <summary>
    ''' Turns a "|"-separated affiliation list into a "|"-separated list of countries, one entry per
    ''' address element, with duplicates kept. The trailing part of each address is cleaned of
    ''' postal codes and email, then matched against an ordered chain in which the first match wins.
    ''' Text that matches nothing is kept as it stands.
    ''' </summary>
    Public Function s_CountriesOfAuthorAddresses(ByRef sAddressList As String) As String
        'Tests each terminating address element.
        If sAddressList = "" Then Return ""
        Dim aA() As String
        Dim aC() As String
        Dim sAddress, s2, sCountry As String
        Dim sCountries As String
        Dim iSpace, iSemi As Integer
        aA = sAddressList.Split("|"c)
        For I = 0 To UBound(aA)
            sAddress = s_TextAtEnd(aA(I), ",").Trim
            iSpace = sAddress.IndexOf(" ")
            ' A postal code is dropped only when the element starts with a digit. For "12345
            ' Germany" the part after the first space, "Germany", remains.
            If iSpace > 0 Then 'Most addresses end with a zip code (country), sometimes an email address
                s2 = sAddress.Substring(0, 1)
                If s2 >= "0" And s2 <= "9" Then sAddress = sAddress.Substring(iSpace).Trim
            End If
            iSemi = sAddress.IndexOf(";") 'If address ends in an email, remove it and test the prior address
            ' For "Italy; x@y" the first part is kept. For "x@y; Spain" the second part is kept.
            ' If both parts contain "@", or both are one character or less, the element becomes
            ' "".
            If iSemi > 0 Then
                aC = sAddress.Split(";"c)
                If aC(0).IndexOf("@") < 0 AndAlso aC(0).Length > 1 Then
                    sAddress = aC(0)
                ElseIf aC(1).IndexOf("@") < 0 AndAlso aC(1).Length > 1 Then
                    sAddress = aC(1)
                Else
                    sAddress = ""
                End If
            End If
            ' A single Replace pass, so each run of four spaces becomes two, not one.
            If sAddress.IndexOf("  ") >= 0 Then sAddress = sAddress.Replace("  ", " ")
            ' The longer China phrasings are tested before the bare "China" test, and the exact
            ' "Republic of China" and "ROC" tests map to Taiwan before "China" can claim them.
            If sAddress.IndexOf("People's Republic of China") >= 0 Then
                sAddress = "China"
            ElseIf sAddress.IndexOf("People's Republic of China") >= 0 Then
                sAddress = "China"
            ElseIf sAddress.IndexOf("Peoples Republic of China") >= 0 Then
                sAddress = "China"
            ElseIf sAddress.IndexOf("P.R. China") >= 0 Then
                sAddress = "China"
            ElseIf sAddress.IndexOf("PR China") >= 0 Then
                sAddress = "China"
            ElseIf sAddress = "Republic of China" Then
                sAddress = "Taiwan"
            ElseIf sAddress = "ROC" Then
                sAddress = "Taiwan"
            ElseIf sAddress.IndexOf("China") >= 0 Then
                sAddress = "China"
            ElseIf sAddress = "United States" Then
                sAddress = "USA"
            ElseIf sAddress.IndexOf("United States of America") >= 0 Then
                sAddress = "USA"
            ElseIf b_AddressIsUsStateCode(sAddress) Then
                sAddress = "USA"
            ElseIf b_AddressMentionsUsState(sAddress) Then
                sAddress = "USA"
            ElseIf sAddress.IndexOf("U.S.A") >= 0 Then
                sAddress = "USA"
            ElseIf sAddress.IndexOf("USA") >= 0 Then
                sAddress = "USA"
            ElseIf sAddress.IndexOf("Australia") >= 0 Then
                sAddress = "Australia"
            ElseIf sAddress.IndexOf("Austria") >= 0 Then
                sAddress = "Austria"
            ElseIf sAddress.IndexOf("Bangladesh") >= 0 Then
                sAddress = "Bangladesh"
            ElseIf sAddress.IndexOf("Belgium") >= 0 Then
                sAddress = "Belgium"
            ElseIf sAddress.IndexOf("Brazil") >= 0 Then
                sAddress = "Brazil"
            ElseIf sAddress.IndexOf("Canada") >= 0 Then
                sAddress = "Canada"
            ElseIf sAddress.IndexOf("Egypt") >= 0 Then
                sAddress = "Egypt"
            ElseIf sAddress.IndexOf("Ethiopia") >= 0 Then
                sAddress = "Ethiopia"
            ElseIf sAddress.IndexOf("France") >= 0 Then
                sAddress = "France"
            ElseIf sAddress.IndexOf("Germany") >= 0 Then
                sAddress = "Germany"
            ElseIf sAddress.IndexOf("Deutschland") >= 0 Then
                sAddress = "Germany"
            ElseIf sAddress.IndexOf("Greece") >= 0 Then
                sAddress = "Greece"
            ElseIf sAddress.IndexOf("Hong Kong") >= 0 Then
                sAddress = "Hong Kong"
            ElseIf sAddress.IndexOf("Indonesia") >= 0 Then
                sAddress = "Indonesia"
            ElseIf sAddress.IndexOf("Israel") >= 0 Then
                sAddress = "Israel"
            ElseIf sAddress.IndexOf("Italy") >= 0 Then
                sAddress = "Italy"
            ElseIf sAddress.IndexOf("Iran") >= 0 Then
                sAddress = "Iran"
            ElseIf sAddress.IndexOf("Japan") >= 0 Then
                sAddress = "Japan"
            Else
                ' This If is separate from the chain that follows. "Mexico" matches none of the
                ' later tests and has no space, so it survives to the append.
                If sAddress.IndexOf("Mexico") >= 0 Then sAddress = "Mexico"
                If sAddress.IndexOf("Netherlands") >= 0 Then
                    sAddress = "The Netherlands"
                ElseIf sAddress.IndexOf("Nigeria") >= 0 Then
                    sAddress = "Nigeria"
                ElseIf sAddress.IndexOf("Norway") >= 0 Then
                    sAddress = "Norway"
                ElseIf sAddress.IndexOf("Russia") >= 0 Then
                    sAddress = "Russia"
                ElseIf sAddress.IndexOf("Poland") >= 0 Then
                    sAddress = "Poland"
                ElseIf sAddress.IndexOf("South Korea") >= 0 Then
                    sAddress = "South Korea"
                ElseIf sAddress.IndexOf("S Korea") >= 0 Then
                    sAddress = "South Korea"
                ElseIf sAddress.IndexOf("España") >= 0 Then
                    sAddress = "Spain"
                ElseIf sAddress.IndexOf("Spain") >= 0 Then
                    sAddress = "Spain"
                ElseIf sAddress.IndexOf("Sweden") >= 0 Then
                    sAddress = "Sweden"
                ElseIf sAddress.IndexOf("Switzerland") >= 0 Then
                    sAddress = "Switzerland"
                ElseIf sAddress.IndexOf("Saudi Arabia") >= 0 Then
                    sAddress = "Saudi Arabia"
                ElseIf sAddress.IndexOf("Turkey") >= 0 Then
                    sAddress = "Turkey"
                ElseIf sAddress.IndexOf("Scotland") >= 0 Then
                    sAddress = "United Kingdom"
                ElseIf sAddress.IndexOf("Wales") >= 0 Then
                    sAddress = "United Kingdom"
                ElseIf sAddress.IndexOf("Northern Ireland") >= 0 Then
                    sAddress = "United Kingdom"
                ElseIf sAddress = "England" Then
                    sAddress = "United Kingdom"
                ElseIf sAddress = "UK" Then
                    sAddress = "United Kingdom"
                ElseIf sAddress = "U.K." Then
                    sAddress = "United Kingdom"
                ElseIf sAddress = "U.K" Then
                    sAddress = "United Kingdom"
                ElseIf sAddress.IndexOf("United Kingdom") >= 0 AndAlso sAddress.IndexOf("United Kingdom") >= sAddress.Length - 14 Then
                    sAddress = "United Kingdom"
                ElseIf sAddress.IndexOf("India ") >= 0 Then
                    sAddress = "India"
                ElseIf sAddress.IndexOf("India") >= 0 AndAlso sAddress.IndexOf("India") >= sAddress.Length - 6 Then
                    sAddress = "India"
                Else
                    ' Last resort for "City XX" forms. "Boston MA" has length 9 and its first
                    ' space at 6 = 9 - 3, so "MA" is tested as a state code. "New York NY" fails
                    ' because its first space is at 3.
                    If sAddress.Length > 4 AndAlso sAddress.IndexOf(" ") = sAddress.Length - 3 Then
                        sCountry = sAddress.Substring(sAddress.Length - 2)
                        If sCountry = sCountry.ToUpper Then
                            If b_AddressIsUsStateCode(sCountry) Then
                                sAddress = "USA"
                                ' Jumps to the append with the normalized name, skipping the
                                ' remaining fallback branches.
                                GoTo NextItem
                            ElseIf sCountry = "UK" Then
                                sAddress = "United Kingdom"
                                GoTo NextItem
                            End If
                        End If
                    End If
                End If
            End If
' Leading and trailing periods are trimmed before appending.
NextItem:   If sAddress.Length > 1 Then 'Exclude 1 letter unknowns and "-"
                sCountries = s_StartOrAppendString(sCountries, "|", sAddress.Trim("."c))
            End If
        Next I
        ' If no element is appended, sCountries is never assigned and Nothing is returned; the &
        ' concatenation in the caller writes that as an empty column.
        Return sCountries
    End Function
End Module
