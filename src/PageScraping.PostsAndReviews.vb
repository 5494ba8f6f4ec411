' Pulls posts, reviews, comments, identifiers and profile counts out of saved or freshly
' downloaded web pages by locating fixed marker strings and cutting out the text between them,
' then writes tab-separated rows. Public entry points each open their own output files, write a
' header row where one is needed, and pass the open writer down to helpers that append one row per
' item found. Site crawls chain downloads: a search page supplies organisation links, and each
' review page supplies the link to the next one. The post scraper pages through a thread by post
' number. Folder-based entry points read every .html (or else .htm) file and hand each one to a
' per-file routine that shares the single writer.
Partial Module PageScraping
    ''' <summary>
    ''' sHTMLFile holds page text, not a path: the first "http" up to the next carriage return is
    ''' taken as the URL, so the saved page must begin with its address on its own line. If either
    ''' marker is missing, nothing is written.
    ''' </summary>
    Public Sub ExtractAcademiaUserDataAspectsFromSocSciBotSavedPage(ByRef sHTMLFile As String, ByRef swOut As System.IO.StreamWriter)
        Dim sMinOKRead As String, iIndex As Integer, iPos As Integer, iStartsHere As Integer, iStopsBefore As Integer
        Dim sUrl As String, sNumNonDocumentMaterial As String, sNumPapers As String, sNumFollowers As String, sReputation As String

        iStartsHere = sHTMLFile.IndexOf("http")
        If iStartsHere < 0 Then Exit Sub
        iPos = iStartsHere
        iStopsBefore = sHTMLFile.IndexOf(vbCr, iPos)
        If iStopsBefore < 0 Then Exit Sub
        sUrl = sHTMLFile.Substring(iPos, iStopsBefore - iPos)

        'sReputation
        iPos = iStopsBefore
        iStartsHere = sHTMLFile.IndexOf("{""count"":", iPos)
        If iStartsHere > 0 Then
            ' 9 is the length of {"count": so the substring begins at the first character of the
            ' number.
            iStartsHere = iStartsHere + 9
            iStopsBefore = sHTMLFile.IndexOf(",""followers""", iStartsHere)
            If iStopsBefore > 0 Then
                sReputation = sHTMLFile.Substring(iStartsHere, iStopsBefore - iStartsHere)
            End If
        End If

        iStartsHere = sHTMLFile.IndexOf("{""documents_count"":", iPos)
        If iStartsHere > 0 Then
            ' 19 is the length of {"documents_count": so the value is whatever sits between it and
            ' ,"non_documents_count".
            iStartsHere = iStartsHere + 19
            iStopsBefore = sHTMLFile.IndexOf(",""non_documents_count""", iStartsHere)
            If iStopsBefore > 0 Then
                sNumPapers = sHTMLFile.Substring(iStartsHere, iStopsBefore - iStartsHere)
            End If
        End If

        iStartsHere = sHTMLFile.IndexOf("""non_documents_count"":", iPos)
        If iStartsHere > 0 Then
            ' 22 is the length of "non_documents_count": and the value runs to the next closing
            ' brace.
            iStartsHere = iStartsHere + 22
            iStopsBefore = sHTMLFile.IndexOf("}", iStartsHere)
            If iStopsBefore > 0 Then
                sNumNonDocumentMaterial = sHTMLFile.Substring(iStartsHere, iStopsBefore - iStartsHere)
            End If
        End If

        ' Columns are URL, non-document count, papers, reputation; a field whose markers were not
        ' found is still Nothing, which concatenates as empty text, so the column count stays
        ' fixed.
        swOut.WriteLine(sUrl & vbTab & sNumNonDocumentMaterial & vbTab & sNumPapers & vbTab & sReputation)

    End Sub

    ''' <summary>
    ''' Opens the target in append mode, so repeated calls over several sitemaps accumulate into one
    ''' file; the return value counts only the URLs written in this call.
    ''' </summary>
    Public Function i_ExtractURLsFromXMLSitemap(ByRef sSourceFile As String, ByRef sTargetFile As String) As Integer
        Dim srIn As System.IO.StreamReader

        Dim sThisLine As String, sURL As String, iPos As Integer, iStopsBefore As Integer, iURLsCount As Integer, swOut As System.IO.StreamWriter

        srIn = New System.IO.StreamReader(sSourceFile)
        swOut = New System.IO.StreamWriter(sTargetFile, True)

        sThisLine = srIn.ReadLine
        While Not sThisLine Is Nothing
            iPos = sThisLine.IndexOf("<loc>")
            ' A line may hold several <loc> entries; each search resumes from the previous closing
            ' tag so no entry is read twice.
            While iPos >= 0
                iStopsBefore = sThisLine.IndexOf("</loc>", iPos)
                If iStopsBefore > 0 Then
                    ' 5 is the length of <loc>, so the URL starts just after the opening tag.
                    iPos = iPos + 5
                    sURL = sThisLine.Substring(iPos, iStopsBefore - iPos)
                    swOut.WriteLine(sURL)
                    iURLsCount = iURLsCount + 1
                    iPos = sThisLine.IndexOf("<loc>", iStopsBefore)
                Else
                    ' An opening tag without a closing tag on the same line ends the scan of that
                    ' line; entries split across lines are not joined.
                    iPos = -1
                End If
            End While

            sThisLine = srIn.ReadLine
        End While

        srIn.Close()
        swOut.Close()

        Return iURLsCount
    End Function

    ''' <summary>
    ''' Each comment is taken as the text from its own marker up to the next comment or reply
    ''' marker, stripped of tags, and written with the label text of its marker. The last comment
    ''' runs to the end of the page.
    ''' </summary>
    Public Sub FacebookExtractCommentsFromSavedPage(ByRef sFacebokPage As String, ByRef sFacebookCommentsList As String)
        Dim sHTML As String, swOut As System.IO.StreamWriter, iStart As Integer, iEnd As Integer, sCommentInfo As String
        Dim sComment As String, sCommentOnlyText As String, sNextCommentInfo As String

        sHTML = modBasicFileOperations.s_ReadFile(sFacebokPage)
        swOut = New System.IO.StreamWriter(sFacebookCommentsList)
        swOut.WriteLine("CommentInfo" & vbTab & "Comment")

        ' The helper searches from iStartPos + 17, so starting at 1 begins the search at 18.
        iStart = i_FacebookPageNextCommentOrReply(sHTML, 1, sCommentInfo)
        While iStart > 0 AndAlso iEnd < sHTML.Length
            iEnd = i_FacebookPageNextCommentOrReply(sHTML, iStart, sNextCommentInfo)
            ' The helper returns -1 when no further marker exists; the final comment then runs to
            ' the end of the text, and because iEnd now equals the length the loop stops after
            ' writing it.
            If iEnd < iStart Then iEnd = sHTML.Length
            sComment = sHTML.Substring(iStart, iEnd - iStart)
            sCommentOnlyText = WebDownload.s_HTMLWithoutTags(sComment)
            swOut.WriteLine(sCommentInfo & vbTab & sCommentOnlyText)
            iStart = iEnd
            ' The label found for the next marker belongs to the comment that starts there, so it
            ' is carried forward rather than discarded.
            sCommentInfo = sNextCommentInfo
        End While

        swOut.Close()
    End Sub
    ''' <summary>
    ''' Returns the index of the next &lt;div aria-label= whose label value begins with "Reply by "
    ''' or "Comment b", setting sCommentDescription to the text between the first pair of quotes
    ''' from that index; returns -1 (or IndexOf's -1) when none qualifies.
    ''' </summary>
    Private Function i_FacebookPageNextCommentOrReply(ByRef sHTML As String, iStartPos As Integer, ByRef sCommentDescription As String) As Integer
        Dim iStarts As Integer, sPrefix As String

        ' 17 is the length of <div aria-label=" including the opening quote; searching from
        ' iStartPos + 17 skips the marker the caller is already at.
        iStarts = sHTML.IndexOf("<div aria-label=", iStartPos + 17)
        sCommentDescription = ""

        While iStarts > 0
            ' Stops before Substring(…, 9) could read past the end of the text near the last
            ' marker.
            If iStarts + 17 > sHTML.Length - 7 Then Return -1
            sPrefix = sHTML.Substring(iStarts + 17, 9)
            ' Both prefixes are 9 characters, matching the Substring length; other aria-label divs
            ' are skipped.
            If sPrefix = "Reply by " Or sPrefix = "Comment b" Then
                sCommentDescription = modBasicFileOperations.s_TextInMiddle(sHTML, """", """", iStarts)
                Return iStarts
            End If
            iStarts = sHTML.IndexOf("<div aria-label=", iStarts + 17)
        End While
        Return iStarts
    End Function

    ''' <summary>
    ''' Runs the identifier extraction first, which writes the de-duplicated list to sSaveFile, then
    ''' reads that file back and writes one query line per identifier to a second file whose name is
    ''' derived from sSaveFile. The return value is the unique count from the extraction step.
    ''' </summary>
    Public Function i_OrcidsExtractFromFileAndSaveScopusQueries(ByRef sOrcidFile As String, ByRef sExtraScopusQueryText As String, ByRef sSaveFile As String, ByRef frmSearch As PelneRel.Search) As Integer
        Dim srIn As System.IO.StreamReader, swOut As System.IO.StreamWriter

        i_OrcidsExtractFromFileAndSaveScopusQueries = i_OrcidsExtractFromTextFile(sOrcidFile, sSaveFile, frmSearch)

        ' sExtraScopusQueryText is ByRef, so the caller's variable is trimmed too.
        sExtraScopusQueryText = sExtraScopusQueryText.Trim()

        srIn = New System.IO.StreamReader(sSaveFile)
        swOut = New System.IO.StreamWriter(modSiteNameExtractionAndSiteADMs.s_FilenameNewEnding(sSaveFile, "_Scopus.txt"))

        Dim sThisORCID As String

        sThisORCID = srIn.ReadLine
        ' The first line is the header copied by the extraction step and is passed through
        ' unchanged.
        If Not sThisORCID Is Nothing Then
            swOut.WriteLine(sThisORCID)
            sThisORCID = srIn.ReadLine
        End If

        While Not sThisORCID Is Nothing
            ' Only lines of exactly 19 characters become queries; for example 0000-0002-1825-0097
            ' gives ORCID(0000-0002-1825-0097) followed by the extra text.
            If sThisORCID.Length = 19 Then
                swOut.WriteLine("ORCID(" & sThisORCID & ") " & sExtraScopusQueryText)
            End If
            sThisORCID = srIn.ReadLine
        End While

        srIn.Close()
        swOut.Close()
    End Function

    ''' <summary>
    ''' Scans a tab-separated file for 19-character identifiers whose first hyphen is at index 4,
    ''' writing each one only the first time it is seen. Uniqueness is decided by the trie helper:
    ''' the code treats an increase in iOrcidPos after the call as meaning the string was new.
    ''' Returns the final iOrcidPos.
    ''' </summary>
    Public Function i_OrcidsExtractFromTextFile(ByRef sOrcidFile As String, ByRef sSaveFile As String, ByRef frmSearch As PelneRel.Search) As Integer
        Dim srIn As System.IO.StreamReader, swOut As System.IO.StreamWriter

        Dim sThisLine As String, iOrcidPos As Integer
        ' Starting capacity for the three parallel arrays that the trie helper works in; they are
        ' doubled when iOrcidPos reaches it.
        Dim iOrcidsCount As Integer = 100000
        Dim saUniqueOrcids(iOrcidsCount) As String, iNextPos(iOrcidsCount) As Integer, iWriteUnique(iOrcidsCount) As Integer

        srIn = New System.IO.StreamReader(sOrcidFile)
        swOut = New System.IO.StreamWriter(sSaveFile)

        sThisLine = srIn.ReadLine
        ' The first line is treated as a header and copied to the output without being searched.
        If Not sThisLine Is Nothing Then
            swOut.WriteLine(sThisLine)
            sThisLine = srIn.ReadLine
        End If

        While Not sThisLine Is Nothing
            ' Lines of 18 characters or fewer cannot hold a 19-character identifier and are
            ' skipped.
            If sThisLine.Length > 18 Then
                If Not sThisLine.IndexOf(" ") < 0 Then
                    sThisLine = sThisLine.Replace(" ", "")
                End If
                ' Spaces and square brackets are removed before splitting, so values such as
                ' "[0000-0001-…]" or ones with stray spaces still reduce to 19 characters.
                If Not sThisLine.IndexOf("[") < 0 Then
                    sThisLine = sThisLine.Replace("[", "").Replace("]", "")
                End If

                Dim saURLsInLine() As String = sThisLine.Split(vbTab)
                For i As Integer = 0 To UBound(saURLsInLine, 1)
                    ' IndexOf returns the first hyphen only, so fields with a hyphen before index
                    ' 4 are ignored entirely.
                    If saURLsInLine(i).IndexOf("-") = 4 Then

                        ' Capacity is checked before each insertion so the arrays are enlarged
                        ' before the trie position reaches their upper bound; ReDim Preserve keeps
                        ' the entries already stored.
                        If iOrcidPos = iOrcidsCount Then
                            iOrcidsCount = iOrcidsCount * 2
                            ReDim Preserve saUniqueOrcids(iOrcidsCount)
                            ReDim Preserve iNextPos(iOrcidsCount)
                            ReDim Preserve iWriteUnique(iOrcidsCount)
                        End If

                        Select Case saURLsInLine(i).Length
                            Case 19
                                Dim iOldOrcidPos As Integer = iOrcidPos
                                Trie.i_GetTriePositionForString(saURLsInLine(i), saUniqueOrcids, iNextPos, iWriteUnique, iOrcidPos, False)
                                If iOldOrcidPos < iOrcidPos Then
                                    swOut.WriteLine(saURLsInLine(i))
                                End If
                            ' A field longer than 19 characters is assumed to be a
                            ' semicolon-separated list; pieces that are not exactly 19 characters
                            ' long are dropped.
                            Case Is > 18
                                'possibly several Orcids on a line
                                Dim saMultipleOrcids() As String = saURLsInLine(i).Split(";")

                                For k As Integer = 0 To UBound(saMultipleOrcids, 1)
                                    If saMultipleOrcids(k).Length = 19 Then
                                        If iOrcidPos = iOrcidsCount Then
                                            iOrcidsCount = iOrcidsCount * 2
                                            ReDim Preserve saUniqueOrcids(iOrcidsCount)
                                            ReDim Preserve iNextPos(iOrcidsCount)
                                            ReDim Preserve iWriteUnique(iOrcidsCount)
                                        End If

                                        Dim iOldOrcidPos As Integer = iOrcidPos
                                        Trie.i_GetTriePositionForString(saMultipleOrcids(k), saUniqueOrcids, iNextPos, iWriteUnique, iOrcidPos, False)
                                        If iOldOrcidPos < iOrcidPos Then
                                            swOut.WriteLine(saMultipleOrcids(k))
                                        End If
                                    End If
                                Next

                        End Select
                    End If
                    ' Progress update is made once per tab-separated field, showing the running
                    ' iOrcidPos and the current line.
                    modBasicFileOperations.LookBusyAgain(iOrcidPos & " " & sThisLine, frmSearch, 0, 0)
                Next
            End If
            sThisLine = srIn.ReadLine
        End While
        srIn.Close()
        swOut.Close()

        Return iOrcidPos

    End Function

    ''' <summary>
    ''' Downloads each thread URL from sUrlList, extracts its posts, and keeps requesting further
    ''' pages of the same thread while each page still yields at least 14 new posts. Returns the
    ''' total number of posts written across all pages.
    ''' </summary>
    Public Function i_BreastCancerNowPostsExtract(ByRef sUrlList As String, bSaveHTML As Boolean, ByRef sSaveFile As String, ByRef frmSearch As PelneRel.Search) As Integer
        Dim swOut As System.IO.StreamWriter

        Dim srIn As System.IO.StreamReader, sUrl As String, sHTML As String

        Dim iSubstantiveUrls As Integer, iUrlCount As Integer, iPostsFound As Integer

        swOut = New System.IO.StreamWriter(sSaveFile)
        ' Line count used only as the denominator in the progress display.
        iSubstantiveUrls = modBasicFileOperations.i_CountLinesInFile(sUrlList, False)

        swOut.WriteLine("sUrl" & vbTab & "CategoryNames" & vbTab & "PageTitle" & vbTab & "Post_no" & vbTab & "Post" & vbTab & "UserUrl" & vbTab & "User" & vbTab & "DatePublished")

        Dim iTotalPostsFound As Integer, iPostsOnPage As Integer, iLastPostFoundOnPage As Integer, iPreviousLastPostFound As Integer
        Dim sPagedUrl As String

        srIn = New System.IO.StreamReader(sUrlList)
        sUrl = srIn.ReadLine
        While sUrl IsNot Nothing
            iUrlCount += 1
            If Not sUrl = "" Then
                ' Blank lines and lines without "://" are skipped, though they still advance
                ' iUrlCount so saved HTML file numbers match line numbers.
                If sUrl.IndexOf("://") > 0 Then
                    sHTML = FileDownload.s_GetHTML(sUrl)

                    If bSaveHTML = True Then
                        modBasicFileOperations.SaveTextToFile(sUrl & vbCrLf & sHTML, sSaveFile & "_" & iUrlCount & ".html", False)
                    End If

                    ' Responses of 100 characters or fewer are treated as failed downloads and
                    ' yield no posts, which also prevents any paging for that URL.
                    If sHTML.Length > 100 Then
                        iPostsOnPage = i_BreastCancerNowPostsExtractFromUrl(sUrl, sHTML, 0, swOut, iLastPostFoundOnPage)
                        modBasicFileOperations.LookBusyAgain(sUrlList, frmSearch, iUrlCount, iSubstantiveUrls)
                    Else
                        iPostsOnPage = 0
                    End If
                    iTotalPostsFound += iPostsOnPage

                    ' Paging continues only if the last page gave at least 14 posts and its
                    ' highest post number moved on by at least 14. Example: page one gives posts 1
                    ' to 15, so 15 >= 0 + 14 and sUrl/16 is fetched; if that gives 16 to 30, 30 >=
                    ' 15 + 14 and sUrl/31 follows; a page with fewer than 14 posts ends the loop.
                    While iPostsOnPage >= 14 AndAlso iLastPostFoundOnPage >= iPreviousLastPostFound + 14
                        modBasicFileOperations.ResponsiveSleep(0)
                        ' The next page is addressed by appending the first post number not yet
                        ' seen to the thread URL.
                        sPagedUrl = sUrl & "/" & iLastPostFoundOnPage + 1
                        sHTML = FileDownload.s_GetHTML(sPagedUrl)

                        If bSaveHTML = True Then
                            modBasicFileOperations.SaveTextToFile(sPagedUrl & vbCrLf & sHTML, sSaveFile & "_" & iUrlCount & "_start_" & iLastPostFoundOnPage + 1 & ".html", False)
                        End If

                        iPreviousLastPostFound = iLastPostFoundOnPage

                        If sHTML.Length > 100 Then
                            ' Passing iPreviousLastPostFound + 1 makes the extractor skip posts
                            ' already written if the new page repeats earlier ones.
                            iPostsOnPage = i_BreastCancerNowPostsExtractFromUrl(sPagedUrl, sHTML, iPreviousLastPostFound + 1, swOut, iLastPostFoundOnPage)
                            modBasicFileOperations.LookBusyAgain(sUrlList, frmSearch, iUrlCount, iSubstantiveUrls)
                        Else
                            iPostsOnPage = 0
                        End If
                        iTotalPostsFound += iPostsOnPage
                    End While
                    ' Both counters are reset so the paging test for the next thread does not
                    ' compare against this thread's post numbers.
                    iLastPostFoundOnPage = 0
                    iPreviousLastPostFound = 0
                End If
            End If
            sUrl = srIn.ReadLine
            modBasicFileOperations.ResponsiveSleep(0)
        End While

        swOut.Close()
        srIn.Close()

        Return iTotalPostsFound

    End Function
    ''' <summary>
    ''' Writes one row per post found on a single page and returns how many were written, also
    ''' setting iLastPostFound to the highest post number written (0 if none). Posts are looked up
    ''' by consecutive number, so a missing number, a short block or a post without its body marker
    ''' ends extraction for the page.
    ''' </summary>
    Public Function i_BreastCancerNowPostsExtractFromUrl(ByRef sUrl As String, ByRef sHTML As String, iFirstPostToExtract As Integer, ByRef swOutPosts As System.IO.StreamWriter, ByRef iLastPostFound As Integer) As Integer

        Dim sPostTitle As String, iPostNo As Integer, iPostPos As Integer, iNextPostPos As Integer, iPreviousPostPos As Integer
        Dim iPostStarts As Integer, iStopsBefore As Integer, sPost As String, sPostAuthorUrl As String, sPostAuthorName As String, sPostDate As String
        Dim iPostSectionStarts As Integer, iPostSectionStopsBefore As Integer

        ' Title and category names are read once per page and repeated on every post row.
        sPostTitle = modBasicFileOperations.s_TextInMiddle(sHTML, "<meta property=""og:title"" content=""", """ />")

        'post section (category)
        Dim iPostSectionPos As Integer, sPostSections As String = ""
        iPostSectionPos = sHTML.IndexOf("<span class='category-name' itemprop='name'>")
        While iPostSectionPos > 0
            ' 44 is the length of the category-name span opening tag; several categories are
            ' joined with "|" and the leading separator is trimmed afterwards.
            iPostSectionPos = iPostSectionPos + 44
            iPostSectionStopsBefore = sHTML.IndexOf("</span>", iPostSectionPos)
            If iPostSectionStopsBefore < 0 Then
                Exit While
            End If
            sPostSections = sPostSections & "|" & sHTML.Substring(iPostSectionPos, iPostSectionStopsBefore - iPostSectionPos)
            iPostSectionPos = sHTML.IndexOf("<span class='category-name' itemprop='name'>", iPostSectionStopsBefore)
        End While
        If Not sPostSections = "" Then sPostSections = sPostSections.Trim("|"c)

        'Determine which is the last post and get data from posts starting with:
        Dim sLastPostNoOnPage As String
        ' The first post_ id on the page gives the starting number; ids of five or more characters
        ' are ignored and numbering then starts from zero.
        sLastPostNoOnPage = modBasicFileOperations.s_TextInMiddle(sHTML, "<div id='post_", "'")
        If Not sLastPostNoOnPage = "" Then
            If sLastPostNoOnPage.Length < 5 Then
                Try
                    ' One is subtracted because the loop adds one before searching; for example a
                    ' first id of 16 makes the loop look for post_16 first. When
                    ' iFirstPostToExtract is higher, earlier posts on the page are skipped.
                    iPostNo = CInt(Val(sLastPostNoOnPage) - 1)
                    If iFirstPostToExtract > iPostNo Then iPostNo = iFirstPostToExtract - 1
                Catch ex As Exception
                    iPostNo = 0
                End Try
            End If
        End If
        iLastPostFound = 0

        While True
            'get post contents and post title
            'move iPostPos and iPostNo forwards
            iPostNo = iPostNo + 1
            ' Each search starts at the previous post's end, so posts must appear in ascending
            ' order in the HTML.
            iPostPos = sHTML.IndexOf("<div id='post_" & iPostNo & "' ", iNextPostPos)
            If iPostPos < 0 Then
                Exit While
            Else
                ' 15 moves just past <div id='post_ and the first digit, so the following search
                ' for the next post marker cannot match this post again.
                iPostPos = iPostPos + 15
                iNextPostPos = sHTML.IndexOf("<div id='post_", iPostPos)
                If iNextPostPos < 0 Then
                    iNextPostPos = sHTML.IndexOf("<footer ", iPostPos)
                End If
                If iNextPostPos < 0 Then
                    iNextPostPos = sHTML.Length
                End If
                ' A post block shorter than 100 characters is taken to be a partly loaded post and
                ' stops extraction of the rest of the page.
                If iNextPostPos - iPostPos < 100 Then
                    'complete post not loaded
                    Exit While
                End If

                'class="creator">
                iPostSectionPos = sHTML.IndexOf("<span class=""creator""", iPostPos)

                ' Author details are read only when the creator span lies inside this post's
                ' block, so another post's author is not picked up.
                If iPostSectionPos > 0 AndAlso iPostSectionPos < iNextPostPos Then
                    sPostAuthorUrl = modBasicFileOperations.s_TextInMiddle(sHTML, "<a itemprop=""url"" href='", "'>", iPostSectionPos, iNextPostPos)
                    sPostAuthorName = modBasicFileOperations.s_TextInMiddle(sHTML, "<span itemprop='name'>", "</span>", iPostSectionPos, iNextPostPos)
                End If

                sPostDate = modBasicFileOperations.s_TextInMiddle(sHTML, "<time itemprop='datePublished' datetime='", "' class='post-time'>", iPostPos, iNextPostPos)

                iPostSectionPos = sHTML.IndexOf("<div class='post' itemprop='articleBody'>", iPostPos)
                If iPostSectionPos < 0 Then Exit While
                ' 41 is the length of the articleBody div opening tag; the body ends at the first
                ' closing div, which must fall before the next post.
                iPostSectionPos = iPostSectionPos + 41
                iPostSectionStopsBefore = sHTML.IndexOf("</div>", iPostSectionPos)
                If iPostSectionStopsBefore < 0 OrElse iPostSectionStopsBefore > iNextPostPos Then Exit While
                sPost = sHTML.Substring(iPostSectionPos, iPostSectionStopsBefore - iPostSectionPos)
                SearchYouTube.CleanAndStandardiseWhitespace(sPost)
                sPost = sPost.Trim(" "c)
                swOutPosts.WriteLine(sUrl & vbTab & sPostSections & vbTab & sPostTitle & vbTab & iPostNo & vbTab & sPost & vbTab & sPostAuthorUrl & vbTab & sPostAuthorName & vbTab & sPostDate)
                i_BreastCancerNowPostsExtractFromUrl += 1
                iLastPostFound = iPostNo
                ' Fields are cleared after each row so a later post lacking an author or date
                ' writes empty values rather than the previous post's.
                sPost = ""
                sPostAuthorUrl = ""
                sPostAuthorName = ""
                sPostDate = ""
            End If
        End While

    End Function

    ''' <summary>
    ''' Creates an organisations file (name derived from sSaveFile) and a reviews file, writes both
    ''' headers, then runs the crawl from the search page. Returns the number of review rows
    ''' written.
    ''' </summary>
    Public Function i_IndeedComReviewsExtract(ByRef sStartUrl As String, ByRef sSaveFile As String, ByRef frmSearch As PelneRel.Search) As Integer
        Dim swOutOrgs As System.IO.StreamWriter, swOutReviews As System.IO.StreamWriter
        swOutOrgs = New System.IO.StreamWriter(modSiteNameExtractionAndSiteADMs.s_FilenameNewEnding(sSaveFile, "Orgs.txt"))
        swOutReviews = New System.IO.StreamWriter(sSaveFile)
        swOutOrgs.WriteLine("Organisation" & vbTab & "URL" & vbTab & "AverageStars" & vbTab & "Reviews" & vbTab & "About")
        swOutReviews.WriteLine("Organisation" & vbTab & "ReviewUid" & vbTab & "CompanyName" & vbTab & "Location" & vbTab & "Current Employee" & vbTab & "Review" & vbTab & "Pros" & vbTab & "Cons" & vbTab & "Title" & vbTab & "Job Title" & vbTab & "Norm Job Title" & vbTab & "Salary" & vbTab & "Culture" & vbTab & "Work-Life Balance" & vbTab & "Job Security/Advancement" & vbTab & "Management" & vbTab & "Overall Rating" & vbTab & "Date")

        i_IndeedComReviewsExtract = i_IndeedComReviewsExtractFromSearchPage(sStartUrl, swOutOrgs, swOutReviews, frmSearch)

        swOutOrgs.Close()
        swOutReviews.Close()

    End Function
    ''' <summary>
    ''' Downloads the search page, collects each organisation's name, review link, rating, review
    ''' count and highlight text, writes them to the organisations file, then crawls each
    ''' organisation's review pages. Arrays are filled from index 1, so index 0 is unused.
    ''' </summary>
    Private Function i_IndeedComReviewsExtractFromSearchPage(ByRef sStartUrl As String, ByRef swOutOrgs As System.IO.StreamWriter, ByRef swOutReviews As System.IO.StreamWriter, ByRef frmSearch As PelneRel.Search) As Integer

        Dim sHTML As String, iArrayMax As Integer, iMatchingOrgCount As Integer, iReviewPageCount As Integer, iPos As Integer

        sHTML = FileDownload.s_GetHTML(sStartUrl)

        'extract all the orgs and URLs, and stars and reviews
        twitterMonitor.ResponsiveSleep2(1000)
        iArrayMax = 1000
        Dim sIndeedReviewPageUrl(iArrayMax) As String, sIndeedReviewPageTitle(iArrayMax) As String, sIndeedReviewPageStars(iArrayMax) As String, sIndeedReviews(iArrayMax) As String
        Dim sIndeedReviewPageDescription(iArrayMax) As String
        ' iArrayMax is passed ByRef, so when the helper doubles the arrays the caller's bound is
        ' updated with them.
        IndeedComReviewsExtractPageUrlsFromSearchPage(sHTML, sIndeedReviewPageUrl, sIndeedReviewPageTitle, sIndeedReviewPageStars, sIndeedReviews, sIndeedReviewPageDescription, iMatchingOrgCount, iArrayMax)
        For i As Integer = 1 To iMatchingOrgCount
            swOutOrgs.WriteLine(sIndeedReviewPageTitle(i) & vbTab & sIndeedReviewPageUrl(i) & vbTab & sIndeedReviewPageStars(i) & vbTab & sIndeedReviews(i) & vbTab & sIndeedReviewPageDescription(i))
        Next

        'extract reviews
        For i As Integer = 1 To iMatchingOrgCount
            i_IndeedComReviewsExtractFromSearchPage += i_IndeedComReviewsExtractFromOrganisationPages(sIndeedReviewPageUrl(i), sIndeedReviewPageTitle(i), swOutReviews, frmSearch)

            modBasicFileOperations.LookBusyAgain(i & "/" & iMatchingOrgCount & ": " & sIndeedReviewPageTitle(i), frmSearch, 0, 0)
        Next
    End Function

    ''' <summary>
    ''' Extracts every review on one review page and then calls itself with the page's next link, so
    ''' the recursion depth equals the number of pages for that organisation.
    ''' sIndeedReviewPagePartialUrl is appended to the site host, so the next link must be a path on
    ''' that host.
    ''' </summary>
    Private Function i_IndeedComReviewsExtractFromOrganisationPages(ByRef sIndeedReviewPagePartialUrl As String, ByRef sStandardInfo As String, ByRef swOutReviews As System.IO.StreamWriter, ByRef frmSearch As PelneRel.Search) As Integer
        Dim sHTML As String, iPos As Integer, sNextUrl As String, iReviewsCount As Integer, iStopsBefore As Integer
        Dim sReviewUid As String, sCompanyName As String, sJobTitle As String, sReview1 As String, sReview2 As String, sReview3 As String, sReview4 As String
        Dim sLocation As String, sCurrentEmployee As String, sSubmissionDate As String, sDefaultCompanyName As String
        Dim sSalary As String, sCulture As String, sWorklLifeBalance As String, sJobSecurityAdvancement As String, sManagement As String, sOverallRating As String, sNormJobTitle As String

        sHTML = FileDownload.s_GetHTML("https://uk.indeed.com" & sIndeedReviewPagePartialUrl)
        modBasicFileOperations.LookBusyAgain(sIndeedReviewPagePartialUrl, frmSearch, 0, 0)
        twitterMonitor.ResponsiveSleep2(2000)

        ' An empty download, or a page without the embedded JSON.parse data and a reviewsList
        ' after it, yields zero and ends the chain for this organisation.
        If sHTML = "" Then Exit Function

        iPos = sHTML.IndexOf("JSON.parse")
        If iPos < 0 Then Exit Function
        iPos = sHTML.IndexOf("reviewsList", iPos)
        If iPos < 0 Then Exit Function

        ' Company name found once for the page and used for any review that lacks its own.
        sDefaultCompanyName = modBasicFileOperations.s_TextInMiddle(sHTML, """companyName"":""", """,", iPos, sHTML.Length - 1)
        Dim iPreviousComment As Integer
        iPreviousComment = sHTML.IndexOf("{""comments"":[", iPos)
        While iPreviousComment > 0
            ' Each review's fields are searched only between its {"comments":[ marker and the next
            ' one (or the closing script tag for the last), so values cannot leak from a
            ' neighbouring review.
            iPos = sHTML.IndexOf("{""comments"":[", iPreviousComment + 12)
            If iPos < 0 Then
                iPos = sHTML.IndexOf("</script>", iPreviousComment + 12)
                If iPos < 0 Then
                    Exit While
                End If
            End If

            sReviewUid = modBasicFileOperations.s_TextInMiddle(sHTML, """reviewUid"":""", """", iPreviousComment, iPos)
            sCurrentEmployee = modBasicFileOperations.s_TextInMiddle(sHTML, """currentEmployee"":", ",", iPreviousComment, iPos)
            sCompanyName = modBasicFileOperations.s_TextInMiddle(sHTML, """companyName"":""", """,", iPreviousComment, iPos)
            If sCompanyName = "" Then
                sCompanyName = sDefaultCompanyName
            End If
            sLocation = modBasicFileOperations.s_TextInMiddle(sHTML, """location"":""", """,", iPreviousComment, iPos)
            sReview1 = modBasicFileOperations.s_TextInMiddle(sHTML, """title"":{""text"":""", """}", iPreviousComment, iPos)
            sReview2 = modBasicFileOperations.s_TextInMiddle(sHTML, """text"":{""text"":""", """}", iPreviousComment, iPos)
            sReview3 = modBasicFileOperations.s_TextInMiddle(sHTML, """pros"":{""text"":""", """}", iPreviousComment, iPos)
            sReview4 = modBasicFileOperations.s_TextInMiddle(sHTML, """cons"":{""text"":""", """}", iPreviousComment, iPos)
            sJobTitle = modBasicFileOperations.s_TextInMiddle(sHTML, """jobTitle"":""", """", iPreviousComment, iPos)
            sNormJobTitle = modBasicFileOperations.s_TextInMiddle(sHTML, """normJobTitle"":""", """", iPreviousComment, iPos)
            sSalary = modBasicFileOperations.s_TextInMiddle(sHTML, "compensationAndBenefitsRating"":{""rating"":", ",", iPreviousComment, iPos)
            sWorklLifeBalance = modBasicFileOperations.s_TextInMiddle(sHTML, "workAndLifeBalanceRating"":{""rating"":", ",", iPreviousComment, iPos)
            sCulture = modBasicFileOperations.s_TextInMiddle(sHTML, "cultureAndValuesRating"":{""rating"":", ",", iPreviousComment, iPos)
            sJobSecurityAdvancement = modBasicFileOperations.s_TextInMiddle(sHTML, "jobSecurityAndAdvancementRating"":{""rating"":", ",", iPreviousComment, iPos)
            sManagement = modBasicFileOperations.s_TextInMiddle(sHTML, "managementRating"":{""rating"":", ",", iPreviousComment, iPos)
            sOverallRating = modBasicFileOperations.s_TextInMiddle(sHTML, """overallRating"":", ",", iPreviousComment, iPos)
            sSubmissionDate = modBasicFileOperations.s_TextInMiddle(sHTML, """submissionDate"":""", """", iPreviousComment, iPos)

            ' Entries with no review text, no title and no overall rating are skipped, so empty
            ' objects do not produce blank rows.
            If Not sReview2 = "" OrElse Not sOverallRating = "" OrElse Not sReview1 = "" Then
                swOutReviews.WriteLine(sStandardInfo & vbTab & sReviewUid & vbTab & sCompanyName & vbTab & sLocation & vbTab & sCurrentEmployee & vbTab & sReview2 & vbTab & sReview3 & vbTab & sReview4 & vbTab & sReview1 & vbTab & sJobTitle & vbTab & sNormJobTitle & vbTab & sSalary & vbTab & sCulture & vbTab & sWorklLifeBalance & vbTab & sJobSecurityAdvancement & vbTab & sManagement & vbTab & sOverallRating & vbTab & sSubmissionDate)
                i_IndeedComReviewsExtractFromOrganisationPages += 1
            End If

            iPreviousComment = sHTML.IndexOf("{""comments"":[", iPos)
        End While


        ' The JSON escapes forward slashes as \/, so backslashes are removed before the link is
        ' used.
        sNextUrl = modBasicFileOperations.s_TextInMiddle(sHTML, "paginationNextLink"":{""href"":""", """")

        If sNextUrl <> "" Then
            If Not sNextUrl.IndexOf("\") < 0 Then
                sNextUrl = sNextUrl.Replace("\", "")
            End If
            i_IndeedComReviewsExtractFromOrganisationPages += i_IndeedComReviewsExtractFromOrganisationPages(sNextUrl, sStandardInfo, swOutReviews, frmSearch)
        End If
    End Function
    ''' <summary>
    ''' Walks the objects after "searchResults": in the search page, each beginning {"name": and
    ''' ending at the next },{ or }] or, failing those, }. Fills the arrays from index 1 and doubles
    ''' them, with their bound, through ByRef when the count reaches the bound.
    ''' </summary>
    Private Sub IndeedComReviewsExtractPageUrlsFromSearchPage(ByRef sSearchPageHtml As String, ByRef sIndeedReviewPageUrl() As String, ByRef sIndeedReviewPageTitle() As String, ByRef sIndeedReviewPageStars() As String, ByRef sIndeedReviews() As String, ByRef sIndeedReviewPageDescription() As String, ByRef iIndeedReviewPagesCount As Integer, ByRef iIndeedReviewPagesMax As Integer)
        Dim iStartLine As Integer, iStopsBefore As Integer

        iStopsBefore = sSearchPageHtml.IndexOf("""searchResults"":")
        If iStopsBefore < 0 Then Exit Sub
        iStartLine = sSearchPageHtml.IndexOf("{""name"":", iStopsBefore)
        While iStartLine > 0
            iStopsBefore = sSearchPageHtml.IndexOf("},{", iStartLine)
            If iStopsBefore < 0 Then
                iStopsBefore = sSearchPageHtml.IndexOf("}]", iStartLine)
            End If
            If iStopsBefore < 0 Then
                ' A lone closing brace is used only when neither object separator exists; if even
                ' that is missing, scanning stops.
                iStopsBefore = sSearchPageHtml.IndexOf("}", iStartLine)
                If iStopsBefore < 0 Then
                    Exit Sub
                End If
            End If

            iIndeedReviewPagesCount += 1
            If iIndeedReviewPagesCount = iIndeedReviewPagesMax Then
                iIndeedReviewPagesMax = iIndeedReviewPagesMax * 2
                ReDim Preserve sIndeedReviewPageUrl(iIndeedReviewPagesMax)
                ReDim Preserve sIndeedReviewPageTitle(iIndeedReviewPagesMax)
                ReDim Preserve sIndeedReviewPageStars(iIndeedReviewPagesMax)
                ReDim Preserve sIndeedReviews(iIndeedReviewPagesMax)
                ReDim Preserve sIndeedReviewPageDescription(iIndeedReviewPagesMax)
            End If

            sIndeedReviewPageTitle(iIndeedReviewPagesCount) = modBasicFileOperations.s_TextInMiddle(sSearchPageHtml, """name"":""", """", iStartLine, iStopsBefore)
            sIndeedReviewPageUrl(iIndeedReviewPagesCount) = modBasicFileOperations.s_TextInMiddle(sSearchPageHtml, """reviewsUrl"":""", """", iStartLine, iStopsBefore)
            If Not sIndeedReviewPageUrl(iIndeedReviewPagesCount).IndexOf("\") < 0 Then
                sIndeedReviewPageUrl(iIndeedReviewPagesCount) = sIndeedReviewPageUrl(iIndeedReviewPagesCount).Replace("\", "")
            End If
            ' Rating and review count are unquoted numbers, so each runs up to the following
            ' comma.
            sIndeedReviewPageStars(iIndeedReviewPagesCount) = modBasicFileOperations.s_TextInMiddle(sSearchPageHtml, """rating"":", ",", iStartLine, iStopsBefore)
            sIndeedReviews(iIndeedReviewPagesCount) = modBasicFileOperations.s_TextInMiddle(sSearchPageHtml, """reviewsCount"":", ",", iStartLine, iStopsBefore)
            sIndeedReviewPageDescription(iIndeedReviewPagesCount) = modBasicFileOperations.s_TextInMiddle(sSearchPageHtml, """highlightMessage"":""", """,", iStartLine, iStopsBefore)
            ' If the highlight message is the last field in the object there is no following
            ' comma, so the search is retried with a closing quote alone.
            If sIndeedReviewPageDescription(iIndeedReviewPagesCount) = "" Then
                sIndeedReviewPageDescription(iIndeedReviewPagesCount) = modBasicFileOperations.s_TextInMiddle(sSearchPageHtml, """highlightMessage"":""", """", iStartLine, iStopsBefore)
            End If

            iStartLine = sSearchPageHtml.IndexOf("{""name"":", iStopsBefore)
        End While
    End Sub

    ''' <summary>
    ''' Reads each saved page in the folder into memory and passes it, with the shared writer, to
    ''' the per-file routine. Uses .html files, or .htm only if there are no .html files; returns
    ''' the number of files processed, or 0 without creating the results file when there are none.
    ''' </summary>
    Public Function i_BmjOpenArticlesExtractFromHtml(ByRef sHtmlFolder As String, ByRef sResultsFile As String, ByRef frmSearch As PelneRel.Search) As Integer
        Dim sHtmlFiles() As String = System.IO.Directory.GetFiles(sHtmlFolder, "*.html")
        If UBound(sHtmlFiles, 1) < 0 Then
            sHtmlFiles = System.IO.Directory.GetFiles(sHtmlFolder, "*.htm")
            If UBound(sHtmlFiles, 1) < 0 Then
                Exit Function
            End If
        End If

        Dim swOut As System.IO.StreamWriter, sHTML As String
        swOut = New System.IO.StreamWriter(sResultsFile)
        swOut.WriteLine("File" & vbTab & "Journal" & vbTab & "Title" & vbTab & "Review1" & vbTab & "Review2" & vbTab & "Review3")


        For i As Integer = 0 To UBound(sHtmlFiles, 1)
            sHTML = modBasicFileOperations.s_ReadFile(sHtmlFiles(i))
            BmjOpenArticlesExtractFromHtml(sHtmlFiles(i), sHTML, swOut)
            modBasicFileOperations.LookBusyDoingArray(i, sHtmlFiles, frmSearch)
        Next

        swOut.Close()

        Return UBound(sHtmlFiles, 1) + 1
    End Function

    ''' <summary>
    ''' Same folder scan and file-count return as the function above, writing to a results file
    ''' whose header adds a DOI column.
    ''' </summary>
    Public Function i_CopernicusArticlesExtractFromHtml(ByRef sCopernicusFolder As String, ByRef sResultsFile As String, ByRef frmSearch As PelneRel.Search) As Integer
        Dim sHtmlFiles() As String = System.IO.Directory.GetFiles(sCopernicusFolder, "*.html")
        If UBound(sHtmlFiles, 1) < 0 Then
            sHtmlFiles = System.IO.Directory.GetFiles(sCopernicusFolder, "*.htm")
            If UBound(sHtmlFiles, 1) < 0 Then
                Exit Function
            End If
        End If

        Dim swOut As System.IO.StreamWriter, sHTML As String
        swOut = New System.IO.StreamWriter(sResultsFile)
        swOut.WriteLine("File" & vbTab & "DOI" & vbTab & "Journal" & vbTab & "Title" & vbTab & "Review1" & vbTab & "Review2" & vbTab & "Review3")


        For i As Integer = 0 To UBound(sHtmlFiles, 1)
            sHTML = modBasicFileOperations.s_ReadFile(sHtmlFiles(i))
            CopernicusArticlesExtractFromHtml(sHtmlFiles(i), sHTML, swOut)
            modBasicFileOperations.LookBusyDoingArray(i, sHtmlFiles, frmSearch)
        Next

        swOut.Close()

        Return UBound(sHtmlFiles, 1) + 1
    End Function

    ''' <summary>
    ''' Same folder scan and file-count return again, with a header whose last column is for
    ''' editorial notes at the start of a page.
    ''' </summary>
    Public Function i_NatureReviewsExtractFromHtml(ByRef sNatureReviewsFolder As String, ByRef sResultsFile As String, ByRef frmSearch As PelneRel.Search) As Integer
        Dim sHtmlFiles() As String = System.IO.Directory.GetFiles(sNatureReviewsFolder, "*.html")
        If UBound(sHtmlFiles, 1) < 0 Then
            sHtmlFiles = System.IO.Directory.GetFiles(sNatureReviewsFolder, "*.htm")
            If UBound(sHtmlFiles, 1) < 0 Then
                Exit Function
            End If
        End If

        Dim swOut As System.IO.StreamWriter, sHTML As String
        swOut = New System.IO.StreamWriter(sResultsFile)
        swOut.WriteLine("File" & vbTab & "Title" & vbTab & "Review1" & vbTab & "Review2" & vbTab & "Review3" & vbTab & "Journal" & vbTab & "Editorial Notes at Start")


        For i As Integer = 0 To UBound(sHtmlFiles, 1)
            sHTML = modBasicFileOperations.s_ReadFile(sHtmlFiles(i))
            NatureReviewsExtractFromHtml(sHtmlFiles(i), sHTML, swOut)
            modBasicFileOperations.LookBusyDoingArray(i, sHtmlFiles, frmSearch)
        Next

        swOut.Close()

        Return UBound(sHtmlFiles, 1) + 1
    End Function
End Module
