' Builds the HTML and tab-separated reports for search results: style and page fragments, count
' tables ordered by count, URL lists grouped by site, and domain-by-file matrices. Most reports
' share one pattern. They fill a 1-based index array with 1..n, have Sort reorder that index by a
' parallel key array, then walk the index from its last position to its first, so the data arrays
' themselves never move. URLs are reduced to a domain, site, STLD or TLD key through
' modSiteNameExtractionAndSiteADMs and counted in trie arrays (string list, less and more
' pointers, counts) that are grown together. Callers pass in the page start and end HTML, so any
' table or list opened here must be closed by the matching end text. The query helpers cut a base
' query out of a full search string and remove or add site: restrictions.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports System.IO


Partial Module ResultsFilesProcessing

    ' -----------------File handling and utilities-----------------

    Private Function s_CssStyle() As String
        ' Returns a fixed CSS block inside a style element, with the rules wrapped in HTML comment
        ' markers; s_URLListPageHeader inlines it into the page head, so changes here restyle
        ' those pages.
        s_CssStyle = "<style type=""text/css""> " & vbNewLine & _
"<!--" & vbNewLine & _
"body {" & vbNewLine & _
"	color: #444;" & vbNewLine & _
"	font-size: 76%;" & vbNewLine & _
"	font-family: 'Lucida Grande', Verdana, Arial, Sans-Serif;" & vbNewLine & _
"	line-height: 1.5em;" & vbNewLine & _
"	letter-spacing: .35pt;" & vbNewLine & _
"}" & vbNewLine & _
".ExecutiveSummary {" & vbNewLine & _
"	background-color: #FFFF66;" & vbNewLine & _
"	border-top-width: 1px;" & vbNewLine & _
"	border-right-width: 1px;" & vbNewLine & _
"	border-bottom-width: 1px;" & vbNewLine & _
"	border-left-width: 1px;" & vbNewLine & _
"	border-top-style: solid;" & vbNewLine & _
"	border-right-style: solid;" & vbNewLine & _
"	border-bottom-style: solid;" & vbNewLine & _
"	border-left-style: solid;" & vbNewLine & _
"}" & vbNewLine & _
"p {" & vbNewLine & _
"	margin: 0 0 14px 0;" & vbNewLine & _
"	font-size: 1.0em;" & vbNewLine & _
"}" & vbNewLine & _
"h1, h2, h3, h4  {" & vbNewLine & _
"	background-color: #fff;" & vbNewLine & _
"	font-family: 'Century Gothic', Helvetica, Arial, sans-serif;" & vbNewLine & _
"	margin: 14px 0 10px 0;" & vbNewLine & _
"	padding: 0;" & vbNewLine & _
"}" & vbNewLine & _
"h1 {" & vbNewLine & _
"	color: #999;" & vbNewLine & _
"	font-size: 1.8em;" & vbNewLine & _
"	font-weight: bold;" & vbNewLine & _
"	padding-top: 10px;" & vbNewLine & _
"}" & vbNewLine & _
"h2 {" & vbNewLine & _
"	color: #888;" & vbNewLine & _
"	font-size: 1.2em;" & vbNewLine & _
"	font-weight: bold;" & vbNewLine & _
"	border-bottom: 1px dashed #ccc;" & vbNewLine & _
"	padding-bottom: 5px;" & vbNewLine & _
"	border-top: 1px dashed #ccc;" & vbNewLine & _
"	padding-top: 5px;" & vbNewLine & _
"	margin-top: 20px;" & vbNewLine & _
"	padding-left: 5px;" & vbNewLine & _
"}" & vbNewLine & _
"h3 {" & vbNewLine & _
"	color: #6699CC;" & vbNewLine & _
"	font-size: 1.4em;" & vbNewLine & _
"	font-weight: bold;" & vbNewLine & _
"}" & vbNewLine & _
"h4 {" & vbNewLine & _
"	color: #ccc;" & vbNewLine & _
"	background-color: transparent;" & vbNewLine & _
"	font-family: 'Century Gothic', Helvetica, Arial, sans-serif;" & vbNewLine & _
"	font-size: 1.8em;" & vbNewLine & _
"	font-weight: bold;" & vbNewLine & _
"	margin: 0 0 14px 0;" & vbNewLine & _
"	padding: 0;" & vbNewLine & _
"}" & vbNewLine & _
"a, a:link {" & vbNewLine & _
"	text-decoration: none;" & vbNewLine & _
"	color: #E27B14;" & vbNewLine & _
"}" & vbNewLine & _
"a:active, a:hover {" & vbNewLine & _
"	color: #666;" & vbNewLine & _
"	text-decoration: none;" & vbNewLine & _
"}" & vbNewLine & _
"-->" & vbNewLine & _
"</style>" & vbNewLine
    End Function

    ''' <summary>
    ''' Starts with a closing table tag, so the page must already have an open table; then adds the
    ''' definitions of the URL, Domain, Site, STLD and TLD terms, the shared disclaimer and the
    ''' closing body and html tags, so it must be the last text written to a page.
    ''' </summary>
    Private Function s_SummaryDataTableFooter() As String
        s_SummaryDataTableFooter = "</table><p>Definitions of terms. Note that the <strong>bold</strong> column is the most reliable.<p>" & _
"<ul>" & vbNewLine & _
"<li>URLs - the number of URLs returned by the search engine (NOT the estimated number of URLs it reports)</li>" & vbNewLine & _
"<li>Domains - the domain names of the URLs matching the query</li>" & vbNewLine & _
"<li>Sites - the distinguishing end of the domain names of the URLs matching the query (e.g., microsoft.com, ox.ac.uk, w3.org, yahoo.co.uk - it is always the SLD plus one extra section on the left)</li>" & vbNewLine & _
"<li>STLD - the second level domain (when existing, otherwise the top level domain) of the URLs matching the query (e.g., .com, .ac.uk, .edu, .co.nz)</li>" & vbNewLine & _
"<li>TLD - the top level domain of the URLs matching the query (e.g., .com, .uk, .edu, .nz)</li>" & vbNewLine & _
"</ul>" & vbNewLine & _
sgBingBottomPageDisclaimer & _
"</body>" & vbNewLine & _
"</html>"

    End Function

    ''' <summary>
    ''' Builds a page head from the shared start text up to the title line and marks the page
    ''' noindex for robots. It puts sCoreQuery into both the title and the h1 and ends with an open
    ''' ordered list, so the caller must write the list items and close the ol, body and html
    ''' itself.
    ''' </summary>
    Private Function s_URLListPageHeader(ByRef sCoreQuery As String) As String
        s_URLListPageHeader = sgStandardHTMLStartUpToTitleLine & _
"   <meta name=""robots"" content=""noindex"">" & vbNewLine & _
"   <title>URLs of pages matching the base query: " & sCoreQuery & "</title>" & vbNewLine & _
s_CssStyle() & _
"</head><body>" & vbNewLine & _
"<p><a href=""index.html"">Home page</a></p>" & vbNewLine & _
"<h1>URLs of pages matching the base query: " & sCoreQuery & "</h1><ol>"

    End Function

    ''' <summary>
    ''' Sorts an index over positions 1..iArraySize by the counts, then writes one
    ''' "item&lt;tab&gt;count" line per entry from the last sorted position to the first; element 0
    ''' of each array is never read. Nothing is written unless the file name check in
    ''' modBasicFileOperations returns True.
    ''' </summary>
    Sub PrintArrayAndCounts(ByVal sArray() As String, ByVal iArrayCount() As Integer, ByVal iArraySize As Integer, _
    ByVal sOutputFileName As String, ByVal sHeaderLine As String, ByRef ofdOpenFile As OpenFileDialog)

        ' Prints the contents of an array and an associated array of counts, ordered by the count

        Dim i As Integer
        ' iSortPointer(i) names a position in both sArray and iArrayCount; only the pointers are
        ' reordered, so the two data arrays stay aligned.
        Dim iSortPointer() As Integer

        ReDim iSortPointer(iArraySize)

        For i = 1 To iArraySize
            iSortPointer(i) = i
        Next i

        Sort.QuickSortNumbersViaIndex(iArrayCount, iSortPointer, 1, iArraySize)

        If modBasicFileOperations.b_SetFilenameIfValidOrChooseAlternative(sOutputFileName, "Please select a file", ofdOpenFile) Then
            Dim swExcludedDomainsFile As System.IO.StreamWriter
            ' False overwrites any existing file rather than appending to it.
            swExcludedDomainsFile = New System.IO.StreamWriter(sOutputFileName, False)
            ' An empty header line means no header is written, so the file then starts directly
            ' with data.
            If sHeaderLine <> "" Then swExcludedDomainsFile.WriteLine(sHeaderLine)

            ' Reading the sorted index backwards reverses the order the sort produced; e.g. sorted
            ' pointers (3, 1, 2) print entries 2, 1, 3 in that order.
            For i = iArraySize To 1 Step -1
                ' An empty format string gives the count in its general number form, e.g. 42
                ' becomes "42".
                swExcludedDomainsFile.WriteLine(sArray(iSortPointer(i)) & vbTab & Format(iArrayCount(iSortPointer(i)), ""))
            Next i

            swExcludedDomainsFile.Close()
        End If


    End Sub

    ''' <summary>
    ''' Groups URLs by the site s_SiteofURL gives them and lists each site's URLs in URL order as li
    ''' elements between the caller's start and end HTML. Arrays are 1-based up to iURLCount, and
    ''' sTitle and sSnippet are only read when their flags are set.
    ''' </summary>
    Sub ReportURLListInWebPage(ByRef sURL() As String, ByRef sTitle() As String, ByRef sSnippet() As String, ByVal iURLCount As Integer, ByVal sOutputFileName As String, ByRef sHTMLStart As String, ByRef sHTMLEnd As String, ByVal bIncludePageTitles As Boolean, ByVal bIncludeSnippets As Boolean)

        ' Alphabetises the URL list based on site name and prints to a web page
        Dim sSiteList() As String
        ' Scratch arrays reused for each site group, always filled from position 1 and sized for
        ' the worst case of every URL sharing one site.
        Dim sURLList() As String
        Dim sTitleList() As String
        Dim sSnippetList() As String
        ' Per-group index into sURLList, sorted by URL text.
        Dim iOutputURLCount() As Integer
        ' Index over all URLs, sorted by site name.
        Dim iSortPointer() As Integer

        Dim i, j, k As Integer
        Dim sHREF As String
        Dim swWebPage As System.IO.StreamWriter

        ' Entry i holds the site of sURL(i), so the site sort and the URL, title and snippet
        ' arrays share the same original positions.
        ReDim sSiteList(iURLCount)
        ReDim sURLList(iURLCount)
        If bIncludePageTitles Then
            ReDim sTitleList(iURLCount)
        End If
        If bIncludeSnippets Then
            ReDim sSnippetList(iURLCount)
        End If

        ReDim iOutputURLCount(iURLCount)
        ReDim iSortPointer(iURLCount)


        For i = 1 To iURLCount
            iSortPointer(i) = i
            sSiteList(i) = s_SiteofURL(sURL(i))
        Next i

        ' After this, iSortPointer(1..iURLCount) lists original positions with equal sites
        ' adjacent, which the run scan below depends on.
        Sort.QuickSortStringsViaIndex(sSiteList, iSortPointer, 1, iURLCount)

        ' Works through all the distinct sites and writes out in page form the sites and their ULRs ordered by the full URLs

        swWebPage = New System.IO.StreamWriter(sOutputFileName, False, System.Text.Encoding.UTF8)
        ' The output file is opened as UTF-8 and overwritten; sHTMLStart is written unchanged.
        swWebPage.WriteLine(sHTMLStart)

        ' j marks the first sorted position of the current site run and k its candidate last
        ' position; a run ends when k is the final position or the next sorted URL has a different
        ' site. E.g. sorted sites (a, a, b): at k=2 the next site b differs, so positions 1..2
        ' form a run and j becomes 3; at k=3 the end is reached and position 3 forms its own run.
        j = 1
        For k = 1 To iURLCount
            Dim bDifferentSubsequentSite As Boolean
            If k = iURLCount Then
                bDifferentSubsequentSite = True
            Else
                ' Comparing with the run's first site rather than k's own gives the same answer,
                ' because equal sites are adjacent after the sort.
                If sSiteList(iSortPointer(k + 1)) <> sSiteList(iSortPointer(j)) Then
                    bDifferentSubsequentSite = True
                Else
                    bDifferentSubsequentSite = False
                End If
            End If

            If bDifferentSubsequentSite Then
                ' We have a full set of one site's URLs finished, so order them
                For i = 1 To (k - j + 1)
                    sURLList(i) = sURL(iSortPointer(i + j - 1))
                    If bIncludePageTitles = True Then
                        sTitleList(i) = sTitle(iSortPointer(i + j - 1))
                    End If
                    If bIncludeSnippets = True Then
                        sSnippetList(i) = sSnippet(iSortPointer(i + j - 1))
                    End If
                    iOutputURLCount(i) = i
                Next i

                ' Sorts only the first k-j+1 entries, so values left further along from an
                ' earlier, larger group fall outside the range and are ignored.
                Sort.QuickSortStringsViaIndex(sURLList, iOutputURLCount, 1, (k - j + 1))

                For i = 1 To (k - j + 1)
                    If sURLList(iOutputURLCount(i)).IndexOf("http://") >= 0 OrElse sURLList(iOutputURLCount(i)).IndexOf("https://") >= 0 Then
                        sHREF = sURLList(iOutputURLCount(i))
                    Else
                        sHREF = "http://" & sURLList(iOutputURLCount(i))
                    End If
                    swWebPage.Write("<li><a href=""" & sHREF & """>" & sURLList(iOutputURLCount(i)) & "</a>")

                    If bIncludePageTitles = True Then
                        ' Titles and snippets pass through s_CleanTextToGoInHTMLQuotes before
                        ' being written; the title is set in bold and the snippet follows after a
                        ' dash.
                        swWebPage.Write(" <b>" & s_CleanTextToGoInHTMLQuotes(sTitleList(iOutputURLCount(i))) & "</b>")
                    End If
                    If bIncludeSnippets = True Then
                        swWebPage.Write(" - " & s_CleanTextToGoInHTMLQuotes(sSnippetList(iOutputURLCount(i))))
                    End If
                    swWebPage.WriteLine("</li>")
                Next i
                ' The next run starts right after the one just written.
                j = k + 1
            End If
        Next k

        ' The caller's end HTML is written once after all groups; with iURLCount 0 the page holds
        ' only the start and end text.
        swWebPage.WriteLine(sHTMLEnd)
        swWebPage.Close()

    End Sub

    ''' <summary>
    ''' Works like PrintArrayAndCounts, but writes HTML table rows between the caller's start text,
    ''' header row and end text, optionally adding each count's share of the total. The file is
    ''' always overwritten and no file-name check is made.
    ''' </summary>
    Sub ReportArrayAndCountsInWebPage(ByVal sArray() As String, ByVal iArrayCount() As Integer, ByVal iArraySize As Integer, ByVal sOutputFileName As String, ByRef sTableHeaderRow As String, ByRef sHTMLStart As String, ByRef sHTMLEnd As String, Optional ByVal bReportPercentages As Boolean = True)

        ' Prints the contents of an array and an associated array of counts, ordered by the count

        Dim i As Integer
        Dim iSortPointer() As Integer
        ' Sum of all counts, taken before sorting and used as the denominator for the percentages.
        Dim iTotal As Integer
        Dim swWebPage As System.IO.StreamWriter


        ReDim iSortPointer(iArraySize)
        For i = 1 To iArraySize
            iSortPointer(i) = i
            iTotal = iTotal + iArrayCount(i)
        Next i

        ' Order the arrays according to the counts
        Sort.QuickSortNumbersViaIndex(iArrayCount, iSortPointer, 1, iArraySize)

        ' No encoding argument is given here, unlike the URL list page, so the StreamWriter
        ' default encoding applies.
        swWebPage = New System.IO.StreamWriter(sOutputFileName, False)
        swWebPage.WriteLine(sHTMLStart)
        swWebPage.WriteLine(sTableHeaderRow)

        ' Print out the ordered arrays

        If bReportPercentages Then
            ' A zero total would divide by zero, so each row then shows "-" in place of a
            ' percentage; the third cell is kept so that every row has the same number of cells.
            If iTotal > 0 Then
                For i = iArraySize To 1 Step -1
                    ' "#0.0%" scales the fraction by 100 and keeps one decimal; e.g. a count of 3
                    ' out of a total of 40 gives 0.075, written as "7.5%".
                    swWebPage.WriteLine("<tr><td>" & sArray(iSortPointer(i)) & "</td><td>" & Format(iArrayCount(iSortPointer(i)), "") & "</td><td>" & Format(iArrayCount(iSortPointer(i)) / iTotal, "#0.0%") & "</td></tr>")
                Next i
            Else
                For i = iArraySize To 1 Step -1
                    swWebPage.WriteLine("<tr><td>" & sArray(iSortPointer(i)) & "</td><td>" & Format(iArrayCount(iSortPointer(i)), "") & "</td><td>" & "-" & "</td></tr>")
                Next i
            End If
        Else
            ' Without percentages each row has only two cells, so sTableHeaderRow must have
            ' matching columns.
            For i = iArraySize To 1 Step -1
                swWebPage.WriteLine("<tr><td>" & sArray(iSortPointer(i)) & "</td><td>" & Format(iArrayCount(iSortPointer(i)), "") & "</td></tr>")
            Next i
        End If
        swWebPage.WriteLine(sHTMLEnd)
        swWebPage.Close()

    End Sub

    ''' <summary>
    ''' Reduces each URL to a key chosen by iADMConversionType (1 domain, 2 site, 3 STLD, 4 TLD, any
    ''' other value the URL itself) and counts the keys in the trie arrays. The arrays are all
    ''' ByRef, so the caller keeps them between series, and iMaxDomains 0 means they are not yet
    ''' allocated.
    ''' </summary>
    Sub ConvertURLListToADMTrieAndCountURLs(ByRef iADMConversionType As Integer, ByRef sURLList() As String, ByRef iURLCount As Integer, ByRef sDomainList() As String, ByRef iDomainLessPtr() As Integer, ByRef iDomainMorePtr() As Integer, ByRef iDomainURLCount() As Integer, ByRef iDomainCount As Integer, ByRef iMaxDomains As Integer)

        Dim i As Integer
        Dim sDomain As String

        ' On the first call the capacity equals the number of URLs, the most distinct keys one
        ' series can add.
        If iMaxDomains = 0 Then           ' Initialising the array
            iMaxDomains = iURLCount
            ReDim sDomainList(iMaxDomains)
            ReDim iDomainLessPtr(iMaxDomains)
            ReDim iDomainMorePtr(iMaxDomains)
            ReDim iDomainURLCount(iMaxDomains)
        Else                            ' Reinitialising for a new series
            ' Later calls zero the previous series' counts before the entry count is reset, so
            ' stale counts are not carried into the new series.
            For i = 1 To iDomainCount
                iDomainURLCount(i) = 0
            Next i
        End If

        iDomainCount = 0                ' Sets the total count back to zero

        ' Placing each URL, one by one, in turn into the base trie

        For i = 1 To iURLCount
            ' Capacity is checked before every insertion and doubled when full, keeping all four
            ' arrays the same length, and Preserve keeps the existing entries; e.g. a capacity of
            ' 50 holding 50 entries grows to 100 before the 51st URL is placed.
            If iDomainCount = iMaxDomains Then
                iMaxDomains = iMaxDomains * 2
                ReDim Preserve sDomainList(iMaxDomains)
                ReDim Preserve iDomainLessPtr(iMaxDomains)
                ReDim Preserve iDomainMorePtr(iMaxDomains)
                ReDim Preserve iDomainURLCount(iMaxDomains)
            End If

            ' This mapping from type number to key is the same one s_UrlADM uses.
            Select Case iADMConversionType
                Case 1 : sDomain = modSiteNameExtractionAndSiteADMs.s_DomainNameOfURL(sURLList(i), False, False)
                Case 2 : sDomain = modSiteNameExtractionAndSiteADMs.s_SiteofURL(sURLList(i))
                Case 3 : sDomain = modSiteNameExtractionAndSiteADMs.s_STLDofURL(sURLList(i))
                Case 4 : sDomain = modSiteNameExtractionAndSiteADMs.s_TLDofURL(sURLList(i))
                Case Else : sDomain = sURLList(i)
            End Select
            ' iDomainCount is passed along so the trie routine can place the key; capacity is
            ' checked first so that a new entry has room.
            Trie.i_GetTriePositionForStringAndRecordCount(sDomain, 1, sDomainList, iDomainURLCount, iDomainLessPtr, iDomainMorePtr, iDomainCount)
        Next i

    End Sub

    ''' <summary>
    ''' Returns the same key ConvertURLListToADMTrieAndCountURLs derives for one URL: type 1 domain,
    ''' 2 site, 3 STLD, 4 TLD, otherwise the URL unchanged.
    ''' </summary>
    Public Function s_UrlADM(ByRef sURL As String, ByVal iADMtype As Integer) As String

        Select Case iADMtype
            Case 1 : s_UrlADM = modSiteNameExtractionAndSiteADMs.s_DomainNameOfURL(sURL, False, False)
            Case 2 : s_UrlADM = modSiteNameExtractionAndSiteADMs.s_SiteofURL(sURL)
            Case 3 : s_UrlADM = modSiteNameExtractionAndSiteADMs.s_STLDofURL(sURL)
            Case 4 : s_UrlADM = modSiteNameExtractionAndSiteADMs.s_TLDofURL(sURL)
            Case Else : s_UrlADM = sURL
        End Select

    End Function

    ''' <summary>
    ''' Picks the base query out of a stored search string according to iTypeOfSearch; each branch
    ''' falls back to the whole string when its marker is absent, and an unknown type gives an empty
    ''' string.
    ''' </summary>
    Function s_ExtractCoreQueryFromString(ByRef sFullQuery As String, ByRef iTypeOfSearch As Integer) As String

        Dim iPunctuationPosn As Integer
        Select Case iTypeOfSearch
            Case 1                      ' SearchTypeByFunction - Plain search
                s_ExtractCoreQueryFromString = sFullQuery
            Case 2                      ' SearchTypeByFunction - Social network pull
                ' Type 2 returns the fixed text "Dummy" whatever the input.
                s_ExtractCoreQueryFromString = "Dummy"
            Case 3                      ' SearchTypeByFunction - For yahoo search including the search restriction pull
                ' Takes the last colon, then the first space after it, and keeps everything before
                ' that space; e.g. "foo site:bbc.co.uk bar" has its last colon at 9 and the next
                ' space at 19, giving "foo site:bbc.co.uk".
                iPunctuationPosn = InStrRev(sFullQuery, ":")
                If iPunctuationPosn > 0 Then
                    iPunctuationPosn = InStr(iPunctuationPosn + 1, sFullQuery, " ")
                    If iPunctuationPosn > 0 Then
                        s_ExtractCoreQueryFromString = Left(sFullQuery, iPunctuationPosn - 1)
                    Else
                        s_ExtractCoreQueryFromString = sFullQuery
                    End If
                Else
                    s_ExtractCoreQueryFromString = sFullQuery
                End If
            Case 4                      ' SearchTypeByFunction - Masic strip first term
                ' Searching from position 2 means a leading space is never taken as the cut point;
                ' the result is the text before the first later space, e.g. "alpha beta" gives
                ' "alpha".
                iPunctuationPosn = InStr(2, sFullQuery, " ")
                If iPunctuationPosn > 0 Then
                    s_ExtractCoreQueryFromString = Left(sFullQuery, iPunctuationPosn - 1)
                Else
                    s_ExtractCoreQueryFromString = sFullQuery
                End If
            Case 5                      ' SearchTypeByFunction - Masic strip the last [dateinfo] term
                ' Cuts at the first " [" from position 2 on, e.g. "query [x] more" gives "query".
                iPunctuationPosn = InStr(2, sFullQuery, " [")
                If iPunctuationPosn > 0 Then
                    s_ExtractCoreQueryFromString = Left(sFullQuery, iPunctuationPosn - 1)
                Else
                    s_ExtractCoreQueryFromString = sFullQuery
                End If
            Case Else : s_ExtractCoreQueryFromString = ""
        End Select

    End Function

    ''' <summary>
    ''' Writes one search line per non-empty line of the domain list: the search text with its site:
    ''' terms removed, then " site:" and the domain. The output file is overwritten.
    ''' </summary>
    Sub MakeSearchesForEachDomainName(ByVal sDomainListFileName As String, ByVal sSearchText As String, ByVal sSearchListFileName As String)

        Dim sDomainListLine As String
        Dim iDomainListFileNumber As Integer
        Dim iSearchListFileNumber As Integer
        Dim sSearchForEachDomain As String

        ' Stripping first stops the original site: restriction from being combined with each new
        ' one.
        sSearchForEachDomain = s_RemoveSiteSearchesFromSearchText(sSearchText)

        ' Open the domain name file for input
        iDomainListFileNumber = FreeFile()
        FileOpen(iDomainListFileNumber, sDomainListFileName, OpenMode.Input)

        ' Open the search file for output
        iSearchListFileNumber = FreeFile()
        ' FreeFile is called again after the first file is open, so the two handles differ.
        FileOpen(iSearchListFileNumber, sSearchListFileName, OpenMode.Output)

        ' Empty lines are skipped, so blank lines in the domain file produce no search.
        Do While EOF(iDomainListFileNumber) = False
            sDomainListLine = LineInput(iDomainListFileNumber)
            If sDomainListLine <> "" Then
                PrintLine(iSearchListFileNumber, sSearchForEachDomain & " site:" & sDomainListLine)
            End If
        Loop

        ' Close the domain name and domain search list files
        FileClose(iDomainListFileNumber, iSearchListFileNumber)

    End Sub

    ''' <summary>
    ''' Removes every site: term from a search string and tidies the spaces left behind; text with
    ''' no site: term comes back with only the space tidying applied.
    ''' </summary>
    Public Function s_RemoveSiteSearchesFromSearchText(ByRef sSearchText As String) As String

        Dim sTempString As String
        Dim iInstrLocation As Integer
        Dim iNextSpace As Integer

        sTempString = sSearchText
        ' The first loop removes terms preceded by a space, from that space up to but not
        ' including the next space, or to the end of the text. E.g. "cats site:a.com dogs" finds "
        ' site:" at 5 and the next space at 16, giving "cats dogs".
        iInstrLocation = InStr(sTempString, " site:")
        Do While iInstrLocation > 0
            ' Starting the search 6 past the match skips over " site:" itself.
            iNextSpace = InStr(iInstrLocation + 6, sTempString, " ")
            If iNextSpace > 0 Then
                sTempString = Mid(sTempString, 1, iInstrLocation - 1) & Mid(sTempString, iNextSpace)
            Else
                sTempString = Mid(sTempString, 1, iInstrLocation - 1)
            End If
            iInstrLocation = InStr(sTempString, " site:")
        Loop

        ' The second loop removes only terms at the very start, together with the space after
        ' them; once the first loop is done, any "site:" found later is not preceded by a space
        ' and stays.
        iInstrLocation = InStr(sTempString, "site:")
        Do While iInstrLocation = 1
            iNextSpace = InStr(iInstrLocation + 5, sTempString, " ")
            If iNextSpace > 0 Then
                sTempString = Mid(sTempString, iNextSpace + 1)
            Else
                sTempString = ""
            End If
            iInstrLocation = InStr(sTempString, "site:")
        Loop

        If Len(sTempString) > 0 Then
            ' Replace collapses each pair of spaces to one, and a single trailing space is then
            ' dropped.
            sTempString = Replace(sTempString, "  ", " ")
            If VB.Right(sTempString, 1) = " " Then
                sTempString = Mid(sTempString, 1, Len(sTempString) - 1)
            End If
        End If
        s_RemoveSiteSearchesFromSearchText = sTempString

    End Function

    ''' <summary>
    ''' Loads the first tab field of each non-empty line of two files into one trie and flags which
    ''' file each entry came from. It then writes the entries found in file 1 only, in file 2 only,
    ''' in both, and all entries. The three count arguments are only incremented, so the caller must
    ''' set them to zero beforehand.
    ''' </summary>
    Sub CompareOverlapsInTwoFiles(ByRef sFileName1 As String, ByRef sFileName2 As String, ByRef sFileName1Unique As String, ByRef sFileName2Unique As String, ByRef sFileNameOverlap As String, ByRef sFileNameAll As String, ByRef iUniqueURLs1 As Integer, ByRef iUniqueURLs2 As Integer, ByRef iOverlapURLs As Integer)

        ' All three input and three output files need to be sorted alphabetically already and the input files should contain only URLs

        Dim iURLTotal As Integer
        Dim iURLCount As Integer
        Dim i As Integer

        ' Counts the total number of values in the two input files and then sets up an array of that size (enough to contain all entities in the array)
        iURLTotal = modBasicFileOperations.i_CountLinesInFile(sFileName1, False) + modBasicFileOperations.i_CountLinesInFile(sFileName2, False)


        ' Arrays are sized iURLTotal+1 and used from position 1; iURLCount tracks how many entries
        ' are filled.
        Dim sURLs(iURLTotal) As String
        Dim bFile1Entity(iURLTotal) As Boolean
        Dim bFile2Entity(iURLTotal) As Boolean
        Dim iLessPtr(iURLTotal) As Integer
        Dim iMorePtr(iURLTotal) As Integer

        ' ---- Taking the first input file ------
        FileOpen(1, sFileName1, OpenMode.Input)
        Do While EOF(1) = False
            Dim sInputString As String
            Dim arrInput() As String
            sInputString = LineInput(1)
            If sInputString <> "" Then
                arrInput = Split(sInputString, vbTab)
                Dim iPosition As Integer
                ' The overlap test relies on a string already in the trie getting its existing
                ' position, so a URL present in both files ends up with both flags on one entry.
                iPosition = Trie.i_GetTriePositionForString(arrInput(0), sURLs, iLessPtr, iMorePtr, iURLCount, False)
                bFile1Entity(iPosition) = True
            End If
        Loop
        FileClose(1)

        ' ---- Taking the second input file ------
        FileOpen(1, sFileName2, OpenMode.Input)
        Do While EOF(1) = False
            Dim sInputString As String
            Dim arrInput() As String
            sInputString = LineInput(1)
            If sInputString <> "" Then
                arrInput = Split(sInputString, vbTab)
                Dim iPosition As Integer
                iPosition = Trie.i_GetTriePositionForString(arrInput(0), sURLs, iLessPtr, iMorePtr, iURLCount, False)
                bFile2Entity(iPosition) = True
            End If
        Loop
        FileClose(1)

        ' ------------- Outputing the results ----------------------------

        FileOpen(1, sFileName1Unique, OpenMode.Output)
        FileOpen(2, sFileName2Unique, OpenMode.Output)
        FileOpen(3, sFileNameOverlap, OpenMode.Output)
        FileOpen(4, sFileNameAll, OpenMode.Output)
        For i = 1 To iURLCount
            If bFile1Entity(i) Then
                If bFile2Entity(i) Then
                    PrintLine(3, sURLs(i))
                    iOverlapURLs = iOverlapURLs + 1
                Else
                    PrintLine(1, sURLs(i))
                    iUniqueURLs1 = iUniqueURLs1 + 1
                End If
            Else
                PrintLine(2, sURLs(i))
                iUniqueURLs2 = iUniqueURLs2 + 1
            End If
            ' Every entry also goes to the all file, in position order from 1 to iURLCount.
            PrintLine(4, sURLs(i))
        Next i

        FileClose(1, 2, 3, 4)

    End Sub

    ''' <summary>
    ''' Finds the files matching sFilePattern, counts domains per file into a shared trie and a
    ''' file-by-domain count matrix, then writes a tab-separated matrix, an HTML matrix, or both,
    ''' depending on which output names are non-empty.
    ''' </summary>
    Sub SummariseDomainCountsAcrossMultipleFiles(ByVal sFilePattern As String, Optional ByVal sOutputTextFile As String = "", Optional ByRef sOutputHTMLFile As String = "", Optional ByRef sStartHTML As String = "")

        ' Produces a list of domains in decending total order of all the domains in the set of files determined by any simple file pattern. These files are: 
        ' 1. Where the search text is contained within the first two lines followed by a series of lines containing a label then the search text
        ' Labeled results files could be included here, with URL <tab> label.

        Dim sFileNameList() As String
        Dim sFileNamesOnlyList() As String
        Dim iFileCount As Integer

        Dim i As Integer

        ' Find all the files matching the pattern
        modBasicFileOperations.GetListOfFilesMatchingSearch(sFilePattern, sFileNameList, iFileCount)
        ' Passed to CountDomainsInFile for each file and then used as the column headings of both
        ' outputs.
        ReDim sFileNamesOnlyList(iFileCount)

        Dim sDomainList() As String             ' Address of the string containing the name of the domain based on sITrie
        Dim iDomainMorePtr() As Integer         ' Address of the string for the next domain alphabetically based on the current letter
        Dim iDomainLessPtr() As Integer         ' Address of the string before the next domain alphabetically based on the current letter
        Dim iDomainCount(,) As Integer          ' number of occurences of this combined domain name, referenced by [file number, position in trie arrays]
        Dim iDomainTotal As Integer             ' represents the number of domains in the trie
        Dim iMaxDomains As Integer = 10000      ' keep these fixed for now to manage memory - 1000 = approx 11 seconds, 10000 = 15 seconds, 100000 = 45 seconds

        ReDim sDomainList(iMaxDomains)
        ReDim iDomainLessPtr(iMaxDomains)
        ReDim iDomainMorePtr(iMaxDomains)
        ' The first index is the file number from 1 to iFileCount and the second the trie
        ' position, so all files share the same domain positions.
        ReDim iDomainCount(iFileCount, iMaxDomains)


        ' This is a slim-downed version of ParseResultsFile to use in Single Page Analysis
        For i = 1 To iFileCount
            ' The file index i and the shared trie arrays are passed in so each file's counts go
            ' into row i of the matrix.
            CountDomainsInFile(sFileNameList(i), sFileNamesOnlyList(i), i, iFileCount, sDomainList, iDomainLessPtr, iDomainMorePtr, iDomainTotal, iMaxDomains, iDomainCount)
        Next i

        If sOutputTextFile <> "" Then
            PrintOutMatrixInDecendingColumnOrder(sDomainList, iDomainTotal, iDomainCount, sFileNamesOnlyList, iFileCount, sOutputTextFile)
        End If

        If sOutputHTMLFile <> "" Then
            PrintOutMatrixInDecendingColumnOrderAsWebPage(sDomainList, iDomainTotal, iDomainCount, sFileNamesOnlyList, iFileCount, sStartHTML, sOutputHTMLFile)
        End If

    End Sub

    ''' <summary>
    ''' Sums each domain's counts over all files and sorts an index by those totals. It then writes
    ''' a header row of "Domain" plus the file names, then one tab-separated row per domain from the
    ''' last sorted position to the first.
    ''' </summary>
    Private Sub PrintOutMatrixInDecendingColumnOrder(ByRef sDomainList() As String, ByVal iTotalDomains As Integer, ByRef iDomainCount(,) As Integer, ByRef sFileList() As String, ByVal iFileListCount As Integer, ByVal sOutputFile As String)

        ' Produces a list of domains in decending total order of all the domains in the set of files determined by the number of files given in the list

        Dim iFileDomainOnlyFileNumber As Integer = FreeFile()
        Dim i, j As Integer
        Dim iSortPointer(iTotalDomains) As Integer
        Dim iTotalsDomainPerspective(iTotalDomains) As Integer

        ' Each domain gets a sort pointer

        For i = 1 To iTotalDomains
            iSortPointer(i) = i
            For j = 1 To iFileListCount
                ' E.g. a domain counted 2 and 5 in two files gets a total of 7; the totals only
                ' set the order, and the rows show the per-file counts.
                iTotalsDomainPerspective(i) = iTotalsDomainPerspective(i) + iDomainCount(j, i)
            Next j
        Next i

        ' Order the domain names by their total count across all files
        Sort.QuickSortNumbersViaIndex(iTotalsDomainPerspective, iSortPointer, 1, iTotalDomains)

        FileOpen(iFileDomainOnlyFileNumber, sOutputFile, OpenMode.Output)
        ' Print writes without ending the line; PrintLine with only a file number ends the row.
        Print(iFileDomainOnlyFileNumber, "Domain")
        For j = 1 To iFileListCount
            Print(iFileDomainOnlyFileNumber, vbTab & sFileList(j))
        Next j
        PrintLine(iFileDomainOnlyFileNumber)

        For i = iTotalDomains To 1 Step -1
            Print(iFileDomainOnlyFileNumber, sDomainList(iSortPointer(i)))
            For j = 1 To iFileListCount
                Print(iFileDomainOnlyFileNumber, vbTab & Format(iDomainCount(j, iSortPointer(i)), ""))
            Next j
            PrintLine(iFileDomainOnlyFileNumber)
        Next i

        FileClose(iFileDomainOnlyFileNumber)

    End Sub

    ''' <summary>
    ''' Uses the same ordering as the text version but writes an HTML table with a shaded header
    ''' row. It closes with the shared disclaimer and the body and html end tags, so sHTMLStart must
    ''' open the body but not close it.
    ''' </summary>
    Private Sub PrintOutMatrixInDecendingColumnOrderAsWebPage(ByRef sDomainList() As String, ByVal iTotalDomains As Integer, ByVal iDomainCount(,) As Integer, ByVal sFileList() As String, ByVal iFileListCount As Integer, ByRef sHTMLStart As String, ByVal sOutputHTMLFile As String)

        Dim i, j As Integer
        Dim iSortPointer(iTotalDomains) As Integer
        Dim iTotalsDomainPerspective(iTotalDomains) As Integer
        Dim swWebPage As System.IO.StreamWriter


        ' Each domain gets a sort pointer

        For i = 1 To iTotalDomains
            iSortPointer(i) = i
            For j = 1 To iFileListCount
                iTotalsDomainPerspective(i) = iTotalsDomainPerspective(i) + iDomainCount(j, i)
            Next j
        Next i

        ' Order the domain names by their total count across all files
        Sort.QuickSortNumbersViaIndex(iTotalsDomainPerspective, iSortPointer, 1, iTotalDomains)

        swWebPage = New System.IO.StreamWriter(sOutputHTMLFile, False)
        swWebPage.WriteLine(sHTMLStart)
        swWebPage.WriteLine("<table  border=""1"" cellpadding=""1"" cellspacing=""0"">")

        swWebPage.Write("<tr bgcolor=""#D8D4D2""><th>Domain</th>")
        For j = 1 To iFileListCount
            ' One column heading per file, in the same order as the count columns written for each
            ' row below.
            swWebPage.Write("<th>" & sFileList(j) & "</th>")
        Next j
        swWebPage.WriteLine("</tr>")

        For i = iTotalDomains To 1 Step -1
            swWebPage.Write("<tr><td>" & sDomainList(iSortPointer(i)) & "</td>")
            For j = 1 To iFileListCount
                swWebPage.Write("<td>" & iDomainCount(j, iSortPointer(i)).ToString() & "</td>")
            Next j
            swWebPage.WriteLine("</tr>")
        Next i

        swWebPage.WriteLine("</table>")
        ' The disclaimer follows the table directly, as in s_SummaryDataTableFooter.
        swWebPage.WriteLine(sgBingBottomPageDisclaimer & "</body>")
        swWebPage.WriteLine("</html>")
        swWebPage.Close()

    End Sub

End Module
