' Scans news text for mentions of academic journals and writes one tab-separated row per crawled
' page, for three crawl layouts. Each crawl entry point opens an output file, writes a header and
' walks the folder tree recursively. For each .htm file it reads the page, pulls metadata with a
' layout-specific extractor, then gets journal data from ExtractJournalsAndCitations. That method,
' and the single-record variant, try a fixed series of keywords such as " journal " and " lancet
' ", handing each to GetJournalNamesAndCitationsFromHTML. That helper appends '|'-prefixed entries
' to shared ByRef strings, and the separators are trimmed and repeats removed only after every
' keyword has run. The entry point owns the writer and closes it in Finally, even if a file fails
' partway through the walk.
Imports System.IO

Partial Module PageScraping

    ''' <summary>
    ''' Takes one exported text record and returns the journals and citation links found in it as
    ''' '|'-separated lists. When both labels appear in order, only the part from "Full text: " up
    ''' to "Subject: " is searched. Both outputs are reset first, so earlier values of the ByRef
    ''' arguments are discarded.
    ''' </summary>
    Public Sub ExtractJournalMentionsFromProQuestFile(sRecord As String, ByRef sJournals As String, ByRef sCitations As String)

        Dim nPosFullTextStart As Integer = sRecord.IndexOf("Full text: ")
        Dim nPosSubjectStart As Integer = sRecord.IndexOf("Subject: ")
        ' Example: "Full text: " at 40 and "Subject: " at 900 gives Substring(40, 860), which
        ' keeps the "Full text: " label but drops the subject section. If either label is at index
        ' 0 or missing, or Subject comes first, the whole record is searched.
        If nPosFullTextStart > 0 And nPosSubjectStart > nPosFullTextStart Then
            sRecord = sRecord.Substring(nPosFullTextStart, nPosSubjectStart - nPosFullTextStart)
        End If

        ' The lower-case copy is used only for searching; the original text is passed along too,
        ' so extracted names keep their casing.
        Dim sHTMLLowerC As String = sRecord.ToLower

        sJournals = ""
        sCitations = ""

        ' Each variant is scanned separately and appends to the same two lists, so one mention can
        ' be found under several spellings; the clean-up at the end removes those repeats. A match
        ' at index 0 is not counted because the tests use > 0.
        Dim sJournalKeyWord As String = " journal "

        If sHTMLLowerC.IndexOf(sJournalKeyWord) > 0 Then GetJournalNamesAndCitationsFromHTML(sRecord, sHTMLLowerC, sJournalKeyWord, sJournals, sCitations)

        sJournalKeyWord = " journal,"
        If sHTMLLowerC.IndexOf(sJournalKeyWord) > 0 Then GetJournalNamesAndCitationsFromHTML(sRecord, sHTMLLowerC, sJournalKeyWord, sJournals, sCitations)

        sJournalKeyWord = " journal."
        If sHTMLLowerC.IndexOf(sJournalKeyWord) > 0 Then GetJournalNamesAndCitationsFromHTML(sRecord, sHTMLLowerC, sJournalKeyWord, sJournals, sCitations)

        sJournalKeyWord = " journal" & vbCrLf
        If sHTMLLowerC.IndexOf(sJournalKeyWord) > 0 Then GetJournalNamesAndCitationsFromHTML(sRecord, sHTMLLowerC, sJournalKeyWord, sJournals, sCitations)

        sJournalKeyWord = " bulletin "
        If sHTMLLowerC.IndexOf(sJournalKeyWord) > 0 Then GetJournalNamesAndCitationsFromHTML(sRecord, sHTMLLowerC, sJournalKeyWord, sJournals, sCitations)

        sJournalKeyWord = " annals "
        If sHTMLLowerC.IndexOf(sJournalKeyWord) > 0 Then GetJournalNamesAndCitationsFromHTML(sRecord, sHTMLLowerC, sJournalKeyWord, sJournals, sCitations)

        sJournalKeyWord = " acta "
        If sHTMLLowerC.IndexOf(sJournalKeyWord) > 0 Then GetJournalNamesAndCitationsFromHTML(sRecord, sHTMLLowerC, sJournalKeyWord, sJournals, sCitations)

        sJournalKeyWord = " transactions "
        If sHTMLLowerC.IndexOf(sJournalKeyWord) > 0 Then GetJournalNamesAndCitationsFromHTML(sRecord, sHTMLLowerC, sJournalKeyWord, sJournals, sCitations)

        sJournalKeyWord = " proceedings "
        If sHTMLLowerC.IndexOf(sJournalKeyWord) > 0 Then GetJournalNamesAndCitationsFromHTML(sRecord, sHTMLLowerC, sJournalKeyWord, sJournals, sCitations)

        sJournalKeyWord = " zeitschrift "
        If sHTMLLowerC.IndexOf(sJournalKeyWord) > 0 Then GetJournalNamesAndCitationsFromHTML(sRecord, sHTMLLowerC, sJournalKeyWord, sJournals, sCitations)

        ' The three lancet variants are tried only if the word appears somewhere past index 0.
        If sHTMLLowerC.IndexOf("lancet") > 0 Then
            sJournalKeyWord = " lancet "
            If sHTMLLowerC.IndexOf(sJournalKeyWord) > 0 Then GetJournalNamesAndCitationsFromHTML(sRecord, sHTMLLowerC, sJournalKeyWord, sJournals, sCitations)

            sJournalKeyWord = " lancet."
            If sHTMLLowerC.IndexOf(sJournalKeyWord) > 0 Then GetJournalNamesAndCitationsFromHTML(sRecord, sHTMLLowerC, sJournalKeyWord, sJournals, sCitations)

            sJournalKeyWord = " lancet" & vbCrLf
            If sHTMLLowerC.IndexOf(sJournalKeyWord) > 0 Then GetJournalNamesAndCitationsFromHTML(sRecord, sHTMLLowerC, sJournalKeyWord, sJournals, sCitations)

        End If

        ' Entries were appended with a leading '|', so trimming removes the first separator; e.g.
        ' "|A|B|A" becomes "A|B|A" and then "A|B".
        If sJournals <> "" Then
            sJournals = sJournals.Trim(CType("|", Char))
            RemoveDuplicatesInList(sJournals, "|")
        End If

        If sCitations <> "" Then
            sCitations = sCitations.Trim(CType("|", Char))
            RemoveDuplicatesInList(sCitations, "|")
        End If

    End Sub

    ''' <summary>
    ''' Creates or overwrites the output as UTF-8 and writes a 16-column header. The row written per
    ''' page fills the same 16 columns in order, with the citation links under InTextJournalLinks.
    ''' </summary>
    Public Sub ExtractJournalMentionsAndArticleCitationsFromSocSciBotCrawl(ByRef sRootFolder As String, ByRef sCitationsSaveFileName As String, ByRef frmSearch As Search)
        Dim swOutList As New StreamWriter(sCitationsSaveFileName, False, System.Text.Encoding.UTF8)
        swOutList.WriteLine("File" & vbTab & "ID" & vbTab & "URL" & vbTab & "Page" & vbTab & "UKFS_URL" & vbTab & "IFS_URL" & vbTab & "OriginalPublicationDate" & vbTab & "Section" & vbTab & _
          "Keywords [optional]" & vbTab & "Headline" & vbTab & "Title" & vbTab & "RedirectURL" & vbTab & "Description" & vbTab & "Journals" & vbTab & "InTextJournalLinks" & vbTab & "RelatedLinks")
        ' Finally closes the writer, flushing rows already written, even when the walk throws.
        Try
            JournalMentionsAndArticleCitationsProcessCrawlFolder(sRootFolder, swOutList, frmSearch)
        Finally
            swOutList.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Depth-first walk: files in a folder are processed before its subfolders. The form caption is
    ''' set to a subfolder only after that subfolder is fully processed, and DoEvents lets the
    ''' window repaint during long runs.
    ''' </summary>
    Private Sub JournalMentionsAndArticleCitationsProcessCrawlFolder(ByRef sJournalMentionsAndArticleCitationsCrawlFolder As String, ByRef swOutList As StreamWriter, ByRef frmSearch As Search)

        Dim i As Integer
        ' A three-letter extension pattern in Directory.GetFiles also matches longer extensions
        ' such as .html.
        Dim sFiles() As String = Directory.GetFiles(sJournalMentionsAndArticleCitationsCrawlFolder, "*.htm")

        For i = 0 To UBound(sFiles)
            JournalMentionsAndArticleCitationsProcessCrawlFile(sFiles(i), swOutList)
        Next

        Dim sFolders() As String = Directory.GetDirectories(sJournalMentionsAndArticleCitationsCrawlFolder)

        For i = 0 To UBound(sFolders)
            JournalMentionsAndArticleCitationsProcessCrawlFolder(sFolders(i), swOutList, frmSearch)
            frmSearch.Text = sFolders(i)
            Application.DoEvents()
        Next

    End Sub

    ''' <summary>
    ''' Reads the whole page and skips files under 100 characters without writing a row. Otherwise
    ''' it combines metadata and journal data into one tab-separated line.
    ''' </summary>
    Private Sub JournalMentionsAndArticleCitationsProcessCrawlFile(ByRef sBbcNewsCrawlFile As String, ByRef swOutList As StreamWriter)
        Dim sr As New StreamReader(sBbcNewsCrawlFile)

        Dim sHTML As String = sr.ReadToEnd
        sr.Close()

        If sHTML.Length < 100 Then Exit Sub

        Dim sNo, sURL, sPage, sUKFS_URL, sIFS_URL, sOriginalPublicationDate, sSection, sKeywords, sHeadline, sTitle, sRedirectURL, sDescription As String

        ExtractBBCNewsWebpageInfo(sHTML, sNo, sURL, sPage, sUKFS_URL, sIFS_URL, sOriginalPublicationDate, sSection, sKeywords, sHeadline, sTitle, sRedirectURL, sDescription)

        Dim sJournals, sCitations, sRelatedLinks As String

        ExtractJournalsAndCitations(sHTML, sJournals, sCitations, sRelatedLinks)

        ' Fields are written as returned, so a tab or line break inside one would shift the
        ' columns; the metadata extractor strips these from title, description and keywords.
        swOutList.WriteLine(sBbcNewsCrawlFile & vbTab & sNo & vbTab & sURL & vbTab & sPage & vbTab & sUKFS_URL & vbTab & sIFS_URL & vbTab & sOriginalPublicationDate & vbTab & sSection & vbTab & sKeywords & vbTab & sHeadline & vbTab & sTitle & vbTab & sRedirectURL & vbTab & sDescription & vbTab & sJournals & vbTab & sCitations & vbTab & sRelatedLinks)

    End Sub

    ''' <summary>
    ''' Shared by all three crawl formats. It restricts the search to the page body, runs the
    ''' keyword scans and collects related links, then tidies the two '|' lists.
    ''' </summary>
    Public Sub ExtractJournalsAndCitations(sHTML As String, ByRef sJournals As String, ByRef sCitations As String, ByRef sRelatedLinks As String)
        Dim sHTMLLowerC As String = sHTML.ToLower

        sJournals = ""
        sCitations = ""
        sRelatedLinks = ""

        Dim nPosHeadEnd As Integer = sHTMLLowerC.IndexOf("</head>")
        Dim nPosBodyEnd As Integer
        ' Example: "</head>" at 500 gives a start of 507, just past the tag; with "</body>" at
        ' 9000 the body is Substring(507, 8493). Without a closing body tag the rest of the page
        ' is kept. Without "</head>", or with it at index 0, the whole page is searched.
        If nPosHeadEnd > 0 Then
            nPosHeadEnd += 7
            nPosBodyEnd = sHTMLLowerC.IndexOf("</body>", nPosHeadEnd)
            If nPosBodyEnd > 0 Then
                sHTML = sHTML.Substring(nPosHeadEnd, nPosBodyEnd - nPosHeadEnd)
            Else
                sHTML = sHTML.Substring(nPosHeadEnd)
            End If
            ' The lower-case copy is rebuilt from the cut text so that indexes found in it point
            ' to the same places in sHTML.
            sHTMLLowerC = sHTML.ToLower
        End If

        Dim sJournalKeyWord As String = " journal "
        If sHTMLLowerC.IndexOf(sJournalKeyWord) > 0 Then GetJournalNamesAndCitationsFromHTML(sHTML, sHTMLLowerC, sJournalKeyWord, sJournals, sCitations)

        sJournalKeyWord = " journal,"
        If sHTMLLowerC.IndexOf(sJournalKeyWord) > 0 Then GetJournalNamesAndCitationsFromHTML(sHTML, sHTMLLowerC, sJournalKeyWord, sJournals, sCitations)

        sJournalKeyWord = " journal."
        If sHTMLLowerC.IndexOf(sJournalKeyWord) > 0 Then GetJournalNamesAndCitationsFromHTML(sHTML, sHTMLLowerC, sJournalKeyWord, sJournals, sCitations)

        sJournalKeyWord = " journal" & vbCrLf
        If sHTMLLowerC.IndexOf(sJournalKeyWord) > 0 Then GetJournalNamesAndCitationsFromHTML(sHTML, sHTMLLowerC, sJournalKeyWord, sJournals, sCitations)

        sJournalKeyWord = " bulletin "
        If sHTMLLowerC.IndexOf(sJournalKeyWord) > 0 Then GetJournalNamesAndCitationsFromHTML(sHTML, sHTMLLowerC, sJournalKeyWord, sJournals, sCitations)

        sJournalKeyWord = " annals "
        If sHTMLLowerC.IndexOf(sJournalKeyWord) > 0 Then GetJournalNamesAndCitationsFromHTML(sHTML, sHTMLLowerC, sJournalKeyWord, sJournals, sCitations)

        sJournalKeyWord = " acta "
        If sHTMLLowerC.IndexOf(sJournalKeyWord) > 0 Then GetJournalNamesAndCitationsFromHTML(sHTML, sHTMLLowerC, sJournalKeyWord, sJournals, sCitations)

        sJournalKeyWord = " transactions "
        If sHTMLLowerC.IndexOf(sJournalKeyWord) > 0 Then GetJournalNamesAndCitationsFromHTML(sHTML, sHTMLLowerC, sJournalKeyWord, sJournals, sCitations)

        sJournalKeyWord = " proceedings "
        If sHTMLLowerC.IndexOf(sJournalKeyWord) > 0 Then GetJournalNamesAndCitationsFromHTML(sHTML, sHTMLLowerC, sJournalKeyWord, sJournals, sCitations)

        sJournalKeyWord = " zeitschrift "
        If sHTMLLowerC.IndexOf(sJournalKeyWord) > 0 Then GetJournalNamesAndCitationsFromHTML(sHTML, sHTMLLowerC, sJournalKeyWord, sJournals, sCitations)

        If sHTMLLowerC.IndexOf("lancet") > 0 Then
            sJournalKeyWord = " lancet "
            If sHTMLLowerC.IndexOf(sJournalKeyWord) > 0 Then GetJournalNamesAndCitationsFromHTML(sHTML, sHTMLLowerC, sJournalKeyWord, sJournals, sCitations)

            sJournalKeyWord = " lancet."
            If sHTMLLowerC.IndexOf(sJournalKeyWord) > 0 Then GetJournalNamesAndCitationsFromHTML(sHTML, sHTMLLowerC, sJournalKeyWord, sJournals, sCitations)

            sJournalKeyWord = " lancet" & vbCrLf
            If sHTMLLowerC.IndexOf(sJournalKeyWord) > 0 Then GetJournalNamesAndCitationsFromHTML(sHTML, sHTMLLowerC, sJournalKeyWord, sJournals, sCitations)

        End If

        ' Related links are taken from the same cut-down body text.
        sRelatedLinks = s_ExtractBBCRelatedLinks(sHTML, sHTMLLowerC)

        If sJournals <> "" Then
            sJournals = sJournals.Trim(CType("|", Char))
            RemoveDuplicatesInList(sJournals, "|")
        End If

        If sCitations <> "" Then
            sCitations = sCitations.Trim(CType("|", Char))
            RemoveDuplicatesInList(sCitations, "|")
        End If

    End Sub

    ''' <summary>
    ''' Keeps the first copy of each item and drops later exact, case-sensitive repeats, preserving
    ''' order. Lists shorter than three characters or without the separator are returned untouched.
    ''' Only the first character of sSeparator is used for splitting.
    ''' </summary>
    Public Sub RemoveDuplicatesInList(ByRef sList As String, ByRef sSeparator As String)
        If sList = "" OrElse sList.Length < 3 OrElse sList.IndexOf(sSeparator) < 0 Then Exit Sub

        Dim sItems() As String = sList.Split(CType(sSeparator, Char))
        Dim i As Integer
        Dim j As Integer
        Dim blnDuplicatesRemoved As Boolean = False

        ' Later copies are blanked rather than removed, so indexes stay valid during both loops;
        ' e.g. "A|B|A|C" blanks item 2 and is rebuilt as "A|B|C".
        For i = 0 To UBound(sItems) - 1
            For j = i + 1 To UBound(sItems)
                If sItems(i) = sItems(j) Then
                    blnDuplicatesRemoved = True
                    sItems(j) = ""
                End If
            Next
        Next

        ' If nothing repeated, the list is left exactly as given, including any empty items.
        If Not blnDuplicatesRemoved Then Exit Sub

        ' Rebuilding skips every empty item, so once any duplicate was found, items that were
        ' empty in the input disappear too.
        sList = ""
        For i = 0 To UBound(sItems)
            If sItems(i) <> "" Then
                If sList = "" Then
                    sList = sItems(i)
                Else
                    sList = sList & sSeparator & sItems(i)
                End If
            End If
        Next

    End Sub

    ''' <summary>
    ''' Visits every occurrence of one keyword and extracts a journal name from the surrounding
    ''' line. For each name found, it also takes the link nearest the mention within its paragraph.
    ''' Both are appended with a leading '|' to the caller's lists.
    ''' </summary>
    Private Sub GetJournalNamesAndCitationsFromHTML(ByRef sHTML As String, ByRef sHTMLLowerC As String, ByRef sJournalKeyWord As String, ByRef sJournals As String, ByRef sCitations As String)

        Dim sLine As String, sLineLC As String, nPosInLine As Integer, sJournal As String, sParagraph As String, nPosInParagraph As Integer, sCitation As String
        ' Only a repeat of the immediately preceding entry is suppressed here; non-adjacent
        ' repeats, and those across keyword variants, are left for RemoveDuplicatesInList.
        Dim sPrevJournal As String = "", sPrevCitation As String = ""

        Dim nPos As Integer = sHTMLLowerC.IndexOf(sJournalKeyWord)

        While nPos > 0

            ' nPos comes from the lower-case text but is used on sHTML, which relies on the two
            ' strings having matching positions; nPosInLine is filled here and passed to the name
            ' extractor.
            sLine = s_LineContainingPos(sHTML, nPos, nPosInLine)
            sLineLC = sLine.ToLower

            sJournal = s_ExtractJournalNameFromLine(sLine, sJournalKeyWord, nPosInLine)

            ' The second test below skips any name that normalisation leaves empty.
            If sJournal <> "" Then RationaliseJournalNameExtractedFromSentence(sJournal, True)

            If sJournal <> "" Then

                sJournal = sJournal.Trim

                If sJournal <> sPrevJournal Then
                    sJournals &= "|" & sJournal
                    sPrevJournal = sJournal
                End If

                sParagraph = s_ParagraphContainingPos(sHTML, nPos, nPosInParagraph)

                ' A link is looked for only when the paragraph contains "://" past its first
                ' character. The candidate nearest the mention is then filtered by
                ' RemoveLinksThatAreNotCitationLinks, and an empty result adds nothing.
                If sParagraph <> "" AndAlso sParagraph.IndexOf("://") > 0 Then
                    sCitation = s_URLNearestPos(sParagraph, nPosInParagraph)
                    RemoveLinksThatAreNotCitationLinks(sCitation)
                    If sCitation <> "" AndAlso sCitation <> sPrevCitation Then
                        sCitations &= "|" & sCitation
                        sPrevCitation = sCitation
                    End If
                End If

            End If

            ' Searching resumes 9 characters on, the length of " journal ". The start is clamped
            ' to the text length because IndexOf throws if it passes the end; a start equal to the
            ' length returns -1 and ends the loop.
            nPos = sHTMLLowerC.IndexOf(sJournalKeyWord, Math.Min(nPos + 9, sHTMLLowerC.Length))

        End While

    End Sub

    ''' <summary>
    ''' Fills the metadata fields for one page in the first crawl format, mostly by taking text
    ''' between fixed markers, with fallbacks where the markup varies.
    ''' </summary>
    Private Sub ExtractBBCNewsWebpageInfo(ByRef sHTML As String, ByRef sNo As String, ByRef sURL As String, ByRef sPage As String, _
       ByRef sUKFS_URL As String, ByRef sIFS_URL As String, ByRef sOriginalPublicationDate As String, ByRef sSection As String, ByRef sKeywords As String, _
       ByRef sHeadline As String, ByRef sTitle As String, ByRef sRedirectURL As String, ByRef sDescription As String)

        sNo = s_TextInMiddle(sHTML, "<DOCNO>", "</DOCNO>").Trim
        ' The URL is the first line after the header tag, ending at the next CRLF.
        sURL = s_TextInMiddle(sHTML, "<DOCHDR>" & vbCrLf, vbCrLf).Trim

        sPage = s_GetFileNameFromURL(sURL)

        ' Numeric page names are kept without the extension; other pages use the full URL. E.g.
        ' "1234567.stm" gives "1234567", while "index.stm" gives Val 0, which is below 100000, so
        ' the URL is used.
        If sPage.IndexOf(".stm") > 0 Then
            sPage = sPage.Replace(".stm", "")
            Try
                If Val(sPage) < 100000 Then
                    sPage = sURL
                End If
            Catch ex As Exception
                sPage = sURL
            End Try
        Else
            sPage = sURL
        End If

        sOriginalPublicationDate = s_TextInMiddle(sHTML, "OriginalPublicationDate"" content=""", """").Trim

        ' Fallback: the datePublished value from embedded JSON.
        If sOriginalPublicationDate = "" Then sOriginalPublicationDate = s_TextInMiddle(sHTML, """datePublished"": """, """").Trim


        ' "&amp;quot;" must be replaced before "&amp;", or it would turn into "&quot;" and no
        ' longer match. A double-escaped quote ends up as two apostrophes.
        sTitle = s_StripLfCrTab(s_TextInMiddle(sHTML, "<title>", "</title>").Trim.Replace("&amp;quot;", "''").Replace("&amp;", "&").Replace("&#x27;", "'").Replace("&#039;", "'").Replace("&#34;", "'"))
        ' Site-name suffixes are removed so the title holds only the page's own text.
        sTitle = sTitle.Replace(" - BBC News", "").Replace(" - BBC Sport", "")

        sDescription = s_StripLfCrTab(s_TextInMiddle(sHTML, " name=""Description"" content=""", """")).Trim.Trim.Replace("&amp;quot;", "''").Replace("&amp;", "&").Replace("&#x27;", "'")
        ' Retried with the attribute spelled "description" when the first spelling finds nothing.
        If sDescription = "" Then sDescription = s_StripLfCrTab(s_TextInMiddle(sHTML, " name=""description"" content=""", """")).Trim.Trim.Replace("&amp;quot;", "''").Replace("&amp;", "&").Replace("&#x27;", "'")

        sRedirectURL = s_TextInMiddle(sHTML, "Location: ", vbCrLf).Trim

        ' A Location value containing a space is discarded. A relative one, such as "/news/1.stm",
        ' is made absolute by prefixing the protocol and domain taken from sURL.
        If sRedirectURL.IndexOf(" ") >= 0 Then sRedirectURL = ""

        If sRedirectURL <> "" Then
            If sRedirectURL.IndexOf("://") < 0 Then
                sRedirectURL = s_GetProtocolFromURL(sURL) & s_DomainNameOfURL(sURL, False, False) & sRedirectURL
            End If
        End If

        sUKFS_URL = s_TextInMiddle(sHTML, " name=""UKFS_URL"" content=""", """").Trim
        sIFS_URL = s_TextInMiddle(sHTML, " name=""IFS_URL"" content=""", """").Trim

        sHeadline = s_TextInMiddle(sHTML, " name=""Headline"" content=""", """").Trim
        ' The two JSON fallbacks cover a space or no space after the colon.
        If sHeadline = "" Then sHeadline = s_TextInMiddle(sHTML, """headline"": """, """").Trim
        If sHeadline = "" Then sHeadline = s_TextInMiddle(sHTML, """headline"":""", """").Trim
        sHeadline = sHeadline.Replace("&#039;", "'")

        sSection = s_TextInMiddle(sHTML, " name=""Section"" content=""", """").Trim.Replace("&amp;", "&")
        If sSection = "" Then sSection = s_TextInMiddle(sHTML, """og:article:section"" content=""", """").Trim
        sKeywords = s_TextInMiddle(sHTML, " name=""keywords"" content=""", """").Trim

        ' Line breaks and tabs are removed so the keywords stay in one tab-separated column.
        If sKeywords.IndexOf(vbLf) >= 0 Or sKeywords.IndexOf(vbCr) >= 0 Or sKeywords.IndexOf(vbCrLf) >= 0 OrElse sKeywords.IndexOf(vbTab) >= 0 Then
            sKeywords = s_StripLfCrTab(sKeywords)
        End If

        ' Fallback for pages whose title tags are upper case.
        If sTitle = "" Then sTitle = s_StripLfCrTab(s_TextInMiddle(sHTML, "<TITLE>", "</TITLE>").Trim.Replace("&amp;quot;", "''").Replace("&amp;", "&").Replace("&#x27;", "'"))
    End Sub

    ''' <summary>
    ''' Writes a 12-column list for the second crawl format; each row has the same 12 fields but,
    ''' unlike the first format, no file-path column. StreamWriter with no encoding argument writes
    ''' UTF-8 without a byte-order mark.
    ''' </summary>
    Public Sub ReutersNewsCrawlInfo(ByRef sReutersNewsCrawlFolder As String, ByRef sSaveListFile As String, ByRef frmSearch As Search)

        Dim swOutList As New StreamWriter(sSaveListFile)
        ReutersProcessCrawlFilePrintListHeader(swOutList)

        Try
            ReutersProcessCrawlFolder(sReutersNewsCrawlFolder, swOutList, frmSearch)
        Finally
            swOutList.Close()
        End Try
    End Sub

    Private Sub ReutersProcessCrawlFilePrintListHeader(ByRef swOutList As StreamWriter)
        swOutList.WriteLine("ID" & vbTab & "URL" & vbTab & "Page" & vbTab & "OriginalPublicationDate" & vbTab & "Section" & vbTab & "Keywords [optional]" & vbTab & "Title" & vbTab & "RedirectURL" & vbTab & "Description" & vbTab & "Journals" & vbTab & "Citations" & vbTab & "RelatedLinks")
    End Sub

    ''' <summary>
    ''' Same order as the first format's walk: files first, then each subfolder recursively,
    ''' updating the caption after each one.
    ''' </summary>
    Private Sub ReutersProcessCrawlFolder(ByRef sReutersNewsCrawlFolder As String, ByRef swOutList As StreamWriter, ByRef frmSearch As Search)

        Dim i As Integer
        Dim sFiles() As String = Directory.GetFiles(sReutersNewsCrawlFolder, "*.htm")

        For i = 0 To UBound(sFiles)
            ReutersNewsProcessCrawlFile(sFiles(i), swOutList)
        Next

        Dim sFolders() As String = Directory.GetDirectories(sReutersNewsCrawlFolder)

        For i = 0 To UBound(sFolders)
            ReutersProcessCrawlFolder(sFolders(i), swOutList, frmSearch)
            frmSearch.Text = sFolders(i)
            Application.DoEvents()
        Next

    End Sub

    Private Sub ReutersNewsProcessCrawlFile(ByRef sReutersNewsCrawlFile As String, ByRef swOutList As StreamWriter)
        Dim sr As New StreamReader(sReutersNewsCrawlFile)

        Dim sHTML As String = sr.ReadToEnd
        sr.Close()

        If sHTML.Length < 100 Then Exit Sub

        Dim sNo, sURL, sPage, sOriginalPublicationDate, sSection, sKeywords, sTitle, sRedirectURL, sDescription As String

        ExtractReutersNewsWebpageInfo(sHTML, sNo, sURL, sPage, sOriginalPublicationDate, sSection, sKeywords, sTitle, sRedirectURL, sDescription)

        Dim sJournals, sCitations, sRelatedLinks As String

        ExtractJournalsAndCitations(sHTML, sJournals, sCitations, sRelatedLinks)

        swOutList.WriteLine(sNo & vbTab & sURL & vbTab & sPage & vbTab & sOriginalPublicationDate & vbTab & sSection & vbTab & sKeywords & vbTab & sTitle & vbTab & sRedirectURL & vbTab & sDescription & vbTab & sJournals & vbTab & sCitations & vbTab & sRelatedLinks)

    End Sub

    ''' <summary>
    ''' Unlike the first format, Page is always the bare file name from the URL, with no numeric
    ''' check.
    ''' </summary>
    Private Sub ExtractReutersNewsWebpageInfo(ByRef sHTML As String, ByRef sNo As String, ByRef sURL As String, ByRef sPage As String, ByRef sOriginalPublicationDate As String, ByRef sSection As String, ByRef sKeywords As String, ByRef sTitle As String, ByRef sRedirectURL As String, ByRef sDescription As String)

        sNo = s_TextInMiddle(sHTML, "<DOCNO>", "</DOCNO>").Trim
        sURL = s_TextInMiddle(sHTML, "<DOCHDR>" & vbCrLf, vbCrLf).Trim

        sPage = s_GetFileNameFromURL(sURL)

        sRedirectURL = s_TextInMiddle(sHTML, "Location: ", vbCrLf).Trim
        If sRedirectURL.IndexOf(" ") >= 0 Then sRedirectURL = ""
        If sRedirectURL <> "" AndAlso sRedirectURL.IndexOf("://") < 0 Then
            sRedirectURL = s_GetProtocolFromURL(sURL) & s_DomainNameOfURL(sURL, False, False) & sRedirectURL
        End If

        sTitle = s_StripLfCrTab(s_TextInMiddle(sHTML, "<title>", "</title>").Trim.Replace("&amp;quot;", "''").Replace("&amp;", "&").Replace("&#x27;", "'").Replace("&#039;", "'").Replace("&#34;", "'"))
        If sTitle = "" Then sTitle = s_StripLfCrTab(s_TextInMiddle(sHTML, "<TITLE>", "</TITLE>").Trim.Replace("&amp;quot;", "''").Replace("&amp;", "&").Replace("&#x27;", "'"))
        sTitle = sTitle.Replace("| Reuters", "")

        sDescription = s_StripLfCrTab(s_TextInMiddle(sHTML, "<meta name=""description"" content=""", """")).Trim.Trim.Replace("&amp;quot;", "''").Replace("&amp;", "&").Replace("&#x27;", "'")

        ' The publication date falls back through three more sources, the last being the text
        ' after "Site Archive for " up to the closing h1 tag.
        sOriginalPublicationDate = s_TextInMiddle(sHTML, """og:article:published_time"" content=""", """").Trim
        If sOriginalPublicationDate = "" Then sOriginalPublicationDate = s_TextInMiddle(sHTML, "<meta name=""CREATION_DATE"" content=""", """").Trim
        If sOriginalPublicationDate = "" Then sOriginalPublicationDate = s_TextInMiddle(sHTML, "<META name=""REVISION_DATE"" content=""", """").Trim
        If sOriginalPublicationDate = "" Then sOriginalPublicationDate = s_TextInMiddle(sHTML, """>Site Archive for ", "</h1>").Trim

        sKeywords = s_TextInMiddle(sHTML, " name=""keywords"" content=""", """").Trim
        If sKeywords = "" Then sKeywords = s_TextInMiddle(sHTML, " name=""KEYWORDS"" content=""", """").Trim
        ' Stripping keeps keywords in a single column of the output row.
        If sKeywords.IndexOf(vbLf) >= 0 Or sKeywords.IndexOf(vbCr) >= 0 Or sKeywords.IndexOf(vbCrLf) >= 0 OrElse sKeywords.IndexOf(vbTab) >= 0 Then sKeywords = s_StripLfCrTab(sKeywords)

        sSection = s_TextInMiddle(sHTML, "<meta property=""og:article:section"" content=""", """").Trim.Replace("&amp;", "&")
    End Sub

    ''' <summary>
    ''' Same flow as the second format: a header, then a recursive walk writing one row per .htm
    ''' file of at least 100 characters, with the writer closed in Finally.
    ''' </summary>
    Public Sub GuardianNewsCrawlInfo(ByRef sGuardianNewsCrawlFolder As String, ByRef sSaveListFile As String, ByRef frmSearch As Search)

        Dim swOutList As New StreamWriter(sSaveListFile)
        GuardianProcessCrawlFilePrintListHeader(swOutList)

        Try
            GuardianProcessCrawlFolder(sGuardianNewsCrawlFolder, swOutList, frmSearch)
        Finally
            swOutList.Close()
        End Try
    End Sub

    Private Sub GuardianProcessCrawlFilePrintListHeader(ByRef swOutList As StreamWriter)
        swOutList.WriteLine("ID" & vbTab & "URL" & vbTab & "Page" & vbTab & "OriginalPublicationDate" & vbTab & "Section" & vbTab & "Keywords [optional]" & vbTab & "Title" & vbTab & "RedirectURL" & vbTab & "Description" & vbTab & "Journals" & vbTab & "Citations" & vbTab & "RelatedLinks")
    End Sub

    Private Sub GuardianProcessCrawlFolder(ByRef sGuardianNewsCrawlFolder As String, ByRef swOutList As StreamWriter, ByRef frmSearch As Search)

        Dim i As Integer
        Dim sFiles() As String = Directory.GetFiles(sGuardianNewsCrawlFolder, "*.htm")

        For i = 0 To UBound(sFiles)
            GuardianNewsProcessCrawlFile(sFiles(i), swOutList)
        Next

        Dim sFolders() As String = Directory.GetDirectories(sGuardianNewsCrawlFolder)

        For i = 0 To UBound(sFolders)
            GuardianProcessCrawlFolder(sFolders(i), swOutList, frmSearch)
            frmSearch.Text = sFolders(i)
            Application.DoEvents()
        Next

    End Sub

    ''' <summary>
    ''' Metadata comes from this format's own extractor, and journal data from the shared body scan,
    ''' so both writers produce identical journal columns.
    ''' </summary>
    Private Sub GuardianNewsProcessCrawlFile(ByRef sGuardianNewsCrawlFile As String, ByRef swOutList As StreamWriter)
        Dim sr As New StreamReader(sGuardianNewsCrawlFile)

        Dim sHTML As String = sr.ReadToEnd
        sr.Close()

        If sHTML.Length < 100 Then Exit Sub

        Dim sNo, sURL, sPage, sOriginalPublicationDate, sSection, sKeywords, sTitle, sRedirectURL, sDescription As String

        ExtractGuardianNewsWebpageInfo(sHTML, sNo, sURL, sPage, sOriginalPublicationDate, sSection, sKeywords, sTitle, sRedirectURL, sDescription)

        Dim sJournals, sCitations, sRelatedLinks As String

        ExtractJournalsAndCitations(sHTML, sJournals, sCitations, sRelatedLinks)

        swOutList.WriteLine(sNo & vbTab & sURL & vbTab & sPage & vbTab & sOriginalPublicationDate & vbTab & sSection & vbTab & sKeywords & vbTab & sTitle & vbTab & sRedirectURL & vbTab & sDescription & vbTab & sJournals & vbTab & sCitations & vbTab & sRelatedLinks)

    End Sub

End Module
