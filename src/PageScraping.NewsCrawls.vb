' Walks folders of saved crawl pages (files carrying DOCNO and DOCHDR markers) and writes
' tab-separated lists of fields lifted from each page's raw text. The CNN and BBC entry points
' open an output writer and write a header row. They then recurse through the folder tree, read
' each .htm file whole, pass it to an extractor, and write one row per file in the header's column
' order. The extractors fill their ByRef outputs by trying marker pairs in turn, so the first
' non-empty match wins. The SocSciBot routine lists URL, length, redirect and title per page, and
' the F1000Research routine pairs version 1 and version 2 files by DOI and records their
' differences. Long walks update the Search form's caption and pump Application.DoEvents so the
' window stays responsive.
Imports System.Web

Partial Module PageScraping

    Private Sub ExtractGuardianNewsWebpageInfo(ByRef sHTML As String, _
                                 ByRef sNo As String, _
                                 ByRef sURL As String, _
                                 ByRef sPage As String, _
                                 ByRef sOriginalPublicationDate As String, _
                                 ByRef sSection As String, _
                                 ByRef sKeywords As String, _
                                 ByRef sTitle As String, _
                                 ByRef sRedirectURL As String, _
                                 ByRef sDescription As String)

        ' The document number is whatever s_TextInMiddle yields between the DOCNO tags, trimmed.
        sNo = s_TextInMiddle(sHTML, "<DOCNO>", "</DOCNO>").Trim
        ' The page URL is taken as the line that follows the DOCHDR marker, up to the next CRLF.
        sURL = s_TextInMiddle(sHTML, "<DOCHDR>" & vbCrLf, vbCrLf).Trim
        sPage = s_GetFileNameFromURL(sURL)

        ' The publication date is the content attribute of the article:published_time meta tag,
        ' cut at its closing quote.
        sOriginalPublicationDate = s_TextInMiddle(sHTML, """article:published_time"" content=""", """").Trim

        ' "&amp;quot;" must be replaced before "&amp;". Otherwise the shorter pattern would consume
        ' its prefix and the two-quote substitution would never match.
        sTitle = s_StripLfCrTab(s_TextInMiddle(sHTML, "<title>", "</title>").Trim.Replace("&amp;quot;", "''").Replace("&amp;", "&").Replace("&#x27;", "'").Replace("&#039;", "'").Replace("&#34;", "'"))
        ' The fallback for upper-case TITLE tags decodes only the first three entities, so &#039;
        ' and &#34; pass through unchanged on that path.
        If sTitle = "" Then sTitle = s_StripLfCrTab(s_TextInMiddle(sHTML, "<TITLE>", "</TITLE>").Trim.Replace("&amp;quot;", "''").Replace("&amp;", "&").Replace("&#x27;", "'"))
        ' The site suffix is removed after decoding, so a title such as "X | The Guardian" is
        ' stored as "X".
        sTitle = sTitle.Replace(" | The Guardian", "")

        ' Line breaks and tabs are stripped before entity decoding, so the description cannot
        ' split the output row.
        sDescription = s_StripLfCrTab(s_TextInMiddle(sHTML, "<meta property=""og:description"" content=""", """")).Trim.Trim.Replace("&amp;quot;", "''").Replace("&amp;", "&").Replace("&#x27;", "'")

        ' The Location header gives the redirect; a value containing a space is treated as not a
        ' URL and dropped.
        sRedirectURL = s_TextInMiddle(sHTML, "Location: ", vbCrLf).Trim
        If sRedirectURL.IndexOf(" ") >= 0 Then sRedirectURL = ""
        If sRedirectURL <> "" Then
            If sRedirectURL.IndexOf("://") < 0 Then
                sRedirectURL = s_GetProtocolFromURL(sURL) & s_DomainNameOfURL(sURL, False, False) & sRedirectURL
            End If
        End If
        ' The lower-case keywords attribute is tried first and the upper-case one only when it
        ' yields nothing.
        sKeywords = s_TextInMiddle(sHTML, " name=""keywords"" content=""", """").Trim
        If sKeywords = "" Then sKeywords = s_TextInMiddle(sHTML, " name=""KEYWORDS"" content=""", """").Trim
        ' Keywords are flattened only when they contain a break or tab, because an embedded line
        ' break or tab would corrupt the tab-separated row.
        If sKeywords.IndexOf(vbLf) >= 0 Or _
        sKeywords.IndexOf(vbCr) >= 0 Or _
        sKeywords.IndexOf(vbCrLf) >= 0 OrElse _
        sKeywords.IndexOf(vbTab) >= 0 Then
            sKeywords = s_StripLfCrTab(sKeywords)
        End If
        ' The section comes from the article:section meta tag, with &amp; decoded.
        sSection = s_TextInMiddle(sHTML, "<meta property=""article:section"" content=""", """").Trim.Replace("&amp;", "&")
    End Sub

    ''' <summary>
    ''' The writer is opened before the Try, and Finally closes it, so the list file is released
    ''' even if the folder walk throws partway.
    ''' </summary>
    Public Sub CnnNewsCrawlInfo(ByRef sCnnNewsCrawlFolder As String, _
                                ByRef sSaveListFile As String, _
                                ByRef frmSearch As Search)

        Dim swOutList As New IO.StreamWriter(sSaveListFile)
        Try
            ' The header must be written before any rows; its thirteen columns match the order
            ' written per file.
            CnnProcessCrawlFilePrintListHeader(swOutList)


            CnnProcessCrawlFolder(sCnnNewsCrawlFolder, swOutList, frmSearch)
        Finally
            swOutList.Close()
        End Try
    End Sub
    ''' <summary>
    ''' The column order here must stay in step with the WriteLine in CnnNewsProcessCrawlFile, or
    ''' values will land under the wrong headings.
    ''' </summary>
    Private Sub CnnProcessCrawlFilePrintListHeader(ByRef swOutList As IO.StreamWriter)

        swOutList.WriteLine("ID" & vbTab & _
                            "URL" & vbTab & _
                            "Page" & vbTab & _
                            "OriginalPublicationDate" & vbTab & _
                            "Section" & vbTab & _
                            "Subsection" & vbTab & _
                            "Keywords [optional]" & vbTab & _
                            "Title" & vbTab & _
                            "RedirectURL" & vbTab & _
                            "Description" & vbTab & _
                            "Journals" & vbTab & _
                            "Citations" & vbTab & _
                            "RelatedLinks")
    End Sub
    ''' <summary>
    ''' Works depth-first: all .htm files of this folder are processed before any subfolder, and
    ''' each subfolder is finished completely before the next one starts.
    ''' </summary>
    Private Sub CnnProcessCrawlFolder(ByRef sCnnNewsCrawlFolder As String, _
                    ByRef swOutList As IO.StreamWriter, _
                    ByRef frmSearch As Search)

        Dim sFiles() As String
        Dim sFolders() As String
        Dim i As Integer

        'Обработка файлов этого каталога
        sFiles = IO.Directory.GetFiles(sCnnNewsCrawlFolder, "*.htm")
        ' For an empty folder UBound returns -1, so the loop body never runs.
        For i = 0 To UBound(sFiles)
            CnnNewsProcessCrawlFile(sFiles(i), swOutList)
        Next i

        'Обработка файлов подкаталогов
        sFolders = IO.Directory.GetDirectories(sCnnNewsCrawlFolder)
        For i = 0 To UBound(sFolders)
            CnnProcessCrawlFolder(sFolders(i), swOutList, frmSearch)
            ' The caption shows a subfolder only after its whole subtree has been processed, and
            ' DoEvents lets the form repaint between subfolders.
            frmSearch.Text = sFolders(i)
            Application.DoEvents()
        Next i
    End Sub
    ''' <summary>
    ''' Reads one saved page whole and appends exactly one row to the list, unless the page is too
    ''' short.
    ''' </summary>
    Private Sub CnnNewsProcessCrawlFile(ByRef sCnnNewsCrawlFile As String, _
                         ByRef swOutList As IO.StreamWriter)

        Dim srReader As New IO.StreamReader(sCnnNewsCrawlFile)
        Dim sHTML As String
        sHTML = srReader.ReadToEnd
        srReader.Close()
        ' Files shorter than 100 characters are skipped with no row written, so the row count can
        ' be lower than the file count.
        If sHTML.Length < 100 Then Exit Sub

        Dim sNo As String
        Dim sURL As String
        Dim sPage As String
        Dim sOriginalPublicationDate As String
        Dim sSection As String
        Dim sSubSection As String
        Dim sKeywords As String
        Dim sTitle As String
        Dim sRedirectURL As String
        Dim sDescription As String
        ' All eleven page fields come back through ByRef arguments.
        ExtractCnnNewsWebpageInfo(sHTML, sNo, sURL, sPage, sOriginalPublicationDate, sSection, sSubSection, sKeywords, sTitle, sRedirectURL, sDescription)

        Dim sJournals As String
        Dim sCitations As String
        Dim sRelatedLinks As String
        ' Adds the journal, citation and related-link columns that follow the page fields in the
        ' header.
        ExtractJournalsAndCitations(sHTML, sJournals, sCitations, sRelatedLinks)

        ' The row order must mirror CnnProcessCrawlFilePrintListHeader.
        swOutList.WriteLine(sNo & vbTab & _
                            sURL & vbTab & _
                            sPage & vbTab & _
                            sOriginalPublicationDate & vbTab & _
                            sSection & vbTab & _
                            sSubSection & vbTab & _
                            sKeywords & vbTab & _
                            sTitle & vbTab & _
                            sRedirectURL & vbTab & _
                            sDescription & vbTab & _
                            sJournals & vbTab & _
                            sCitations & vbTab & _
                            sRelatedLinks)

    End Sub
    ''' <summary>
    ''' Fills every output from the raw page text, using a chain of markers for fields whose markup
    ''' varies between CNN page styles.
    ''' </summary>
    Public Sub ExtractCnnNewsWebpageInfo(ByRef sHTML As String, _
                                         ByRef sNo As String, _
                                         ByRef sURL As String, _
                                         ByRef sPage As String, _
                                         ByRef sOriginalPublicationDate As String, _
                                         ByRef sSection As String, _
                                         ByRef sSubSection As String, _
                                         ByRef sKeywords As String, _
                                         ByRef sTitle As String, _
                                         ByRef sRedirectURL As String, _
                                         ByRef sDescription As String)

        sNo = s_TextInMiddle(sHTML, "<DOCNO>", "</DOCNO>").Trim
        sURL = s_TextInMiddle(sHTML, "<DOCHDR>" & vbCrLf, vbCrLf).Trim
        sPage = s_GetFileNameFromURL(sURL)

        ' Each later date pattern is tried only while the result is still empty, so earlier
        ' patterns take precedence.
        sOriginalPublicationDate = s_TextInMiddle(sHTML, "cnnFirstPub = new Date('", "')").Trim
        If sOriginalPublicationDate = "" Then sOriginalPublicationDate = s_TextInMiddle(sHTML, "var irptPublishDate = """, """").Trim
        ' Older pages wrap the date between date comment markers; inside that block, a
        ' document.write argument is preferred, then the text after a size-1 FONT tag up to <br>.
        If sOriginalPublicationDate = "" Then
            Dim sOriginalPublicationDateFrom1999 As String
            sOriginalPublicationDateFrom1999 = s_TextInMiddle(sHTML, "<!-- date -->", "<!-- /date -->")
            If sOriginalPublicationDateFrom1999 <> "" Then sOriginalPublicationDate = s_TextInMiddle(sOriginalPublicationDateFrom1999, "document.write('", "')").Trim
            If sOriginalPublicationDateFrom1999 <> "" AndAlso sOriginalPublicationDate = "" Then sOriginalPublicationDate = s_TextInMiddle(sOriginalPublicationDateFrom1999, "<FONT SIZE=""1"">", "<br>").Trim
        End If
        If sOriginalPublicationDate = "" Then sOriginalPublicationDate = s_TextInMiddle(sHTML, """og:pubdate""><meta content=""", """").Trim
        If sOriginalPublicationDate = "" Then sOriginalPublicationDate = s_TextInMiddle(sHTML, ".page.publish_date = """, """").Trim
        If sOriginalPublicationDate = "" Then sOriginalPublicationDate = s_TextInMiddle(sHTML, "','updated ", "']").Trim
        If sOriginalPublicationDate = "" Then sOriginalPublicationDate = s_TextInMiddle(sHTML, "<P class=""cnnBodyText"">Aired ", "</P>").Trim
        If sOriginalPublicationDate = "" Then sOriginalPublicationDate = s_TextInMiddle(sHTML, "<div class=""cnnBlogContentDateHead"">", "</div>").Trim
        If sOriginalPublicationDate = "" Then sOriginalPublicationDate = s_TextInMiddle(sHTML, "<meta name=""DATE"" content=""", """").Trim
        If sOriginalPublicationDate = "" Then sOriginalPublicationDate = s_TextInMiddle(sHTML, ",""publish_date"":""", """").Trim
        ' Any markup caught in the match is stripped so only the date text remains.
        If sOriginalPublicationDate.IndexOf("<") >= 0 Then sOriginalPublicationDate = s_StripTagsFromHTML(sOriginalPublicationDate)
        Dim iIndex As Integer
        iIndex = sOriginalPublicationDate.IndexOf(" Posted: ")
        ' The cut applies only when " Posted: " occurs after the first character: "Updated 10:00
        ' Posted: 09:00" becomes "Updated 10:00".
        If iIndex > 0 Then sOriginalPublicationDate = sOriginalPublicationDate.Substring(0, iIndex).Trim
        ' A value that still spans lines is taken as a mismatched capture and cleared.
        If sOriginalPublicationDate.IndexOf(vbCrLf) >= 0 Then sOriginalPublicationDate = ""
        If sOriginalPublicationDate.IndexOf("&nbsp;") >= 0 Then sOriginalPublicationDate = sOriginalPublicationDate.Replace("&nbsp;", " ")
        ' JSON-escaped slashes are unescaped, so "01\/02\/2010" becomes "01/02/2010".
        If sOriginalPublicationDate.IndexOf("\/") >= 0 Then sOriginalPublicationDate = sOriginalPublicationDate.Replace("\/", "/")

        sTitle = s_StripLfCrTab(s_TextInMiddle(sHTML, "<title>", "</title>").Trim.Replace("&amp;quot;", "''").Replace("&amp;", "&").Replace("&#x27;", "'").Replace("&#039;", "'").Replace("&#34;", "'"))
        If sTitle = "" Then sTitle = s_StripLfCrTab(s_TextInMiddle(sHTML, "<TITLE>", "</TITLE>").Trim.Replace("&amp;quot;", "''").Replace("&amp;", "&").Replace("&#x27;", "'"))
        ' The site suffix is removed, and an encoded en dash becomes "-" only when it appears
        ' after the first character.
        sTitle = sTitle.Replace(" - CNN.com", "")
        If sTitle.IndexOf("&#8211;") > 0 Then sTitle = sTitle.Replace("&#8211;", "-")

        ' The CNN description is read from the description meta tag instead of og:description;
        ' line breaks are removed before decoding.
        sDescription = s_StripLfCrTab(s_TextInMiddle(sHTML, " name=""description"" content=""", """")).Trim.Trim.Replace("&amp;quot;", "''").Replace("&amp;", "&").Replace("&#x27;", "'").Replace("&#039;", "'")

        ' Redirect handling is the same as in the Guardian extractor: space-containing values are
        ' dropped and relative paths get the page's protocol and domain.
        sRedirectURL = s_TextInMiddle(sHTML, "Location: ", vbCrLf).Trim
        If sRedirectURL.IndexOf(" ") >= 0 Then sRedirectURL = ""
        If sRedirectURL <> "" Then
            If sRedirectURL.IndexOf("://") < 0 Then
                sRedirectURL = s_GetProtocolFromURL(sURL) & s_DomainNameOfURL(sURL, False, False) & sRedirectURL
            End If
        End If
        ' Unlike the Guardian extractor, the upper-case KEYWORDS attribute is tried before the
        ' lower-case one.
        sKeywords = s_TextInMiddle(sHTML, " name=""KEYWORDS"" content=""", """").Trim
        If sKeywords = "" Then sKeywords = s_TextInMiddle(sHTML, " name=""keywords"" content=""", """").Trim
        If sKeywords.IndexOf("&#8211;") > 0 Then sKeywords = sKeywords.Replace("&#8211;", "-")
        If sKeywords.IndexOf(vbLf) >= 0 Or _
        sKeywords.IndexOf(vbCr) >= 0 Or _
        sKeywords.IndexOf(vbCrLf) >= 0 OrElse _
        sKeywords.IndexOf(vbTab) >= 0 Then
            sKeywords = s_StripLfCrTab(sKeywords)
        End If
        ' Section falls back from the upper-case to the lower-case meta tag, then to the first
        ' entry of a JSON "section" array cut at its closing quote.
        sSection = s_TextInMiddle(sHTML, " name=""SECTION"" content=""", """").Trim.Replace("&amp;", "&")
        If sSection = "" Then sSection = s_TextInMiddle(sHTML, " name=""section"" content=""", """").Trim.Replace("&amp;", "&")
        If sSection = "" Then sSection = s_TextInMiddle(sHTML, """,""section"":[""", """").Trim.Replace("&amp;", "&")
        ' Subsection has no JSON fallback and stays empty when neither meta tag is present.
        sSubSection = s_TextInMiddle(sHTML, " name=""SUBSECTION"" content=""", """").Trim.Replace("&amp;", "&")
        If sSubSection = "" Then sSubSection = s_TextInMiddle(sHTML, " name=""subsection"" content=""", """").Trim.Replace("&amp;", "&")
    End Sub

    ''' <summary>
    ''' Same flow as the CNN entry point, but the writer is closed only when the walk finishes
    ''' normally.
    ''' </summary>
    Public Sub BbcNewsCrawlInfo(ByRef sBbcNewsCrawlFolder As String, _
                                ByRef sSaveListFile As String, _
                                ByRef frmSearch As Search)

        Dim swOutList As New IO.StreamWriter(sSaveListFile)
        BbcProcessCrawlFilePrintListHeader(swOutList)

        BBCProcessCrawlFolder(sBbcNewsCrawlFolder, swOutList, frmSearch)
        swOutList.Close()
    End Sub
    ''' <summary>
    ''' These twelve columns must match the order written in BbcNewsProcessCrawlFile.
    ''' </summary>
    Private Sub BbcProcessCrawlFilePrintListHeader(ByRef swOutList As IO.StreamWriter)

        swOutList.WriteLine("ID" & vbTab & _
                            "URL" & vbTab & _
                            "Page" & vbTab & _
                            "UKFS_URL" & vbTab & _
                            "IFS_URL" & vbTab & _
                            "OriginalPublicationDate" & vbTab & _
                            "Section" & vbTab & _
                            "Keywords [optional]" & vbTab & _
                            "Headline" & vbTab & _
                            "Title" & vbTab & _
                            "RedirectURL" & vbTab & _
                            "Description")
    End Sub
    ''' <summary>
    ''' Handles the root folder's files itself, then hands each subfolder to
    ''' BbcNewsProcessCrawlFolder, which has the same body and recurses into itself.
    ''' </summary>
    Private Sub BBCProcessCrawlFolder(ByRef sBbcNewsCrawlFolder As String, _
                    ByRef swOutList As IO.StreamWriter, _
                    ByRef frmSearch As Search)

        Dim sFiles() As String
        Dim sFolders() As String
        Dim i As Integer

        'Обработка файлов этого каталога
        sFiles = IO.Directory.GetFiles(sBbcNewsCrawlFolder, "*.htm")
        For i = 0 To UBound(sFiles)
            BbcNewsProcessCrawlFile(sFiles(i), swOutList)
        Next i

        'Обработка файлов подкаталогов
        sFolders = IO.Directory.GetDirectories(sBbcNewsCrawlFolder)
        For i = 0 To UBound(sFolders)
            ' Each subtree is processed fully before the caption shows the subfolder's name.
            BbcNewsProcessCrawlFolder(sFolders(i), swOutList, frmSearch)
            frmSearch.Text = sFolders(i)
            Application.DoEvents()
        Next i
    End Sub
    Private Sub BbcNewsProcessCrawlFolder(ByRef sBbcNewsCrawlFolder As String, _
                                       ByRef swOutList As IO.StreamWriter, _
                                       ByRef frmSearch As Search)

        Dim sFiles() As String
        Dim sFolders() As String
        Dim i As Integer

        'Обработка файлов этого каталога
        sFiles = IO.Directory.GetFiles(sBbcNewsCrawlFolder, "*.htm")
        For i = 0 To UBound(sFiles)
            BbcNewsProcessCrawlFile(sFiles(i), swOutList)
        Next i

        'Обработка файлов подкаталогов
        sFolders = IO.Directory.GetDirectories(sBbcNewsCrawlFolder)
        For i = 0 To UBound(sFolders)
            BbcNewsProcessCrawlFolder(sFolders(i), swOutList, frmSearch)
            frmSearch.Text = sFolders(i)
            Application.DoEvents()
        Next i

    End Sub
    ''' <summary>
    ''' Reads one saved BBC page and writes one twelve-field row; pages under 100 characters are
    ''' skipped like CNN pages.
    ''' </summary>
    Private Sub BbcNewsProcessCrawlFile(ByRef sBbcNewsCrawlFile As String, _
                         ByRef swOutList As IO.StreamWriter)

        Dim srReader As New IO.StreamReader(sBbcNewsCrawlFile)
        Dim sHTML As String
        sHTML = srReader.ReadToEnd
        srReader.Close()
        If sHTML.Length < 100 Then Exit Sub

        Dim sNo As String
        Dim sURL As String
        Dim sPage As String
        Dim sUKFS_URL As String
        Dim sIFS_URL As String
        Dim sOriginalPublicationDate As String
        Dim sSection As String
        Dim sKeywords As String
        Dim sHeadline As String
        Dim sTitle As String
        Dim sRedirectURL As String
        Dim sDescription As String
        ' All twelve fields are filled through ByRef arguments before the row is written.
        ExtractBBCNewsWebpageInfo(sHTML, sNo, sURL, sPage, sUKFS_URL, sIFS_URL, sOriginalPublicationDate, sSection, sKeywords, sHeadline, sTitle, sRedirectURL, sDescription)
        swOutList.WriteLine(sNo & vbTab & _
                            sURL & vbTab & _
                            sPage & vbTab & _
                            sUKFS_URL & vbTab & _
                            sIFS_URL & vbTab & _
                            sOriginalPublicationDate & vbTab & _
                            sSection & vbTab & _
                            sKeywords & vbTab & _
                            sHeadline & vbTab & _
                            sTitle & vbTab & _
                            sRedirectURL & vbTab & _
                            sDescription)
    End Sub

    '==============================================================================
    'ОБРАБОТКА СПИСКОВ СТРАНИЦ, ЗАГРУЖЕННЫХ КРАУЛЕРОМ SOCSCIBOT
    '==============================================================================
    Public Sub SocSciBotListURLsCrawled(ByRef sRootFolder As String, _
                                        ByRef sURLsSaveFileName As String, _
                                        ByRef frmSearch As Search)

        ' The URL list is written as UTF-8 and overwrites any existing file, since the append flag
        ' is False.
        Dim swURLsOut As New IO.StreamWriter(sURLsSaveFileName, False, System.Text.Encoding.UTF8)
        swURLsOut.WriteLine("URL" & vbTab & _
                            "Length" & vbTab & _
                            "Redirect" & vbTab & _
                            "Title")

        ExtractSocSciBotURLsCrawled(sRootFolder, swURLsOut, frmSearch)
        swURLsOut.Close()
    End Sub
    ''' <summary>
    ''' Depth-first walk: this folder's .htm files come first, then each subfolder in turn; progress
    ''' reporting happens per file in the page routine.
    ''' </summary>
    Public Sub ExtractSocSciBotURLsCrawled(ByRef sFolder As String, _
                                               ByRef swURLsOut As IO.StreamWriter, _
                                               ByRef frmSearch As Search)

        Dim sHTMLFile As String
        Dim sSubFolder As String

        For Each sHTMLFile In IO.Directory.GetFiles(sFolder, "*.htm")
            ExtractURLsCrawledFromSocSciBotSavedPage(sHTMLFile, swURLsOut, frmSearch)
        Next

        For Each sSubFolder In IO.Directory.GetDirectories(sFolder)
            ExtractSocSciBotURLsCrawled(sSubFolder, swURLsOut, frmSearch)
        Next

    End Sub
    Public Sub ExtractURLsCrawledFromSocSciBotSavedPage(ByRef sHTMLFile As String, _
                                                 ByRef swURLsOut As IO.StreamWriter, _
                                                 ByRef frmSearch As Search)
        ' The Static counter keeps its value across calls and across separate runs, so the caption
        ' count continues from any earlier run.
        Static iHtmlProcessed As Integer

        iHtmlProcessed += 1
        ' The caption is refreshed every 100 files to limit the cost of repainting.
        If iHtmlProcessed Mod 100 = 0 Then
            frmSearch.Text = iHtmlProcessed & " SocSciBot crawl files processed"
            Application.DoEvents()
        End If

        Dim srHTMLRead As New IO.StreamReader(sHTMLFile)
        Dim sHTML As String = srHTMLRead.ReadToEnd
        srHTMLRead.Close()

        Dim sRedirect As String
        sRedirect = s_TextInMiddle(sHTML, "Location: ", vbCrLf).Trim
        ' A capture that spans lines is treated as no redirect.
        If sRedirect.IndexOf(vbCrLf) >= 0 Then sRedirect = ""


        Dim sURL As String
        ' The URL is first sought between DOCHDR and the X-PAL-Host header, and only its first
        ' line is kept; the plain line after DOCHDR is the fallback.
        sURL = s_TextInMiddle(sHTML, "<DOCHDR>", "X-PAL-Host:").Trim
        If sURL.IndexOf(vbCrLf) >= 0 Then sURL = sURL.Substring(0, sURL.IndexOf(vbCrLf))
        If sURL = "" Then
            sURL = s_TextInMiddle(sHTML, "<DOCHDR>" & vbCrLf, vbCrLf).Trim
            If sURL.IndexOf(vbCrLf) >= 0 Then sURL = sURL.Substring(0, sURL.IndexOf(vbCrLf))
        End If

        Dim sTitle As String
        ' Only the first line of a multi-line title is kept, and entities are left undecoded;
        ' upper-case TITLE tags are the fallback.
        sTitle = s_TextInMiddle(sHTML, "<title>", "</title>").Trim
        If sTitle.IndexOf(vbCrLf) >= 0 Then sTitle = sTitle.Substring(0, sTitle.IndexOf(vbCrLf))
        If sTitle = "" Then
            sTitle = s_TextInMiddle(sHTML, "<TITLE>", "</TITLE>").Trim
            If sTitle.IndexOf(vbCrLf) >= 0 Then sTitle = sTitle.Substring(0, sTitle.IndexOf(vbCrLf))
        End If

        ' Length is the character count of the whole saved file, header lines included, as decoded
        ' by the StreamReader.
        swURLsOut.WriteLine(sURL & vbTab & _
                    sHTML.Length & vbTab & _
                    sRedirect & vbTab & _
                    sTitle)


    End Sub


    '==============================================================================
    'ОПРЕДЕЛЕНИЕ ИЗМЕНЕНИЙ МЕЖДУ ВЕРСИЯМИ СТАТЕЙ F1000Research
    '==============================================================================
    Public Sub F1000ResearchCompareArticleVersions1And2(ByRef sReviewFolder As String, ByRef sSaveFileName As String, ByRef frmSearch As Search)

        ' Sorting every file by DOI can take a while, so the caption is set and painted first.
        frmSearch.Text = "Reading and sorting dois..."
        Application.DoEvents()

        'Программа сортирует XML-файлы по doi
        'sFilesSorted - doi файлов; iFilesSortedIndex() - порядок сортировки для обращения к sFiles и sFilesSorted
        Dim sFiles(), sFilesSorted() As String, iFilesSortedIndex() As Integer, iFiles As Integer
        ' The sorted index array is what later puts two versions of one article next to each
        ' other.
        FolderSortXMLFilesByTag(sReviewFolder, "<article-id pub-id-type=""doi"">", "</article-id>", sFiles, sFilesSorted, iFilesSortedIndex, iFiles)

        frmSearch.Text = "Identifying changes in " & iFiles & " files..."
        Application.DoEvents()

        'Найденные изменения записываются в результирующий файл
        Dim swResult As New IO.StreamWriter(sSaveFileName, False, System.Text.Encoding.UTF8)
        Try
            swResult.WriteLine("Doi" & vbTab & "Filename" & vbTab & "Type" & vbTab & "Changes")
            Dim sType As String, sChanges As String
            'В цикле файлы, doi которых оканчивается на 1, сравниваются
            'с версией 2 того же файла
            Dim i As Integer
            ' Only neighbouring pairs in sorted order are checked, using positions i-1 and i, so a
            ' version 1 without an adjacent version 2 produces no row.
            For i = 2 To iFiles
                ' The earlier DOI must end in "1" and the later one in "2".
                If sFilesSorted(iFilesSortedIndex(i - 1)).Substring(sFilesSorted(iFilesSortedIndex(i - 1)).Length - 1) = "1" AndAlso _
                sFilesSorted(iFilesSortedIndex(i)).Substring(sFilesSorted(iFilesSortedIndex(i)).Length - 1) = "2" Then
                    ' Apart from that last character the DOIs must be equal: "abc.1" and "abc.2"
                    ' pair, and so do "abc.11" and "abc.12", since both share "abc.1".
                    If sFilesSorted(iFilesSortedIndex(i - 1)).Substring(0, sFilesSorted(iFilesSortedIndex(i - 1)).Length - 1) = sFilesSorted(iFilesSortedIndex(i)).Substring(0, sFilesSorted(iFilesSortedIndex(i)).Length - 1) Then
                        ' The comparison returns the article type and a change summary through
                        ' ByRef arguments.
                        F1000ResearchCompareArticleVersions(sFiles(iFilesSortedIndex(i - 1)), sFiles(iFilesSortedIndex(i)), sType, sChanges)
                        frmSearch.Text = i & " comparing " & iFiles & " files"
                        Application.DoEvents()
                        ' Each row is keyed by the version 1 DOI and its file name.
                        swResult.WriteLine(sFilesSorted(iFilesSortedIndex(i - 1)) & _
                                          vbTab & s_FileNameOfFile(sFiles(iFilesSortedIndex(i - 1))) & _
                                          vbTab & sType & vbTab & sChanges)
                    End If
                End If
            Next i

        Finally
            ' Closing in Finally flushes the result file even if a comparison throws.
            swResult.Close()
        End Try
        ' Statistics are computed only after the writer is closed, so the whole result file is on
        ' disk; they go to a file named from the result name without its extension, followed by
        ' "stats.txt".
        CompareArticleVersionsStats(sSaveFileName, 2, "research-article", 3, s_ChopFileNameExtension(sSaveFileName) & "stats.txt")


    End Sub

End Module
