Partial Module GenericSearch
    'Common code for all search engines - including search engine APIs where used

    Public objgFrmSearchWindow As PelneRel.Search 'this object is used for printing info / error messages to the form user
    Public objgSearchWindowProgressBar As ProgressBar 'this object is used to pass the progress bar from frmSearch
    Dim igDownloadURLCount As Integer 'Tracks how many URL additions have been made to the list so far
    Dim sgDownloadURL() As String 'List of URLs found in the search that have been downloaded
    ''' <summary>
    ''' This and the next array are passed with sgDownloadURL to the trie routine and must always be
    ''' resized with it.
    ''' </summary>
    Dim igDownloadURLLessPtr() As Integer
    Dim igDownloadURLMorePtr() As Integer
    ''' <summary>
    ''' Zero means the download arrays are not allocated yet. The first URL that needs downloading
    ''' allocates them.
    ''' </summary>
    Dim igDownloadURLMax As Integer = 0
    Public bgUseSiteSizeSearchesInNetworkDiagrams As Boolean = False
    ''' <summary>
    ''' A split subquery longer than this many characters is not searched.
    ''' </summary>
    Public igMaxQueryLengthChars As Integer = 250
    ''' <summary>
    ''' A query is only split while its word count (spaces + 1) is below this.
    ''' </summary>
    Public igMaxQueryLengthWords As Integer = 20
    ''' <summary>
    ''' The deepest recursion level at which a query may still split.
    ''' </summary>
    Public igMaxQuerySplittingLevel As Integer = 20
    ''' <summary>
    ''' Passed as the auto-pause flag to PauseOrEndSearches when the budget runs low.
    ''' </summary>
    Public bgAutoPause24Hours As Boolean = False
    ''' <summary>
    ''' When this and bgUsePageCounts are both set, a row of page counts is written for each query.
    ''' </summary>
    Public bgGetAllSearchEngineMatches As Boolean = True
    Public bgUsePageCounts As Boolean = False

    ''' <summary>
    ''' Engine codes taken by GetAndPrintMatchesForSearchQuery. Only 1, 5, 6 and 7 have a branch
    ''' there.
    ''' </summary>
    Public Const Bing_SEARCH As Integer = 1
    Public Const YAHOO_SEARCH As Integer = 3 'Yahoo rapidAPI no longer works and the Bing forms-based method provides better results so Yahoo searching is no longer included in this version
    Public Const Google_CUSTOM_SEARCH As Integer = 5
    Public Const BingV5_SEARCH As Integer = 6
    Public Const Gigablast_SEARCH As Integer = 7

    ''' <summary>
    ''' Builds sSubdomainList with repeated site: searches. Each search excludes the current
    ''' subdomain and up to three before it, so the engine returns pages from domains not yet
    ''' listed. The list grows while the loop runs, and the loop ends only when the pointer catches
    ''' up with the total.
    ''' </summary>
    Sub GetAllSubdomainsOfWebSite(ByRef sOriginalSite As String, ByRef sBaseQuery As String, ByRef sSubdomainList() As String, ByRef iSubdomainListLessPtr() As Integer, ByRef iSubdomainListMorePtr() As Integer, ByRef iSubdomainListTotal As Integer,
                            ByVal sUserCode As String, ByVal iSearchesMade As Integer, ByVal iSearchesMax As Integer, ByRef frmSearch As PelneRel.Search)
        '---------------------OCTOBER 2012 BING ONWARD VERSION---------------------------------------------------------
        'This gets a list of all the subdomains in a website (maximum the total search engine matches for that query, currently 1000 in Bing).

        Dim iResultURLsTotal As Integer

        ' Buffers sized for the 1000-match ceiling. Results are read from index 1.
        Dim iPageCounts(1000) As Integer
        Dim iPageCountsCount As Integer

        Dim sResultURLs(1000) As String
        Dim sResultTitles(1000) As String
        Dim sResultSnippets(1000) As String

        Dim iResultURLsLessPtr(1000) As Integer
        Dim iResultURLsMorePtr(1000) As Integer

        Dim sQuery As String
        Dim iPtr As Integer

        sQuery = sBaseQuery & " site:" & sOriginalSite
        iPtr = 1
        iSubdomainListTotal = 0
        ' This fills entry 1 before any search, so result domains start at position 2, which is
        ' where the exclusion loop begins.
        Trie.i_GetTriePositionForString(sBaseQuery, sSubdomainList, iSubdomainListLessPtr, iSubdomainListMorePtr, _
            iSubdomainListTotal, False)
        iPtr = 1
        frmSearch.Text = sBaseQuery
        System.Windows.Forms.Application.DoEvents()
        ' The first search has no -site: exclusions.
        GetMatchesForAzureBingWebQuery(sQuery, iPageCounts, iPageCountsCount, iSearchesMax, sUserCode, sResultURLs, _
            iResultURLsLessPtr, iResultURLsMorePtr, iResultURLsTotal, sResultTitles, sResultSnippets, iSearchesMade)
        AddDomainsOfURLsToList(sResultURLs, iResultURLsTotal, sSubdomainList, iSubdomainListLessPtr, iSubdomainListMorePtr, iSubdomainListTotal)
        ' Cleared after each batch is added, so an old total is not carried into the next call.
        iResultURLsTotal = 0
        ' The list keeps growing as results add new domains. If a search adds nothing new, the
        ' pointer reaches the total and the loop stops.
        Do While iSubdomainListTotal > iPtr
            iPtr = iPtr + 1
            ' At iPtr = 5 the query excludes entries 5, 4, 3 and 2. At iPtr = 2 it excludes only
            ' entry 2.
            sQuery = sBaseQuery & " site:" & sOriginalSite & " -site:" & sSubdomainList(iPtr)
            If iPtr > 2 Then sQuery = sQuery & " -site:" & sSubdomainList(iPtr - 1)
            If iPtr > 3 Then sQuery = sQuery & " -site:" & sSubdomainList(iPtr - 2)
            If iPtr > 4 Then sQuery = sQuery & " -site:" & sSubdomainList(iPtr - 3)
            frmSearch.Text = CStr(iPtr) & "/" & CStr(iSubdomainListTotal) & ": " & sQuery
            System.Windows.Forms.Application.DoEvents()
            GetMatchesForAzureBingWebQuery(sQuery, iPageCounts, iPageCountsCount, iSearchesMax, sUserCode, sResultURLs, _
                iResultURLsLessPtr, iResultURLsMorePtr, iResultURLsTotal, sResultTitles, sResultSnippets, iSearchesMade)
            AddDomainsOfURLsToList(sResultURLs, iResultURLsTotal, sSubdomainList, iSubdomainListLessPtr, iSubdomainListMorePtr, iSubdomainListTotal)
            iResultURLsTotal = 0
        Loop
    End Sub
    ''' <summary>
    ''' Adds the domain of each result URL, from index 1 to iResultURLsTotal, to the subdomain trie.
    ''' A total of 0 adds nothing.
    ''' </summary>
    Private Sub AddDomainsOfURLsToList(ByVal sResultsURLList() As String, ByVal iResultURLsTotal As Integer, ByRef sSubdomainList() As String, _
                  ByRef iSubdomainListLessPtr() As Integer, ByRef iSubdomainListMorePtr() As Integer, ByRef iSubdomainListTotal As Integer)
        Dim sDomain As String
        Dim iPtr As Integer
        For iPtr = 1 To iResultURLsTotal
            sDomain = s_DomainNameOfURL(sResultsURLList(iPtr), False, False)
            Trie.i_GetTriePositionForString(sDomain, sSubdomainList, iSubdomainListLessPtr, iSubdomainListMorePtr, _
                iSubdomainListTotal, False)
        Next

    End Sub
    ''' <summary>
    ''' Runs one query on the chosen engine. It writes each result to swOutLong and one summary line
    ''' to swOutShort, and can download new result pages to pull out links. When the match count is
    ''' high enough it splits the query into two subqueries and calls itself on each. iSearchesMade
    ''' and iMaxSearches are passed by reference through every level, so the search budget is shared
    ''' across the whole recursion.
    ''' </summary>
    Sub GetAndPrintMatchesForSearchQuery(ByVal iSearchEngine As Integer, ByVal sQuery As String, ByVal sQueryDescriptionLine As String, _
            ByRef swOutShort As System.IO.StreamWriter, ByRef swOutLong As System.IO.StreamWriter, ByRef swPageCounts As System.IO.StreamWriter, _
            ByVal iMaxMonthlySearches As Integer, ByRef iMaxSearches As Integer, ByVal sUserCode As String, _
            ByVal bReportSnippets As Boolean, ByRef iSearchesMade As Integer, Optional ByVal iQuerySplittingLevel As Integer = 0, _
            Optional ByVal iMinResultsToSplitQuery As Integer = 1000, Optional ByVal fProportionOfResultsToSplitQuery As Single = 0.2, _
            Optional ByVal bSaveVocabularies As Boolean = False, Optional sRootFileName As String = "", Optional ByRef iConsolidatedTotalResults As Integer = 0, _
            Optional ByVal bDownloadURLs As Boolean = False, Optional ByRef swDownload As System.IO.StreamWriter = Nothing, _
            Optional ByRef sLinkTextToExtract As String = "")
        'Note that this subroutine is also used to clean up names & domains files so it can read in automatic searches such as those ending with "-site:???.??? -site:???.???"

        Dim iPageCounts(1000) As Integer
        Dim iPageCountsCount As Integer

        Dim sResultURLs(2000) As String
        Dim sResultTitles(2000) As String
        Dim sResultSnippets(2000) As String

        Dim iResultURLsLessPtr(2000) As Integer
        Dim iResultURLsMorePtr(2000) As Integer

        Dim iResultURLsTotal, iDownloadURLCountBefore As Integer
        Dim sFullQueryDescriptionLine As String
        Dim iPageCountColumns, i, iPtr, iTabAt As Integer

        Dim sQuerySplit1 As String
        Dim sQuerySplit2 As String
        Dim iTempHoldResultsFound As Integer
        Dim bWebServiceFatalError As Boolean
        Dim iPageCountsDownloadRequested As Integer = 50

        Dim iResultsFound1, iResultsFound2 As Integer

        ' This holds the position of the first tab. Only the text before it is used as the
        ' description.
        iTabAt = sQueryDescriptionLine.IndexOf(vbTab)
        If iTabAt >= 0 Then
            sFullQueryDescriptionLine = sQueryDescriptionLine.Substring(0, iTabAt)
        Else
            sFullQueryDescriptionLine = sQueryDescriptionLine
        End If
        ' Every engine fills the same arrays from index 1. iPageCounts(1) is read below as the
        ' total match count.
        Select Case iSearchEngine
            Case Bing_SEARCH
                GetMatchesForAzureBingWebQuery(sQuery, _
                    iPageCounts, iPageCountsCount, iMaxSearches, _
                    sUserCode, sResultURLs, iResultURLsLessPtr, _
                    iResultURLsMorePtr, iResultURLsTotal, _
                    sResultTitles, sResultSnippets, iSearchesMade)
            Case BingV5_SEARCH
                GetMatchesForBingCognitiveServicesWebQuery(sQuery, _
                        iPageCounts, iPageCountsCount, iMaxSearches, _
                        sUserCode, sResultURLs, iResultURLsLessPtr, _
                        iResultURLsMorePtr, iResultURLsTotal, _
                        sResultTitles, sResultSnippets, iSearchesMade)
            Case Google_CUSTOM_SEARCH
                GoogleCustomSearch.GetMatchesForGoogleCustomSearchWebQuery(sQuery, iMaxSearches, iPageCounts, iPageCountsCount, sResultURLs, iResultURLsLessPtr, iResultURLsMorePtr, iResultURLsTotal, sResultTitles, _
                        sResultSnippets, iSearchesMade, objgFrmSearchWindow)
            Case Gigablast_SEARCH
                Gigablast.GetMatchesForGigablastWebQuery(sQuery, iMaxSearches, iPageCounts, iPageCountsCount, sResultURLs, iResultURLsLessPtr, iResultURLsMorePtr, iResultURLsTotal, sResultTitles, _
                        sResultSnippets, iSearchesMade, objgFrmSearchWindow)
            ' Unknown codes, YAHOO_SEARCH among them, show a message and leave the result total at
            ' 0. Only a summary line of zeros follows.
            Case Else
                MsgBox("GetAndPrintMatchesForSearchQuery ERROR! Unknown search engine! " & CStr(iSearchEngine))
        End Select

        ' 1000 / 50 gives 20, the number of page-count columns written per query below.
        iPageCountColumns = 1000 / iPageCountsDownloadRequested
        For i = 1 To iResultURLsTotal
            If bReportSnippets Then
                swOutLong.WriteLine(sResultURLs(i) & vbTab & sResultTitles(i) & vbTab & sFullQueryDescriptionLine & vbTab & sResultSnippets(i).Replace(Chr(34), "'"))
            Else
                swOutLong.WriteLine(sResultURLs(i) & vbTab & sResultTitles(i) & vbTab & sFullQueryDescriptionLine)
            End If
            If bDownloadURLs Then
                ' The first URL to download allocates 50000 slots. When full, the three arrays
                ' double to 100000, 200000 and so on, and Preserve keeps the stored URLs and their
                ' links.
                If igDownloadURLMax = 0 Then
                    igDownloadURLMax = 50000
                    ReDim sgDownloadURL(igDownloadURLMax)
                    ReDim igDownloadURLLessPtr(igDownloadURLMax)
                    ReDim igDownloadURLMorePtr(igDownloadURLMax)
                ElseIf igDownloadURLCount = igDownloadURLMax Then
                    igDownloadURLMax = igDownloadURLMax * 2
                    ReDim Preserve sgDownloadURL(igDownloadURLMax)
                    ReDim Preserve igDownloadURLLessPtr(igDownloadURLMax)
                    ReDim Preserve igDownloadURLMorePtr(igDownloadURLMax)
                End If
                ' iDownloadURLCountBefore holds the count from before the insert. The page is
                ' downloaded only if the call raised the count, so a URL stored earlier in the run
                ' is not fetched again. The store is module level, so it lasts across calls and
                ' queries.
                iDownloadURLCountBefore = igDownloadURLCount
                Trie.i_GetTriePositionForString(sResultURLs(i), sgDownloadURL, igDownloadURLLessPtr, igDownloadURLMorePtr,
                                               igDownloadURLCount, False)
                If igDownloadURLCount > iDownloadURLCountBefore Then
                    ' Failures to download or parse a page are ignored, so one bad page does not
                    ' stop the result loop.
                    Try
                        objgFrmSearchWindow.Text = "Downloading to extract links: " & CStr(i) & "/" & CStr(iResultURLsTotal) & "  " & sResultURLs(i)
                        System.Windows.Forms.Application.DoEvents()
                        WebDownload.Download(sResultURLs(i))
                        ' This reads the page from httpClass.sgHTML, so it must come after the
                        ' Download call for the same URL.
                        PrintMatchingLinksToFile(httpClass.sgHTML, sLinkTextToExtract, sResultURLs(i), swDownload)
                    Catch ex As Exception

                    End Try
                End If
            End If
        Next
        'this section deals with the number of matches found for the entire search if allowed by the search engine & resets iResultsFound to that value instead of the lower total of results downloaded which is used if this section is missed 
        If bgGetAllSearchEngineMatches Then
            If bgUsePageCounts Then
                ' Each query row has exactly 20 columns. A column past the counts returned, or
                ' with a zero count, is written as -9.
                For iPtr = 1 To iPageCountColumns
                    If iPtr <= iPageCountsCount And iPageCounts(iPtr) > 0 Then
                        ' This is overwritten on each positive column, so it ends as the last
                        ' positive count in the row, not the first.
                        iTempHoldResultsFound = iPageCounts(iPtr)
                        swPageCounts.Write(CStr(iPageCounts(iPtr)) & vbTab) 'write out the page count and reset resultsfound to the Google value
                    Else
                        swPageCounts.Write("-9" & vbTab)
                    End If
                Next iPtr
                swPageCounts.WriteLine(sFullQueryDescriptionLine) 'in this version the total of page counts for different sites is not used 
            Else
                iTempHoldResultsFound = iPageCounts(1) 'In this version the total page count is not used
            End If
        Else
            iTempHoldResultsFound = iPageCounts(1)
        End If
        ' Summary line: total reported by the engine, the description, then the number of result
        ' URLs actually returned.
        swOutShort.WriteLine(CStr(iPageCounts(1)) & vbTab & sFullQueryDescriptionLine & vbTab & CStr(iResultURLsTotal))
        'and if there are enough matches & allowed by the user or search engine, subdivide the query & search again at the maximum recursion level
        If bWebServiceFatalError AndAlso MsgBox("Give up due to fatal error getting data from web service? (Sets queries=999999)", MsgBoxStyle.YesNo, "GenericSearch.GetAndPrintMatches") = MsgBoxResult.Yes Then
            iSearchesMade = 999999
        ElseIf iQuerySplittingLevel > 0 And iQuerySplittingLevel <= igMaxQuerySplittingLevel And i_CountSpacesInString(sQuery) + 1 < igMaxQueryLengthWords And (iTempHoldResultsFound >= iMinResultsToSplitQuery Or iResultURLsTotal >= iMinResultsToSplitQuery) Then
            ' The two subqueries are built from this query's snippets and titles. If none can be
            ' built, nothing is searched and the consolidated total below becomes 0 + 0 = 0, not
            ' this query's own count.
            If SubQueryGenerator.b_GenerateTwoSubQueries(sQuery, sResultTitles, sResultSnippets, iResultURLsTotal, fProportionOfResultsToSplitQuery, sRootFileName, bSaveVocabularies, sQuerySplit1, sQuerySplit2) = True Then
                ' The budget is checked before each subquery, keeping a margin of 20 searches in
                ' hand.
                If iSearchesMade > iMaxSearches - 20 Then PauseOrEndSearches(iMaxSearches, iMaxMonthlySearches, bgAutoPause24Hours)
                objgFrmSearchWindow.Text = Format(iSearchesMade) & "/" & Format(iMaxSearches) & " " & sQuery
                ' Two steps are added to the bar's maximum before the subqueries run. Each
                ' subquery then moves the value by one, even when it was skipped for length.
                objgSearchWindowProgressBar.Maximum = objgSearchWindowProgressBar.Maximum + 2
                System.Windows.Forms.Application.DoEvents()
                ' A subquery longer than igMaxQueryLengthChars is not searched, and its
                ' consolidated share stays 0.
                If Len(sQuerySplit1) <= igMaxQueryLengthChars Then
                    ' The description keeps the text before the first " [" and adds the new
                    ' subquery in brackets, so a nested split shows only the latest subquery.
                    ' Child calls pass False for downloading, so links are only extracted at the
                    ' top level.
                    GetAndPrintMatchesForSearchQuery(iSearchEngine, sQuerySplit1, s_ChopEndingSquareBrackets(sQueryDescriptionLine) & " [" & sQuerySplit1 & "]", swOutShort, swOutLong, swPageCounts, iMaxMonthlySearches, iMaxSearches, sUserCode, bReportSnippets, iSearchesMade, iQuerySplittingLevel + 1, iMinResultsToSplitQuery, fProportionOfResultsToSplitQuery, bSaveVocabularies, sRootFileName, iResultsFound1, False, Nothing, "")
                End If
                If iSearchesMade > iMaxSearches - 20 Then PauseOrEndSearches(iMaxSearches, iMaxMonthlySearches, bgAutoPause24Hours)
                objgFrmSearchWindow.Text = Format(iSearchesMade) & "/" & Format(iMaxSearches) & " " & sQuery
                objgSearchWindowProgressBar.Value = objgSearchWindowProgressBar.Value + 1
                System.Windows.Forms.Application.DoEvents()
                If Len(sQuerySplit2) <= igMaxQueryLengthChars Then
                    GetAndPrintMatchesForSearchQuery(iSearchEngine, sQuerySplit2, s_ChopEndingSquareBrackets(sQueryDescriptionLine) & " [" & sQuerySplit2 & "]", swOutShort, swOutLong, swPageCounts, iMaxMonthlySearches, iMaxSearches, sUserCode, bReportSnippets, iSearchesMade, iQuerySplittingLevel + 1, iMinResultsToSplitQuery, fProportionOfResultsToSplitQuery, bSaveVocabularies, sRootFileName, iResultsFound2, False, Nothing, "")
                End If
                objgSearchWindowProgressBar.Value = objgSearchWindowProgressBar.Value + 1
            End If
            ' VB checks integer overflow by default, so a sum past Int32 raises an exception and
            ' the total is capped instead. For example, 2,000,000,000 + 2,000,000,000 gives
            ' Int32.MaxValue.
            Try
                iConsolidatedTotalResults = iResultsFound1 + iResultsFound2
            Catch ex As Exception
                iConsolidatedTotalResults = System.Int32.MaxValue
            End Try
        Else
            ' With no split, the total kept from the page-count section is what goes back to the
            ' caller.
            iConsolidatedTotalResults = iTempHoldResultsFound
        End If
    End Sub
    ''' <summary>
    ''' Scans the page for each occurrence of sLinkTextToExtract and takes the double-quoted value
    ''' around it. A value is written with its source URL only if it contains "http" and no space,
    ''' tab, CR or LF.
    ''' </summary>
    Private Sub PrintMatchingLinksToFile(ByRef sHTML As String, ByRef sLinkTextToExtract As String, ByRef sSourceURL As String, ByRef swDownload As System.IO.StreamWriter)
        Dim iStartLinkPosn, iStartQuotePosn, iFinishQuotePosn As Integer
        Dim sLink As String

        ' Pages under 50 characters are skipped. This also keeps the start index used below within
        ' the string.
        If sHTML = Nothing OrElse sHTML.Length < 50 Then Exit Sub
        ' The first search starts at index 49, so a match in the first 49 characters is never
        ' used.
        iStartLinkPosn = 48 'deal with strange empty link results
        ' Each search restarts one past the last match. The loop ends when IndexOf returns -1.
        Do Until iStartLinkPosn < 0
            iStartLinkPosn = sHTML.IndexOf(sLinkTextToExtract, iStartLinkPosn + 1)
            If iStartLinkPosn > 0 Then
                iStartQuotePosn = sHTML.LastIndexOf("""", iStartLinkPosn)
                iFinishQuotePosn = sHTML.IndexOf("""", iStartLinkPosn)
                ' A result above 0 also rules out a quote at index 0.
                If iStartQuotePosn > 0 And iFinishQuotePosn > 0 Then
                    sLink = sHTML.Substring(iStartQuotePosn + 1, iFinishQuotePosn - iStartQuotePosn - 1)
                    If sLink.IndexOf(" ") = -1 Then
                        If sLink.IndexOf("http") >= 0 Then
                            If sLink.IndexOf(vbCr) = -1 Then
                                If sLink.IndexOf(vbLf) = -1 Then
                                    If sLink.IndexOf(vbTab) = -1 Then swDownload.WriteLine(sLink & vbTab & sSourceURL)
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        Loop
    End Sub
    ''' <summary>
    ''' This is called when the search budget runs low. With auto-pause, the thread sleeps 31 days
    ''' and then adds iSearchesToAdd to the budget. Otherwise the user types a new budget. A budget
    ''' of zero ends the program. The caller passes bgAutoPause24Hours as the auto-pause flag.
    ''' </summary>
    Sub PauseOrEndSearches(ByRef iMaxSearches As Integer, Optional ByVal iSearchesToAdd As Integer = 0, Optional ByVal bAutoPause31Days As Boolean = False)
        Dim sOutput As String
        If bAutoPause31Days Then
            If Not objgFrmSearchWindow Is Nothing Then
                ' DoEvents lets the title repaint before the thread blocks for the whole pause.
                objgFrmSearchWindow.Text = "Pausing 31 days until " & Format(Now.AddDays(31), "General date")
                System.Windows.Forms.Application.DoEvents()
            End If
            ' Two sleeps are used because Thread.Sleep takes an Int32 count of milliseconds, which
            ' tops out near 24.8 days. 31 days is 2,678,400,000 ms, too large for one call.
            System.Threading.Thread.Sleep(1296000000) 'Pause for 15 days
            System.Threading.Thread.Sleep(1382400000) 'and a further 16 days
            iMaxSearches = iMaxSearches + iSearchesToAdd
        Else
            sOutput = InputBox("Click the OK button after a 1 month pause from " & Format(Now, "General Date") & "!" & vbCrLf & "If you enter zero then the program will shut down now instead. (Add 5000 to the max queries shown below if using Bing - no need to wait if you have another key)", _
                              "You have run out of queries to submit!", CStr(iMaxSearches))
            ' Val gives 0 for blank or non-numeric text, so Cancel or a typo ends the program on
            ' the next line.
            iMaxSearches = Val(sOutput)
        End If
        ' End halts the application at once, so output writers still open in the callers are not
        ' closed here.
        If iMaxSearches = 0 Then End
        ' The bar's range follows the new budget.
        objgSearchWindowProgressBar.Maximum = iMaxSearches
    End Sub
    Public Function s_ChopEndingSquareBrackets(ByVal sString As String) As String
        'Chops strings ending with comments in square brackets 
        Dim ptr As Integer
        ' Cuts at the first " [", not the last, so 'q [a] [b]' gives 'q'.
        ptr = InStr(sString, " [")
        If ptr > 0 Then
            Return Left(sString, ptr - 1)
        Else
            Return sString
        End If
    End Function
    ''' <summary>
    ''' Counts every space, so doubled spaces count twice. Callers add 1 to get a word count.
    ''' </summary>
    Private Function i_CountSpacesInString(ByVal sString As String) As Integer
        'Used in (but designed for) counting terms in the search queries
        Dim sChar1 As String
        Dim i, ptr As Integer

        ptr = Len(sString)
        For i = 1 To ptr
            sChar1 = Mid(sString, i, 1)
            If sChar1 = " " Then i_CountSpacesInString = i_CountSpacesInString + 1
        Next
    End Function
    Public Sub MakeMultipleCoWebNetworkSearches(ByVal sInputWebSiteFile As String, ByVal sSearchExtra As String, ByVal bAddQuotes As Boolean, ByVal bExcludeEntireSites As Boolean, ByVal bGetLinksToHomePageOnly As Boolean,
                                               ByVal sCotitleSearchFile As String, ByVal sCoURLciteSearchFile As String)
        'Reads the web site file as output by the name extractor and then creates two files of boolean OR complex searches 
        'the first makes co-title network requests using the website names
        'the second makes co-URL citation requests using the website domains
        Dim iWebSiteCount As Integer
        Dim iWebSiteNames(), iWebSiteDomains() As Integer
        Dim bIncludesTitles As Boolean
        Dim sWebSiteNames(,) As String
        Dim sWebSiteDomains(,) As String
        Dim sOriginalWebSiteURL() As String

        ' A leading space lets the extra terms be added straight after a query. An empty extra
        ' becomes a single space.
        sSearchExtra = " " & sSearchExtra.Trim

        ReadNamesAndDomainsFile(sInputWebSiteFile, bAddQuotes, sWebSiteNames, sWebSiteDomains, sOriginalWebSiteURL, iWebSiteCount, iWebSiteNames, iWebSiteDomains, bIncludesTitles)
        If bIncludesTitles Then MakeCotitleSearches(sSearchExtra, bExcludeEntireSites, sWebSiteNames, sWebSiteDomains, sOriginalWebSiteURL, iWebSiteCount, iWebSiteNames, iWebSiteDomains, sCotitleSearchFile)
        MakeCoURLCitationSearches(sSearchExtra, bExcludeEntireSites, sWebSiteDomains, iWebSiteCount, iWebSiteDomains, sCoURLciteSearchFile)

    End Sub

    Public Sub ConvertTitleOrURLcitationOrLinkSearchesToPajek(ByVal sInputWebSiteFile As String, ByVal sInputNetworkResultsFile As String, ByVal bLongResultsFile As Boolean, ByVal iADM As Integer,
                                                           ByVal bUseExactURLCountsInShortResults As Boolean, ByRef sExtraText As String, ByVal iMinURLFrequencyToRemove As Integer, ByVal sOutputPajekNetwork As String)
        'This converts a commention or cotitle or URL citation or site title search file or URL citation search file (direct or co) into Pajek input format file 
        Dim bIncludesTitles As Boolean
        Dim sWebSiteNames(,) As String
        Dim sWebSiteDomains(,) As String
        Dim sOriginalWebSiteURL() As String
        Dim iWebSiteCount As Integer
        Dim iWebSiteNames(), iWebSiteDomains() As Integer
        Dim sFileWithoutDuplicates As String
        Dim bColinks As Boolean


        ' A threshold of 0 or 1 means no filtering. Otherwise a filtered copy is written: with 5,
        ' 'x long results.txt' becomes 'x_5_freq URLs removed_ long results.txt'.
        If iMinURLFrequencyToRemove > 1 Then
            sFileWithoutDuplicates = s_InsertTextIntoURLOrPutAtEnd(sInputNetworkResultsFile, CStr(iMinURLFrequencyToRemove) & "_freq URLs removed", " long results.txt")
            RemoveTooFrequentURLsFromLongResultsFile(sInputNetworkResultsFile, iMinURLFrequencyToRemove, sFileWithoutDuplicates)
        Else
            sFileWithoutDuplicates = sInputNetworkResultsFile
        End If

        ReadNamesAndDomainsFile(sInputWebSiteFile, False, sWebSiteNames, sWebSiteDomains, sOriginalWebSiteURL, iWebSiteCount, iWebSiteNames, iWebSiteDomains, bIncludesTitles)
        ' The network type comes from marker text in the file name, and IndexOf > 0 means the
        ' marker cannot start the name. Co-types build a symmetric network.
        If sFileWithoutDuplicates.IndexOf(" coinlinkSch") > 0 Or sFileWithoutDuplicates.IndexOf(" cotitleSch") > 0 Or sFileWithoutDuplicates.IndexOf(" coURLciteSch") > 0 Then
            bColinks = True
        ElseIf sFileWithoutDuplicates.IndexOf(" directLinkSch") > 0 Or sFileWithoutDuplicates.IndexOf(" directTitleSch") > 0 Or sFileWithoutDuplicates.IndexOf(" directURLciteSch") > 0 Then
            bColinks = False
        Else
            ' With no known marker, nothing is written.
            MsgBox("Unknown file type!" & sFileWithoutDuplicates & vbCrLf & "Doesn't contain standard text (e.g., directURLciteSch)")
            Exit Sub
        End If
        ConvertSearchToPajek(sFileWithoutDuplicates, bColinks, bLongResultsFile, iADM, bUseExactURLCountsInShortResults, sWebSiteNames, sWebSiteDomains, iWebSiteNames, iWebSiteDomains, iWebSiteCount, sExtraText, sOutputPajekNetwork)
    End Sub
    Public Sub ConvertTitleInlinkSearchesToPajek(ByVal sInputNamesAndDomainsFile As String, ByVal bInputNamesAndDomainsFileIsShortResults As Boolean, ByVal sInputSiteInlinkResultsFile As String, ByVal bLongResultsFile As Boolean, ByVal bUseExactURLCountsInShortResults As Boolean, ByRef sExtraText As String, ByVal iMinURLFrequencyToRemove As Integer,
                                                           ByVal sOutputPajekFileDirect As String, ByVal sOutputPajekFileCoinlink As String)
        'This converts a title & URL co-inlink search query file into Pajek input format file 
        Dim bIncludesTitles As Boolean
        Dim sWebSiteNames(,) As String
        Dim sWebSiteDomains(,) As String
        Dim sOriginalWebSiteURL() As String
        Dim iWebSiteCount As Integer
        Dim iWebSiteNames(), iWebSiteDomains() As Integer
        Dim sFileWithoutDuplicates As String

        If iMinURLFrequencyToRemove > 1 Then
            sFileWithoutDuplicates = s_InsertTextIntoURLOrPutAtEnd(sInputSiteInlinkResultsFile, CStr(iMinURLFrequencyToRemove) & "_freq URLs removed", " long results.txt")
            RemoveTooFrequentURLsFromLongResultsFile(sInputSiteInlinkResultsFile, iMinURLFrequencyToRemove, sFileWithoutDuplicates)
        Else
            sFileWithoutDuplicates = sInputSiteInlinkResultsFile
        End If

        ' A short-results file is read as queries with -site: parts. Anything else is read as a
        ' names and domains file.
        If bInputNamesAndDomainsFileIsShortResults Then
            ReadNamesAndDomainsFromSiteInlinkQueryFile(sInputNamesAndDomainsFile, False, sWebSiteNames, sWebSiteDomains, sOriginalWebSiteURL, iWebSiteCount, iWebSiteNames, iWebSiteDomains, bIncludesTitles)
        Else
            ReadNamesAndDomainsFile(sInputNamesAndDomainsFile, False, sWebSiteNames, sWebSiteDomains, sOriginalWebSiteURL, iWebSiteCount, iWebSiteNames, iWebSiteDomains, bIncludesTitles)
        End If
        ' The direct-link network is written together with _used.txt and _unused.txt files listing
        ' which result lines were counted.
        ConvertTitleInlinkSearchesToPajekFile(sFileWithoutDuplicates, False, sWebSiteNames, sWebSiteDomains, iWebSiteNames, iWebSiteDomains, iWebSiteCount, sExtraText,
                                              sOutputPajekFileDirect, s_ChopFileNameExtension(sOutputPajekFileDirect) & "_used.txt", s_ChopFileNameExtension(sOutputPajekFileDirect) & "_unused.txt")

    End Sub
    Public Sub ConvertTitleInlinkSearchesToPajekFile(ByVal sInputNetworkSearchFileName As String, ByVal bColinks As Boolean, ByRef sWebSiteNames(,) As String, ByRef sWebSiteDomains(,) As String,
                                               ByRef iWebSiteNames() As Integer, ByRef iWebSiteDomains() As Integer, ByRef iWebSiteCount As Integer, ByRef sExtraText As String, ByVal sOutputPajekNetwork As String,
                                               ByVal sOutputPajekNetworkUsed As String, ByVal sOutputPajekNetworkUnused As String)
        'This converts a title & URL site direct link search file into Pajek input format file 
        'It always prints the file without Pajek duplicates in the page count as used & unused types and therefore this can be replaced using the names extractor file format converter
        'if the sources & targets need to be reordered!
        Dim iCountMatrix(,) As Integer
        Dim iSiteSize() As Integer
        Dim iWebsite As Integer
        ' Sized iWebSiteCount + 1 so site numbers index it directly from 1.
        Dim sWebsiteList(iWebSiteCount + 1) As String
        Dim sPajekHeading As String

        ' The only caller shown passes False, so the matrix and site sizes are always built on
        ' that path.
        If Not bColinks Then
            ConvertSiteInlinkLongResultsToDirectLinkMatrix(sInputNetworkSearchFileName, sWebSiteNames, sWebSiteDomains, iWebSiteNames, iWebSiteDomains, iWebSiteCount, sExtraText, iCountMatrix, iSiteSize, sOutputPajekNetworkUsed, sOutputPajekNetworkUnused)
        End If

        For iWebsite = 1 To iWebSiteCount
            If sWebSiteNames(iWebsite, 1) IsNot Nothing Then
                sWebsiteList(iWebsite) = sWebSiteDomains(iWebsite, 1) & vbTab & sWebSiteNames(iWebsite, 1).Replace(Chr(34), "")
            Else
                sWebsiteList(iWebsite) = sWebSiteDomains(iWebsite, 1)
            End If
            If iSiteSize(iWebsite) = -1 Then iSiteSize(iWebsite) = 1 'If no complete search done for a site then reset from -1 to 1 so no division by zero
        Next
        sPajekHeading = "links"
        'First print out short version with exact sizes for web sites searched but normalised matrix
        SaveMatrixToPajekFile2(sPajekHeading, sWebsiteList, iSiteSize, iCountMatrix, iWebSiteCount, sOutputPajekNetwork, False, False, True, False, True)
        'Now print out log version of short version with page counts matrix
        SaveMatrixToPajekFile2(sPajekHeading, sWebsiteList, iSiteSize, iCountMatrix, iWebSiteCount, s_ChopFileNameExtension(sOutputPajekNetwork) & " log.net", True, False, True, False, True)
        'Now print out short version with page counts & exact counts for web sites searched matrix
        SaveMatrixToPajekFile2(sPajekHeading, sWebsiteList, iSiteSize, iCountMatrix, iWebSiteCount, s_ChopFileNameExtension(sOutputPajekNetwork) & " exact.net", False, True, True, False, True)
    End Sub
    ''' <summary>
    ''' Each long-results line holds the URL, the snippet and the query. The source comes from the
    ''' result URL and the target from the query's -site: part, and links from a site to itself are
    ''' not counted. Counted lines go to the used file with both sites' first name and domain added.
    ''' iSiteSize is only set to -1 here, since no size searches are read.
    ''' </summary>
    Public Sub ConvertSiteInlinkLongResultsToDirectLinkMatrix(ByVal sInputNetworkSearchLongResultsFile As String, ByRef sWebSiteNames(,) As String, ByRef sWebSiteDomains(,) As String,
                                               ByRef iWebSiteNames() As Integer, ByRef iWebSiteDomains() As Integer, ByRef iWebSiteCount As Integer, ByRef sExtraText As String, ByRef iCountMatrix(,) As Integer,
                                               ByRef iSiteSize() As Integer, ByVal sOutputPajekNetworkUsed As String, ByVal sOutputPajekNetworkUnused As String)


        'Converts a site inlink search file (typically Bing inlink:, linkdomain:) 
        Dim sSearchResult As String
        Dim sSearchResultParts() As String
        Dim swOutputUsed, swOutputUnused As System.IO.StreamWriter
        Dim srInputFile As System.IO.StreamReader
        Dim iSource, iTarget, iWebSite As Integer
        Dim iLinksListMax As Integer = 1000
        Dim sLinksList(iLinksListMax) As String
        Dim iLinksListLessPtr(iLinksListMax) As Integer
        Dim iLinksListMorePtr(iLinksListMax) As Integer

        ReDim iCountMatrix(iWebSiteCount, iWebSiteCount)
        ReDim iSiteSize(iWebSiteCount) 'this is an indicator that the website has not been searched at all! So is set to -1 & blank searches are given 0 counts
        For iWebSite = 1 To iWebSiteCount
            iSiteSize(iWebSite) = -1
        Next

        Try
            srInputFile = New System.IO.StreamReader(sInputNetworkSearchLongResultsFile)
        Catch Excep As Exception
            MsgBox("Can't open/read file " & sInputNetworkSearchLongResultsFile & " because " & Excep.Message)
            Exit Sub
        End Try
        ' Both output files are created before reading, so they exist even when no line is usable.
        swOutputUsed = New System.IO.StreamWriter(sOutputPajekNetworkUsed)
        swOutputUnused = New System.IO.StreamWriter(sOutputPajekNetworkUnused)

        'Reads in file with three columns, the results, the title search & the URL: inlink files and adds to matrix
        sSearchResult = srInputFile.ReadLine
        Do Until sSearchResult Is Nothing
            If sSearchResult <> "" Then
                sSearchResultParts = sSearchResult.Split(vbTab)
                ' Lines with fewer than three tab-separated columns are ignored and appear in
                ' neither file.
                If UBound(sSearchResultParts) > 1 Then
                    ' sExtraText is removed unless the query starts with it. IndexOf <> 0 is also
                    ' true when the text is absent, and then Replace changes nothing.
                    If sExtraText <> "" And sSearchResultParts(2).IndexOf(sExtraText) <> 0 Then
                        sSearchResultParts(2) = sSearchResultParts(2).Replace(sExtraText, "")
                    End If
                    GetSourceAndTargetOfSiteInlinkSearch(sSearchResultParts(0), sSearchResultParts(2), sWebSiteNames, sWebSiteDomains, iWebSiteNames, iWebSiteDomains, iWebSiteCount, iSource, iTarget)
                    ' The lookups number sites from 1 and return -1 on failure, so >= 0 here means
                    ' found.
                    If iSource >= 0 And iTarget >= 0 And iSource <> iTarget Then
                        iCountMatrix(iSource, iTarget) += 1
                        swOutputUsed.WriteLine(sSearchResult & vbTab & sWebSiteNames(iSource, 1) & vbTab & sWebSiteDomains(iSource, 1) & vbTab & sWebSiteNames(iTarget, 1) & vbTab & sWebSiteDomains(iTarget, 1))
                    Else
                        swOutputUnused.WriteLine(sSearchResult)
                    End If
                End If
            End If
            sSearchResult = srInputFile.ReadLine
        Loop
        srInputFile.Close()
        swOutputUsed.Close()
        swOutputUnused.Close()

    End Sub
    ''' <summary>
    ''' Sets iSource from the result URL and iTarget from the first -site: domain in the query. Each
    ''' stays -1 when not found. Sites and domains are numbered from 1.
    ''' </summary>
    Public Sub GetSourceAndTargetOfSiteInlinkSearch(ByVal sResultURL As String, ByVal sSearch As String, ByRef sWebsiteNames(,) As String, ByRef sWebsiteDomains(,) As String,
                                              ByRef iWebsiteNames() As Integer, ByRef iWebsiteDomains() As Integer, ByRef iWebsiteCount As Integer, ByRef iSource As Integer, ByRef iTarget As Integer)

        ' Static, so each warning is shown at most once per run of the program.
        Static bSourceErrorMessage As Boolean = False
        Static bTargetErrorMessage As Boolean = False
        Dim sResultDomain, sResultURLvariant, sSearchSiteDomain As String
        Dim iWebsite, iDomain, iPtr As Integer

        iSource = -1
        iTarget = -1

        'Find the source searched for in the search result domain 
        sResultDomain = sResultURL.Replace("https://", "").Replace("http://", "").ToLower
        If sResultDomain.IndexOf("www.") = 0 Then
            sResultURLvariant = sResultDomain.Substring(4)
        Else
            sResultURLvariant = "www." & sResultDomain
        End If
        For iWebsite = 1 To iWebsiteCount
            For iDomain = 1 To iWebsiteDomains(iWebsite)
                ' This is a prefix test: any result whose host and path begin with the listed
                ' domain string counts.
                If sResultDomain.IndexOf(sWebsiteDomains(iWebsite, iDomain)) = 0 Then
                    iSource = iWebsite
                    Exit For
                ElseIf sResultURLvariant.IndexOf(sWebsiteDomains(iWebsite, iDomain)) = 0 Then
                    iSource = iWebsite
                    Exit For
                End If
            Next
            ' The first site with a matching domain wins, so list order decides overlaps.
            If iSource >= 0 Then Exit For
        Next
        ' With no source, the target is not looked for.
        If iSource < 0 Then Exit Sub

        'and find the target searched for in the search 
        iPtr = sSearch.IndexOf(" -site:")
        ' A query without " -site:" returns with iTarget still -1.
        If iPtr < 0 Then
            Exit Sub
        End If
        If iPtr < 0 And bSourceErrorMessage = False Then
            If MsgBox("Error! the following query " & sSearch & " had no -site: command so no website could be identified. Give up? Subsequent error messages will be hidden.", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then End
            bSourceErrorMessage = True 'This should give some idea of how many searches are suffering the problem without bombarding them with the same complaint over & over
            Exit Sub
        End If
        ' The domain runs from after " -site:" (7 characters) up to the next space.
        sSearchSiteDomain = sSearch.Substring(iPtr + 7)
        iPtr = sSearchSiteDomain.IndexOf(" ")
        If iPtr > 0 Then sSearchSiteDomain = sSearchSiteDomain.Substring(0, iPtr) 'This picks up cases where the search is continued after the site, eg -site:bbc.co.uk "persian uk"
        'and finally find the target from the matching searched-for website domain name 
        For iWebsite = 1 To iWebsiteCount
            For iDomain = 1 To iWebsiteDomains(iWebsite)
                ' This is an exact, case-sensitive match against every listed domain of every
                ' site.
                If sSearchSiteDomain = sWebsiteDomains(iWebsite, iDomain) Then
                    iTarget = iWebsite
                    Exit Sub
                End If
            Next
        Next
        ' On a miss, the user is asked once whether to end the program. Later misses are silent.
        If iTarget < 0 And bTargetErrorMessage = False Then
            If MsgBox("Error! the following query " & sSearch & " had no domain name in the names/domains file matching the domain " & sSearchSiteDomain & " following the -site: command." & vbCrLf & _
                      "Either the wrong type of file was used or the full URLs were not used in the site search command." & vbCrLf & _
                      "Give up? Subsequent error messages will be hidden.", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then End
            bTargetErrorMessage = True
        End If
    End Sub
    ''' <summary>
    ''' Inserts "_" + text + "_" just before sPartToInsertBefore. If that text is absent or at index
    ''' 0, "_" + text + ".txt" is added to the name without its extension instead.
    ''' </summary>
    Public Function s_InsertTextIntoURLOrPutAtEnd(ByRef sURL As String, ByRef sPartToInsert As String, ByVal sPartToInsertBefore As String) As String
        Dim iPosition As Integer

        iPosition = sURL.IndexOf(sPartToInsertBefore)
        If iPosition > 0 Then
            Return sURL.Substring(0, iPosition) & "_" & sPartToInsert & "_" & sURL.Substring(iPosition)
        Else
            Return s_ChopFileNameExtension(sURL) & "_" & sPartToInsert & ".txt"
        End If

    End Function
    ''' <summary>
    ''' This makes two passes over the file. The first counts, for each URL, how many different
    ''' queries returned it. The second copies only lines whose URL count is below iMinFreqToRemove.
    ''' With 3, a URL found by queries A, B and C is dropped from all three, while one found twice
    ''' by A alone counts 1 and is kept.
    ''' </summary>
    Public Sub RemoveTooFrequentURLsFromLongResultsFile(ByRef sLongResultsFile As String, ByVal iMinFreqToRemove As Integer, ByRef sLongResultsWithoutDuplicates As String)
        'This removes URLs that are repeated >= iMinFreq from the file as can be used for either complete Bing web searches (or for citation or link searches).

        Dim sURLList() As String
        Dim iURLListLessPtr() As Integer
        Dim iURLListMorePtr() As Integer
        Dim iURLListQueryFrequency() As Integer
        Dim iURLListCount As Integer
        Dim sWebmentSearchResult As String
        Dim srInputFile As System.IO.StreamReader
        Dim swOutputFile1 As System.IO.StreamWriter
        Dim iPosition As Integer
        Dim asWebmentSearchResultParts() As String

        CountQueryFrequencyOfURLsMatchingQueries(sLongResultsFile, sURLList, iURLListLessPtr, iURLListMorePtr, iURLListQueryFrequency, iURLListCount)

        srInputFile = New System.IO.StreamReader(sLongResultsFile)
        swOutputFile1 = New System.IO.StreamWriter(sLongResultsWithoutDuplicates)

        'Reads in file with three columns, the results, the title search & the URL: inlink files and adds to matrix
        sWebmentSearchResult = srInputFile.ReadLine
        Do Until sWebmentSearchResult Is Nothing
            If sWebmentSearchResult <> "" Then
                asWebmentSearchResultParts = sWebmentSearchResult.Split(vbTab)
                If UBound(asWebmentSearchResultParts) >= 2 Then
                    ' The trie built in the first pass is reused, so positions line up with
                    ' iURLListQueryFrequency. Both passes skip the same short lines, so every URL
                    ' looked up here was counted.
                    iPosition = i_GetTriePositionForString(asWebmentSearchResultParts(0), sURLList, iURLListLessPtr, iURLListMorePtr, iURLListCount, False)
                    If iURLListQueryFrequency(iPosition) < iMinFreqToRemove Then
                        swOutputFile1.WriteLine(sWebmentSearchResult)
                    End If
                End If
            End If
            sWebmentSearchResult = srInputFile.ReadLine
        Loop
        srInputFile.Close()
        swOutputFile1.Close()
    End Sub
    ''' <summary>
    ''' Queries must sit on consecutive lines. If a query appears again later in the file, each of
    ''' its URLs is counted once more.
    ''' </summary>
    Private Sub CountQueryFrequencyOfURLsMatchingQueries(ByRef sLongResultsFile As String, ByRef sURLList() As String, ByRef iURLListLessPtr() As Integer, _
                                 ByRef iURLListMorePtr() As Integer, ByRef iURLListQueryFrequency() As Integer, ByRef iURLListCount As Integer)

        Dim sWebSearchResult, sCurrentQuery As String
        Dim srInputFile As System.IO.StreamReader
        Dim iPosition As Integer
        Dim asWebmentSearchResultParts() As String
        Dim iLinksListSize As Integer
        Dim bQueryFrequencyProcessed() As Boolean

        ' One slot per line plus one covers the case where every line holds a different URL.
        iLinksListSize = i_CountLinesInFile(sLongResultsFile, False) + 1
        ReDim sURLList(iLinksListSize)
        ReDim iURLListLessPtr(iLinksListSize)
        ReDim iURLListMorePtr(iLinksListSize)
        ReDim iURLListQueryFrequency(iLinksListSize)
        ReDim bQueryFrequencyProcessed(iLinksListSize)
        iURLListCount = 0
        srInputFile = New System.IO.StreamReader(sLongResultsFile)
        'Reads in file with three columns, the results, the title search & the URL: inlink files and adds to matrix
        sWebSearchResult = srInputFile.ReadLine
        Do Until sWebSearchResult Is Nothing
            If sWebSearchResult <> "" Then
                asWebmentSearchResultParts = sWebSearchResult.Split(vbTab)
                If UBound(asWebmentSearchResultParts) >= 2 Then
                    'This sorts the results by site so can then count how many different sites match the query instead of any double counting (or even triple+ counting)
                    If asWebmentSearchResultParts(2) <> sCurrentQuery Then
                        For iPosition = 1 To iURLListCount
                            If bQueryFrequencyProcessed(iPosition) Then
                                iURLListQueryFrequency(iPosition) += 1
                                bQueryFrequencyProcessed(iPosition) = False 'Reset
                            End If
                        Next
                        sCurrentQuery = asWebmentSearchResultParts(2)
                    End If
                    ' A flag is set instead of a count, so a URL repeated within one query adds
                    ' only one.
                    bQueryFrequencyProcessed(i_GetTriePositionForString(asWebmentSearchResultParts(0), sURLList, iURLListLessPtr, iURLListMorePtr, iURLListCount, False)) = True
                End If
            End If
            sWebSearchResult = srInputFile.ReadLine
        Loop
        srInputFile.Close()
        ' This flushes the last query, which has no following change to trigger it.
        For iPosition = 1 To iURLListCount
            'This finishes off by counting any that have not been processed.
            If bQueryFrequencyProcessed(iPosition) Then
                iURLListQueryFrequency(iPosition) += 1

            End If
        Next
    End Sub
    ''' <summary>
    ''' Every URL is listed, including ones seen by only one query, with its query count.
    ''' </summary>
    Public Sub ListDuplicateURLsInLongResultsFile(ByRef sLongResultsFile As String, ByRef sDuplicatesList As String)
        'This sub simply lists duplicates in descending order
        Dim sDuplicate() As String
        Dim iURLListLessPtr(), iURLListMorePtr(), iURLListQueryFrequency() As Integer
        Dim iURLListCount As Integer
        Dim iPointerToDuplicate() As Integer

        Dim ptr As Integer
        Dim swOutputFile1 As System.IO.StreamWriter


        CountQueryFrequencyOfURLsMatchingQueries(sLongResultsFile, sDuplicate, iURLListLessPtr, iURLListMorePtr, iURLListQueryFrequency, iURLListCount)
        ' The index array is sorted with the counts so each URL can still be found after sorting.
        ReDim iPointerToDuplicate(iURLListCount + 1)

        For ptr = 1 To iURLListCount
            iPointerToDuplicate(ptr) = ptr
        Next
        'need to sort them to put multiple duplicates at top
        QuickSortNumbersViaIndex(iURLListQueryFrequency, iPointerToDuplicate, 1, iURLListCount)
        'Now use the quicksort to write this into a file with the duplicates listed from most frequent downwards.
        swOutputFile1 = New System.IO.StreamWriter(sDuplicatesList)
        ' Read from the last sorted slot down to give the highest counts first.
        For ptr = iURLListCount To 1 Step -1
            swOutputFile1.WriteLine(sDuplicate(iPointerToDuplicate(ptr)) & vbTab & CStr(iURLListQueryFrequency(iPointerToDuplicate(ptr))))
        Next
        swOutputFile1.Close()
    End Sub

    ''' <summary>
    ''' First reads the query list, then reads each short-results line (count, query, exact count)
    ''' and finds the first two listed queries in the query text. Two found adds to their cell, kept
    ''' equal in both directions. One found adds to that query's size.
    ''' </summary>
    Sub ConvertShortMentionResultsToMatrix(ByVal sInputNetworkSearchShortResultsFile As String, ByVal sOriginalQueriesFile As String, ByRef sBaseQueries() As String,
                                               ByRef iMentionCount As Integer, ByRef sExtraText As String, ByRef iCountMatrix(,) As Integer, ByRef iQuerySize() As Integer, Optional ByVal bUseExactURLCount As Boolean = False)
        Dim sSearchResult As String
        Dim sSearchResultParts() As String
        Dim srInputFile As System.IO.StreamReader
        Dim iSource, iTarget, iMention As Integer
        Dim iLineCount As Integer

        ReDim sBaseQueries(i_CountLinesInFile(sOriginalQueriesFile, False) + 1)

        srInputFile = New System.IO.StreamReader(sOriginalQueriesFile)
        'Reads in file with three columns, the results, the title search & the URL: inlink files and adds to matrix
        sSearchResult = srInputFile.ReadLine
        iMentionCount = 0
        Do Until sSearchResult Is Nothing
            If sSearchResult <> "" Then
                iMentionCount += 1
                sBaseQueries(iMentionCount) = sSearchResult
                If sSearchResult.IndexOf("|") > 0 Then
                    ' The character before "|" is dropped as well, so the format expects a space
                    ' there: 'abc |x' gives 'abc'.
                    sBaseQueries(iMentionCount) = sSearchResult.Substring(0, sSearchResult.IndexOf("|") - 1).Trim
                Else
                    sBaseQueries(iMentionCount) = sSearchResult.Trim
                End If
            End If
            sSearchResult = srInputFile.ReadLine
        Loop
        srInputFile.Close()
        System.Windows.Forms.Application.DoEvents()

        ' One extra row and column. Queries are numbered from 1.
        ReDim iCountMatrix(iMentionCount + 1, iMentionCount + 1)
        ReDim iQuerySize(iMentionCount + 1)

        'Reads in file with three columns, the results, the title search & the URL: inlink files and adds to matrix
        srInputFile = New System.IO.StreamReader(sInputNetworkSearchShortResultsFile)
        sSearchResult = srInputFile.ReadLine
        Do Until sSearchResult Is Nothing
            If sSearchResult <> "" Then
                sSearchResultParts = sSearchResult.Split(vbTab)
                If UBound(sSearchResultParts) > 1 Then
                    iLineCount += 1
                    iSource = 0
                    iTarget = 0
                    For iMention = 1 To iMentionCount
                        ' Substring tests in list order. The first match is the source, the second
                        ' is the target, and any later matches are ignored.
                        If sSearchResultParts(1).IndexOf(sBaseQueries(iMention)) >= 0 Then
                            If iSource = 0 Then
                                iSource = iMention
                            Else
                                iTarget = iMention
                                Exit For
                            End If
                        End If
                    Next
                    'At the moment this ignores matches with both more than once as the query against A is counted differently to that against B. To fix this the annotated search would do so need to be added to the full names file to label it.
                    If iTarget > 0 Then
                        ' Column 2 is the exact URL count and column 0 the reported total. Val
                        ' reads non-numeric text as 0.
                        If bUseExactURLCount = True Then
                            iCountMatrix(iSource, iTarget) += Val(sSearchResultParts(2))
                        Else
                            iCountMatrix(iSource, iTarget) += Val(sSearchResultParts(0))
                        End If
                        iCountMatrix(iTarget, iSource) = iCountMatrix(iSource, iTarget)
                    ElseIf iSource > 0 Then
                        If bUseExactURLCount = True Then
                            iQuerySize(iSource) += Val(sSearchResultParts(2))
                        Else
                            iQuerySize(iSource) += Val(sSearchResultParts(0))
                        End If
                    Else
                        ' If no listed query is found, the user may end the program; otherwise the
                        ' line is skipped. iLineCount counts only lines with three or more
                        ' columns.
                        If MsgBox("Error at line " & CStr(iLineCount) & "! Can't find any queries in" & vbCrLf & sSearchResult & vbCrLf & "Give up?", MsgBoxStyle.YesNo, sInputNetworkSearchShortResultsFile) = MsgBoxResult.Yes Then End
                    End If
                End If
            End If
            sSearchResult = srInputFile.ReadLine
        Loop
        srInputFile.Close()
        System.Windows.Forms.Application.DoEvents()
    End Sub
    Public Sub ConvertShortResultsToMatrix(ByVal sInputNetworkSearchShortResultsFile As String, ByVal bCoSearch As Boolean, ByRef sWebSiteNames(,) As String, ByRef sWebSiteDomains(,) As String,
                                               ByRef iWebSiteNames() As Integer, ByRef iWebSiteDomains() As Integer, ByRef iWebSiteCount As Integer, ByRef sExtraText As String, ByRef iCountMatrix(,) As Integer,
                                               ByRef iSiteSize() As Integer, Optional ByVal bUseExactURLCount As Boolean = False)


        Dim sSearchResult As String
        Dim sSearchResultParts() As String
        Dim srInputFile As System.IO.StreamReader
        Dim iSource, iTarget, iWebSite, iResultCount As Integer

        ' Sites and cells are used from index 1. A size of -1 marks a site with no size search
        ' yet.
        ReDim iCountMatrix(iWebSiteCount, iWebSiteCount)
        ReDim iSiteSize(iWebSiteCount) 'this is an indicator that the website has not been searched at all! So is set to -1 & complete blank searches are given 0 counts
        For iWebSite = 1 To iWebSiteCount
            iSiteSize(iWebSite) = -1
        Next

        Try
            srInputFile = New System.IO.StreamReader(sInputNetworkSearchShortResultsFile)
        Catch Excep As Exception
            MsgBox("Can't open/read file " & sInputNetworkSearchShortResultsFile & " because " & Excep.Message)
            Exit Sub
        End Try

        'Reads in file with three columns, the results, the title search & the URL: inlink files and adds to matrix
        sSearchResult = srInputFile.ReadLine
        Do Until sSearchResult Is Nothing
            If sSearchResult <> "" Then
                sSearchResultParts = sSearchResult.Split(vbTab)
                If UBound(sSearchResultParts) > 1 Then
                    If bUseExactURLCount = True Then
                        ' CInt rounds Val's result, and a count above Int32.MaxValue raises an
                        ' overflow.
                        iResultCount = CInt(Val(sSearchResultParts(2)))
                    Else
                        iResultCount = CInt(Val(sSearchResultParts(0)))
                    End If
                    ' Same rule as in the long-results reader: sExtraText is removed unless the
                    ' query starts with it.
                    If sExtraText <> "" And sSearchResultParts(1).IndexOf(sExtraText) <> 0 Then
                        sSearchResultParts(1) = sSearchResultParts(1).Replace(sExtraText, "")
                    End If
                    GetSourceAndTargetOrBothTargetsOfSearch(sSearchResultParts(1), sWebSiteNames, sWebSiteDomains, iWebSiteNames, iWebSiteDomains, iWebSiteCount, iSource, iTarget)
                    ' A pair adds to the link cell. A single source adds to that site's size, and
                    ' the first such line replaces the -1 marker.
                    AddResultFrequencyToMatrix(iSource, iTarget, iResultCount, bCoSearch, iCountMatrix, iSiteSize)
                End If
            End If
            sSearchResult = srInputFile.ReadLine
        Loop
        srInputFile.Close()

    End Sub
    Public Sub ConvertLongResultsToMatrix(ByVal sInputNetworkSearchLongResultsFile As String, ByVal bCoSearch As Boolean, ByRef sWebSiteNames(,) As String, ByRef sWebSiteDomains(,) As String,
                                               ByRef iWebSiteNames() As Integer, ByRef iWebSiteDomains() As Integer, ByRef iWebSiteCount As Integer, ByRef sExtraText As String, ByRef iCountMatrix(,) As Integer,
                                               ByRef iSiteSize() As Integer, ByVal iAdmLevel As Integer)

        Dim sSearchResult As String
        Dim sSearchResultParts() As String
        Dim srInputFile As System.IO.StreamReader
        Dim iSource, iTarget, iWebSite As Integer
        Dim iLinksListMax As Integer = 1000
        Dim sLinksList(iLinksListMax) As String
        Dim iLinksListLessPtr(iLinksListMax) As Integer
        Dim iLinksListMorePtr(iLinksListMax) As Integer

        Dim iResultFrequency, iPreviousSource, iPreviousTarget As Integer

        ReDim iCountMatrix(iWebSiteCount, iWebSiteCount)
        ' A size of -1 marks a site with no size search. The converters later turn it into 1.
        ReDim iSiteSize(iWebSiteCount) 'this is an indicator that the website has not been searched at all! So is set to -1 & blank searches are given 0 counts
        For iWebSite = 1 To iWebSiteCount
            iSiteSize(iWebSite) = -1
        Next

        Try
            srInputFile = New System.IO.StreamReader(sInputNetworkSearchLongResultsFile)
        Catch Excep As Exception
            MsgBox("Can't open/read file " & sInputNetworkSearchLongResultsFile & " because " & Excep.Message)
            Exit Sub
        End Try
        'Reads in file with three columns, the results, the title search & the URL: inlink files and adds to matrix
        sSearchResult = srInputFile.ReadLine
        Do Until sSearchResult Is Nothing
            If sSearchResult <> "" Then
                sSearchResultParts = sSearchResult.Split(vbTab)
                If UBound(sSearchResultParts) > 1 Then
                    If sExtraText <> "" And sSearchResultParts(2).IndexOf(sExtraText) <> 0 Then
                        sSearchResultParts(2) = sSearchResultParts(2).Replace(sExtraText, "")
                    End If
                    GetSourceAndTargetOrBothTargetsOfSearch(sSearchResultParts(2), sWebSiteNames, sWebSiteDomains, iWebSiteNames, iWebSiteDomains, iWebSiteCount, iSource, iTarget)
                    '06.11.11 7. Filtering ensures that only matches with both coinlinks or cotitles that match the search queries are used: useful if multiple files merged 
                    'and for ADMs so only direct results matrix matters.
                    If iSource <> iPreviousSource Or iTarget <> iPreviousTarget Then
                        AddResultFrequencyToMatrix(iPreviousSource, iPreviousTarget, iResultFrequency, bCoSearch, iCountMatrix, iSiteSize)
                        iResultFrequency = 0
                        iPreviousSource = iSource
                        iPreviousTarget = iTarget
                    End If
                    If iAdmLevel = 0 Then
                        i_GetTriePositionForString(sSearchResultParts(0), sLinksList, iLinksListLessPtr, iLinksListMorePtr, iResultFrequency, False)
                    Else
                        i_GetTriePositionForString(s_UrlADM(sSearchResultParts(0), iAdmLevel), sLinksList, iLinksListLessPtr, iLinksListMorePtr, iResultFrequency, False)
                    End If
                End If
            End If
            sSearchResult = srInputFile.ReadLine
        Loop
        srInputFile.Close()
        AddResultFrequencyToMatrix(iPreviousSource, iPreviousTarget, iResultFrequency, bCoSearch, iCountMatrix, iSiteSize)
    End Sub

    ''' <summary>
    ''' Adds the distinct URLs counted for one run of lines with the same query to the pair of sites
    ''' that the query names, or to the site's size when it names one site only.
    ''' </summary>
    Private Sub AddResultFrequencyToMatrix(ByVal iSource As Integer, ByVal iTarget As Integer, ByVal iResultFrequency As Integer, ByVal bCoSearch As Boolean, ByRef iCountMatrix(,) As Integer, ByRef iSiteSize() As Integer)
        If iSource >= 0 And iTarget >= 0 Then
            iCountMatrix(iSource, iTarget) += iResultFrequency
            If bCoSearch Then iCountMatrix(iTarget, iSource) += iResultFrequency 'I'm fairly sure that colink is symmetrical so reports 2x in both directions.
        ElseIf iSource > 0 Then
            If iSiteSize(iSource) = -1 Then
                iSiteSize(iSource) = iResultFrequency
            Else
                iSiteSize(iSource) += iResultFrequency
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds one matrix and writes three files from it: the normalised network under the given
    ''' name, and " log.net" and " exact.net" versions beside it.
    ''' </summary>
    Public Sub ConvertSearchToPajek(ByVal sInputNetworkSearchFileName As String, ByVal bColinks As Boolean, ByVal bLongResultsFile As Boolean, ByVal iADM As Integer, ByVal bUseExactURLCountsInShortResults As Boolean,
                                                          ByRef sWebSiteNames(,) As String, ByRef sWebSiteDomains(,) As String, ByRef iWebSiteNames() As Integer, ByRef iWebSiteDomains() As Integer, ByRef iWebSiteCount As Integer, ByRef sExtraText As String, ByVal sOutputPajekNetwork As String)
        'Assumes "inlink" code links searches have been used and produces a single full size (not symmetric) output network. It is assumed this will cover colinks too
        Dim iCountMatrix(,) As Integer
        Dim iSiteSize() As Integer
        Dim iWebsite As Integer
        Dim sWebsiteList(iWebSiteCount + 1) As String
        Dim sPajekHeading As String

        If bColinks Then
            sPajekHeading = "coinlinks"
        Else
            sPajekHeading = "links"
        End If
        ' Long files are matched on the query in column 2. Short files take the count from column
        ' 0, or from column 2 when exact counts are chosen.
        If bLongResultsFile Then
            ConvertLongResultsToMatrix(sInputNetworkSearchFileName, bColinks, sWebSiteNames, sWebSiteDomains, iWebSiteNames, iWebSiteDomains, iWebSiteCount, sExtraText, iCountMatrix, iSiteSize, iADM)
        Else
            ConvertShortResultsToMatrix(sInputNetworkSearchFileName, bColinks, sWebSiteNames, sWebSiteDomains, iWebSiteNames, iWebSiteDomains, iWebSiteCount, sExtraText, iCountMatrix, iSiteSize, bUseExactURLCountsInShortResults)
        End If

        For iWebsite = 1 To iWebSiteCount
            If sWebSiteNames(iWebsite, 1) IsNot Nothing Then
                sWebsiteList(iWebsite) = sWebSiteDomains(iWebsite, 1) & vbTab & sWebSiteNames(iWebsite, 1).Replace(Chr(34), "")
            Else
                sWebsiteList(iWebsite) = sWebSiteDomains(iWebsite, 1)
            End If
            If iSiteSize(iWebsite) = -1 Then iSiteSize(iWebsite) = 1 'If no complete search done for a site then reset from -1 to 1 so no division by zero
        Next
        SaveMatrixToPajekFile2(sPajekHeading, sWebsiteList, iSiteSize, iCountMatrix, iWebSiteCount, sOutputPajekNetwork, False, False, True, False, True)
        SaveMatrixToPajekFile2(sPajekHeading, sWebsiteList, iSiteSize, iCountMatrix, iWebSiteCount, s_ChopFileNameExtension(sOutputPajekNetwork) & " log.net", True, False, True, False, True)
        SaveMatrixToPajekFile2(sPajekHeading, sWebsiteList, iSiteSize, iCountMatrix, iWebSiteCount, s_ChopFileNameExtension(sOutputPajekNetwork) & " exact.net", False, True, True, False, True)
    End Sub

    ''' <summary>
    ''' Finds which listed sites a query names. site: parts give sources; link:, linkdomain: and
    ''' -site: parts give targets. If fewer than two are found, it tries quoted domains and then
    ''' names found anywhere in the query. One source and no target gives (source, -1). Exactly two
    ''' sites with at least one target gives a pair. Anything else gives (-1, -1).
    ''' </summary>
    Public Sub GetSourceAndTargetOrBothTargetsOfSearch(ByVal sSearch As String, ByRef sWebSiteNames(,) As String, ByRef sWebSiteDomains(,) As String,
                                              ByRef iWebSiteNames() As Integer, ByRef iWebSiteDomains() As Integer, ByRef iWebSiteCount As Integer, ByRef iSource As Integer, ByRef iTarget As Integer)
        ' Up to 10 sources and 10 targets can be held, from index 1.
        Dim iTargetArray(10), iBaseTargets As Integer, iSources(10) As Integer
        Dim iWebsite, iDomain, iPtr, iPtr2, iBaseSources, i As Integer
        Dim sSplitSearch() As String
        Dim sSearchPart, sPartVariable As String

        ' Only the part before the first "|" alternative is read.
        If sSearch.IndexOf("|") > 0 Then
            sSearch = sSearch.Substring(0, sSearch.IndexOf("|"))
        End If
        sSplitSearch = sSearch.Split(Chr(32))
        For Each sSearchPart In sSplitSearch
            'This ignores other search engine syntax that are not used in these search query files.
            If sSearchPart.IndexOf("link:") = 0 Then
                sPartVariable = sSearchPart.Substring(12)
                iPtr = i_FindExactStringInArray(sPartVariable, sWebSiteDomains, iWebSiteDomains, iWebSiteCount)
            ElseIf sSearchPart.IndexOf("linkdomain:") = 0 Then
                sPartVariable = sSearchPart.Substring(11)
                If sPartVariable.LastIndexOf("\") = sPartVariable.Length Then sPartVariable = sPartVariable.Trim(Chr(92))
                iPtr = i_FindExactStringInArray(sPartVariable, sWebSiteDomains, iWebSiteDomains, iWebSiteCount)
                If iPtr = 0 Then iPtr = i_FindSubStringInArray("." & sPartVariable, sWebSiteDomains, iWebSiteDomains, iWebSiteCount)
            ElseIf sSearchPart.IndexOf("-site:") = 0 Then
                sPartVariable = sSearchPart.Substring(6)
                iPtr = i_FindExactStringInArray(sPartVariable, sWebSiteDomains, iWebSiteDomains, iWebSiteCount)
                ' Lookups are tried in order: an exact domain, then a listed domain containing "."
                ' plus the part (a subdomain), then any listed domain containing the part.
                If iPtr < 1 Then iPtr = i_FindSubStringInArray("." & sPartVariable, sWebSiteDomains, iWebSiteDomains, iWebSiteCount)
                If iPtr < 1 Then iPtr = i_FindSubStringInArray(sPartVariable, sWebSiteDomains, iWebSiteDomains, iWebSiteCount)
                If iPtr < 1 Then MsgBox("Can't find " & sPartVariable & " in list of web site domains")
            ElseIf sSearchPart.IndexOf("site:") = 0 Then
                sPartVariable = sSearchPart.Substring(5)
                iPtr2 = i_FindExactStringInArray(sPartVariable, sWebSiteDomains, iWebSiteDomains, iWebSiteCount)
                If iPtr2 < 1 Then iPtr2 = i_FindSubStringInArray("." & sPartVariable, sWebSiteDomains, iWebSiteDomains, iWebSiteCount)
                If iPtr2 < 1 Then iPtr2 = i_FindSubStringInArray(sPartVariable, sWebSiteDomains, iWebSiteDomains, iWebSiteCount)
                If iPtr2 < 1 Then MsgBox("Can't find ." & sPartVariable & " in list of web site domains")
            End If
            ' A site named more than once is counted once, for sources and for targets alike.
            If iPtr2 > 0 Then
                For i = 1 To iBaseSources
                    If iSources(i) = iPtr2 Then
                        iPtr2 = 0
                        Exit For
                    End If
                Next
                If iPtr2 > 0 Then
                    iBaseSources += 1
                    iSources(iBaseSources) = iPtr2
                    iPtr2 = 0
                End If
            ElseIf iPtr > 0 Then
                For i = 1 To iBaseTargets
                    If iTargetArray(i) = iPtr Then
                        iPtr = 0
                        Exit For
                    End If
                Next
                If iPtr > 0 Then
                    iBaseTargets += 1
                    iTargetArray(iBaseTargets) = iPtr
                    iPtr = 0
                End If
            End If
        Next sSearchPart
        'This deals with the case of no link or site strings in the query that is useful to deal with web sites that have a series of variant domain names strings
        'such as www.idf.il, dover.idf.il in the file
        If (iBaseSources + iBaseTargets) < 2 Then
            For iWebsite = 1 To iWebSiteCount
                For iDomain = 1 To iWebSiteDomains(iWebsite)
                    If sSearch.IndexOf(Chr(34) & sWebSiteDomains(iWebsite, iDomain) & Chr(34)) >= 0 Then
                        iPtr = iWebsite
                        For i = 1 To iBaseTargets
                            If iTargetArray(i) = iPtr Then
                                iPtr = 0
                                Exit For
                            End If
                        Next
                        If iPtr > 0 Then
                            iBaseTargets += 1
                            iTargetArray(iBaseTargets) = iPtr
                            iPtr = 0
                        End If
                        Exit For
                    End If
                Next
            Next
        End If
        ' Names are matched as plain substrings. When they were read with quotes added, the quotes
        ' must appear too.
        If (iBaseSources + iBaseTargets) < 2 Then
            For iWebsite = 1 To iWebSiteCount
                For iDomain = 1 To iWebSiteNames(iWebsite)
                    If sSearch.IndexOf(sWebSiteNames(iWebsite, iDomain)) >= 0 Then
                        iPtr = iWebsite
                        For i = 1 To iBaseTargets
                            If iTargetArray(i) = iPtr Then
                                iPtr = 0
                                Exit For
                            End If
                        Next
                        If iPtr > 0 Then
                            iBaseTargets += 1
                            iTargetArray(iBaseTargets) = iPtr
                            iPtr = 0
                        End If
                        Exit For
                    End If
                Next
            Next
        End If


        ' A lone site: source with no target is read as a size search for that site.
        If iBaseSources = 1 And iBaseTargets = 0 Then
            iSource = iSources(1)
            iTarget = -1
        ElseIf (iBaseSources + iBaseTargets) <> 2 Or iBaseTargets = 0 Then 'These should be a link(s) search or colink(s) search, not 2 targets whose links are being searched
            Dim sTargets As String
            Dim sSources As String
            If iBaseSources = 0 Then
                sSources = "0"
            Else
                sSources = CStr(iBaseSources) & ":"
                For iPtr = 1 To iBaseSources
                    sSources &= " " & sWebSiteNames(iSources(iPtr), 1) & "-" & sWebSiteDomains(iSources(iPtr), 1)
                Next
            End If
            If iBaseTargets = 0 Then
                sTargets = "0"
            Else
                sTargets = CStr(iBaseTargets) & ":"
                For iPtr = 1 To iBaseTargets
                    sTargets &= " " & sWebSiteNames(iTargetArray(iPtr), 1) & "-" & sWebSiteDomains(iTargetArray(iPtr), 1)
                Next
            End If
            iSource = -1
            iTarget = -1
        Else
            iTarget = iTargetArray(1) 'single target as a target of a search
            If iBaseSources = 1 Then
                iSource = iSources(1) 'from a single link of referred to site (co- or cited by) or from the second inlinking site (co- or citation)
            Else
                iSource = iTargetArray(2)
            End If
        End If

    End Sub

    'This will return the first matching exact string & the other routines typically look for strings that contain the substring being sought
    Public Function i_FindExactStringInArray(ByRef sFind As String, ByRef sArray(,) As String, ByRef iArrayElements() As Integer, ByVal iArrayCount As Integer) As Integer
        Dim i, j As Integer
        ' Returns the 1-based site index of the first domain equal to sFind, or -1 when none is
        ' equal.
        For i = 1 To iArrayCount
            For j = 1 To iArrayElements(i)
                If sArray(i, j) = sFind Then Return i
            Next
        Next
        Return -1
    End Function
    'This will return the first string that contains the substring being sought
    Public Function i_FindSubStringInArray(ByRef sFind As String, ByRef sArray(,) As String, ByRef iArrayElements() As Integer, ByVal iArrayCount As Integer) As Integer
        Dim i, j As Integer
        ' A case-sensitive containment test in list order. The first site that contains sFind
        ' wins.
        For i = 1 To iArrayCount
            For j = 1 To iArrayElements(i)
                If sArray(i, j).IndexOf(sFind) >= 0 Then Return i
            Next
        Next
        Return -1
    End Function


    Public Sub MakeMultipleDirectWebNetworkSearches(ByVal sInputWebSiteFile As String, ByVal sSearchExtra As String, ByVal bAddQuotes As Boolean, ByVal iLevelOfURLToWorkWith As Integer, ByVal bGetLinksToHomePageOnly As Boolean,
                                               ByVal sDirectTitleSearchFile As String, ByVal sDirectUrlCiteSearchFile As String)
        'Reads the web site file as output by the name extractor (in titles|URL lines not title URL lines) and then creates two files of boolean OR complex searches 
        'the first makes direct title network requests using the website names
        'the second makes direct URL citation requests using the website URLs
        Dim iWebSiteCount As Integer
        Dim iWebSiteNames(), iWebSiteDomains() As Integer
        Dim bIncludesTitles, bIncludeEntireSites As Boolean
        Dim sWebSiteNames(,) As String
        Dim sWebSiteDomains(,) As String
        Dim sOriginalWebSiteURL() As String

        sSearchExtra = " " & sSearchExtra.Trim
        ' Level 0 turns into the title-search inclusion flag, and the URLs are then read at level
        ' 3, full URLs.
        If iLevelOfURLToWorkWith = 0 Then bIncludeEntireSites = True Else bIncludeEntireSites = False
        If iLevelOfURLToWorkWith = 0 Then iLevelOfURLToWorkWith = 3
        ReadNamesAndSites(sInputWebSiteFile, bAddQuotes, iLevelOfURLToWorkWith, sWebSiteNames, sWebSiteDomains, sOriginalWebSiteURL, iWebSiteCount, iWebSiteNames, iWebSiteDomains, bIncludesTitles)
        If bIncludesTitles Then MakeDirectTitleSearches(sSearchExtra, bIncludeEntireSites, sWebSiteNames, sWebSiteDomains, sOriginalWebSiteURL, iWebSiteCount, iWebSiteNames, iWebSiteDomains, sDirectTitleSearchFile)
        ' URL-citation searches always pass False for the entire-sites option.
        MakeDirectURLCitationSearches(sSearchExtra, False, sWebSiteDomains, iWebSiteCount, iWebSiteDomains, sDirectUrlCiteSearchFile)

    End Sub

    Public Sub MakeTitleAndURLCitationSiteInlinkSearches(ByVal sInputWebSiteFile As String, ByVal sSearchExtra As String, ByVal bAddQuotes As Boolean, ByVal bExcludeEntireSites As Boolean, ByVal bGetLinksToHomePageOnly As Boolean, ByVal bExcludeSourceSites As Boolean,
                                               ByVal sOutputTitleSearchFileName As String, ByVal sOutputUrlCitationSearchFileName As String)
        'Reads the web site file as output by the name extractor (in titles|URL lines not title URL lines) and then creates two files of boolean OR complex searches 
        'the first makes title searches using the website names
        'the second makes URL citation searches using the website domains
        Dim iWebSiteCount As Integer
        Dim iWebSiteNames(), iWebSiteDomains() As Integer
        Dim bIncludesTitles As Boolean
        Dim sWebSiteNames(,) As String
        Dim sWebSiteDomains(,) As String
        Dim sOriginalWebSiteURL() As String

        sSearchExtra = " " & sSearchExtra.Trim
        ReadNamesAndDomainsFile(sInputWebSiteFile, bAddQuotes, sWebSiteNames, sWebSiteDomains, sOriginalWebSiteURL, iWebSiteCount, iWebSiteNames, iWebSiteDomains, bIncludesTitles)
        If bIncludesTitles Then MakeTitleSearches(sSearchExtra, bExcludeEntireSites, bExcludeSourceSites, sWebSiteNames, sWebSiteDomains, sOriginalWebSiteURL, iWebSiteCount, iWebSiteNames, iWebSiteDomains, sOutputTitleSearchFileName)
        MakeURLCitationSearches(sSearchExtra, bExcludeEntireSites, bExcludeSourceSites, sWebSiteDomains, iWebSiteCount, iWebSiteDomains, sOutputUrlCitationSearchFileName)

    End Sub

    Private Sub MakeCoURLCitationSearches(ByRef sSearchExtra As String, ByVal bExcludeEntireSites As Boolean, ByRef sWebSiteDomains(,) As String, ByRef iWebSiteCount As Integer, ByRef iWebSiteDomains() As Integer, ByRef sOutputFile As String)
        'unlike direct link searches this makes a single search with a subsection of OR statements (as a Google web search can only accept 32 search terms)
        Dim sSearchStringS1, sSearchStringS12 As String
        Dim iWebSite1, iWebSite2, iDomain1, iDomain2 As Integer
        Dim swCoURLciteSearchFile As System.IO.StreamWriter

        swCoURLciteSearchFile = New System.IO.StreamWriter(sOutputFile)
        For iWebSite1 = 1 To iWebSiteCount
            ' Each unordered pair is used once (i < j), so n sites give n(n-1)/2 lines, for
            ' example 45 for 10 sites.
            For iWebSite2 = iWebSite1 + 1 To iWebSiteCount
                sSearchStringS12 = ""
                sSearchStringS1 = s_MakeSiteExclusionSearches(sWebSiteDomains, iWebSiteDomains, iWebSite1, bExcludeEntireSites) _
                    & " " & s_MakeSiteExclusionSearches(sWebSiteDomains, iWebSiteDomains, iWebSite2, bExcludeEntireSites) & sSearchExtra
                'This section searches first to see if there is space within the URL limit to add in any new OR searches that include new sites for s1 AND s2
                For iDomain1 = 1 To iWebSiteDomains(iWebSite1)
                    For iDomain2 = 1 To iWebSiteDomains(iWebSite2)
                        ' One OR alternative per domain pair, each carrying both sites'
                        ' exclusions. Sites with 2 and 3 domains give 6 alternatives on one line.
                        sSearchStringS12 &= "|" & Chr(34) & sWebSiteDomains(iWebSite1, iDomain1) & Chr(34) & " " & Chr(34) & sWebSiteDomains(iWebSite2, iDomain2) & Chr(34) & " " & sSearchStringS1
                    Next
                Next
                If sSearchStringS12.Length > 1 Then 'always has an extra character at the start which needs to be deleted.
                    swCoURLciteSearchFile.WriteLine(sSearchStringS12.Substring(1))
                End If

            Next
        Next
        'That is, print out searches for size of site to aid in selection of domains
        If bgUseSiteSizeSearchesInNetworkDiagrams Then WriteSiteSizeSearches(sWebSiteDomains, iWebSiteDomains, iWebSiteCount, swCoURLciteSearchFile, True)
        swCoURLciteSearchFile.Close()

    End Sub

    Private Sub MakeDirectURLCitationSearches(ByRef sSearchExtra As String, ByVal bIncludeEntireSites As Boolean, ByRef sWebSiteDomains(,) As String, ByRef iWebSiteCount As Integer, ByRef iWebSiteDomains() As Integer, ByRef sOutputFile As String)
        'unlike direct link searches this makes a single search with a subsection of OR statements (as a Google web search can only accept 32 search terms)
        Dim sSearchStringS2 As String
        Dim sIncludeSite1 As String
        Dim iWebSite1, iWebSite2, iDomain2 As Integer
        Dim swDirectUrlCiteSearchFile As System.IO.StreamWriter
        Dim sSearches() As String
        Dim sS1, sEndSearches As String
        Dim bFirstInLine As Boolean

        swDirectUrlCiteSearchFile = New System.IO.StreamWriter(sOutputFile)
        For iWebSite1 = 1 To iWebSiteCount
            ' Ordered pairs are used in both directions, so n sites give n(n-1) lines, for example
            ' 90 for 10 sites.
            For iWebSite2 = 1 To iWebSiteCount
                If Not iWebSite1 = iWebSite2 Then
                    If Not iWebSite1 = iWebSite2 Then 'Is a search of any one sites inlinks & one other site
                        sSearchStringS2 = ""
                        ' The inclusion string holds the site's site: operators joined by "|".
                        ' Each one becomes a separate group of alternatives on the line.
                        sIncludeSite1 = s_MakeSiteInclusionSearches(sWebSiteDomains, iWebSiteDomains, iWebSite1, bIncludeEntireSites) & sSearchExtra
                        For iDomain2 = 1 To iWebSiteDomains(iWebSite2)
                            sSearchStringS2 &= "|" & Chr(34) & sWebSiteDomains(iWebSite2, iDomain2) & Chr(34) & " " & "SITE_INCLUSION_SEARCH_HERE"
                        Next
                        If sSearchStringS2.Length > 1 Then 'always has an extra character at the start which needs to be deleted.
                            If sIncludeSite1 = "" Then
                                swDirectUrlCiteSearchFile.WriteLine(sSearchStringS2.Substring(1).Replace(" SITE_INCLUSION_SEARCH_HERE", ""))
                            Else
                                ' Ignoring sSearchExtra, inclusion 'site:a|site:b' and domains x
                                ' and y give '"x" site:a|"y" site:a|"x" site:b|"y" site:b'.
                                sSearches = sIncludeSite1.Split(Chr(124))
                                sS1 = sSearchStringS2.Substring(1)
                                ' True only before the first group, so "|" goes between groups and
                                ' never at the start of the line.
                                bFirstInLine = True
                                For Each sEndSearches In sSearches
                                    If Not bFirstInLine Then
                                        swDirectUrlCiteSearchFile.Write("|")
                                    Else
                                        bFirstInLine = False
                                    End If
                                    swDirectUrlCiteSearchFile.Write(sS1.Replace("SITE_INCLUSION_SEARCH_HERE", sEndSearches))
                                Next
                                swDirectUrlCiteSearchFile.WriteLine() 'Terminate line
                            End If
                        End If
                    End If
                End If
            Next
        Next
        'That is, print out searches for size of site to aid in selection of domains
        If bgUseSiteSizeSearchesInNetworkDiagrams Then WriteSiteSizeSearches(sWebSiteDomains, iWebSiteDomains, iWebSiteCount, swDirectUrlCiteSearchFile, True)
        swDirectUrlCiteSearchFile.Close()

    End Sub

    Private Sub MakeURLCitationSearches(ByRef sSearchExtra As String, ByVal bExcludeEntireSites As Boolean, ByVal bExcludeSourceSites As Boolean, ByRef sWebSiteDomains(,) As String, ByRef iWebSiteCount As Integer, ByRef iWebSiteDomains() As Integer, ByRef sOutputFile As String)
        'unlike direct link searches this makes a single search with a subsection of OR statements (as a Google web search can only accept 32 search terms)
        Dim iWebSite, iDomain As Integer
        Dim swURLcitationSearchFile As System.IO.StreamWriter
        Dim sExclusionSearches, sSearchString As String

        swURLcitationSearchFile = New System.IO.StreamWriter(sOutputFile)
        ' One line per site: its quoted domains as OR alternatives, each with the same exclusions
        ' or extra text.
        For iWebSite = 1 To iWebSiteCount
            If bExcludeSourceSites Then
                sExclusionSearches = s_MakeSiteExclusionSearches(sWebSiteDomains, iWebSiteDomains, iWebSite, bExcludeEntireSites) & sSearchExtra
                sSearchString = Chr(34) & sWebSiteDomains(iWebSite, 1) & Chr(34) & " " & sExclusionSearches
                For iDomain = 2 To iWebSiteDomains(iWebSite)
                    sSearchString &= "|" & Chr(34) & sWebSiteDomains(iWebSite, iDomain) & Chr(34) & " " & sExclusionSearches
                Next
            Else
                sSearchString = Chr(34) & sWebSiteDomains(iWebSite, 1) & Chr(34) & " " & sSearchExtra
                For iDomain = 2 To iWebSiteDomains(iWebSite)
                    sSearchString &= "|" & Chr(34) & sWebSiteDomains(iWebSite, iDomain) & Chr(34) & " " & sSearchExtra
                Next
            End If
            swURLcitationSearchFile.WriteLine(sSearchString.Trim)
        Next
        swURLcitationSearchFile.Close()
    End Sub

    Private Sub MakeDirectLinkSearches(ByRef sSearchExtra As String, ByVal bExcludeEntireSites As Boolean, ByVal bGetLinksToHomePageOnly As Boolean, ByRef sWebSiteDomains(,) As String, ByRef iWebSiteCount As Integer, ByRef iWebSiteDomains() As Integer, ByRef sOutputFile As String)
        'unlike coinlink searches this makes a single search since only the target site is being searched (as a Google web search can only accept 32 search terms)
        Dim iWebSite1, iWebSite2, iDomain As Integer
        Dim sIncludeSiteOrs, sDirectLinkSearchString, sIncludeSite1 As String
        Dim swDirectLinkSearchFile As System.IO.StreamWriter

        swDirectLinkSearchFile = New System.IO.StreamWriter(sOutputFile)
        For iWebSite1 = 1 To iWebSiteCount
            For iWebSite2 = 1 To iWebSiteCount
                If Not iWebSite1 = iWebSite2 Then
                    sDirectLinkSearchString = ""
                    sIncludeSite1 = s_MakeSiteInclusionSearches(sWebSiteDomains, iWebSiteDomains, iWebSite1, bExcludeEntireSites) & sSearchExtra
                    For iDomain = 1 To iWebSiteDomains(iWebSite2)
                        If bGetLinksToHomePageOnly Then
                            sIncludeSiteOrs = "link:http://" & sWebSiteDomains(iWebSite2, iDomain)
                        ElseIf sWebSiteDomains(iWebSite2, iDomain).LastIndexOf("/") > 0 Then
                            sIncludeSiteOrs = "link:http://" & sWebSiteDomains(iWebSite2, iDomain)
                        Else
                            sIncludeSiteOrs = "linkdomain:" & sWebSiteDomains(iWebSite2, iDomain)
                        End If
                        sDirectLinkSearchString &= "|" & sIncludeSiteOrs & " " & sIncludeSite1
                    Next
                    If sDirectLinkSearchString.Length > 1 Then 'always has an extra character at the start which needs to be deleted.
                        swDirectLinkSearchFile.WriteLine(sDirectLinkSearchString.Substring(1))
                    End If
                End If
            Next
        Next
        'That is, print out searches for size of site to aid in selection of domains
        If bgUseSiteSizeSearchesInNetworkDiagrams Then WriteSiteSizeSearches(sWebSiteDomains, iWebSiteDomains, iWebSiteCount, swDirectLinkSearchFile, True)
        swDirectLinkSearchFile.Close()
    End Sub
    Private Sub MakeSiteCoInlinkSearches(ByRef sSearchExtra As String, ByVal bExcludeEntireSites As Boolean, ByVal bGetLinksToHomePageOnly As Boolean, ByRef sWebSiteDomains(,) As String, ByRef iWebSiteCount As Integer, ByRef iWebSiteDomains() As Integer, ByRef sOutputFile As String)
        'unlike direct link searches this attempts to makes a single search with a subsection of OR statements (as a Google web search can only accept 32 search terms). The intention was to use a boolean AND to show 2 coinlinks to the site being searched on the link: command but it actually always fails either because some sites make a single give in links to any web site on the link command or normally a very small (sometimes zero) number of inlinks. This also failed on Bing. So would need to be done on a different search engine if this ever worked.
        Dim iWebSite1, iWebSite2, iWebSiteDomain, iWebSiteDomain2 As Integer
        Dim sSearchStringS1, sSearchStringS123 As String
        Dim sIncludeSiteOrs1, sIncludeSiteOrs2 As String
        Dim swCoinlinkSearchFile As System.IO.StreamWriter

        swCoinlinkSearchFile = New System.IO.StreamWriter(sOutputFile)
        For iWebSite1 = 1 To iWebSiteCount
            For iWebSite2 = iWebSite1 + 1 To iWebSiteCount
                sSearchStringS123 = ""
                sSearchStringS1 = s_MakeSiteExclusionSearches(sWebSiteDomains, iWebSiteDomains, iWebSite1, bExcludeEntireSites) _
                    & " " & s_MakeSiteExclusionSearches(sWebSiteDomains, iWebSiteDomains, iWebSite2, bExcludeEntireSites) & sSearchExtra
                'This section searches first to see if there is space within the URL limit to add in any new OR searches that include new sites for s1 AND s2
                For iWebSiteDomain = 1 To iWebSiteDomains(iWebSite1)
                    If bGetLinksToHomePageOnly Then
                        sIncludeSiteOrs1 = "link:http://" & sWebSiteDomains(iWebSite1, iWebSiteDomain)
                    ElseIf sWebSiteDomains(iWebSite1, iWebSiteDomain).LastIndexOf("/") > 0 Then
                        sIncludeSiteOrs1 = "link:http://" & sWebSiteDomains(iWebSite1, iWebSiteDomain)
                    Else
                        sIncludeSiteOrs1 = "linkdomain:" & sWebSiteDomains(iWebSite1, iWebSiteDomain)
                    End If
                    For iWebSiteDomain2 = 1 To iWebSiteDomains(iWebSite2)
                        If bGetLinksToHomePageOnly Then
                            sIncludeSiteOrs2 = "link:http://" & sWebSiteDomains(iWebSite2, iWebSiteDomain2)
                        ElseIf sWebSiteDomains(iWebSite2, iWebSiteDomain2).LastIndexOf("/") > 0 Then
                            sIncludeSiteOrs2 = "link:http://" & sWebSiteDomains(iWebSite2, iWebSiteDomain2)
                        Else
                            sIncludeSiteOrs2 = "linkdomain:" & sWebSiteDomains(iWebSite2, iWebSiteDomain2)
                        End If
                        ' Each alternative holds both link operators and both sites' exclusions. 2
                        ' and 2 domains give 4 alternatives.
                        sSearchStringS123 &= "|" & sIncludeSiteOrs1 & " " & sIncludeSiteOrs2 & " " & sSearchStringS1
                    Next
                Next
                If sSearchStringS123.Length > 1 Then 'always has an extra character at the start which needs to be deleted.
                    swCoinlinkSearchFile.WriteLine(sSearchStringS123.Substring(1))
                End If

            Next
        Next
        'That is, print out searches for size of site to aid in selection of domains
        If bgUseSiteSizeSearchesInNetworkDiagrams Then WriteSiteSizeSearches(sWebSiteDomains, iWebSiteDomains, iWebSiteCount, swCoinlinkSearchFile, True)
        swCoinlinkSearchFile.Close()
    End Sub
    Private Sub MakeSiteInlinkSearches(ByRef sSearchExtra As String, ByVal bExcludeEntireSites As Boolean, ByVal bGetLinksToHomePageOnly As Boolean, ByRef sWebSiteDomains(,) As String, ByRef iWebSiteCount As Integer, ByRef iWebSiteDomains() As Integer, ByRef sOutputFile As String)
        'unlike direct link searches this makes a single search with a subsection of OR statements (as a Google web search can only accept 32 search terms)
        Dim iWebSite1, iDomain As Integer
        Dim sExcludeSiteOrs, sDirectLinkSearchString As String
        Dim swInlinkSearchFile As System.IO.StreamWriter

        swInlinkSearchFile = New System.IO.StreamWriter(sOutputFile)
        For iWebSite1 = 1 To iWebSiteCount
            sExcludeSiteOrs = s_MakeSiteExclusionSearches(sWebSiteDomains, iWebSiteDomains, iWebSite1, bExcludeEntireSites) & sSearchExtra
            If bGetLinksToHomePageOnly Then
                ' The first domain has no leading "|", and every later domain is added as "|" plus
                ' an alternative.
                sDirectLinkSearchString = "link:http://" & sWebSiteDomains(iWebSite1, 1) & " " & sExcludeSiteOrs
            ElseIf sWebSiteDomains(iWebSite1, 1).LastIndexOf("/") > 0 Then
                sDirectLinkSearchString = "link:http://" & sWebSiteDomains(iWebSite1, 1) & " " & sExcludeSiteOrs
            Else
                sDirectLinkSearchString = "linkdomain:" & sWebSiteDomains(iWebSite1, 1) & " " & sExcludeSiteOrs
            End If
            For iDomain = 2 To iWebSiteDomains(iWebSite1)
                If bGetLinksToHomePageOnly Then
                    sDirectLinkSearchString &= "|link:http://" & sWebSiteDomains(iWebSite1, iDomain) & " " & sExcludeSiteOrs
                ElseIf sWebSiteDomains(iWebSite1, iDomain).LastIndexOf("/") > 0 Then
                    sDirectLinkSearchString &= "|link:http://" & sWebSiteDomains(iWebSite1, iDomain) & " " & sExcludeSiteOrs
                Else
                    sDirectLinkSearchString &= "|linkdomain:" & sWebSiteDomains(iWebSite1, iDomain) & " " & sExcludeSiteOrs
                End If
            Next
            swInlinkSearchFile.WriteLine(sDirectLinkSearchString)
        Next
        swInlinkSearchFile.Close()
    End Sub

    Private Sub MakeDirectTitleSearches(ByRef sSearchExtra As String, ByVal bExcludeEntireSites As Boolean, ByRef sWebSiteNames(,) As String, ByRef sWebSiteURLs(,) As String, ByRef sWebSiteOriginalURLs() As String, ByRef iWebSiteCount As Integer, ByRef iWebSiteNames() As Integer, ByRef iWebSiteURLs() As Integer, ByRef sOutputFile As String)
        'unlike direct link searches this makes a single search for multiple pages on a single website with a subsection of OR statements (as a Google web search can only accept 32 search terms)
        Dim iWebsite1, iWebsite2 As Integer
        Dim iWebSite1Name As Integer
        Dim sDirectLinkSearchString, sIncludeSite1 As String
        Dim swDirectTitleSearchFile As System.IO.StreamWriter
        Dim sSearches() As String
        Dim sS1, sEndSearches As String
        Dim bFirstInLine As Boolean

        swDirectTitleSearchFile = New System.IO.StreamWriter(sOutputFile)
        For iWebsite1 = 1 To iWebSiteCount
            For iWebsite2 = 1 To iWebSiteCount
                If Not iWebsite1 = iWebsite2 Then
                    ' The inclusion string is rebuilt for every pair, though it depends only on
                    ' the first site.
                    sIncludeSite1 = s_MakeSiteInclusionSearches(sWebSiteURLs, iWebSiteURLs, iWebsite1, bExcludeEntireSites) & sSearchExtra
                    sDirectLinkSearchString = ""
                    For iWebSite1Name = 1 To iWebSiteNames(iWebsite2)
                        sDirectLinkSearchString &= "|" & sWebSiteNames(iWebsite2, iWebSite1Name) & " " & "SITE_INCLUSION_SEARCH_HERE"
                    Next
                    If sDirectLinkSearchString.Length > 1 Then 'always has an extra character at the start which needs to be deleted.
                        If sIncludeSite1 = "" Then
                            If sWebSiteOriginalURLs(iWebsite2) <> "" Then
                                ' The target site's original URLs go in a second tab column.
                                swDirectTitleSearchFile.WriteLine(sDirectLinkSearchString.Substring(1).Replace(" SITE_INCLUSION_SEARCH_HERE", "") & vbTab & sWebSiteOriginalURLs(iWebsite2))
                            Else
                                swDirectTitleSearchFile.WriteLine(sDirectLinkSearchString.Substring(1).Replace(" SITE_INCLUSION_SEARCH_HERE", ""))
                            End If
                        Else 'A test to see if this solves the problem of incomplete searches for different sites on websites with multiple aliases by switching to the append versions rather than write versions.
                            sSearches = sIncludeSite1.Split(Chr(124))
                            sS1 = sDirectLinkSearchString.Substring(1)
                            bFirstInLine = True
                            For Each sEndSearches In sSearches
                                If Not bFirstInLine Then
                                    swDirectTitleSearchFile.Write("|")
                                Else
                                    bFirstInLine = False
                                End If
                                swDirectTitleSearchFile.Write(sS1.Replace("SITE_INCLUSION_SEARCH_HERE", sEndSearches))
                            Next
                            If sWebSiteOriginalURLs(iWebsite2) <> "" Then
                                swDirectTitleSearchFile.WriteLine(vbTab & sWebSiteOriginalURLs(iWebsite2)) 'Terminate line with original site
                            Else
                                swDirectTitleSearchFile.WriteLine() 'Terminate line
                            End If
                        End If
                    End If
                End If
            Next
        Next
        'That is, print out searches for size of site to aid in selection of domains
        If bgUseSiteSizeSearchesInNetworkDiagrams Then WriteSiteSizeSearches(sWebSiteURLs, iWebSiteURLs, iWebSiteCount, swDirectTitleSearchFile, True)
        swDirectTitleSearchFile.Close()
    End Sub
    'Option that prints out searches for each site size to aid in filtering domains
    Private Sub WriteSiteSizeSearches(ByRef sWebSiteDomains(,) As String, ByRef iWebSiteDomains() As Integer, ByRef iWebSiteCount As Integer, ByRef swOut As System.IO.StreamWriter, ByVal bJustPrintOneSearchIfMultipleSearches As Boolean)
        Dim iWebSite, iDomain As Integer
        Dim sSearch As String
        For iWebSite = 1 To iWebSiteCount
            ' Every caller shown passes True, so only the first domain of each site gets a size
            ' search.
            If bJustPrintOneSearchIfMultipleSearches Then
                swOut.WriteLine("site:" & sWebSiteDomains(iWebSite, 1))
            Else
                sSearch = ""
                For iDomain = 1 To iWebSiteDomains(iWebSite)
                    sSearch &= "|site:" & sWebSiteDomains(iWebSite, iDomain)
                Next
                If sSearch <> "" Then swOut.WriteLine(sSearch.Substring(1))
            End If
        Next
    End Sub
    ''' <summary>
    ''' Each short-results line gives a count, then the full query with its "|" alternatives.
    ''' Alternatives with a count below iMinResultsToKeep are rejected. Kept alternatives are
    ''' rejoined with "|", and rejected ones go to _rejected.txt with their full query.
    ''' </summary>
    Public Sub FilterOutSearchesWithTooManyResults(ByRef sInputFile As String, ByVal iMinResultsToKeep As Integer, ByRef sOutputFile As String)
        Dim sInputRecord As String
        Dim sCurrentQuery As String
        Dim sInputFileLine() As String
        Dim sSplitQuery() As String
        Dim srInput As System.IO.StreamReader
        Dim swOutput, swRejected As System.IO.StreamWriter
        ' Room for alternatives 0 to 1000 of a single query.
        Dim bKeepQueryPart(1000) As Boolean
        Dim iCurrentQueryPartPtr, iCurrentQueryMaxPtr, iSearchesRejected As Integer
        Dim dblMinResultsToKeep As Double

        srInput = New System.IO.StreamReader(sInputFile)
        swOutput = New System.IO.StreamWriter(sOutputFile)
        swRejected = New System.IO.StreamWriter(s_ChopFileNameExtension(sOutputFile) & "_rejected.txt")
        dblMinResultsToKeep = iMinResultsToKeep
        sInputRecord = srInput.ReadLine

        Do Until sInputRecord Is Nothing
            If sInputRecord <> "" Then
                sInputFileLine = sInputRecord.Split(vbTab)
                If UBound(sInputFileLine) >= 2 Then
                    If sCurrentQuery <> sInputFileLine(1) Then
                        If sCurrentQuery <> "" Then WriteValidQueries(sCurrentQuery, sSplitQuery, bKeepQueryPart, iCurrentQueryMaxPtr, swOutput, swRejected)
                        sCurrentQuery = sInputFileLine(1)
                        sSplitQuery = sInputFileLine(1).Split("|")
                        iCurrentQueryMaxPtr = UBound(sSplitQuery)
                        For iCurrentQueryPartPtr = 0 To iCurrentQueryMaxPtr
                            bKeepQueryPart(iCurrentQueryPartPtr) = True
                        Next
                        ' Set to -1 so the increment below makes a query's first line alternative
                        ' 0.
                        iCurrentQueryPartPtr = -1
                    End If
                    ' The n-th line for a query is taken as its n-th alternative, so result lines
                    ' must follow the "|" order.
                    iCurrentQueryPartPtr += 1
                    ' Val reads a non-numeric count as 0, which is below any positive threshold.
                    If Val(sInputFileLine(0)) < dblMinResultsToKeep Then
                        bKeepQueryPart(iCurrentQueryPartPtr) = False
                        iSearchesRejected += 1
                    End If
                End If
            End If
            sInputRecord = srInput.ReadLine
        Loop
        ' Flush for the last query, which has no following change to trigger it.
        If sCurrentQuery <> "" Then WriteValidQueries(sCurrentQuery, sSplitQuery, bKeepQueryPart, iCurrentQueryMaxPtr, swOutput, swRejected)
        srInput.Close()
        swOutput.Close()
        swRejected.Close()
        MsgBox(CStr(iSearchesRejected) & " queries rejected for too few matches")
    End Sub
    Private Sub WriteValidQueries(ByRef sCurrentQuery As String, ByRef sQueryParts() As String, ByRef bQueryPartsKeep() As Boolean, ByVal iLastQueryPart As Integer, ByRef swOut As System.IO.StreamWriter, ByRef swRejected As System.IO.StreamWriter)
        Dim bFirstInLine As Boolean = True
        Dim i As Integer

        For i = 0 To iLastQueryPart
            If bQueryPartsKeep(i) = True Then
                If bFirstInLine Then
                    bFirstInLine = False
                Else
                    swOut.Write("|")
                End If
                swOut.Write(sQueryParts(i))
            Else
                swRejected.WriteLine(sQueryParts(i) & vbTab & sCurrentQuery)
            End If
        Next
        ' A query with every alternative rejected writes no line.
        If bFirstInLine = False Then swOut.WriteLine()
    End Sub
    Public Sub MakeCoTitleWebNetworkSearches(ByRef sInputMentionFile As String, ByRef sSearchExtra As String, ByRef bAddQuotes As Boolean, ByRef sOutputFile As String)
        Dim iMentionCount As Integer
        Dim iMention() As Integer
        Dim sMentions(,) As String

        ReadNames(sInputMentionFile, bAddQuotes, sMentions, iMention, iMentionCount)
        ' Nothing is passed for domains and original URLs, so no exclusions and no URL columns are
        ' written.
        MakeCotitleSearches(sSearchExtra, False, sMentions, Nothing, Nothing, iMentionCount, iMention, Nothing, sOutputFile)

    End Sub
    Private Sub MakeCotitleSearches(ByRef sSearchExtra As String, ByVal bExcludeEntireSites As Boolean, ByRef sMentionsOrWebSiteNames(,) As String, ByRef sWebSiteDomains(,) As String, ByRef sWebSiteOriginalURLs() As String, ByRef iWebSiteCount As Integer, ByRef iWebSiteNames() As Integer, ByRef iWebSiteDomains() As Integer, ByRef sOutputFile As String)
        'This constructs a complex cotitle search with a long collection of site exclusion search elements to remove most of the web sites already categorised in the corpus
        'sWebSiteDomains & iWebSiteDomains can be set to nothing to limit the exclusion search elements.
        '19.05.13 I had to add this domain exclusion section to the cotitle & cocitation searches during the search for Al-Qaeda to avoid the tens of thousands of results for the term al-Qaeda exclusively refering to the group hence making the search very slow & biasing the results.
        'This can be switched off by making the sosxdomains nothing or making bExcludeEntireDomains set to false
        Dim iWebsite1, iWebsite2, iWebsite1Name, iWebsite2Name As Integer
        Dim sFileLine, sDomainExclusionSearch As String
        Dim swCoTitleSearchFile As System.IO.StreamWriter

        swCoTitleSearchFile = New System.IO.StreamWriter(sOutputFile)

        ' A leading space is ensured so the extra terms join the query as separate words.
        If sSearchExtra IsNot Nothing Then
            If sSearchExtra.Length > 0 Then
                If sSearchExtra.Substring(0, 1) <> " " Then sSearchExtra = " " & sSearchExtra
            End If
        End If

        If sMentionsOrWebSiteNames IsNot Nothing Then
            ' The single-term dummy lines are written before the pair lines.
            WriteMentionSearches(sMentionsOrWebSiteNames, iWebSiteNames, iWebSiteCount, sSearchExtra, swCoTitleSearchFile)
        End If

        For iWebsite1 = 1 To iWebSiteCount
            For iWebsite2 = iWebsite1 + 1 To iWebSiteCount
                If sWebSiteDomains Is Nothing Then
                    sDomainExclusionSearch = ""
                Else
                    sDomainExclusionSearch = " " & s_MakeSiteExclusionSearches(sWebSiteDomains, iWebSiteDomains, iWebsite1, bExcludeEntireSites) _
                             & " " & s_MakeSiteExclusionSearches(sWebSiteDomains, iWebSiteDomains, iWebsite2, bExcludeEntireSites)
                End If
                sFileLine = ""
                For iWebsite1Name = 1 To iWebSiteNames(iWebsite1)
                    For iWebsite2Name = 1 To iWebSiteNames(iWebsite2)
                        ' Every name of one site is paired with every name of the other. 3 names
                        ' and 2 names give 6 alternatives.
                        sFileLine &= "|" & sMentionsOrWebSiteNames(iWebsite1, iWebsite1Name) & " " & sMentionsOrWebSiteNames(iWebsite2, iWebsite2Name) & sDomainExclusionSearch & sSearchExtra
                    Next
                Next
                If sFileLine.Length > 1 Then 'always has an extra character at the start which needs to be deleted.
                    ' URL columns are written only when both sites have an original URL.
                    If sWebSiteOriginalURLs IsNot Nothing AndAlso sWebSiteOriginalURLs(iWebsite1) <> "" AndAlso sWebSiteOriginalURLs(iWebsite2) <> "" Then
                        ' One Replace pass turns each pair of spaces into one, so three spaces
                        ' become two. The Trim then removes the outer spaces.
                        swCoTitleSearchFile.WriteLine(sFileLine.Substring(1).Replace("  ", " ").Trim & vbTab & sWebSiteOriginalURLs(iWebsite1) & vbTab & sWebSiteOriginalURLs(iWebsite2))
                    Else
                        swCoTitleSearchFile.WriteLine(sFileLine.Substring(1).Replace("  ", " ").Trim)
                    End If
                End If
            Next
        Next
        swCoTitleSearchFile.Close()
    End Sub
    Private Sub WriteMentionSearches(ByRef sMentionsOrWebSiteNames(,) As String, ByRef iMentionsOrWebSiteNames() As Integer, ByRef iMentionOrWebSiteCount As Integer, ByRef sSearchExtra As String, ByRef swOut As System.IO.StreamWriter)
        'This section includes the doubling of the links and co-links searches with just the term in to avoid the problem where two synonyms are not cooccurring but both near to the list of other searches. This happens for example with the main synonyms summarising the Chinese espionage campaigns discussed at http://www.darkreading.com/advanced-threats/ongoing-chinese-espionage-campaign-linked/240142460. Adding single keyword variants in both cases reveals most of the key information sources, in this case for example the crowdstrike report.
        'It adds in dummy lines so the links file can be processed.
        Dim iMentionNamePtr, iBaseMentionPtr As Integer
        Dim sBaseMention As String

        For iBaseMentionPtr = 1 To iMentionOrWebSiteCount
            sBaseMention = ""
            For iMentionNamePtr = 1 To iMentionsOrWebSiteNames(iBaseMentionPtr) 'can enclose term in quotes ("") if variations occur
                sBaseMention &= "|" & sMentionsOrWebSiteNames(iBaseMentionPtr, iMentionNamePtr) & sSearchExtra
            Next
            ' The second column marks these lines as dummy searches for the later network
            ' conversion.
            If sBaseMention <> "" Then swOut.WriteLine(sBaseMention.Substring(1).Trim & vbTab & "[Dummy search]")
        Next
    End Sub
    Private Sub MakeTitleSearches(ByRef sSearchExtra As String, ByVal bExcludeEntireSites As Boolean, ByVal bExcludeSourceSites As Boolean, ByRef sWebSiteNames(,) As String, ByRef sWebSiteDomains(,) As String, ByRef sWebSiteOriginalURLs() As String, ByRef iWebSiteCount As Integer, ByRef iWebSiteNames() As Integer, ByRef iWebSiteDomains() As Integer, ByRef sOutputFile As String)
        Dim iWebSiteName, iWebSite As Integer
        Dim swTitleSearchFile As System.IO.StreamWriter
        Dim sExclusionSearches, sSearchString As String

        swTitleSearchFile = New System.IO.StreamWriter(sOutputFile)
        For iWebSite = 1 To iWebSiteCount
            If bExcludeSourceSites Then
                sExclusionSearches = s_MakeSiteExclusionSearches(sWebSiteDomains, iWebSiteDomains, iWebSite, bExcludeEntireSites) & sSearchExtra
                sSearchString = sWebSiteNames(iWebSite, 1) & " " & sExclusionSearches
                For iWebSiteName = 2 To iWebSiteNames(iWebSite)
                    sSearchString &= "|" & sWebSiteNames(iWebSite, iWebSiteName) & " " & sExclusionSearches
                Next
            Else
                sSearchString = sWebSiteNames(iWebSite, 1) & " " & sSearchExtra
                For iWebSiteName = 2 To iWebSiteNames(iWebSite)
                    sSearchString &= "|" & sWebSiteNames(iWebSite, iWebSiteName) & " " & sSearchExtra
                Next
            End If
            If sWebSiteOriginalURLs(iWebSite) <> "" Then
                swTitleSearchFile.WriteLine(sSearchString.Trim & vbTab & sWebSiteOriginalURLs(iWebSite))
            Else
                swTitleSearchFile.WriteLine(sSearchString.Trim)
            End If
        Next
        swTitleSearchFile.Close()
    End Sub
    Private Function s_MakeSiteInclusionSearches(ByRef sWebSiteDomains(,) As String, ByRef iWebSiteDomains() As Integer, ByRef iWebSite As Integer, bExcludeEntireSites As Boolean) As String
        ' If the exclusion text is '-site:a -site:b', the result is 'site:a|site:b'. Any other
        ' space inside it also becomes "|".
        Return s_MakeSiteExclusionSearches(sWebSiteDomains, iWebSiteDomains, iWebSite, bExcludeEntireSites).Replace("-site:", "site:").Trim.Replace(" ", "|")
    End Function

    ''' <summary>
    ''' The -site: terms that keep a site's own pages out of a search: one for each of its domains,
    ''' or with bExcludeEntireSites one for the whole site that each domain belongs to, each named
    ''' once. For example, www.example.ac.uk and lib.example.ac.uk give "-site:example.ac.uk" for
    ''' entire sites and "-site:www.example.ac.uk -site:lib.example.ac.uk" otherwise.
    ''' </summary>
    Public Function s_MakeSiteExclusionSearches(ByRef sWebSiteDomains(,) As String, ByRef iWebSiteDomains() As Integer, ByRef iWebSite As Integer, ByVal bExcludeEntireSites As Boolean) As String
        Dim sExcluded As String
        Dim sExclusions As String = ""
        For iDomain As Integer = 1 To iWebSiteDomains(iWebSite)
            sExcluded = s_DomainNameOfURL(sWebSiteDomains(iWebSite, iDomain), False, False)
            If bExcludeEntireSites Then sExcluded = s_GetSiteNameFromDomainName(sExcluded, False)
            If sExcluded <> "" AndAlso (sExclusions & " ").IndexOf(" -site:" & sExcluded & " ") < 0 Then sExclusions &= " -site:" & sExcluded
        Next
        Return sExclusions.Trim
    End Function

    'This will read in the web site data as sorted by the Lookup utility and then produce a shortened list of new web sites
    Public Sub ReadNamesAndSites(ByRef sInputWebSiteFile As String, ByVal bAddQuotes As Boolean, ByVal iLevelOfURLToWorkWith As Integer,
                                ByRef sWebSiteNames(,) As String, ByRef sWebSiteURLs(,) As String, ByRef sOriginalURLList() As String,
                                ByRef iWebSiteCount As Integer, ByRef iWebSiteNames() As Integer, ByRef iWebSiteURLs() As Integer, ByRef bIncludesTitles As Boolean)
        'Reads files with titles followed by URLs if website titles are available 
        'and just URLs if not available. There is an error message if mixture of formats occur.
        Dim iWebsitesToReadIn As Integer
        ' Only the first 10 URLs on a line are kept. Extra ones are skipped without a warning.
        Dim iMaxWebSiteNames As Integer = 10
        Dim iMaxWebSiteURLs As Integer = 10
        Dim bWebSiteNames, bWebSiteURLs As Boolean
        Dim sRecord As String
        Dim asNames(), asSitesFromURLs() As String
        Dim sInputFileLine() As String
        Dim iOutputPtr As Integer

        'count how many web sites need examining
        iWebsitesToReadIn = (1 + i_CountLinesInFile(sInputWebSiteFile, False))
        ReDim sWebSiteNames(iWebsitesToReadIn, iMaxWebSiteNames)
        ReDim sWebSiteURLs(iWebsitesToReadIn, iMaxWebSiteURLs)
        ReDim iWebSiteNames(iWebsitesToReadIn)
        ReDim iWebSiteURLs(iWebsitesToReadIn)
        ReDim sOriginalURLList(iWebsitesToReadIn)
        Dim srInput As System.IO.StreamReader = New System.IO.StreamReader(sInputWebSiteFile)
        sRecord = srInput.ReadLine
        bIncludesTitles = True
        Do Until sRecord Is Nothing
            If sRecord <> "" Then
                sInputFileLine = sRecord.Split(vbTab)
                ' With a tab, names come before it and URLs after it. Spaces between URLs are
                ' treated as "|" separators.
                If UBound(sInputFileLine) >= 1 Then 'Typically both website titles used and website URL used
                    iWebSiteCount += 1
                    bWebSiteNames = True
                    bWebSiteURLs = True
                    asNames = sInputFileLine(0).Split("|")
                    If sInputFileLine(1).IndexOf(" ") >= 0 Then
                        sInputFileLine(1) = sInputFileLine(1).Replace(" ", "|")
                    End If
                    sOriginalURLList(iWebSiteCount) = sInputFileLine(1)
                    asSitesFromURLs = sInputFileLine(1).Split("|")
                    ' bIncludesTitles starts True and becomes False at the first URL-only line, so
                    ' a mixed file is caught here or below. Any answer other than No ends the
                    ' program.
                    If Not bIncludesTitles Then
                        If MsgBox("Error in names file " & sInputWebSiteFile & "Some lines contain just URLs or just titles, but other files contain URLs and titles!" & vbCrLf & "Both found in line:" & vbCrLf & sRecord & vbCrLf & "Give up?", MsgBoxStyle.YesNoCancel) <> MsgBoxResult.No Then End
                    End If
                ElseIf sRecord.Length > 1 Then
                    iWebSiteCount += 1
                    bWebSiteURLs = True
                    bWebSiteNames = False
                    If sRecord.IndexOf(" ") >= 0 Then
                        sRecord = sRecord.Replace(" ", "|")
                    End If
                    asSitesFromURLs = sRecord.Split("|")
                    If bIncludesTitles Then
                        ' A URL-only first line is not reported, since no titled line has been
                        ' read yet.
                        If iWebSiteCount > 1 Then
                            If MsgBox("Error in names file " & sInputWebSiteFile & "Some lines contain just URLs or just titles, but other files contain URLs and titles!" & vbCrLf & "Only one found in line:" & vbCrLf & sRecord & vbCrLf & "Give up?", MsgBoxStyle.YesNoCancel) <> MsgBoxResult.No Then End
                        End If
                    End If
                    bIncludesTitles = False
                Else 'No site or names found
                    bWebSiteNames = False
                    bWebSiteURLs = False
                End If
                If bWebSiteNames = True Then
                    For iOutputPtr = 0 To UBound(asNames)
                        If asNames(iOutputPtr).IndexOf(",") >= 0 Then
                            If MsgBox("Warning in names file " & sInputWebSiteFile & vbCrLf & "Comma found in title: All text after comma is ignored! Delete the comma if this is not what you want." & vbCrLf & sRecord & vbCrLf & "Give up?", MsgBoxStyle.YesNoCancel) <> MsgBoxResult.No Then End
                            ' Text after the comma is dropped even when the user chooses to
                            ' continue.
                            asNames(iOutputPtr) = asNames(iOutputPtr).Substring(0, asNames(iOutputPtr).IndexOf(","))
                        End If
                        If asNames(iOutputPtr) <> "" Then
                            ' Names keep their positions, so an empty part leaves a gap. The count
                            ' becomes the last non-empty position.
                            sWebSiteNames(iWebSiteCount, iOutputPtr + 1) = asNames(iOutputPtr).Trim
                            If bAddQuotes Then sWebSiteNames(iWebSiteCount, iOutputPtr + 1) = Chr(34) & sWebSiteNames(iWebSiteCount, iOutputPtr + 1) & Chr(34)
                            iWebSiteNames(iWebSiteCount) = iOutputPtr + 1
                        End If
                    Next
                End If
                'Store website domains (if available)
                If bWebSiteURLs = True Then
                    For iOutputPtr = 0 To UBound(asSitesFromURLs)
                        If iOutputPtr < iMaxWebSiteURLs Then
                            If asSitesFromURLs(iOutputPtr).IndexOf(Chr(34)) >= 0 Then
                                If MsgBox("Warning in names file " & sInputWebSiteFile & vbCrLf & "Quotes " & Chr(34) & " found in URL in line:" & vbCrLf & sRecord & vbCrLf & "Give up?", MsgBoxStyle.YesNoCancel) <> MsgBoxResult.No Then End
                            End If
                            ' The scheme is removed before the level conversion, and only when it
                            ' starts the entry.
                            If asSitesFromURLs(iOutputPtr).IndexOf("http://") = 0 Then asSitesFromURLs(iOutputPtr) = asSitesFromURLs(iOutputPtr).Substring(7)
                            If asSitesFromURLs(iOutputPtr).IndexOf("https://") = 0 Then asSitesFromURLs(iOutputPtr) = asSitesFromURLs(iOutputPtr).Substring(8)
                            Select Case iLevelOfURLToWorkWith
                                Case 0 'Website only
                                    asSitesFromURLs(iOutputPtr) = s_SiteofURL(asSitesFromURLs(iOutputPtr))
                                Case 1 'Site level if possible
                                    asSitesFromURLs(iOutputPtr) = s_DomainNameOfURL(asSitesFromURLs(iOutputPtr), False, False)
                                Case 2 'Directory level if possible
                                    asSitesFromURLs(iOutputPtr) = s_GetDirectoryFromURL(asSitesFromURLs(iOutputPtr), False, False)
                                Case 3 'Full URL (Including homepage or subsidiary page)
                                    If asSitesFromURLs(iOutputPtr).Length > 0 Then
                                        ' One trailing "/" is removed, so 'a.org/x/' becomes
                                        ' 'a.org/x'.
                                        If asSitesFromURLs(iOutputPtr).LastIndexOf("/") = asSitesFromURLs(iOutputPtr).Length - 1 Then
                                            asSitesFromURLs(iOutputPtr) = asSitesFromURLs(iOutputPtr).Substring(0, asSitesFromURLs(iOutputPtr).Length - 1)
                                        End If
                                    End If
                            End Select
                            If asSitesFromURLs(iOutputPtr) <> "" Then
                                sWebSiteURLs(iWebSiteCount, iOutputPtr + 1) = asSitesFromURLs(iOutputPtr).Trim
                                iWebSiteURLs(iWebSiteCount) = iOutputPtr + 1
                            End If
                        End If
                    Next
                End If
            End If
            sRecord = srInput.ReadLine
        Loop
        srInput.Close()
    End Sub
    'This will read in the web site data from Bing's link: or linkdomain: short or long result outputs and then produce a shortened list of new web sites
    Public Sub ReadNamesAndDomainsFromSiteInlinkQueryFile(ByRef sSiteInlinkQueryFile As String, ByVal bAddQuotes As Boolean,
                                ByRef sWebSiteNames(,) As String, ByRef sWebSiteDomains(,) As String, ByRef sOriginalURLList() As String,
                                ByRef iWebSiteCount As Integer, ByRef iWebSiteNames() As Integer, ByRef iWebSiteDomains() As Integer, ByRef bIncludesTitles As Boolean)
        'Reads files with titles followed by URLs if website titles are available 
        'and just URLs if not available. There is an error message if mixture of formats occur.
        Dim iWebsitesToReadIn As Integer
        Dim iMaxWebSiteNames As Integer = 10
        Dim iMaxWebSiteDomains As Integer = 10
        Dim bWebSiteNames, bWebSiteDomains As Boolean
        Dim sRecord, sSiteInlinkSearch, sDomain As String
        Dim asWebsiteNames(), asSitesFromDomains() As String
        Dim sInputFileLine() As String
        Dim iPtr, iOutputPtr As Integer

        'count how many sites need examining
        iWebsitesToReadIn = (1 + i_CountLinesInFile(sSiteInlinkQueryFile, False))
        ReDim sWebSiteNames(iWebsitesToReadIn, iMaxWebSiteNames)
        ReDim sWebSiteDomains(iWebsitesToReadIn, iMaxWebSiteDomains)
        ReDim iWebSiteNames(iWebsitesToReadIn)
        ReDim iWebSiteDomains(iWebsitesToReadIn)
        ReDim sOriginalURLList(iWebsitesToReadIn)
        Dim srInput As System.IO.StreamReader = New System.IO.StreamReader(sSiteInlinkQueryFile)
        sRecord = srInput.ReadLine
        bIncludesTitles = True
        Do Until sRecord Is Nothing
            If sRecord <> "" Then
                ' Only lines with " -site:" after position 0 are read. Other lines take no row.
                iPtr = sRecord.IndexOf(" -site:")
                If iPtr > 0 Then
                    sSiteInlinkSearch = sRecord.Substring(0, iPtr)
                    sDomain = sRecord.Substring(iPtr).Replace("-site:", "").Trim
                    sInputFileLine = sRecord.Split(vbTab)
                    If UBound(sInputFileLine) >= 1 Then 'Typically both website titles used and website domain used
                        iWebSiteCount += 1
                        bWebSiteNames = True
                        bWebSiteDomains = True
                        asWebsiteNames = sInputFileLine(0).Split("|")
                        If sInputFileLine(1).IndexOf(" ") >= 0 Then
                            sInputFileLine(1) = sInputFileLine(1).Replace(" ", "|")
                        End If
                        sOriginalURLList(iWebSiteCount) = sInputFileLine(1)
                        asSitesFromDomains = sInputFileLine(1).Split("|")
                        If Not bIncludesTitles Then
                            If MsgBox("Error in names file " & sSiteInlinkQueryFile & "Some lines contain just URLs or just titles, but other files contain URLs and titles!" & vbCrLf & "Both found in line:" & vbCrLf & sRecord & vbCrLf & "Give up?", MsgBoxStyle.YesNoCancel) <> MsgBoxResult.No Then End
                        End If
                    ElseIf sRecord.Length > 1 Then
                        iWebSiteCount += 1
                        bWebSiteDomains = True
                        bWebSiteNames = False
                        If sRecord.IndexOf(" ") >= 0 Then
                            sRecord = sRecord.Replace(" ", "|")
                        End If
                        asSitesFromDomains = sRecord.Split("|")
                        If bIncludesTitles Then
                            If iWebSiteCount > 1 Then
                                If MsgBox("Error in names file " & sSiteInlinkQueryFile & "Some lines contain just URLs or just titles, but other files contain URLs and titles!" & vbCrLf & "Only one found in line:" & vbCrLf & sRecord & vbCrLf & "Give up?", MsgBoxStyle.YesNoCancel) <> MsgBoxResult.No Then End
                            End If
                        End If
                        bIncludesTitles = False
                    Else 'No domain or names found
                        bWebSiteNames = False
                        bWebSiteDomains = False
                    End If
                    If bWebSiteNames = True Then
                        For iOutputPtr = 0 To UBound(asWebsiteNames)
                            If asWebsiteNames(iOutputPtr).IndexOf(",") >= 0 Then
                                If MsgBox("Warning in names file " & sSiteInlinkQueryFile & vbCrLf & "Comma found in title: All text after comma is ignored! Delete the comma if this is not what you want." & vbCrLf & sRecord & vbCrLf & "Give up?", MsgBoxStyle.YesNoCancel) <> MsgBoxResult.No Then End
                                asWebsiteNames(iOutputPtr) = asWebsiteNames(iOutputPtr).Substring(0, asWebsiteNames(iOutputPtr).IndexOf(","))
                            End If
                            If asWebsiteNames(iOutputPtr) <> "" Then
                                sWebSiteNames(iWebSiteCount, iOutputPtr + 1) = asWebsiteNames(iOutputPtr).Trim
                                If bAddQuotes Then sWebSiteNames(iWebSiteCount, iOutputPtr + 1) = Chr(34) & sWebSiteNames(iWebSiteCount, iOutputPtr + 1) & Chr(34)
                                iWebSiteNames(iWebSiteCount) = iOutputPtr + 1
                            End If
                        Next
                    End If
                    'Store website domains (if available)
                    If bWebSiteDomains = True Then
                        For iOutputPtr = 0 To UBound(asSitesFromDomains)
                            If iOutputPtr < iMaxWebSiteDomains Then
                                If asSitesFromDomains(iOutputPtr).IndexOf(Chr(34)) >= 0 Then
                                    If MsgBox("Warning in names file " & sSiteInlinkQueryFile & vbCrLf & "Quotes " & Chr(34) & " found in URL in line:" & vbCrLf & sRecord & vbCrLf & "Give up?", MsgBoxStyle.YesNoCancel) <> MsgBoxResult.No Then End
                                End If
                                If asSitesFromDomains(iOutputPtr).IndexOf("http://") = 0 Then asSitesFromDomains(iOutputPtr) = asSitesFromDomains(iOutputPtr).Substring(7)
                                If asSitesFromDomains(iOutputPtr).IndexOf("https://") = 0 Then asSitesFromDomains(iOutputPtr) = asSitesFromDomains(iOutputPtr).Substring(8)

                                If asSitesFromDomains(iOutputPtr).Length > 0 Then
                                    If asSitesFromDomains(iOutputPtr).LastIndexOf("/") = asSitesFromDomains(iOutputPtr).Length - 1 Then
                                        asSitesFromDomains(iOutputPtr) = asSitesFromDomains(iOutputPtr).Substring(0, asSitesFromDomains(iOutputPtr).Length - 1)
                                    End If
                                End If

                                If asSitesFromDomains(iOutputPtr) <> "" Then
                                    sWebSiteDomains(iWebSiteCount, iOutputPtr + 1) = asSitesFromDomains(iOutputPtr).Trim
                                    iWebSiteDomains(iWebSiteCount) = iOutputPtr + 1
                                End If
                            End If
                        Next
                    End If
                End If
            End If
            sRecord = srInput.ReadLine
        Loop
        srInput.Close()
    End Sub
    'This will read in the web site data as sorted by the Lookup utility and then produce a shortened list of new web sites
    Public Sub ReadNamesAndDomainsFile(ByRef sInputWebSiteFile As String, ByVal bAddQuotes As Boolean,
                                ByRef sWebSiteNames(,) As String, ByRef sWebSiteDomains(,) As String, ByRef sOriginalURLList() As String,
                                ByRef iWebSiteCount As Integer, ByRef iWebSiteNames() As Integer, ByRef iWebSiteDomains() As Integer, ByRef bIncludesTitles As Boolean)
        'Reads files with titles followed by URLs if website titles are available 
        'and just URLs if not available. There is an error message if mixture of formats occur.
        Dim iWebsitesToReadIn As Integer
        Dim iMaxWebSiteNames As Integer = 10
        Dim iMaxWebSiteDomains As Integer = 10
        Dim bWebSiteNames, bWebSiteDomains As Boolean
        Dim sRecord As String
        Dim asWebsiteNames(), asSitesFromDomains() As String
        Dim sInputFileLine() As String
        Dim iOutputPtr As Integer

        'count how many web sites need examining
        iWebsitesToReadIn = (1 + i_CountLinesInFile(sInputWebSiteFile, False))
        ReDim sWebSiteNames(iWebsitesToReadIn, iMaxWebSiteNames)
        ReDim sWebSiteDomains(iWebsitesToReadIn, iMaxWebSiteDomains)
        ReDim iWebSiteNames(iWebsitesToReadIn)
        ReDim iWebSiteDomains(iWebsitesToReadIn)
        ReDim sOriginalURLList(iWebsitesToReadIn)
        Dim srInput As System.IO.StreamReader = New System.IO.StreamReader(sInputWebSiteFile)
        sRecord = srInput.ReadLine
        bIncludesTitles = True
        Do Until sRecord Is Nothing
            If sRecord <> "" Then
                sInputFileLine = sRecord.Split(vbTab)
                ' Same layout as ReadNamesAndSites, but a domain is only stripped of its scheme
                ' and one trailing "/".
                If UBound(sInputFileLine) >= 1 Then 'Typically both website titles used and website domain used
                    iWebSiteCount += 1
                    bWebSiteNames = True
                    bWebSiteDomains = True
                    asWebsiteNames = sInputFileLine(0).Split("|")
                    If sInputFileLine(1).IndexOf(" ") >= 0 Then
                        sInputFileLine(1) = sInputFileLine(1).Replace(" ", "|")
                    End If
                    sOriginalURLList(iWebSiteCount) = sInputFileLine(1)
                    asSitesFromDomains = sInputFileLine(1).Split("|")
                    If Not bIncludesTitles Then
                        If MsgBox("Error in names file " & sInputWebSiteFile & "Some lines contain just URLs or just titles, but other files contain URLs and titles!" & vbCrLf & "Both found in line:" & vbCrLf & sRecord & vbCrLf & "Give up?", MsgBoxStyle.YesNoCancel) <> MsgBoxResult.No Then End
                    End If
                ElseIf sRecord.Length > 1 Then
                    iWebSiteCount += 1
                    bWebSiteDomains = True
                    bWebSiteNames = False
                    If sRecord.IndexOf(" ") >= 0 Then
                        sRecord = sRecord.Replace(" ", "|")
                    End If
                    asSitesFromDomains = sRecord.Split("|")
                    If bIncludesTitles Then
                        If iWebSiteCount > 1 Then
                            If MsgBox("Error in names file " & sInputWebSiteFile & "Some lines contain just URLs or just titles, but other files contain URLs and titles!" & vbCrLf & "Only one found in line:" & vbCrLf & sRecord & vbCrLf & "Give up?", MsgBoxStyle.YesNoCancel) <> MsgBoxResult.No Then End
                        End If
                    End If
                    bIncludesTitles = False
                Else 'No domain or names found
                    bWebSiteNames = False
                    bWebSiteDomains = False
                End If
                If bWebSiteNames = True Then
                    For iOutputPtr = 0 To UBound(asWebsiteNames)
                        If asWebsiteNames(iOutputPtr).IndexOf(",") >= 0 Then
                            If MsgBox("Warning in names file " & sInputWebSiteFile & vbCrLf & "Comma found in title: All text after comma is ignored! Delete the comma if this is not what you want." & vbCrLf & sRecord & vbCrLf & "Give up?", MsgBoxStyle.YesNoCancel) <> MsgBoxResult.No Then End
                            asWebsiteNames(iOutputPtr) = asWebsiteNames(iOutputPtr).Substring(0, asWebsiteNames(iOutputPtr).IndexOf(","))
                        End If
                        If asWebsiteNames(iOutputPtr) <> "" Then
                            sWebSiteNames(iWebSiteCount, iOutputPtr + 1) = asWebsiteNames(iOutputPtr).Trim
                            If bAddQuotes Then sWebSiteNames(iWebSiteCount, iOutputPtr + 1) = Chr(34) & sWebSiteNames(iWebSiteCount, iOutputPtr + 1) & Chr(34)
                            iWebSiteNames(iWebSiteCount) = iOutputPtr + 1
                        End If
                    Next iOutputPtr
                End If
                'Store website domains (if available)
                If bWebSiteDomains = True Then
                    For iOutputPtr = 0 To UBound(asSitesFromDomains)
                        If iOutputPtr < iMaxWebSiteDomains Then
                            If asSitesFromDomains(iOutputPtr).IndexOf(Chr(34)) >= 0 Then
                                If MsgBox("Warning in names file " & sInputWebSiteFile & vbCrLf & "Quotes " & Chr(34) & " found in URL in line:" & vbCrLf & sRecord & vbCrLf & "Give up?", MsgBoxStyle.YesNoCancel) <> MsgBoxResult.No Then End
                            End If
                            If asSitesFromDomains(iOutputPtr).IndexOf("http://") = 0 Then asSitesFromDomains(iOutputPtr) = asSitesFromDomains(iOutputPtr).Substring(7)
                            If asSitesFromDomains(iOutputPtr).IndexOf("https://") = 0 Then asSitesFromDomains(iOutputPtr) = asSitesFromDomains(iOutputPtr).Substring(8)

                            If asSitesFromDomains(iOutputPtr).Length > 0 Then
                                If asSitesFromDomains(iOutputPtr).LastIndexOf("/") = asSitesFromDomains(iOutputPtr).Length - 1 Then
                                    asSitesFromDomains(iOutputPtr) = asSitesFromDomains(iOutputPtr).Substring(0, asSitesFromDomains(iOutputPtr).Length - 1)
                                End If
                            End If

                            If asSitesFromDomains(iOutputPtr) <> "" Then
                                sWebSiteDomains(iWebSiteCount, iOutputPtr + 1) = asSitesFromDomains(iOutputPtr).Trim
                                iWebSiteDomains(iWebSiteCount) = iOutputPtr + 1
                            End If
                        End If
                    Next
                End If
            End If
            sRecord = srInput.ReadLine
        Loop
        srInput.Close()
    End Sub
    Public Sub ReadNames(ByRef sInputMentionFile As String, ByVal bAddQuotes As Boolean,
                              ByRef sMentions(,) As String, ByRef iMentions() As Integer, ByRef iMentionCount As Integer)
        'Reads files with one or more names per line (separated by |) before an optional tab
        Dim iWebsitesToReadIn As Integer
        Dim iMaxMentions As Integer = 30
        Dim sRecord As String
        Dim asMentions() As String
        Dim sInputFileLine() As String
        Dim iOutputPtr As Integer

        'count how many sites need examining
        iWebsitesToReadIn = (1 + i_CountLinesInFile(sInputMentionFile, False))
        iMentionCount = 0
        Dim srInput As System.IO.StreamReader = New System.IO.StreamReader(sInputMentionFile)
        sRecord = srInput.ReadLine
        Do Until sRecord Is Nothing
            If sRecord <> "" Then
                sInputFileLine = sRecord.Split(vbTab)
                ' Lines with an empty first column are skipped in both passes, so the row count
                ' matches the sizing.
                If sInputFileLine(0) <> "" Then
                    asMentions = sInputFileLine(0).Split("|")
                    If UBound(asMentions) >= iMaxMentions - 1 Then iMaxMentions = UBound(asMentions) + 1
                End If
            End If
            sRecord = srInput.ReadLine
        Loop
        srInput.Close()
        System.Windows.Forms.Application.DoEvents()

        ReDim sMentions(iWebsitesToReadIn, iMaxMentions)
        ReDim iMentions(iWebsitesToReadIn)

        srInput = New System.IO.StreamReader(sInputMentionFile)
        sRecord = srInput.ReadLine
        Do Until sRecord Is Nothing
            If sRecord <> "" Then
                sInputFileLine = sRecord.Split(vbTab)
                If sInputFileLine(0) <> "" Then
                    iMentionCount += 1
                    asMentions = sInputFileLine(0).Split("|")
                    For iOutputPtr = 0 To UBound(asMentions)
                        If asMentions(iOutputPtr) <> "" Then
                            sMentions(iMentionCount, iOutputPtr + 1) = asMentions(iOutputPtr).Trim
                            If bAddQuotes Then sMentions(iMentionCount, iOutputPtr + 1) = Chr(34) & sMentions(iMentionCount, iOutputPtr + 1) & Chr(34)
                            iMentions(iMentionCount) = iOutputPtr + 1
                        End If
                    Next iOutputPtr
                End If
            End If
            sRecord = srInput.ReadLine
        Loop
        srInput.Close()
    End Sub
    ''' <summary>
    ''' Up to 4 attempts, waiting 10, 20, 30 and 40 seconds after each failure. If all fail, an
    ''' empty string is returned.
    ''' </summary>
    Public Function s_GetPage(ByVal sURL As String) As String
        Dim wrRequestObject As System.Net.WebRequest
        Dim rResponceObject As System.Net.WebResponse
        Dim sr As System.IO.StreamReader
        Dim iAttempts As Integer
        Dim strOutput As String

        iAttempts = 1
        Do
            Try
                wrRequestObject = System.Net.WebRequest.Create(sURL)
                rResponceObject = wrRequestObject.GetResponse
                sr = New System.IO.StreamReader(rResponceObject.GetResponseStream())
                strOutput = sr.ReadToEnd()
                sr.Close()
                Return strOutput
            Catch Ex As Exception
                ' The user is asked after the third failure. Any answer other than Yes ends the
                ' program.
                If iAttempts = 3 Then
                    If MsgBox("Error downloading URL occurred twice! s_GetPage at URL" & vbCrLf & sURL & vbCrLf & "Continue?", MsgBoxStyle.YesNoCancel, Ex.Message) <> MsgBoxResult.Yes Then End
                End If
            End Try
            System.Threading.Thread.Sleep(10000 * iAttempts) 'Make a pause between sequential iterations of increasing length to give website a chance to recover 
            iAttempts = iAttempts + 1
        Loop Until iAttempts > 4
        strOutput = ""
        Return strOutput
    End Function

    'Converts the complex search results file used to find co-mentions between terms into co-mention networks.
    Sub ConvertComentionToPajek(ByRef sOriginalQueriesFile As String, ByRef sInputNetworkSearchShortResultsFile As String, ByRef sExtraText As String, ByRef sOutputBaseFileName As String)
        Dim sBaseQueries() As String
        Dim iMentionCount As Integer
        Dim iCountMatrix(,) As Integer
        Dim iQuerySize() As Integer
        Dim bAddDuplicates As Boolean = False
        ' True means the matrix uses the exact URL counts from column 2.
        ConvertShortMentionResultsToMatrix(sInputNetworkSearchShortResultsFile, sOriginalQueriesFile, sBaseQueries, iMentionCount, sExtraText, iCountMatrix, iQuerySize, True)
        ConvertBaseQueriesToLegalTitles(sBaseQueries, iMentionCount)
        ' Three files are written from one matrix: exact counts, normalised, and log.
        SaveMatrixToPajekFile2("comention", sBaseQueries, iQuerySize, iCountMatrix, iMentionCount, sOutputBaseFileName & "_URLCounts_exactFigs.net", False, True, True, False, True)
        SaveMatrixToPajekFile2("comention", sBaseQueries, iQuerySize, iCountMatrix, iMentionCount, sOutputBaseFileName & "_URLCounts_Normalised.net", False, False, True, False, True)
        SaveMatrixToPajekFile2("comention", sBaseQueries, iQuerySize, iCountMatrix, iMentionCount, sOutputBaseFileName & "_URLCounts_Log.net", True, False, True, False, True)
    End Sub
    Public Sub ConvertBaseQueriesToLegalTitles(ByRef sBaseQueries() As String, ByVal iMentionCount As Integer)
        Dim iMention, iPosn As Integer

        For iMention = 1 To iMentionCount
            iPosn = sBaseQueries(iMention).IndexOf("|")
            ' This cuts one character before the "|", following the same format rule as the
            ' reader, where a space sits before "|".
            If iPosn > 0 Then sBaseQueries(iMention) = sBaseQueries(iMention).Substring(0, iPosn - 1)
            If sBaseQueries(iMention).IndexOf(Chr(34)) >= 0 Then sBaseQueries(iMention) = sBaseQueries(iMention).Replace(Chr(34), "'")
        Next
    End Sub

End Module
