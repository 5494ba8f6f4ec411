' Builds per-query web-link reports from a results or URL-list file and fills two HTML pages,
' index.html (a linked list per query) and overview.html (one table row per query). For each
' query, the URL list is counted four ways, by domain, site, second/top-level domain and top-level
' domain. Each count goes to a tab-separated text file beside the input and, when reporting, to an
' HTML table. After the loop, the per-query TLD and STLD text files are merged into cross-query
' summaries. Then every text file whose name starts with the input's file name is deleted, except
' the input itself. The header helpers for both pages pick their wording from igReportType and
' read the optional short-results and markets files that sit next to the input.
Option Strict Off
Option Explicit On

Imports System.IO

Partial Module ResultsFilesProcessing

    ''' <summary>
    ''' Drives the whole report: it opens the two HTML pages when bReport is set, processes one
    ''' query per loop pass, and after the loop closes the pages and removes the intermediate text
    ''' files. Text count files are written even when bReport is False. Because they are deleted at
    ''' the end, they only matter while the sub runs.
    ''' </summary>
    Public Sub PrintADMSummaryOfURLList(ByVal sInputLongResultsOrURLListFileName As String, ByRef iTypeOfSearch As Integer, ByRef bReport As Boolean, ByVal bIncludePageTitles As Boolean, ByVal bIncludeSnippets As Boolean, ByVal bRequestUserToCloseBrowser As Boolean, ByVal iSearchEngine As Integer, ByRef frmSearch As Search)
        Dim sgURLTitles() As String
        Dim sgURLSnippets As String()
        Dim sgURLs() As String
        Dim igURLTitleStartChars() As Integer
        Dim igURLTitleLengths() As Integer
        Dim sgNodeTrieNames() As String

        Dim iNumberOfNodes As Integer
        Dim iNumberOfNodeURLs As Integer

        ' Outputs of ConvertURLListToADMTrieAndCountURLs for the domain-level pass: unit names,
        ' the per-unit counts taken from the Values array, plus its Lengths and Pointers arrays.
        Dim ivNodeArrayLengths As Integer()
        Dim ivNodeArrayPointers As Integer()
        Dim ivNodeArrayValues As Integer()

        Dim iNumberOfURLs As Integer

        Dim sSearchWord As String
        Dim iQueryNumber As Integer

        Dim sTitle As String
        Dim sTempURLs As String

        ' Second set of trie arrays for the site-level pass, kept apart so the domain results stay
        ' available for the sites-domains and STLD passes.
        Dim ivTempNodeArrayLengths As Integer()
        Dim ivTempNodeArrayPointers As Integer()
        Dim ivTempNodeArrayValues As Integer()

        Dim sgNodeTrieNamesTemp As String()
        Dim iNumberOfNodesTemp As Integer
        Dim iNumberOfTempNodeURLs As Integer

        Dim is_Report As StreamWriter
        Dim os_Report As StreamWriter

        Dim sTLD As String
        Dim sSTLD As String
        Dim sOutputHTMLDir As String

        Dim sSiteDomain As String
        Dim sURLDomain As String
        Dim sgUnitNames As String()
        Dim iNumberOfUnits As Integer
        ' Shared by the sites-domains, STLD and TLD passes. Each pass overwrites the previous one,
        ' so each pass's file and page must be written before the next Convert call.
        Dim sgURLSTLDs As String()
        Dim ivURLSTLDArrayLengths As Integer()
        Dim ivURLSTLDArrayPointers As Integer()
        Dim ivURLSTLDArrayValues As Integer()
        Dim iNumberOfSTLDURLs As Integer
        Dim iNumberOfSTLDNodeURLs As Integer
        Dim sResultsFileName As String
        Dim sDefinition As String

        Dim sItemName As String

        Dim sHTMLEndTemplate As String
        Dim sHTMLStartTemplate As String

        Dim iNumberOfSearchEngineQueries As Integer
        Dim iLastDash As Integer

        ' Splits the input path at its last backslash, e.g. "C:\data\run long results.txt" gives
        ' output folder "C:\data\" and results file name "run long results.txt".
        iLastDash = InStrRev(sInputLongResultsOrURLListFileName, "\")
        If iLastDash > 0 Then
            sResultsFileName = Mid(sInputLongResultsOrURLListFileName, iLastDash + 1)
            sOutputHTMLDir = Left(sInputLongResultsOrURLListFileName, iLastDash)
        Else
            ' With no backslash, the first three characters of the name are taken as the output
            ' folder prefix.
            sResultsFileName = sInputLongResultsOrURLListFileName
            sOutputHTMLDir = Left(sInputLongResultsOrURLListFileName, 3)
        End If
        ' Both pages are created and overwritten in UTF-8. If either cannot be created, the
        ' message is shown and End stops the whole program.
        If bReport = True Then
            Try
                is_Report = New StreamWriter(sOutputHTMLDir & "index.html", False, System.Text.Encoding.UTF8)
                ' The header ends by opening the Detailed Results list, which the per-query <li>
                ' items fill and the "</ul>" after the loop closes.
                is_Report.WriteLine(s_MainReportHeader(sInputLongResultsOrURLListFileName, bRequestUserToCloseBrowser))
            Catch Excep As Exception
                MsgBox("Can't make results file " & sOutputHTMLDir & "index.html" & vbNewLine & Excep.Message)
                End
            End Try
            Try
                os_Report = New StreamWriter(sOutputHTMLDir & "overview.html", False, System.Text.Encoding.UTF8)
                ' The header opens the overview table; each query's row is added across the four
                ' counting blocks in the loop.
                os_Report.WriteLine(s_SummaryTablePageHeader)
            Catch Excep As Exception
                MsgBox("Can't make results file " & sOutputHTMLDir & "overview.html" & vbNewLine & Excep.Message)
                End
            End Try
        End If

        ' The start template holds placeholder tokens that are replaced for every page: _home_
        ' once here, and _title_ and _info_ per page below.
        Call LoadHTMLStartAndEndTemplates(iSearchEngine, sHTMLStartTemplate, sHTMLEndTemplate)
        sHTMLStartTemplate = Replace(sHTMLStartTemplate, "_home_", "index.html")

        'Load content of 1st query
        Call ExtractURLsFromLongResultsFileForNextIndividualSearch _
        (sInputLongResultsOrURLListFileName, iTypeOfSearch, sgURLs, sgURLTitles, sgURLSnippets, igURLTitleStartChars, igURLTitleLengths, _
         iNumberOfURLs, iQueryNumber, sSearchWord, bIncludePageTitles, bIncludeSnippets)
        ' Each pass handles the query loaded by the previous Extract call. The loop stops when a
        ' call yields zero URLs, so queries with no results never appear in the report.
        Do While iNumberOfURLs > 0
            ' Starts at zero, so the first query gets number 1. Format with an empty pattern gives
            ' plain digits, e.g. urls1.htm, domains1.htm, random1.htm.
            iNumberOfSearchEngineQueries = iNumberOfSearchEngineQueries + 1
            If bReport = True Then
                ' Opens this query's list item in index.html; the following blocks append links to
                ' it and the random-domains block closes it with </li>.
                is_Report.Write("<li>Base query: " & sSearchWord)
                is_Report.Write(" (" & iNumberOfURLs & ") <a href=""urls" & Format(iNumberOfSearchEngineQueries, "") & ".htm"">URLs</a> - ")
                'print urls to file and report
                Call ReportURLListInWebPage(sgURLs, sgURLTitles, sgURLSnippets, iNumberOfURLs, sOutputHTMLDir & "urls" & Format(iNumberOfSearchEngineQueries, "") & ".htm", s_URLListPageHeader(sSearchWord), "</ol>" & sgBingBottomPageDisclaimer & "</body></html>", bIncludePageTitles, bIncludeSnippets)
            End If

            ' Print list of domains to file and report
            Call ConvertURLListToADMTrieAndCountURLs _
            (1, sgURLs, iNumberOfURLs, sgNodeTrieNames, ivNodeArrayLengths, ivNodeArrayPointers, ivNodeArrayValues, iNumberOfNodes, iNumberOfNodeURLs)

            ' The text file name is the full input path plus the query number and kind, e.g.
            ' "C:\data\run long results.txt1.domains.txt". This places it in the output folder
            ' under the prefix the final delete removes.
            Call PrintArrayAndCounts(sgNodeTrieNames, ivNodeArrayValues, iNumberOfNodes, sInputLongResultsOrURLListFileName & Format(iNumberOfSearchEngineQueries, "") & ".domains.txt", "Domain" & vbTab & "URLs " & sSearchWord, frmSearch.ofdOpenFileDialog)
            If bReport = True Then
                sTitle = Replace(sHTMLStartTemplate, "_title_", "Domains of pages matching the base query: " & sSearchWord)
                sTitle = Replace(sTitle, "_info_", "The table lists the domains of pages matching the base query: " & sSearchWord & ". The URLs column lists the number of URLs returned by the query with the given domain.")
                ' The final True argument is passed to every table page this sub writes.
                Call ReportArrayAndCountsInWebPage(sgNodeTrieNames, ivNodeArrayValues, iNumberOfNodes, sOutputHTMLDir & "domains" & Format(iNumberOfSearchEngineQueries, "") & ".htm", "<tr bgcolor=""#D8D4D2""><th>Domain</th><th>URLs</th><th>%</th></tr>", sTitle, sHTMLEndTemplate, True)
                is_Report.Write("<a href=""domains" & Format(iNumberOfSearchEngineQueries, "") & ".htm"">Domains</a> - ")
                If iNumberOfURLs > 0 Then
                    sTempURLs = "<a href=""urls" & iNumberOfSearchEngineQueries & ".htm"">" & iNumberOfURLs & "</a>"
                    sURLDomain = "<a href=""domains" & iNumberOfSearchEngineQueries & ".htm"">" & iNumberOfNodes & "</a>"
                Else
                    sTempURLs = "0"
                    sURLDomain = "0"
                End If
                ' Bolds the overview cell of whichever unit (1 domains, 2 sites) is the default
                ' counting unit, matching the unit the STLD and TLD counts use below.
                If igReportDefaultCountingUnit = 1 Then
                    sURLDomain = "<strong>" & sURLDomain & "</strong>"
                End If
                ' Writes the first four cells of this query's overview row. The Sites, STLDs and
                ' TLDs cells follow in later blocks, and </tr> is only written with the TLD cell,
                ' so these blocks must stay in this order.
                os_Report.Write("<tr><td>-</td><td>" & sSearchWord & "</td><td>" & sTempURLs & "</td><td>" & sURLDomain & "</td>")
            End If

            ' Print list of sites to file and report
            Call ConvertURLListToADMTrieAndCountURLs _
            (2, sgURLs, iNumberOfURLs, sgNodeTrieNamesTemp, ivTempNodeArrayLengths, ivTempNodeArrayPointers, ivTempNodeArrayValues, iNumberOfNodesTemp, iNumberOfTempNodeURLs)
            Call PrintArrayAndCounts(sgNodeTrieNamesTemp, ivTempNodeArrayValues, iNumberOfNodesTemp, sInputLongResultsOrURLListFileName & Format(iNumberOfSearchEngineQueries, "") & ".sites.txt", "Site" & vbTab & "URLs " & sSearchWord, frmSearch.ofdOpenFileDialog)
            If bReport = True Then
                sTitle = Replace(sHTMLStartTemplate, "_title_", "Sites of pages matching the base query: " & sSearchWord)
                sTitle = Replace(sTitle, "_info_", "The table lists the sites of pages matching the base query: " & sSearchWord & ". The URLs column lists the number of URLs returned by the query with the given site. Sites are equated with domain name segments, using only the end of the domain name up to the segment before the top level domain (e.g., .com) or standard second-level domain (e.g., .ac.uk).")
                Call ReportArrayAndCountsInWebPage(sgNodeTrieNamesTemp, ivTempNodeArrayValues, iNumberOfNodesTemp, sOutputHTMLDir & "sites" & Format(iNumberOfSearchEngineQueries, "") & ".htm", "<tr bgcolor=""#D8D4D2""><th>Site</th><th>URLs</th><th>%</th></tr>", sTitle, sHTMLEndTemplate, True)
                is_Report.Write("<a href=""sites" & Format(iNumberOfSearchEngineQueries, "") & ".htm"">Sites</a> - ")
                If iNumberOfURLs > 0 Then
                    sSiteDomain = "<a href=""sites" & iNumberOfSearchEngineQueries & ".htm"">" & iNumberOfNodesTemp & "</a>"
                Else
                    sSiteDomain = "0"
                End If
                If igReportDefaultCountingUnit = 2 Then
                    sSiteDomain = "<strong>" & sSiteDomain & "</strong>"
                End If
                ' Sites cell of the overview row; there is no bolding for other unit values.
                os_Report.Write("<td>" & sSiteDomain & "</td>")
            End If

            ' Create list of pairs of sites-domains to file and report
            Call ConvertURLListToADMTrieAndCountURLs _
            (2, sgNodeTrieNames, iNumberOfNodes, sgURLSTLDs, ivURLSTLDArrayLengths, ivURLSTLDArrayPointers, ivURLSTLDArrayValues, iNumberOfSTLDURLs, iNumberOfSTLDNodeURLs)
            ' Feeds the domain names, rather than URLs, into the site-level pass, so each count is
            ' the number of distinct domains under a site rather than URLs.
            Call PrintArrayAndCounts(sgURLSTLDs, ivURLSTLDArrayValues, iNumberOfSTLDURLs, sInputLongResultsOrURLListFileName & Format(iNumberOfSearchEngineQueries, "") & ".sites-domains.txt", "Sites" & vbTab & "Domains " & sSearchWord, frmSearch.ofdOpenFileDialog)
            If bReport = True Then
                sTitle = Replace(sHTMLStartTemplate, "_title_", "Sites of pages matching the base query: " & sSearchWord)
                sTitle = Replace(sTitle, "_info_", "The table lists the sites of pages matching the base query: " & sSearchWord & ". The domains column lists the number of domains returned by the query with the given site.")
                Call ReportArrayAndCountsInWebPage(sgURLSTLDs, ivURLSTLDArrayValues, iNumberOfSTLDURLs, sOutputHTMLDir & "sites-domains" & Format(iNumberOfSearchEngineQueries, "") & ".htm", "<tr bgcolor=""#D8D4D2""><th>Site</th><th>Domains</th><th>%</th></tr>", sTitle, sHTMLEndTemplate, True)
                is_Report.Write("<a href=""sites-domains" & Format(iNumberOfSearchEngineQueries, "") & ".htm"">Sites(domains)</a> - ")
            End If


            ' Chooses which earlier result the STLD and TLD passes count, domains when the default
            ' unit is 1 and sites for any other value, along with the column label and the
            ' definition sentence used on those pages.
            If igReportDefaultCountingUnit = 1 Then
                sItemName = "Domain"
                sDefinition = " Domains are equated with domain name segments, normally the part of the URL after the http:// and before the first subequent slash (e.g., www.bbc.co.uk)."
                sgUnitNames = sgNodeTrieNames
                iNumberOfUnits = iNumberOfNodes
            Else
                sItemName = "Site"
                sDefinition = " Sites are equated with domain name segments, using only the end of the domain name up to the segment before the top level domain (e.g., .com) or standard second-level domain (e.g., .ac.uk)."
                sgUnitNames = sgNodeTrieNamesTemp
                iNumberOfUnits = iNumberOfNodesTemp
            End If

            ' Create list of STLDs to file and report
            Call ConvertURLListToADMTrieAndCountURLs _
            (3, sgUnitNames, iNumberOfUnits, sgURLSTLDs, ivURLSTLDArrayLengths, ivURLSTLDArrayPointers, ivURLSTLDArrayValues, iNumberOfSTLDURLs, iNumberOfSTLDNodeURLs)
            Call PrintArrayAndCounts(sgURLSTLDs, ivURLSTLDArrayValues, iNumberOfSTLDURLs, sInputLongResultsOrURLListFileName & Format(iNumberOfSearchEngineQueries, "") & ".STLDs.txt", "STLD" & vbTab & sItemName & "s " & sSearchWord, frmSearch.ofdOpenFileDialog)
            If bReport = True Then
                sTitle = Replace(sHTMLStartTemplate, "_title_", "Second or top-level domains of pages matching the base query: " & sSearchWord)
                sTitle = Replace(sTitle, "_info_", "The table lists the second or top-level domains of pages matching the base query: " & sSearchWord & ". The " & sItemName & "s column lists the number of " & sItemName & "s returned by the query with the given STLD." & sDefinition)
                Call ReportArrayAndCountsInWebPage(sgURLSTLDs, ivURLSTLDArrayValues, iNumberOfSTLDURLs, sOutputHTMLDir & "stlds" & Format(iNumberOfSearchEngineQueries, "") & ".htm", "<tr bgcolor=""#D8D4D2""><th>STLD</th><th>" & sItemName & "s</th><th>%</th></tr>", sTitle, sHTMLEndTemplate, True)
                is_Report.Write("<a href=""stlds" & Format(iNumberOfSearchEngineQueries, "") & ".htm"">STLDs</a> - ")
                If iNumberOfURLs > 0 Then
                    sSTLD = "<a href=""stlds" & iNumberOfSearchEngineQueries & ".htm"">" & iNumberOfSTLDURLs & "</a>"
                Else
                    sSTLD = "0"
                End If
                ' STLDs cell of the overview row: the number of distinct STLD entries, linked to
                ' stlds N.htm.
                os_Report.Write("<td>" & sSTLD & "</td>")
            End If

            ' Print list of TLDs to file and report
            Call ConvertURLListToADMTrieAndCountURLs _
            (4, sgUnitNames, iNumberOfUnits, sgURLSTLDs, ivURLSTLDArrayLengths, ivURLSTLDArrayPointers, ivURLSTLDArrayValues, iNumberOfSTLDURLs, iNumberOfSTLDNodeURLs)
            Call PrintArrayAndCounts(sgURLSTLDs, ivURLSTLDArrayValues, iNumberOfSTLDURLs, sInputLongResultsOrURLListFileName & Format(iNumberOfSearchEngineQueries, "") & ".TLDs.txt", "TLD" & vbTab & sItemName & "s " & sSearchWord, frmSearch.ofdOpenFileDialog)
            If bReport = True Then
                sTitle = Replace(sHTMLStartTemplate, "_title_", "Top-level domains of pages matching the base query: " & sSearchWord)
                sTitle = Replace(sTitle, "_info_", "The table lists the top-level domains of pages matching the base query: " & sSearchWord & ". The " & sItemName & "s column lists the number of " & sItemName & "s returned by the query with the given STLD." & sDefinition)
                Call ReportArrayAndCountsInWebPage(sgURLSTLDs, ivURLSTLDArrayValues, iNumberOfSTLDURLs, sOutputHTMLDir & "tlds" & Format(iNumberOfSearchEngineQueries, "") & ".htm", "<tr bgcolor=""#D8D4D2""><th>TLD</th><th>" & sItemName & "s</th><th>%</th></tr>", sTitle, sHTMLEndTemplate, True)
                is_Report.Write("<a href=""tlds" & Format(iNumberOfSearchEngineQueries, "") & ".htm"">TLDs</a> - ")
                If iNumberOfURLs > 0 Then
                    sTLD = "<a href=""tlds" & iNumberOfSearchEngineQueries & ".htm"">" & iNumberOfSTLDURLs & "</a>"
                Else
                    sTLD = "0"
                End If
                ' Last cell of the row; WriteLine ends the row so the next query starts on a new
                ' line.
                os_Report.WriteLine("<td>" & sTLD & "</td></tr>")
            End If

            'Random domains
            If bReport = True Then
                sTitle = Replace(sHTMLStartTemplate, "_title_", "Random domains from pages matching the base query: " & sSearchWord)
                sTitle = Replace(sTitle, "_info_", "The table lists up to 400 random domains of pages matching the base query: " & sSearchWord & ", together with a random URL from each domain.")
                ' Writes random N.htm with at most 400 domains; the unused sgNodeTrieNames are not
                ' needed because the sub works from the URL arrays.
                Call SelectRandomURLsByDomainFromList(sgURLs, sgURLTitles, sgURLSnippets, igURLTitleStartChars, igURLTitleLengths, iNumberOfURLs, 400, sTitle, sOutputHTMLDir & "random" & Format(iNumberOfSearchEngineQueries, "") & ".htm", bIncludePageTitles, bIncludeSnippets)
                is_Report.WriteLine("<a href=""random" & Format(iNumberOfSearchEngineQueries, "") & ".htm"">Random domains</a></li>")
            End If
            'Load content for next query

            Call ExtractURLsFromLongResultsFileForNextIndividualSearch _
            (sInputLongResultsOrURLListFileName, iTypeOfSearch, sgURLs, sgURLTitles, sgURLSnippets, _
             igURLTitleStartChars, igURLTitleLengths, iNumberOfURLs, iQueryNumber, sSearchWord, bIncludePageTitles, bIncludeSnippets)
        Loop
        ' Post-loop work only exists for reports. The summaries read the per-query text files, so
        ' they must run before the delete below.
        If bReport = True Then
            is_Report.WriteLine("</ul>")

            'Make TLD summary file and report
            sTitle = Replace(sHTMLStartTemplate, "_title_", "Top-level domain summary ")
            sTitle = Replace(sTitle, "_info_", "The table lists the top-level domains of pages for all the data sets.")
            ' Combines every "<input path>*.TLDs.txt" written by the loop, e.g. ...txt1.TLDs.txt
            ' and ...txt2.TLDs.txt, into alltlds.txt and alltlds.htm in the output folder.
            Call SummariseDomainCountsAcrossMultipleFiles(sInputLongResultsOrURLListFileName & "*.TLDs.txt", sOutputHTMLDir & "alltlds.txt", sOutputHTMLDir & "alltlds.htm", sTitle)
            is_Report.WriteLine("<p><a href=""alltlds.htm"">Top Level Domain (TLD) summary table </a> - ")

            'Make STLD summary file and report
            sTitle = Replace(sHTMLStartTemplate, "_title_", "Second/Top-Level Domain summary ")
            sTitle = Replace(sTitle, "_info_", "The table lists the second or top-level domains of pages for all the data sets.")
            Call SummariseDomainCountsAcrossMultipleFiles(sInputLongResultsOrURLListFileName & "*.STLDs.txt", sOutputHTMLDir & "allstlds.txt", sOutputHTMLDir & "allstlds.htm", sTitle)
            is_Report.WriteLine("<a href=""allstlds.htm"">Second/Top Level Domain (STLD) summary table</a></p>")

            'End headers in report page
            is_Report.WriteLine("<!--Data from file: " & sResultsFileName & "-->" & vbNewLine & sgBingBottomPageDisclaimer & "</body>" & vbNewLine & "</html>")
            ' index.html is closed here after the footer; the overview page gets its table footer
            ' before its own close.
            is_Report.Close()

            os_Report.WriteLine(s_SummaryDataTableFooter)

            'End headers in summary table page			
            os_Report.Close()
        End If
        'Delete unwanted results files
        Call DeleteAllFilesInFolder(sOutputHTMLDir, sResultsFileName & "*.txt", sInputLongResultsOrURLListFileName)
    End Sub
	
	''' <summary>
	''' Deletes files in sFolder matching the wildcard sPattern, skipping the one path equal to
	''' sException. A failed delete shows a message and the loop goes on with the next file.
	''' </summary>
	Private Sub DeleteAllFilesInFolder _
	(ByRef sFolder As String, ByRef sPattern As String, Optional ByRef sException As String = "")
		Dim sNameAndStartPath As String
		' GetFiles returns full paths, which is why the caller passes the full input path as the
		' exception. Its pattern "<name>*.txt" would otherwise also match an input file ending in
		' .txt.
		Dim sFilenames() As String = System.IO.Directory.GetFiles(sFolder, sPattern)
		For Each sNameAndStartPath In sFilenames
			Try
				' The exact, case-sensitive string comparison means a path spelled differently
				' from the one GetFiles returns would not be spared.
				If sNameAndStartPath <> sException Then
					File.Delete(sNameAndStartPath)
				End If
			Catch Excep As Exception
				MsgBox("Error! Could not delete file: " & sNameAndStartPath & vbNewLine & Excep.Message, 0, "DeleteAllFilesInFolder")
			End Try
		Next
	End Sub

	''' <summary>
	''' Builds the top of overview.html up to and including the table's header row. The seven column
	''' headers must match the seven cells the main loop writes per query.
	''' </summary>
	Public Function s_SummaryTablePageHeader() As String
        Dim sSummaryTablePageHeader As String
        sSummaryTablePageHeader = sgStandardHTMLStartUpToTitleLine & "   <title>Overview of search results</title>" & vbNewLine & _
        "   <meta name=""robots"" content=""index"">" & vbNewLine & _
        s_CssStyle & "</head>" & vbNewLine & _
        "<body>" & vbNewLine & _
        "<p><a href=""index.html"">Home page</a></p>" & vbNewLine & _
        "<h1>Overview of search results</h1>" & vbNewLine

        Dim sSummaryDataTableHeader As String
        sSummaryDataTableHeader = "<table  border=""1"" cellpadding=""1"" cellspacing=""0"">" & vbNewLine & _
         "<tr bgcolor=""#D8D4D2""><th>Name</th><th>Base query</th><th>URLs</th><th>Domains</th><th>Sites</th><th>STLDs</th><th>TLDs</th></tr>"
        ' Report type 1 uses link-audit wording and 0 uses query wording. Any other value returns
        ' an empty string, so overview.html then gets no head, heading or table opening.
        Select Case igReportType
            Case 1
                s_SummaryTablePageHeader = sSummaryTablePageHeader & "<p align=center><em>Table listing the URLs of pages from other web sites that contain a link to each web site in the list (site inlinks), as returned by the search engine on the date searched." & vbNewLine & "In addition, it contains the number of domains, sites, STLDs and TLDs containing one or more link to the site, as derived from the URL list. The <strong>site</strong> column is the best indicator of web impact: the number of sites linking to each given site.</em></p>" & vbNewLine & sSummaryDataTableHeader
            Case 0
                s_SummaryTablePageHeader = sSummaryTablePageHeader & "<p align=center><em>Table listing the URLs of pages matching the queries submitted." & vbNewLine & "In addition, it contains the number of domains, sites, STLDs and TLDs containing one or more URL matching the query, as derived from the URL list.</em></p>" & vbNewLine & sSummaryDataTableHeader
            Case Else
                s_SummaryTablePageHeader = ""
        End Select
    End Function

    ''' <summary>
    ''' Builds the top of index.html: HTML head, introduction, data-source notes, optional
    ''' short-results and markets summaries, and the opening of the Detailed Results list that the
    ''' caller fills and closes.
    ''' </summary>
    Function s_MainReportHeader _
	(Optional ByVal sLongResultsFileName As String = "", Optional ByVal bRequestUserToCloseBrowser As Boolean = False) As String
        Dim sExecutiveSummary As String
        Dim sIntroNote As String
        Dim sSearchEngine As String
        Dim sReportHeading As String
        Dim sDetailedResultsHeader As String
        Dim sCssStyle As String
        Dim sReportDate As String
        Dim sShortResultsFileName As String
        Dim sShortResultsSummary As String
        Dim sMarketsFileName As String
        Dim sMarketsSummary As String
        ' Get search engine name
		If InStr(sLongResultsFileName, "bing ") > 0 Then
			sSearchEngine = "Bing"
		ElseIf InStr(sLongResultsFileName, "yahoo ") > 0 Then
			sSearchEngine = "Yahoo!"
		ElseIf InStr(sLongResultsFileName, "Google ") > 0 Then
			sSearchEngine = "Google"
		Else
			sSearchEngine = "Bing"
		End If

		
        'Get results summary and search markets
		If InStr(sLongResultsFileName, "long results.txt") > 0 Then
            'Get results summary
            sShortResultsFileName = Replace(sLongResultsFileName, "50 long results.txt", "short results.txt")
			' The "50 long" replacement must come first. For "x 50 long results.txt" the order
			' here gives "x short results.txt", while the plain replacement alone would leave "x
			' 50 short results.txt".
			sShortResultsFileName = Replace(sShortResultsFileName, "long results.txt", "short results.txt")
            ' The markets name is derived from the short-results name before the fallback below,
            ' so it keeps the original folder.
            sMarketsFileName = s_GetSearchMarketFileNameFromShortResultsFileName(sShortResultsFileName)
            ' Change filename if short results filename doesn't exist
            If (Not System.IO.File.Exists(sShortResultsFileName)) Then
                Dim iFirstBackSlashPos As Integer
                Dim iLastBackSlashPos As Integer

                ' If the short-results file is missing, the last folder is dropped from its path,
                ' e.g. "C:\a\b\x short results.txt" becomes "C:\a\x short results.txt".
                iLastBackSlashPos = sShortResultsFileName.LastIndexOf("\")
                If iLastBackSlashPos > 0 Then
                    ' Searches for the previous backslash starting just before the last one. A
                    ' position of 0 or a missing one leaves the name unchanged.
                    iFirstBackSlashPos = sShortResultsFileName.LastIndexOf("\", iLastBackSlashPos - 1)
                    If iFirstBackSlashPos > 0 Then
                        sShortResultsFileName = sShortResultsFileName.Substring(0, iFirstBackSlashPos) &
                            sShortResultsFileName.Substring(iLastBackSlashPos)
                    End If
                End If
            End If
            'Get date file was created on
            Try
				' The report date is the input file's creation date in the long date format; if
				' reading it fails, a placeholder text is shown instead.
				sReportDate = Format(File.GetCreationTime(sLongResultsFileName).Date, "Long Date")
			Catch Exc As Exception
				sReportDate = " [-/-/2011] "
			End Try
			' Both helpers are only called for long-results inputs. On the other path
			' sMarketsSummary stays unassigned, and VB concatenation treats it as an empty string.
			Call GetShortResultsSummary(sShortResultsFileName, sShortResultsSummary)
			Call GetMarketsSummary(sMarketsFileName, sMarketsSummary)
		Else
			sReportDate = "[-/-/2013]"
			sShortResultsSummary = "<p>Short results summary not available.</p>"
		End If
		' Get the notice when a data set is commissioned to collect data.
		If bRequestUserToCloseBrowser = True Then
			sReportHeading = "<h1>This is the raw data used to make the network - Close to see the network</h1>"
		Else
			sReportHeading = "<h1>Search Engine Results Report</h1>"
		End If
		'Standard html header
		sCssStyle = "<!DOCTYPE HTML PUBLIC ""-//W3C//DTD HTML 4.01 Transitional//EN"">" & vbNewLine & _
		"<html>" & vbNewLine & _
		"<head>" & vbNewLine & _
		"<meta http-equiv=content-type content=""text/html; charset=UTF-8"">" & vbNewLine & _
		"<meta name=""robots"" content=""index"">" & vbNewLine & _
		 s_CssStyle
		'Standard results line and dataset commisioning date
		sIntroNote = "<ul>" & vbNewLine & _
		"  <li>Data from " & sSearchEngine & " via its <a href=""http://msdn.microsoft.com/en-us/library/dd251056.aspx"">Applications Programming Interface</a>. The results may be incomplete because search engines do not report all matching URLs for a search and do not index all web pages. Search engines also return a maximum of 1000 results per query and sometimes substantially fewer.</li>" & vbNewLine & _
	   sMarketsSummary & _
		"  <li>Data gathered on " & sReportDate & ".</li>" & vbNewLine & _
		"</ul>" & vbNewLine & vbNewLine
		
		'Detailed results heading
		sDetailedResultsHeader = "<h2>Detailed Results</h2>" & vbNewLine & _
		"<ul>"
		
		' Header line for other normal reports
		sExecutiveSummary  = "<p>Click to view the <a href=""overview.html"">main table of results</a>.</p>" & vbNewLine
		' Assigning output file header and title
		Select Case igReportType
			' Report type 1 writes fixed audit text with [x] placeholders and an image reference,
			' then ends with the opening of the detailed results list.
			Case 1
				s_MainReportHeader = sCssStyle & "   <title>Web Impact Audit</title>" & vbNewLine & _
				 "</head>" & vbNewLine & _
				"<body>" & vbNewLine & _
				"<h1>Web Impact Audit</h1>" & vbNewLine & _
				"<h2>Introduction</h2>" & vbNewLine & _
				"<p>This Web Impact Audit report presents a comparison of the links to [x] and a set of similar web sites. The set of similar sites are [x]. A comparison of links to sites is designed to reveal sites that are the most well-known on the web (i.e., high ""web impact""). In an academic context, sites with many links tend to be associated with more and higher quality research, although there are many exceptions to this rule.</p>" & vbNewLine & _
				sIntroNote & _
				"<h2>Executive summary</h2>" & vbNewLine & vbNewLine & _
				"<p><span class=""ExecutiveSummary"">The [x] has over [x] times the web impact of a range of other similar [x].</span></p>" & vbNewLine & _
				"<h2>Certification</h2>" & vbNewLine & _
				"<p>The <a href=""http://lab.northfield.example/"">Northfield Web Metrics Lab</a> at Eastbrook College, a world-leading centre for research into the calculation and interpretation of cybermetric indicators, certifies that:</p>" & vbNewLine & _
				"<ul>" & vbNewLine & _
				"  <li>Results reported in this paper were obtained by using state of the art calralor techniques and have been analysed in a way that has been chosen for reliability and not to advantage any particular site.</li>" & vbNewLine & _
				"  <li>No sites considered for the analyses have been left out or deliberately ignored to present more favourable results.</li>" & vbNewLine & _
				"  <li>The <strong>site column</strong> in the overview table, subject to the disclaimers below, are certified as a reasonable and not deliberately biased assessment of the relative impact of the collection of web sites reported.</ul>" & vbNewLine & _
				"</ul>" & vbNewLine & _
				"<p align=center><em>Figure showing the main findings: a comparison of the number of sites linking to the [x] web site with a range of other sites.</p>" & vbNewLine & _
				"<div align=center><img src=""sites.gif""></div>" & vbNewLine & _
				sExecutiveSummary & _
				"<h2>Disclaimers</h2>" & vbNewLine & _
				"<ul>" & vbNewLine & _
				"  <li>The figures reported should only be used for comparisons and do not represent complete results because it is impossible to obtain complete results.</li>" & vbNewLine & _
				"  <li>Although no sites have been deliberately left out of the analysis, the set of web sites may not necessarily be a complete set of sites in any sense, and the pages chosen may not be the best home pages.</li>" & vbNewLine & _
				"  <li>Although reasonable attempts have been made to eliminate spam from the results, it is possible that spam may influence the figures.</li>" & vbNewLine & _
				"  <li>The link measures use disadvantage newer sites because it takes a while for a web site to attract links from other sites, even if its owning organisation has high impact. They also disadvantage smaller organisations because larger organisations tend to naturally attract more links.</li>" & vbNewLine & _
				"</ul>" & vbNewLine & vbNewLine & _
				sDetailedResultsHeader
			Case 0
  	
				' Report type 0 is the only branch that includes the custom heading and the
				' short-results summary.
				s_MainReportHeader = sCssStyle & "   <title>Search Engine Results Report</title>" & vbNewLine & _
				"</head>" & vbNewLine & _
				"<body>" & vbNewLine & _
				sReportHeading & vbNewLine & _
				"<h2>Introduction</h2>" & vbNewLine & _
				"<p><span class=""ExecutiveSummary"">This report presents the results of a series of search engine queries, obtained from the URLs returned by the search engine.</span></p>" & vbNewLine & _
				sIntroNote & _
				"<p>Any queries with zero results are not shown in this report.</p>" & vbNewLine & vbNewLine & _
				sExecutiveSummary & sShortResultsSummary & vbNewLine & _
				sDetailedResultsHeader
			' Other report types give an empty header, so index.html then starts with the caller's
			' list items and no head.
			Case Else
				s_MainReportHeader = ""
		End Select
    End Function

    ''' <summary>
    ''' Derives the markets file name by dropping the extension and then everything after the
    ''' previous dot. For example "C:\d\run.x short results.txt" becomes "C:\d\run.markets.txt".
    ''' </summary>
    Public Function s_GetSearchMarketFileNameFromShortResultsFileName(ByRef sShortResultsFileName As String) As String
        Dim sDecimalStringWeNeedCharsAfterIt As String
        Dim iLastDotPos As Integer
        ' Empty or Nothing input returns an empty string, which GetMarketsSummary treats as "no
        ' markets file".
        If sShortResultsFileName Is Nothing OrElse sShortResultsFileName = "" Then
            s_GetSearchMarketFileNameFromShortResultsFileName = ""

        Else
            iLastDotPos = sShortResultsFileName.LastIndexOf(".")
            If iLastDotPos > 0 Then
                sDecimalStringWeNeedCharsAfterIt = sShortResultsFileName.Substring(0, iLastDotPos)
                ' With no second dot, the name is returned without its extension and without
                ' "markets.txt" appended.
                iLastDotPos = sDecimalStringWeNeedCharsAfterIt.LastIndexOf(".")
                If iLastDotPos > 0 Then
                    sDecimalStringWeNeedCharsAfterIt = sDecimalStringWeNeedCharsAfterIt.Substring(0, iLastDotPos + 1) & "markets.txt"
                End If
            End If
            ' If the name has no dot after its first character, the local is never assigned and
            ' Nothing is returned. VB compares Nothing equal to "", so GetMarketsSummary exits on
            ' it.
            s_GetSearchMarketFileNameFromShortResultsFileName = sDecimalStringWeNeedCharsAfterIt
        End If
    End Function

    ''' <summary>
    ''' Turns the markets file into one &lt;li&gt; line for the index page introduction, or leaves
    ''' it empty when there is no usable file name or file.
    ''' </summary>
    Private Sub GetMarketsSummary(ByRef sMarketsFileName As String, ByRef sMarketsSummary As String)
        Dim sMarket As String
        Dim osr_Markets As StreamReader

        ' Cleared first so every early exit leaves an empty string rather than an earlier value.
        sMarketsSummary = ""
        ' Checking to see if the markets file exists.
        Try

            If sMarketsFileName = "" Then Exit Sub
            If (Not System.IO.File.Exists(sMarketsFileName)) Then Exit Sub
            osr_Markets = New StreamReader(sMarketsFileName)
            sMarket = osr_Markets.ReadLine()
            ' Reading stops at end of file; blank lines are skipped.
            Do While (sMarket IsNot Nothing)
                ' Joins non-blank lines with a leading space each, e.g. lines "en-GB" and "en-US"
                ' give " en-GB en-US".
                If sMarket <> "" Then sMarketsSummary = sMarketsSummary & " " & sMarket
                sMarket = osr_Markets.ReadLine()
            Loop
            osr_Markets.Close()
            sMarketsSummary = "  <li>Each query was submitted separately for each of the following <a href=""http://msdn.microsoft.com/en-us/library/dd251064.aspx"">search markets:</a>" & sMarketsSummary & " and the results combined.</li>"
        Catch Excep As Exception
            ' Any read failure replaces the list item with a paragraph naming the file.
            sMarketsSummary = "<p>" & sMarketsFileName & " markets file reading error.</p>"
        End Try
    End Sub

    ''' <summary>
    ''' Copies the short-results file into a &lt;pre&gt; block for the index page. The first
    ''' tab-separated column is kept only when bgReportHCEs is set.
    ''' </summary>
    Private Sub GetShortResultsSummary(ByRef sShortResultsFileName As String, ByRef sShortResultsSummary As String)
        Dim sShortResultsLine As String
        Dim osr_ShortResultsFile As StreamReader

        ' Checking to see if the short results file exists.
        Try
            osr_ShortResultsFile = New StreamReader(sShortResultsFileName)
            ' The header line must match the column layout chosen in the loop: three labels with
            ' estimated hits, or the query and URL labels otherwise.
            If bgReportHCEs = True Then
                sShortResultsSummary = "<pre>" & vbNewLine &
                    "EstHits" & vbTab & "Query Submitted" & vbTab & "Matching URLs (before spam filtering)" & vbNewLine
            Else
                sShortResultsSummary = "<pre>" & vbNewLine &
                    "Query Submitted" & vbTab & vbTab & "Matching URLs (before spam filtering)" & vbNewLine
            End If
            sShortResultsLine = osr_ShortResultsFile.ReadLine()
            ' As with the markets file, reading stops at end of file.
            Do While (sShortResultsLine IsNot Nothing)
                ' Lines without a tab are kept whole in both modes.
                If bgReportHCEs = True OrElse sShortResultsLine.IndexOf(vbTab) < 0 Then
                    sShortResultsSummary = sShortResultsSummary & sShortResultsLine & vbNewLine
                Else
                    ' Drops everything up to and including the first tab, e.g.
                    ' "1200<tab>cats<tab>950" becomes "cats<tab>950".
                    sShortResultsSummary = sShortResultsSummary &
                        sShortResultsLine.Substring(sShortResultsLine.IndexOf(vbTab) + 1) & vbNewLine
                End If
                sShortResultsLine = osr_ShortResultsFile.ReadLine()
            Loop
            sShortResultsSummary = sShortResultsSummary & "</pre>"
            osr_ShortResultsFile.Close()
        Catch Excep As Exception
            ' Any failure, including a missing file, replaces the whole block with a single
            ' message paragraph.
            sShortResultsSummary = "<p>Short results summary not available error.</p>"
        End Try
    End Sub

End Module
