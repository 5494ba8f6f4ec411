' Turns saved review pages, article pages and plain full-text files into tab-separated rows for
' later analysis. Each page parser works on one HTML string. It finds fixed markup markers with
' IndexOf and reads the text between marker pairs, often bounded by the start of the next item so
' that fields never spill into a neighbour. The folder-level routines open one StreamWriter, write
' a header, pass the writer to a per-file routine for each file and then close it, so the per-file
' rows must follow the header's column order. The full-text path counts words, characters and the
' highest numbered table and figure. A separate pair of routines joins those feature rows onto
' other tab-separated files by lowercased DOI.
Option Strict Off
Option Explicit On

Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices.Marshal
Imports System.IO
Imports VB = Microsoft.VisualBasic

Partial Module PageScraping
    ''' <summary>
    ''' Writes one row per reviewer for each review round listed on the page: file, page URL, title,
    ''' round label, reviewer name, identifier text, location and contribution text. Each round runs
    ''' from its marker to the next round marker or, for the last round, to the list-end marker, and
    ''' reviewer blocks are sought only inside that span. Nothing is written when the contribute
    ''' header or every round marker is missing.
    ''' </summary>
    Private Sub PublonsReviewsListFromHtml(ByRef sFile As String,
                                               ByRef sHTML As String,
                                               ByRef swOutReviewList As StreamWriter)

        Dim iAtStart As Integer
        Dim sRoundNumber As String
        Dim sReviewerName As String
        Dim sReviewerLocation As String
        Dim sReviewerOrcid As String
        Dim iAt As Integer
        Dim sDoi As String
        Dim sTitle As String

        Dim iListStart As Integer
        Dim iListEnd As Integer

        Dim iNextReview As Integer

        Dim iReviewerBlockStart As Integer
        Dim iReviewerBlockEnd As Integer
        Dim iReviewerNameEnd As Integer
        Dim sReviewContribution As String

        ' Page URL and title come from the whole page and repeat on every row.
        sDoi = s_TextInMiddle(sHTML, "<meta property=""og:url"" content=""", """")
        sTitle = s_TextInMiddle(sHTML, "<h1>", "</h1>")

        iListStart = sHTML.IndexOf("<header><div><span>Contribute</span>")
        If iListStart < 0 Then
            Exit Sub
        End If

        ' This run of closing markup marks where the last round ends, and it is searched only
        ' after the list start.
        iListEnd = sHTML.IndexOf("</div></div></div></div></div></div></section></div></div></li></ul></div>", iListStart)

        iNextReview = sHTML.IndexOf("<li><div id=""review-round-", iListStart)
        If Not iNextReview >= 0 Then Exit Sub

        ' iAtStart starts at 0, so the first pass always runs; the loop stops once a round has
        ' been bounded by the list end rather than by a following round.
        While iNextReview > 0 AndAlso Not iAtStart = iListEnd
            ' Searching from 24 characters past the current marker skips that marker itself, so
            ' the next occurrence found is the following round.
            iAtStart = sHTML.IndexOf("<li><div id=""review-round-", iNextReview + 24)
            If iAtStart < 0 Then iAtStart = iListEnd

            ' The first span inside the round holds its label, such as the round number.
            sRoundNumber = s_TextInMiddle(sHTML, "<span>", "</span>", iNextReview, iAtStart).Trim

            iReviewerBlockStart = sHTML.IndexOf("<div><span><h5>", iNextReview)
            ' Each reviewer block starts at an h5 heading marker and ends at the next such marker
            ' or at the round end, whichever comes first; moving the start to that end on each
            ' pass ends the loop at the round boundary.
            While iReviewerBlockStart >= 0 AndAlso iReviewerBlockStart < iAtStart
                ' Adding 14 steps past the current marker's start, so the same marker is not found
                ' again.
                iReviewerBlockEnd = sHTML.IndexOf("<div><span><h5>", iReviewerBlockStart + 14)
                If iReviewerBlockEnd < 0 OrElse iReviewerBlockEnd > iAtStart Then iReviewerBlockEnd = iAtStart

                sReviewerName = s_TextInMiddle(sHTML, "<h5>", "</h5>", iReviewerBlockStart, iReviewerBlockEnd).Trim
                sReviewerLocation = s_TextInMiddle(sHTML, "</h5></span><span>", "</span></div></header>", iReviewerBlockStart, iReviewerBlockEnd).Trim
                ' Three markup layouts are tried in turn, and a later pattern is used only when
                ' the earlier one gave empty text.
                sReviewerOrcid = s_TextInMiddle(sHTML, "<div class=""col-lg-6""><h5>", "</a></div></section></div></div>", iReviewerBlockStart, iReviewerBlockEnd).Trim
                If sReviewerOrcid = "" Then
                    sReviewerOrcid = s_TextInMiddle(sHTML, "</a></div></section><section class=""right""><div><a ", "</a></div></section></div></div>", iReviewerBlockStart, iReviewerBlockEnd).Trim
                End If
                If sReviewerOrcid = "" Then
                    sReviewerOrcid = s_TextInMiddle(sHTML, "<h5>Reviewed by</h5>", "</a></div></section></div></div>", iReviewerBlockStart, iReviewerBlockEnd).Trim
                End If
                'Strip out tags
                iReviewerNameEnd = sReviewerOrcid.LastIndexOf(">")
                ' Keeping only what follows the last '>' drops any tag or anchor markup; for
                ' example, href="x">abc becomes abc.
                If Not iReviewerNameEnd < 0 Then sReviewerOrcid = sReviewerOrcid.Substring(iReviewerNameEnd + 1).Trim
                If Not sReviewerOrcid = "" Then
                    ReplaceEscapedCharactersInTextFairlyComplete(sReviewerOrcid)
                End If


                ' The contribution is the paragraph after the next review-block marker, read only
                ' up to the block end; without the marker the column stays empty.
                iAt = sHTML.IndexOf("review-block", iReviewerBlockStart)
                If iAt > 0 Then
                    sReviewContribution = s_TextInMiddle(sHTML, "<p>", "<div", iAt, iReviewerBlockEnd).Trim
                    CleanAndStandardiseWhitespaceEnhanced(sReviewContribution)
                Else
                    sReviewContribution = ""
                End If

                ' Columns are tab-separated, so a tab left inside any field would shift every
                ' later column.
                swOutReviewList.WriteLine(sFile & vbTab & sDoi & vbTab & sTitle & vbTab & sRoundNumber & vbTab & sReviewerName & vbTab & sReviewerOrcid & vbTab & sReviewerLocation & vbTab & sReviewContribution)
                iReviewerBlockStart = iReviewerBlockEnd
            End While
            iNextReview = iAtStart
        End While

    End Sub
    ''' <summary>
    ''' Writes exactly one row per article page: page URL, title, DOI without the resolver prefix, a
    ''' fixed journal label, creator text, recommendation label and four review columns. Up to four
    ''' review bodies are kept in slots 0 to 3, and further bodies are ignored. Unused slots are
    ''' written as empty text, since concatenating Nothing gives an empty string.
    ''' </summary>
    Private Sub PeerJReviewsExtractFromHtml(ByRef sFile As String,
                                        ByRef sHTML As String,
                                        ByRef swOut As StreamWriter)

        Dim sDoi As String
        Dim sArticleTitle As String
        Dim sArticleDoi As String
        Dim sReviewerJob As String
        Dim sStatus As String
        Dim iTextStart As Integer
        Dim iReviewStart As Integer
        Dim sReview() As String
        Dim iRevNumber As Integer

        sDoi = s_TextInMiddle(sHTML, "<a itemprop=""url"" href=""", """")
        sArticleTitle = s_TextInMiddle(sHTML, "<meta itemprop=""name"" content=""", """")
        sArticleDoi = s_TextInMiddle(sHTML, "<meta itemprop=""sameAs"" content=""https://doi.org/", """")
        sReviewerJob = s_TextInMiddle(sHTML, "<meta itemprop=""creator author"" content=""", """")

        ' Adding 12 moves past the start of the version heading; if the heading is absent, IndexOf
        ' gives -1 and the searches start at position 11 instead.
        iTextStart = sHTML.IndexOf("<h2 class=""publication-review-history-heading"">Version 0.1") + 12
        iReviewStart = sHTML.IndexOf("<span class=""label article-recommendation", iTextStart)
        If iReviewStart > 0 Then
            ' Skipping 39 characters lands inside the label span's class text, so the next '>'…'<'
            ' pair yields the label's visible text.
            sStatus = s_TextInMiddle(sHTML, ">", "<", iReviewStart + 39)
        Else
            sStatus = ""
        End If

        ReDim sReview(3)
        ' iRevNumber starts at -1 so that the first review body lands in slot 0, replacing the
        ' not-published notice when both exist; the loop stops once slot 3 is filled.
        iRevNumber = -1
        If Not sHTML.IndexOf("The author has chosen not to publish the full peer review history of this article.") <= 0 Then
            sReview(0) = "The author has chosen not to publish the full peer review history of this article."
        End If

        iReviewStart = sHTML.IndexOf("<div itemprop=""reviewBody"">", iTextStart)
        While iReviewStart > 0 AndAlso iRevNumber < 3
            iRevNumber = iRevNumber + 1
            sReview(iRevNumber) = s_TextInMiddle(sHTML, "<div itemprop=""reviewBody"">", "</div>", iReviewStart)
            ' Headings become '|Heading: ' before tags are stripped, so section names survive as
            ' inline separators; for example, <h4>Basic reporting</h4> becomes |Basic reporting: .
            sReview(iRevNumber) = sReview(iRevNumber).Replace("</h4>", ": ")
            sReview(iRevNumber) = sReview(iRevNumber).Replace("<h4>", "|")
            StripOutTagsFromHTMLLongText(sReview(iRevNumber))
            CleanAndStandardiseWhitespace(sReview(iRevNumber))
            sReview(iRevNumber) = sReview(iRevNumber).Replace("&nbsp;", " ")
            sReview(iRevNumber) = s_RemoveDuplicateWhitespace(sReview(iRevNumber)).Trim
            ReplaceEscapedCharactersInWordOrTextFairlyCompleteDoubleToSingleQuotes(sReview(iRevNumber))

            ' Adding 32 moves past the current reviewBody marker so that the next body is found.
            iReviewStart = sHTML.IndexOf("<div itemprop=""reviewBody"">", iReviewStart + 32)
        End While

        swOut.WriteLine(sFile & vbTab & sDoi & vbTab & sArticleTitle & vbTab & sArticleDoi & vbTab & "PeerJ" & vbTab & sReviewerJob & vbTab & sStatus & vbTab & sReview(0) & vbTab & sReview(1) & vbTab & sReview(2) & vbTab & sReview(3))
    End Sub
    ''' <summary>
    ''' Writes one row per article page with metadata, the abstract, and decision-letter text split
    ''' into three columns. Decision-letter paragraphs are read in order, and standard opening
    ''' paragraphs are skipped. The remaining paragraphs are sorted by what they contain, with a
    ''' counter tracking how many paragraphs have been filed.
    ''' </summary>
    Private Sub ElifeReviewsExtractFromHtml(ByRef sFilename As String,
                                            ByRef sHTML As String,
                                            ByRef swOut As StreamWriter)

        Dim sCurrentVersionDoi As String
        Dim sTitle As String
        Dim sArticleDoi As String
        Dim sPublishYear As String
        Dim sCorrespondingAuthor As String
        Dim iTextStart As Integer
        Dim sAbstract As String
        Dim sReviewType As String
        Dim sReviewDomain As String
        Dim sRejectedPreviousVersionText As String
        Dim sEssentialRevisionText As String
        Dim sSummaryText As String
        Dim sVersionTextStart As String
        Dim iNewReviewStart As Integer = 0

        sCurrentVersionDoi = s_TextInMiddle(sHTML, "<meta property=""og:url"" content=""", """")
        sTitle = s_TextInMiddle(sHTML, "<meta property=""og:title"" content=""", """")
        ' The DOI is lowercased; the year is the first datetime attribute's text up to its first
        ' hyphen, so 2019-05-01 gives 2019.
        sArticleDoi = s_TextInMiddle(sHTML, "content=""doi:", """").ToLower
        sPublishYear = s_TextInMiddle(sHTML, "<time datetime=""", "-")
        sCorrespondingAuthor = s_TextInMiddle(sHTML, " class=""author_link"">", "</a>")
        ' Adding 12 skips into the abstract heading so that the first paragraph after it is taken;
        ' with no heading the search starts at position 11.
        iTextStart = sHTML.IndexOf("<h2 class=""article-section__header_text"">Abstract</h2>") + 12
        sAbstract = s_TextInMiddle(sHTML, "<p class=""paragraph"">", "</p>", iTextStart)
        sReviewType = s_TextInMiddle(sHTML, "'articleType': '", "'")
        sReviewDomain = s_TextInMiddle(sHTML, "'articleSubjects': '", "'")
        sRejectedPreviousVersionText = ""
        sEssentialRevisionText = ""
        sSummaryText = ""
        ' Without a decision letter heading, all three letter columns stay empty.
        iTextStart = sHTML.IndexOf(">Decision letter</h2>")

        If iTextStart > 0 Then
            iTextStart = sHTML.IndexOf("<p class=""paragraph"">", iTextStart + 20)
            While iTextStart > 0
                sVersionTextStart = s_TextInMiddle(sHTML, "<p class=""paragraph"">", "</p>", iTextStart)
                ' Paragraphs containing any of these opening phrases are standard letter text and
                ' go into no column.
                If Not sVersionTextStart.IndexOf("Thank you for submitting your") >= 0 AndAlso
               Not sVersionTextStart.IndexOf("Thank you for sending your") >= 0 AndAlso
               Not sVersionTextStart.IndexOf("The reviewers have discussed the reviews") >= 0 AndAlso
               Not sVersionTextStart.IndexOf("This manuscript by ") >= 0 AndAlso
               Not sVersionTextStart.IndexOf("In the interests of transparency, eLife") >= 0 AndAlso
               Not sVersionTextStart.IndexOf("The reviewers have discussed the reviews, eLife") >= 0 Then
                    ' Each new essential-revisions paragraph starts a fresh block; an earlier
                    ' block, if present, is moved onto the previous-version column behind a '|'
                    ' separator.
                    If Not sVersionTextStart.IndexOf("Essential revisions:") < 0 Then
                        If Not sEssentialRevisionText = "" Then
                            sRejectedPreviousVersionText = sRejectedPreviousVersionText & "|" & sEssentialRevisionText
                        End If
                        sEssentialRevisionText = sVersionTextStart
                        iNewReviewStart = iNewReviewStart + 1
                    ElseIf Not sVersionTextStart.IndexOf("Summary:") < 0 Then
                        'Do nothing
                    ElseIf Not sVersionTextStart.IndexOf("[Editors’ note: this article was originally rejected ") < 0 OrElse
                    Not sVersionTextStart.IndexOf("[Editors’ note: a previous version of this study ") < 0 Then
                        ' Editors' notes about an earlier rejection or a previous version go to
                        ' the summary column, each preceded by '|'.
                        sSummaryText = sSummaryText & "|" & sVersionTextStart
                    Else
                        ' Only the first filed paragraph, while the counter is still 0, goes to
                        ' the previous-version column; later ones extend the essential-revisions
                        ' text. For example, paragraphs A, then 'Essential revisions: B', then C
                        ' give previous-version text A and essential text 'Essential revisions:
                        ' B|C'.
                        If iNewReviewStart = 0 Then
                            sRejectedPreviousVersionText = sVersionTextStart
                        Else
                            sEssentialRevisionText = sEssentialRevisionText & "|" & sVersionTextStart
                        End If
                        iNewReviewStart = iNewReviewStart + 1
                    End If
                End If
                ' Adding 22 moves past the current paragraph marker.
                iTextStart = sHTML.IndexOf("<p class=""paragraph"">", iTextStart + 22)
            End While
        End If

        ' Each free-text field gets the same cleanup: whitespace is standardised,
        ' non-breaking-space entities become spaces, runs of whitespace are collapsed and the ends
        ' are trimmed.
        CleanAndStandardiseWhitespace(sCorrespondingAuthor)
        sCorrespondingAuthor = sCorrespondingAuthor.Replace("&nbsp;", " ")
        sCorrespondingAuthor = s_RemoveDuplicateWhitespace(sCorrespondingAuthor).Trim
        CleanAndStandardiseWhitespace(sAbstract)
        sAbstract = sAbstract.Replace("&nbsp;", " ")
        sAbstract = s_RemoveDuplicateWhitespace(sAbstract).Trim

        CleanAndStandardiseWhitespace(sRejectedPreviousVersionText)
        sRejectedPreviousVersionText = sRejectedPreviousVersionText.Replace("&nbsp;", " ")
        sRejectedPreviousVersionText = s_RemoveDuplicateWhitespace(sRejectedPreviousVersionText).Trim
        CleanAndStandardiseWhitespace(sEssentialRevisionText)
        sEssentialRevisionText = sEssentialRevisionText.Replace("&nbsp;", " ")
        sEssentialRevisionText = s_RemoveDuplicateWhitespace(sEssentialRevisionText).Trim

        swOut.WriteLine(sFilename & vbTab & sCurrentVersionDoi & vbTab & sTitle & vbTab & sArticleDoi & vbTab & sPublishYear & vbTab & "eLife" & vbTab & sReviewDomain & vbTab & sReviewType & vbTab & sCorrespondingAuthor & vbTab & sAbstract & vbTab & sRejectedPreviousVersionText & vbTab & sEssentialRevisionText & vbTab & sSummaryText)
    End Sub
    ''' <summary>
    ''' Writes one row per paper page: page URL, title, lowercased DOI, volume text, year, author
    ''' list and abstract.
    ''' </summary>
    Private Sub PublonsReviewsExtractFromHtml(ByRef sHTML As String,
                                        ByRef swOut As StreamWriter)

        Dim iNumberLength As Integer
        Dim sDoi As String
        Dim sTitle As String
        Dim sArticleDoi As String
        Dim sVol As String
        Dim sYear As String
        Dim iTextStart As Integer
        Dim sText As String
        Dim sAuthorsAndAddresses As String
        Dim sAbstract As String

        sDoi = s_TextInMiddle(sHTML, "<meta property=""og:url"" content=""", """")
        sTitle = s_TextInMiddle(sHTML, "<h1>", "</h1>")
        iTextStart = sHTML.IndexOf("<h5>Identifiers</h5>") + 12
        sArticleDoi = s_TextInMiddle(sHTML, "https://doi.org/", """").ToLower

        ' The first span after the publication-history link holds the volume and year text; adding
        ' 12 skips into the link text before the search.
        iTextStart = sHTML.IndexOf("Publication History</a>") + 12
        sText = s_TextInMiddle(sHTML, "<span>", "</span>", iTextStart).Trim
        ' The year is the link text found inside that span.
        sYear = s_TextInMiddle(sText, "/"">", "</a>")
        ' A span that starts with a tag has that tag removed, so the volume is read from the
        ' visible text.
        If Not sText = "" AndAlso sText.Substring(0, 1) = "<" Then
            iNumberLength = sText.IndexOf(">")
            If Not iNumberLength < 0 Then sText = sText.Substring(iNumberLength + 1)
        End If
        sVol = ""
        ' The volume is the first eight characters, cut at any '<' and with ' in' removed; '12 in
        ' <a' becomes '12 in ' and then '12 '. Text of eight characters or fewer yields an empty
        ' volume.
        If sText.Length > 8 Then sVol = sText.Substring(0, 8).Trim()
        iNumberLength = sVol.IndexOf("<")
        If iNumberLength > 0 Then sVol = sVol.Substring(0, iNumberLength)
        If Not sVol.IndexOf(" in") < 0 Then sVol = sVol.Replace(" in", "")

        sAbstract = s_TextInMiddle(sHTML, "<h5>Abstract</h5><article class=""abstract""><p>", "</p></article>")
        sAuthorsAndAddresses = s_TextInMiddle(sHTML, "<h5>Authors</h5><p class=""italicised publication-detail-authors-list"">", "</p>")
        ' Only the author list gets whitespace cleanup; the abstract is written as found.
        CleanAndStandardiseWhitespace(sAuthorsAndAddresses)
        sAuthorsAndAddresses = sAuthorsAndAddresses.Replace("&nbsp;", " ")
        sAuthorsAndAddresses = s_RemoveDuplicateWhitespace(sAuthorsAndAddresses).Trim

        swOut.WriteLine(sDoi & vbTab & sTitle & vbTab & sArticleDoi & vbTab & sVol & vbTab & sYear & vbTab & sAuthorsAndAddresses & vbTab & sAbstract)
    End Sub
    ''' <summary>
    ''' Writes a header and then every review from every file in the folder, reporting progress
    ''' after each file. No output file is created when the folder is empty. The header order must
    ''' match the field order written by the per-page routine.
    ''' </summary>
    Public Sub GlassdoorReviewsExtract(ByRef sSourceFolder As String,
                                       ByRef sResultsFile As String,
                                       ByRef frmSearch As Search)

        ' Every file is read, whatever its extension.
        Dim sFiles() As String = Directory.GetFiles(sSourceFolder)
        Dim swOut As StreamWriter
        Dim iFile As Integer

        If UBound(sFiles) < 0 Then Exit Sub

        swOut = New StreamWriter(sResultsFile)
        swOut.WriteLine("Date" & vbTab &
                            "Job" & vbTab &
                            "AuthorLocation" & vbTab &
                            "Stars" & vbTab &
                            "Status" & vbTab &
                            "Title" & vbTab &
                            "Recommend" & vbTab &
                            "CeoApproval" & vbTab &
                            "BusinessOutlook" & vbTab &
                            "Pros" & vbTab &
                            "Cons")

        For iFile = 0 To UBound(sFiles)
            GlassdoorReviewsExtractFromPage(sFiles(iFile), swOut)
            LookBusyAgain("Extracting glassdoor reviews", frmSearch, iFile + 1, UBound(sFiles) + 1)
        Next
        swOut.Close()
    End Sub
    ''' <summary>
    ''' Splits a saved review page into reviews at each star-rating marker and writes one row per
    ''' review. Each review's fields are read only between its own marker and the next one, or the
    ''' end of the text for the last review. As a result, a missing field gives empty text rather
    ''' than a neighbour's value.
    ''' </summary>
    Private Sub GlassdoorReviewsExtractFromPage(ByRef sGlassdoorFile As String,
                                                   ByRef swOut As StreamWriter)

        'Written 25.10.2021

        Const sSTARS_START As String = "<span class=""ratingNumber mr-xsm"">"
        ' This span holds the reviewer's status text, which is read up to its closing span.
        Const sSTAR_TITLE_END As String = "<span class=""pt-xsm pt-md-0 css-1qxtz39 eg4psks0"">"
        Dim sTitle As String
        Dim sPost As String
        Dim sAuthorLocation As String
        Dim iStart As Integer
        Dim iNext As Integer
        Dim sStars As String
        Dim sStatus As String
        Dim sProsText As String
        Dim sConsText As String
        Dim sGlassdoorText As String
        Dim sReviewTitle As String
        Dim sMetaInfo As String
        Dim sRecommend As String
        Dim sCeoApproval As String
        Dim sBusinessOutlook As String

        sGlassdoorText = s_ReadFile(sGlassdoorFile)

        iStart = sGlassdoorText.IndexOf(sSTARS_START)
        If iStart < 0 Then Exit Sub
        ' When no marker follows, setting iStart to the last index both bounds the final review
        ' and ends the loop.
        While iStart < sGlassdoorText.Length - 1
            iNext = iStart
            iStart = sGlassdoorText.IndexOf(sSTARS_START, iNext + Len(sSTARS_START))
            If iStart < 0 Then iStart = sGlassdoorText.Length - 1
            ' Both fields come from the author title span: one is the text before ' - ', and the
            ' other is the text after it up to the span end.
            sTitle = s_TextInMiddleAfterQualifyingText(sGlassdoorText, "authorJobTitle ", """>", " - ", iNext, iStart)
            sPost = s_TextInMiddleAfterQualifyingText(sGlassdoorText, "authorJobTitle ", " - ", "</span>", iNext, iStart)
            sAuthorLocation = s_TextInMiddle(sGlassdoorText, "<span class=""authorLocation"">", "</span>", iNext, iStart)
            sStars = s_TextInMiddle(sGlassdoorText, sSTARS_START, "</span>", iNext, iStart)
            sStatus = s_TextInMiddle(sGlassdoorText, sSTAR_TITLE_END, "</span>", iNext, iStart)
            sReviewTitle = s_TextInMiddleAfterQualifyingText(sGlassdoorText, "<a class=""reviewLink"" href=""/Reviews/", """>", "</a>", iNext, iStart)

            ' Each of the three ratings is U unless its icon block has a filled path (T) or an
            ' empty circle (F); the circle test runs second, so F wins when both appear.
            sRecommend = "U"
            sMetaInfo = s_TextInMiddleStartingWithEndText(sGlassdoorText, "<div class=""d-flex align-items-center mr-std"">", "newGrey"">Recommend</span></div>", iNext, iStart)
            If Not sMetaInfo.IndexOf("<path fill=""currentColor""") < 0 Then sRecommend = "T"
            If Not sMetaInfo.IndexOf("<circle fill=""none"" stroke=""currentColor""") < 0 Then sRecommend = "F"

            sCeoApproval = "U"
            sMetaInfo = s_TextInMiddleStartingWithEndText(sGlassdoorText, "<div class=""d-flex align-items-center mr-std"">", "newGrey"">CEO Approval</span></div>", iNext, iStart)
            If Not sMetaInfo.IndexOf("<path fill=""currentColor""") < 0 Then sCeoApproval = "T"
            If Not sMetaInfo.IndexOf("<circle fill=""none"" stroke=""currentColor""") < 0 Then sCeoApproval = "F"

            sBusinessOutlook = "U"
            sMetaInfo = s_TextInMiddleStartingWithEndText(sGlassdoorText, "<div class=""d-flex align-items-center mr-std"">", "newGrey"">Business Outlook</span></div>", iNext, iStart)
            If Not sMetaInfo.IndexOf("<path fill=""currentColor""") < 0 Then sBusinessOutlook = "T"
            If Not sMetaInfo.IndexOf("<circle fill=""none"" stroke=""currentColor""") < 0 Then sBusinessOutlook = "F"

            ' Line breaks inside pros and cons become ';' before cleanup, so answers spanning
            ' several lines stay in one column.
            sProsText = s_CleanTextFromTabCrLf(s_TextInMiddle(sGlassdoorText, "<span data-test=""pros"">", "</span>", iNext, iStart).Replace(vbCrLf, ";"))
            sConsText = s_CleanTextFromTabCrLf(s_TextInMiddle(sGlassdoorText, "<span data-test=""cons"">", "</span>", iNext, iStart).Replace(vbCrLf, ";"))
            swOut.WriteLine(sTitle & vbTab & sPost & vbTab & sAuthorLocation & vbTab & sStars & vbTab & sStatus & vbTab & sReviewTitle & vbTab & sRecommend & vbTab & sCeoApproval &
                            vbTab & sBusinessOutlook & vbTab & sProsText & vbTab & sConsText)
        End While
    End Sub
    ''' <summary>
    ''' Creates the feature file, writes its header and walks the folder, optionally with its
    ''' subfolders, through one shared writer that is closed only after the whole walk.
    ''' </summary>
    Public Sub FullTextProcessingForAiFeatures(ByRef sSourceFolder As String,
                                        ByVal bIncludeSubfolder As Boolean,
                                        ByRef sSaveFile As String,
                                        ByRef frmSearch As Search)

        Dim swOut As StreamWriter = New StreamWriter(sSaveFile)
        swOut.WriteLine("Core_Id or root Filename" & vbTab & "Words" & vbTab & "Chars" & vbTab & "References" & vbTab & "Tables" & vbTab &
                            "Figures" & vbTab & "Appendix" & vbTab & "Supplementary materials" & vbTab & "Data sharing")

        FullTextProcessingForAiFeaturesFolder(sSourceFolder, bIncludeSubfolder, swOut, frmSearch)
        swOut.Close()
    End Sub
    ''' <summary>
    ''' Processes every .txt file directly in the folder, then, if asked, recurses into each
    ''' subfolder with the same writer, so rows from all levels land in one file. Progress counts
    ''' restart for each folder.
    ''' </summary>
    Private Sub FullTextProcessingForAiFeaturesFolder(ByRef sSourceFolder As String,
                                        ByVal bIncludeSubfolder As Boolean,
                                        ByRef swOut As StreamWriter,
                                        ByRef frmSearch As Search)
        'Written 18.6.2024
        Dim sFiles() As String = Directory.GetFiles(sSourceFolder, "*.txt")
        Dim sFolders() As String
        Dim iFile As Integer

        For iFile = 0 To UBound(sFiles)
            FullTextProcessingForAiFeaturesFile(sFiles(iFile), swOut)
            LookBusyAgain(sFiles(iFile), frmSearch, iFile + 1, UBound(sFiles) + 1)
        Next

        If Not bIncludeSubfolder Then Exit Sub

        sFolders = Directory.GetDirectories(sSourceFolder)
        For iFile = 0 To UBound(sFolders)
            FullTextProcessingForAiFeaturesFolder(sFolders(iFile), bIncludeSubfolder, swOut, frmSearch)
        Next
    End Sub
    ''' <summary>
    ''' Writes one feature row per text file, keyed by the file name without its extension. Matching
    ''' uses the lowercased text, so 'Table 3' and 'table 3' count alike.
    ''' </summary>
    Public Sub FullTextProcessingForAiFeaturesFile(ByRef sSourceFile As String,
                                      ByRef swOut As StreamWriter)
        'Written 18.6.2024
        Dim sFullText As String
        Dim sFullTextLc As String
        Dim iChars As Integer
        Dim iReferences As Integer
        Dim iWords As Integer
        Dim iTableWordCount As Integer
        ' These are the search words for tables; like the figure words below, each counts only
        ' where it stands apart, with whitespace after it.
        Dim sStrings() As String = "table|tab.".Split("|")
        Dim iFigureWordCount As Integer
        Dim sFigStrings() As String = "figure|fig|fig.".Split("|")
        Dim iAppendix As Integer
        Dim iSupplementaryMaterials As Integer
        Dim iDataSharing As Integer

        sFullText = s_ReadFile(sSourceFile)
        sFullTextLc = sFullText.ToLower
        ' These hold the highest table and figure numbers found in an unbroken run from 1, not the
        ' number of mentions.
        iTableWordCount = i_NamedEntityFindLargest(sFullTextLc, sStrings, True)
        iFigureWordCount = i_NamedEntityFindLargest(sFullTextLc, sFigStrings, True)
        ' Each flag becomes 1 when one of its phrases is found and otherwise stays 0; because the
        ' test is > 0, a phrase at the very start of the text does not count.
        If sFullTextLc.IndexOf("appendix") > 0 Then
            iAppendix = 1
        End If
        If sFullTextLc.IndexOf("supplementary file") > 0 Then
            iSupplementaryMaterials = 1
        End If
        If sFullTextLc.IndexOf("supplementary material") > 0 Then
            iSupplementaryMaterials = 1
        End If
        If sFullTextLc.IndexOf("data sharing") > 0 Then
            iDataSharing = 1
        End If
        If sFullTextLc.IndexOf("data availability") > 0 Then
            iDataSharing = 1
        End If
        iChars = sFullTextLc.Length
        iReferences = 0
        iWords = i_WordsInTextLarge(sFullTextLc)
        swOut.WriteLine(s_FileNameOfFileWithoutExtension(sSourceFile) & vbTab & iWords & vbTab & iChars & vbTab & iReferences & vbTab & iTableWordCount & vbTab & iFigureWordCount & vbTab & iAppendix & vbTab & iSupplementaryMaterials & vbTab & iDataSharing)
    End Sub
    ''' <summary>
    ''' Returns the highest number N such that the numbers after the given words form an unbroken
    ''' sequence from 1 to N, or 0 when there is no such run. An occurrence counts only if it is at
    ''' the text start or after whitespace or a bracket, and is followed by whitespace. For each
    ''' counted occurrence, the first integer after it is collected, up to 500 values.
    ''' </summary>
    Public Function i_NamedEntityFindLargest(ByRef sTextLc As String, ByRef sNames() As String, ByVal bMustHaveWhitespaceBeforeAndAfter As Boolean) As Integer
        'Based closely on named entity analysis in modBiobert created 13.12.2023
        Const iMAX_POSSIBLE_VALUES As Integer = 500
        Static bFirstRun As Boolean = True
        Dim iPosition As Integer
        Dim iNameCtr As Integer
        Dim bValid As Boolean
        Dim iNumberOfValues As Integer
        Dim iValuesFound(iMAX_POSSIBLE_VALUES) As Integer
        Dim iValueCtr As Integer
        Dim iCompare As Integer

        For iNameCtr = 0 To UBound(sNames)
            iPosition = sTextLc.IndexOf(sNames(iNameCtr))
            ' Each match's neighbours are checked before iPosition moves past the word, and the
            ' next search starts from there.
            While Not iPosition < 0
                bValid = True
                If iPosition > 0 Then
                    Select Case sTextLc.Substring(iPosition - 1, 1)
                        Case " ", vbLf, vbCr, vbCrLf, vbTab, "(", ")"
                        Case Else
                            bValid = False
                    End Select
                End If
                iPosition = iPosition + sNames(iNameCtr).Length
                ' A word whose end falls within the last two characters of the text is rejected.
                If iPosition < sTextLc.Length - 2 Then
                    Select Case sTextLc.Substring(iPosition, 1)
                        Case " ", vbLf, vbCr, vbCrLf, vbTab
                        Case Else
                            bValid = False
                    End Select
                Else
                    bValid = False
                End If
                If bValid Then
                    ' Once 500 values are held, no more are collected for this or any later word.
                    If iNumberOfValues = iMAX_POSSIBLE_VALUES Then
                        Exit While
                    End If
                    iNumberOfValues = iNumberOfValues + 1
                    ' Slots start at 1; slot 0 stays 0, and it is what the run check returns when
                    ' the smallest value is above 1.
                    iValuesFound(iNumberOfValues) = i_FirstIntegerInTextElse0(sTextLc, iPosition)
                End If
                iPosition = sTextLc.IndexOf(sNames(iNameCtr), iPosition)
            End While
        Next
        If iNumberOfValues < 1 Then
            Return 0
        End If
        ' With a single value, the result is 1 only when that value is 1.
        If iNumberOfValues = 1 Then
            If iValuesFound(iNumberOfValues) = 1 Then
                Return 1
            Else
                Return 0
            End If
        End If
        ' After sorting, iCompare tracks the end of the run: a repeat of it is skipped, the next
        ' integer extends the run, and any gap returns the value before the gap. Values of 0 are
        ' skipped too. For example, 1, 1, 2, 3, 5 gives 3, and 2, 3 gives 0.
        QuickSortIntegers(iValuesFound, 1, iNumberOfValues)
        iCompare = 0
        For iValueCtr = 1 To iNumberOfValues
            If iValuesFound(iValueCtr) = iCompare Then
                GoTo NextValue
            End If
            If iValuesFound(iValueCtr) = iCompare + 1 Then
                iCompare = iCompare + 1
                GoTo NextValue
            End If
            Return iValuesFound(iValueCtr - 1)
NextValue:
        Next
        ' Reaching the end means the whole sorted list formed the run, so its largest value is
        ' returned.
        Return iValuesFound(iNumberOfValues)
    End Function
    ''' <summary>
    ''' Appends chosen columns of a feature file to the rows of each matching file in another
    ''' folder, joined on lowercased DOI. The feature file is read once into arrays sized by its
    ''' line count. A lookup tree over its DOIs gives each line a slot whose sInfo entry holds the
    ''' tab-prefixed columns to add. Each target file is then rewritten under a 'Text2' name prefix,
    ''' and a summary of matches is shown.
    ''' </summary>
    Public Sub CoreMatchFilenumberWithDoi(ByRef sFullTextFeatureFile As String,
                                          ByVal iFullTextFeatureDoiCol As Integer,
                                          ByRef iColsToAdd() As Integer,
                                          ByRef sScopusFolder As String,
                                          ByRef frmSearch As Search)

        'Written 17.1.2025
        Dim iDataCount As Integer
        Dim sDoi() As String
        Dim sInfo() As String
        Dim iDoiLessPtr() As Integer
        Dim iDoiMorePtr() As Integer
        Dim iDoiCount As Integer
        Dim sInputstring As String
        Dim swIn As StreamReader
        Dim iNextPtr As Integer
        Dim sLastLine() As String
        Dim iCtr As Integer
        Dim sBufferString As String
        Dim sFiles() As String
        Dim sFolderOfScopusFile As String
        Dim sFilenameAndPath As String
        Dim iFile As Integer
        Dim iMatch As Integer
        Dim iNonMatch As Integer

        iDataCount = i_CountLinesInFile(sFullTextFeatureFile, False)
        ' The arrays get one slot per line of the feature file, which covers header slot 0 plus
        ' every possible DOI.
        ReDim sDoi(iDataCount)
        ReDim sInfo(iDataCount)
        ReDim iDoiLessPtr(iDataCount)
        ReDim iDoiMorePtr(iDataCount)

        swIn = New StreamReader(sFullTextFeatureFile)
        sInputstring = swIn.ReadLine()
        sLastLine = sInputstring.Split(vbTab)
        ' The header's selected columns go into slot 0, since iNextPtr is still 0 here, and are
        ' later appended to each target file's header. Every column listed in iColsToAdd must
        ' exist in the header and in each data line that has a DOI column.
        sInfo(0) = vbTab & sLastLine(iColsToAdd(0))
        For iCtr = 1 To UBound(iColsToAdd)
            sInfo(iNextPtr) = sInfo(iNextPtr) & vbTab & sLastLine(iColsToAdd(iCtr))
        Next iCtr
        sInputstring = swIn.ReadLine()
        While Not sInputstring Is Nothing
            sLastLine = sInputstring.Split(vbTab)
            ' Lines too short to have a DOI column are skipped.
            If Not UBound(sLastLine) < iFullTextFeatureDoiCol Then
                sBufferString = sLastLine(iFullTextFeatureDoiCol).Trim.ToLower
                ' The final argument is False here, while the lookup in the per-file routine
                ' passes True and treats a result above 0 as a match.
                iNextPtr = i_GetTriePositionForString(sBufferString, sDoi, iDoiLessPtr, iDoiMorePtr, iDoiCount, False)
                sInfo(iNextPtr) = vbTab & sLastLine(iColsToAdd(0))
                For iCtr = 1 To UBound(iColsToAdd)
                    sInfo(iNextPtr) = sInfo(iNextPtr) & vbTab & sLastLine(iColsToAdd(iCtr))
                Next iCtr
            End If
            sInputstring = swIn.ReadLine()
        End While
        swIn.Close()

        sFiles = Directory.GetFiles(sScopusFolder, sgScopusApiFilenamePattern)
        ' Output files go into the folder of the first matching file, each named 'Text2' plus its
        ' original name.
        sFolderOfScopusFile = s_FolderOfFile(sFiles(0))
        For iFile = 0 To sFiles.Length - 1
            sFilenameAndPath = sFolderOfScopusFile & "\Text2" & s_FileNameOfFile(sFiles(iFile))
            ' Match and non-match counts are passed by reference and accumulate across all files,
            ' which gives the overall rate in the message.
            CoreMatchFilenumberWithDoiInFile(sFiles(iFile), sDoi, sInfo, iDoiLessPtr, iDoiMorePtr, iDoiCount, sFilenameAndPath, iMatch, iNonMatch)
            LookBusyAgain(sFiles(iFile), frmSearch, iFile + 1, UBound(sFiles) + 1)
        Next iFile

        MsgBox(iMatch & " matches and " & iNonMatch & " nonmatches out of " & (iMatch + iNonMatch) & " which is " & Format(iMatch / (iMatch + iNonMatch), "0.0%"))

    End Sub
    ''' <summary>
    ''' Copies one file's header with the header columns appended, then each data row whose
    ''' lowercased DOI column is found in the lookup tree, with that DOI's columns appended. Rows
    ''' without a match are counted but not written, so the output holds only matched rows.
    ''' </summary>
    Private Sub CoreMatchFilenumberWithDoiInFile(ByRef sScopusFile As String,
                                                    ByRef sDoi() As String,
                                                    ByRef sInfo() As String,
                                                    ByRef iDoiLessPtr() As Integer,
                                                    ByRef iDoiMorePtr() As Integer,
                                                    ByRef iDoiCount As Integer,
                                                    ByRef sScopusTargetFile As String,
                                                    ByRef iMatch As Integer,
                                                    ByRef iNonMatch As Integer)

        'Written 17.1.2025
        Dim swIn As StreamReader
        Dim swOut As StreamWriter
        Dim sInputstring As String
        Dim sLastLine() As String
        Dim iNextPtr As Integer

        swIn = New StreamReader(sScopusFile)
        ' The target file is created anew, replacing any existing file of that name.
        swOut = New StreamWriter(sScopusTargetFile)
        sInputstring = swIn.ReadLine()
        swOut.WriteLine(sInputstring & sInfo(0))
        sInputstring = swIn.ReadLine()
        While Not sInputstring Is Nothing
            sLastLine = sInputstring.Split(vbTab)
            iNextPtr = i_GetTriePositionForString(sLastLine(igScopusApiDoiCol).ToLower, sDoi, iDoiLessPtr, iDoiMorePtr, iDoiCount, True)
            If iNextPtr > 0 Then
                swOut.WriteLine(sInputstring & sInfo(iNextPtr))
                iMatch = iMatch + 1
            Else
                iNonMatch = iNonMatch + 1
            End If
            sInputstring = swIn.ReadLine()
        End While
        swIn.Close()
        swOut.Close()
    End Sub

End Module
