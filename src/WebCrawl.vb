Module WebCrawl
Private sgWebCrawlList() As String
Private igWebCrawlListLessPtr() As Integer
Private igWebCrawlListMorePtr() As Integer
Private igWebCrawlListCount As Integer
Private igWebCrawlListMax As Integer
Private igLastURLCrawled As Integer

Private sgWebCrawlPath As String
Private sgWebCrawlSavePath As String
Private bgAssumeFilesGZipped As Boolean

Public Sub CrawlWebSite(ByRef sStartURL As String, ByRef sCrawlPath As String, ByRef sSavePath As String, ByVal bAssumeFilesGZipped As Boolean)
    'This is a basic web harvesting (web crawler) function that starts with a given URL page, then follows each hyperlink
    'to other pages (to a given path pattern) and downloads those pages too. It also follows hyperlinks on those pages etc.

    'sCrawlPath is the main string to be matched (in hyperlinks and in crawled pages) so that is followed (e.g. "blogspot.com".).
    'The hyperlinks in followed pages that do not have this pattern are ignored.

    'sSavePath is the folder where the downloaded pages are saved to disk each as a html file, with the file name being the
    'serial order in which the page was crawled (e.g. "1.html" for the start page).

	If sSavePath.Substring((Len(sSavePath) - 1), 1) <> "\" Then sSavePath = sSavePath & "\"

    ' sSavePath now ends with a backslash, and because it is ByRef the caller's variable gets the
    ' backslash too.
    sgWebCrawlPath = sCrawlPath
    sgWebCrawlSavePath = sSavePath
    bgAssumeFilesGZipped = bAssumeFilesGZipped

    'Setup crawl list
    igWebCrawlListMax = 10000
    igWebCrawlListCount = 0
    igLastURLCrawled = 0
    ' The arrays run 0..igWebCrawlListMax. AddHyperlinksToStack grows them when the count reaches
    ' the maximum.
    ReDim sgWebCrawlList(igWebCrawlListMax)
    ReDim igWebCrawlListLessPtr(igWebCrawlListMax)
    ReDim igWebCrawlListMorePtr(igWebCrawlListMax)

    ' The start URL is queued without checking sCrawlPath, so it is crawled even if it does not
    ' contain that text.
    Trie.i_GetTriePositionForString(sStartURL, sgWebCrawlList, igWebCrawlListLessPtr, igWebCrawlListMorePtr, igWebCrawlListCount, False)

    CrawlSiteAndExtractHyperlinks()
End Sub
    
Private Sub CrawlSiteAndExtractHyperlinks()
    ' Links found while crawling raise igWebCrawlListCount, so the loop runs until no uncrawled
    ' entries remain. A start page with no matching links ends the crawl after one page.
    Do While igLastURLCrawled < igWebCrawlListCount
        'If not the first page crawled, then wait 1 second before going to next page
        If igLastURLCrawled > 0 Then ResponsiveSleep(1000)

        CrawlPageAndExtractHyperlinks()
    Loop
End Sub

Private Sub CrawlPageAndExtractHyperlinks()
    'Crawl the next page in order

    igLastURLCrawled += 1
    Dim sHTML As String
    If bgAssumeFilesGZipped Then
        sHTML = FileDownload.s_GetGzipHTML_fails(sgWebCrawlList(igLastURLCrawled))
    Else
        sHTML = FileDownload.s_GetHTML(sgWebCrawlList(igLastURLCrawled))
    End If
    
    ' The file number is the list index just read, so entry 5 is saved as 5.html.
    SaveTextToFile(sHTML, sgWebCrawlSavePath & (igLastURLCrawled) & ".html", False)

    AddHyperlinksToStack(sHTML)
End Sub

Private Sub AddHyperlinksToStack(ByRef sHTML As String)

	'Retrieve hyperlinks
    Dim p As Integer = sHTML.IndexOf(" href=""")
    Dim sFoundLink As String
	while p > 0
        sFoundLink = s_TextInMiddle(sHTML, " href=""", """", p - 1)
        ' An empty sgWebCrawlPath matches every link, since IndexOf of an empty string returns 0.
        If sFoundLink <> "" AndAlso sFoundLink.IndexOf(sgWebCrawlPath) >= 0 Then
            'Add link to sgWebCrawlList (if not already added)
            If igWebCrawlListCount = igWebCrawlListMax Then
                'Need to increase max size of list
                igWebCrawlListMax = igWebCrawlListMax * 2
                ' The arrays are doubled before the trie call, so there is room for one more entry
                ' whenever the count has reached the maximum.
                ReDim Preserve sgWebCrawlList(igWebCrawlListMax)
                ReDim Preserve igWebCrawlListLessPtr(igWebCrawlListMax)
                ReDim Preserve igWebCrawlListMorePtr(igWebCrawlListMax)
            End If

            Trie.i_GetTriePositionForString(sFoundLink, sgWebCrawlList, igWebCrawlListLessPtr, igWebCrawlListMorePtr, igWebCrawlListCount, False)
        End If

		' Searching from p + 6 starts at the opening quote, past the start of this match, so the
		' same href is not found again. A result of -1 ends the loop.
		p = sHTML.IndexOf(" href=""", p + 6)
    end while

End Sub
End Module
