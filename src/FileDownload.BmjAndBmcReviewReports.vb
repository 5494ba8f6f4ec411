' Fetches peer-review reports for a DOI from several publishers' sites and records each attempt in
' a tab-separated index. Most handlers first resolve the DOI through s_GetRedirectedURL. They then
' either derive the report URL from the landing URL or scrape a review page for links. Files are
' saved under names built from sSaveFile by s_FilenameNewEnding plus a source suffix. Each index
' row holds the saved path (empty when no file exists after the attempt), the DOI, a source label
' and the URL tried, written to the caller's open swIndexOut.
' b_PeerReviewReportDownloadFromBmjJournalsByDoi routes 10.1136 DOIs to their handler and sends
' the rest to Publons.
Imports System.IO

Partial Module FileDownload
    Public Function b_PeerReviewReportDownloadFromBmjJournalsByDoi(ByRef sDoi As String, ByVal bIgnorePublons As Boolean, ByRef sSaveFile As String, ByRef swIndexOut As StreamWriter, ByRef frmSearch As Search) As Boolean

        'Role-out of download of peer report

        Dim sLowerDoi As String = sDoi.ToLower

        ' Prefixes are tested on the lower-cased DOI, so input case does not matter.
        ' "10.1136/bmjmed-" and "10.1136/bmjopen-" match neither "bmj-" nor "bmj." right after the
        ' slash, so this first test cannot take them.
        If sLowerDoi.IndexOf("10.1136/bmj-") >= 0 Or sLowerDoi.IndexOf("10.1136/bmj.") >= 0 Then
            'bmj
            PeerReviewReportDownloadFromTheBmjByDoi(sDoi, sSaveFile, swIndexOut, frmSearch) : Return True
        ElseIf sLowerDoi.IndexOf("10.1136/bmjmed-") >= 0 Then
            'bmjmed
            PeerReviewReportDownloadFromBmjMedicineByDoi(sDoi, sSaveFile, swIndexOut, frmSearch) : Return True
        ElseIf sLowerDoi.IndexOf("10.1136/bmjopen-") >= 0 Then
            'bmjopen
            PeerReviewReportDownloadFromBmjOpenByDoi(sDoi, sSaveFile, swIndexOut, frmSearch) : Return True
        End If
        'Other 10.1136 journals go to publons

        'Publons
        If bIgnorePublons = False Then
            ' Reached by any DOI outside the three prefixes, including non-10.1136 ones, unless
            ' bIgnorePublons is set.
            PeerReviewReportDownloadFromPublonsByDoi(sDoi, sSaveFile, swIndexOut, frmSearch)
            Return True
        End If

        ' False means nothing was attempted and no index row was written. True means a handler
        ' ran, not that a file was saved.
        Return False

    End Function

    ''' <summary>
    ''' Resolves the DOI and finds the discussion-page link on the landing page. It then either
    ''' saves that page whole or downloads the referee-comment PDFs it links, numbering them 1, 2
    ''' and so on in the file suffix.
    ''' </summary>
    Public Sub PeerReviewReportDownloadFromCopernicusJournalsByDoi(ByRef sDoi As String, ByRef sSaveFile As String, ByRef swIndexOut As StreamWriter, ByRef frmSearch As Search)

        Dim sDoiUrl As String
        Dim sHTML As String
        Dim sLinkUrl As String = ""
        Dim iPos As Integer
        Dim iPdfCount As Integer
        Dim sSaveFileName As String
        Dim bFound As Boolean
        Dim sDiscussionHTML As String

        sDoiUrl = s_GetRedirectedURL("https://doi.org/" & s_CleanDoi(sDoi), 3, frmSearch)
        sHTML = s_DownloadTextURL2(sDoiUrl)

        iPos = sHTML.IndexOf("href=" & Chr(34))
        ' Only matches past position 0 count, and the loop stops at the first link containing
        ' "-discussion.html". If none is found, IndexOf ends at -1 and the check after the loop
        ' leaves the sub without writing any index row.
        Do While iPos > 0
            ' iPos + 4 is the '=' of href=", so the first quote found from there opens the
            ' attribute value.
            sLinkUrl = s_TextInMiddle(sHTML, Chr(34), Chr(34), iPos + 4)
            If sLinkUrl.IndexOf("-discussion.html") > 0 Then
                Exit Do
            End If
            ' Searching from iPos + 6 steps past the whole href=" token, so the same match is not
            ' found again.
            iPos = sHTML.IndexOf("href=" & Chr(34), iPos + 6)
        Loop
        If iPos <= 0 Then Exit Sub

        sDiscussionHTML = s_DownloadTextURL2(sLinkUrl)
        ' A page carrying this class holds the discussion inline, so it is saved as one .htm file
        ' and no PDFs are sought.
        If sDiscussionHTML.IndexOf("class=" & Chr(34) & "show-hide edt_discuss" & Chr(34)) > 0 Then
            sSaveFileName = s_FilenameNewEnding(sSaveFile, " Copernicus.htm")
            SaveTextToFile(sDiscussionHTML, sSaveFileName, False)
            If File.Exists(sSaveFileName) Then
                swIndexOut.WriteLine(sSaveFileName & Chr(9) & sDoi & Chr(9) & "Copernicus" & Chr(9) & sLinkUrl)
            Else
                swIndexOut.WriteLine("" & Chr(9) & sDoi & Chr(9) & "Copernicus" & Chr(9) & sLinkUrl)
            End If
        Else
            ' Otherwise the nearest href after each unnumbered RC marker is examined. Only links
            ' containing ".pdf" are downloaded, with 5 passed on as the request timeout in
            ' seconds.
            iPos = sDiscussionHTML.IndexOf("<strong>RC</strong>")
            If iPos > 0 Then iPos = sDiscussionHTML.IndexOf("<strong>RC</strong>")
            Do While iPos > 0
                sLinkUrl = s_TextInMiddle(sDiscussionHTML, "href=" & Chr(34), Chr(34), iPos + 4)
                If sLinkUrl.IndexOf(".pdf") > 0 Then
                    iPdfCount += 1
                    sSaveFileName = s_FilenameNewEnding(sSaveFile, " Copernicus " & iPdfCount & ".pdf")
                    DownloadBinaryOrTextURL(sLinkUrl, sSaveFileName, 5)
                    bFound = True
                    If File.Exists(sSaveFileName) Then
                        swIndexOut.WriteLine(sSaveFileName & Chr(9) & sDoi & Chr(9) & "Copernicus" & Chr(9) & sLinkUrl)
                    Else
                        swIndexOut.WriteLine("" & Chr(9) & sDoi & Chr(9) & "Copernicus" & Chr(9) & sLinkUrl)
                    End If
                End If
                iPos = sDiscussionHTML.IndexOf("<strong>RC</strong>", iPos + 6)
            Loop
            ' Unnumbered RC markers take precedence; the numbered scan runs only when they yielded
            ' no PDF.
            If iPdfCount > 0 Then Exit Sub

            ' Numbered markers are followed in sequence. After RC1 yields a PDF the count is 1, so
            ' the next search is for RC2, then RC3, ending at the first number missing from the
            ' page. If RC1's link is not a PDF, the count stays 0 and the search repeats for RC1
            ' further on.
            iPos = sDiscussionHTML.IndexOf("<strong>RC1</strong>")
            Do While iPos > 0
                sLinkUrl = s_TextInMiddle(sDiscussionHTML, "href=" & Chr(34), Chr(34), iPos + 4)
                If sLinkUrl.IndexOf(".pdf") > 0 Then
                    iPdfCount += 1
                    sSaveFileName = s_FilenameNewEnding(sSaveFile, " Copernicus " & iPdfCount & ".pdf")
                    DownloadBinaryOrTextURL(sLinkUrl, sSaveFileName, 5)
                    bFound = True
                    If File.Exists(sSaveFileName) Then
                        swIndexOut.WriteLine(sSaveFileName & Chr(9) & sDoi & Chr(9) & "Copernicus" & Chr(9) & sLinkUrl)
                    Else
                        swIndexOut.WriteLine("" & Chr(9) & sDoi & Chr(9) & "Copernicus" & Chr(9) & sLinkUrl)
                    End If
                End If
                iPos = sDiscussionHTML.IndexOf("<strong>RC" & (iPdfCount + 1) & "</strong>", iPos + 6)
            Loop
        End If

        ' bFound is set only by the two PDF loops, so this row with an empty path and no URL is
        ' written whenever neither loop downloaded anything.
        If bFound = False Then swIndexOut.WriteLine("" & Chr(9) & sDoi & Chr(9) & "Copernicus" & Chr(9))

    End Sub

    ''' <summary>
    ''' Appends "/review_report" to the resolved landing URL and saves the response as one .htm
    ''' file, updating the busy status before and after.
    ''' </summary>
    Public Sub PeerReviewReportDownloadFromMdpiByDoi(ByRef sDoi As String, ByRef sSaveFile As String, ByRef swIndexOut As StreamWriter, ByRef frmSearch As Search)

        Dim sDoiUrl As String
        Dim sSaveFileName As String

        LookBusyAgain("Resolving MDPI DOI " & sDoi, frmSearch, 0, 0)
        sDoiUrl = s_GetRedirectedURL("https://doi.org/" & s_CleanDoi(sDoi), 3, frmSearch) & "/review_report"
        sSaveFileName = s_FilenameNewEnding(sSaveFile, " MDPI.htm")
        LookBusyAgain("Downloading MDPI URL " & sDoiUrl, frmSearch, 0, 0)
        DownloadBinaryOrTextURL(sDoiUrl, sSaveFileName, 5)
        If File.Exists(sSaveFileName) Then
            swIndexOut.WriteLine(sSaveFileName & Chr(9) & sDoi & Chr(9) & "MDPI" & Chr(9) & sDoiUrl)
        Else
            swIndexOut.WriteLine("" & Chr(9) & sDoi & Chr(9) & "MDPI" & Chr(9) & sDoiUrl)
        End If
        LookBusyAgain("Finished downloading MDPI URL " & sDoiUrl, frmSearch, 0, 0)

    End Sub

    ''' <summary>
    ''' Scans the "/peer-review" subpage of the landing URL for comment list items. It downloads
    ''' only the first link containing "/first_decision_" and returns right after that one download.
    ''' </summary>
    Public Sub PeerReviewReportDownloadFromTheBmjByDoi(ByRef sDoi As String, ByRef sSaveFile As String, ByRef swIndexOut As StreamWriter, ByRef frmSearch As Search)

        Dim sDoiUrl As String
        Dim sHTML As String
        Dim iStartPos As Integer
        Dim sPdfUrl As String
        Dim sSaveFileName As String

        sDoiUrl = s_GetRedirectedURL("https://doi.org/" & s_CleanDoi(sDoi), 3, frmSearch)
        sDoiUrl = sDoiUrl & "/peer-review"

        sHTML = s_DownloadTextURL2(sDoiUrl)

        iStartPos = sHTML.IndexOf("<li class=" & Chr(34) & "comments" & Chr(34) & "><a href=" & Chr(34))
        Do While iStartPos > 0
            ' iStartPos + 27 lands on the 'f' of href in the 30-character marker, so the next
            ' quote found is the one opening the link at offset 29.
            sPdfUrl = s_TextInMiddle(sHTML, Chr(34), Chr(34), iStartPos + 27)
            If sPdfUrl.IndexOf("/first_decision_") > 0 Then
                sSaveFileName = s_FilenameNewEnding(sSaveFile, " TheBmj.pdf")
                DownloadBinaryOrTextURL(sPdfUrl, sSaveFileName, 5)
                If File.Exists(sSaveFileName) Then
                    swIndexOut.WriteLine(sSaveFileName & Chr(9) & sDoi & Chr(9) & "TheBmj" & Chr(9) & sPdfUrl)
                Else
                    swIndexOut.WriteLine("" & Chr(9) & sDoi & Chr(9) & "TheBmj" & Chr(9) & sPdfUrl)
                End If
                Exit Sub
            End If
            ' Resuming at iStartPos + 29, the opening quote, prevents matching the same list item
            ' again.
            iStartPos = sHTML.IndexOf("<li class=" & Chr(34) & "comments" & Chr(34) & "><a href=" & Chr(34), iStartPos + 29)
        Loop
        ' Reached only when no decision link was found; the row records the review page URL with
        ' an empty path.
        swIndexOut.WriteLine("" & Chr(9) & sDoi & Chr(9) & "TheBmj" & Chr(9) & sDoiUrl)

    End Sub

    Public Sub PeerReviewReportDownloadFromBmjMedicineByDoi(ByRef sDoi As String, ByRef sSaveFile As String, ByRef swIndexOut As StreamWriter, ByRef frmSearch As Search)

        Dim sDoiUrl As String
        Dim sPdfUrl As String
        Dim sSaveFileName As String

        sDoiUrl = s_GetRedirectedURL("https://doi.org/" & s_CleanDoi(sDoi), 3, frmSearch)
        ' The PDF URL is derived, not scraped: every "/content/" becomes "/content/bmjmed/" and
        ' ".reviewer-comments.pdf" is appended. A landing path "/content/3/1/e000123" thus yields
        ' "/content/bmjmed/3/1/e000123.reviewer-comments.pdf".
        sPdfUrl = sDoiUrl.Replace("/content/", "/content/bmjmed/") & ".reviewer-comments.pdf"
        sSaveFileName = s_FilenameNewEnding(sSaveFile, " BmjMedicine.pdf")
        DownloadBinaryOrTextURL(sPdfUrl, sSaveFileName, 5)
        If File.Exists(sSaveFileName) Then
            swIndexOut.WriteLine(sSaveFileName & Chr(9) & sDoi & Chr(9) & "BmjMedicine" & Chr(9) & sPdfUrl)
        Else
            swIndexOut.WriteLine("" & Chr(9) & sDoi & Chr(9) & "BmjMedicine" & Chr(9) & sPdfUrl)
        End If

    End Sub

    Public Sub PeerReviewReportDownloadFromBmjOpenByDoi(ByRef sDoi As String, ByRef sSaveFile As String, ByRef swIndexOut As StreamWriter, ByRef frmSearch As Search)

        Dim sDoiUrl As String
        Dim sPdfUrl As String
        Dim sSaveFileName As String

        sDoiUrl = s_GetRedirectedURL("https://doi.org/" & s_CleanDoi(sDoi), 3, frmSearch)
        ' Same derivation as the BmjMedicine handler, with "bmjopen" as the inserted segment.
        sPdfUrl = sDoiUrl.Replace("/content/", "/content/bmjopen/") & ".reviewer-comments.pdf"
        sSaveFileName = s_FilenameNewEnding(sSaveFile, " BmjOpen.pdf")
        DownloadBinaryOrTextURL(sPdfUrl, sSaveFileName, 5)
        If File.Exists(sSaveFileName) Then
            swIndexOut.WriteLine(sSaveFileName & Chr(9) & sDoi & Chr(9) & "BmjOpen" & Chr(9) & sPdfUrl)
        Else
            swIndexOut.WriteLine("" & Chr(9) & sDoi & Chr(9) & "BmjOpen" & Chr(9) & sPdfUrl)
        End If

    End Sub

    Public Sub PeerReviewReportDownloadFromBmcByDoi(ByRef sDoi As String, ByRef sSaveFile As String, ByRef swIndexOut As StreamWriter, ByRef frmSearch As Search)

        '4 Aug 2020
        'https://bmcproc.biomedcentral.com/counter/pdf/10.1186/1753-6561-7-S5-S2_informedV1
        'https://bmcpediatr.biomedcentral.com/counter/pdf/10.1186/s12887-020-02240-3_informedV1
        'Because some reviews do not have doi and change the doi retrieved, extract doi from existing reviews
        'Multiple review rounds are stored in the same file with no separation exceot and annotation of V1, V2 etc
        'Just use first review
        '23 August 2021
        'https://bmcplantbiol.biomedcentral.com/counter/pdf/10.1186/s12870-019-1739-3reportV1
        'https://bmcmedicine.biomedcentral.com/track/pdf/10.1186/s12916-016-0671-z reviewerV1
        Dim sDoiUrl As String
        Dim sHTML As String
        Dim iStartPos As Integer
        Dim sPdfUrl As String
        Dim sSaveFileName As String
        Dim iPdfCount As Integer

        sDoiUrl = s_GetRedirectedURL("https://doi.org/" & s_CleanDoi(sDoi), 3, frmSearch)
        sDoiUrl = sDoiUrl & "/peer-review"

        sHTML = s_DownloadTextURL2(sDoiUrl)

        iStartPos = sHTML.IndexOf("<td><a href=" & Chr(34))
        Do While iStartPos > 0
            ' iStartPos + 11 is the '=' of the 13-character "<td><a href=" marker, so the quote
            ' found next opens the link.
            sPdfUrl = s_TextInMiddle(sHTML, Chr(34), Chr(34), iStartPos + 11)
            ' Only links containing "_V1" past position 0 are downloaded, numbered " Bmc 1.pdf", "
            ' Bmc 2.pdf" and so on in page order. If none match, no index row is written at all.
            If sPdfUrl.IndexOf("_V1") > 0 Then
                iPdfCount += 1
                sSaveFileName = s_FilenameNewEnding(sSaveFile, " Bmc " & iPdfCount & ".pdf")
                DownloadBinaryOrTextURL(sPdfUrl, sSaveFileName, 5)
                If File.Exists(sSaveFileName) Then
                    swIndexOut.WriteLine(sSaveFileName & Chr(9) & sDoi & Chr(9) & "Bmc" & Chr(9) & sPdfUrl)
                Else
                    swIndexOut.WriteLine("" & Chr(9) & sDoi & Chr(9) & "Bmc" & Chr(9) & sPdfUrl)
                End If
            End If
            ' Restarting at iStartPos + 12, the opening quote, moves past the current cell.
            iStartPos = sHTML.IndexOf("<td><a href=" & Chr(34), iStartPos + 12)
        Loop

    End Sub

    Public Sub PeerReviewReportDownloadFromPublonsByDoi(ByRef sDoi As String, ByRef sSaveFile As String, ByRef swIndexOut As StreamWriter, ByRef frmSearch As Search)

        Dim sPublonsUrl As String
        Dim sSaveFileName As String

        ' The Publons address is built straight from the cleaned DOI, without resolving it, and is
        ' shown on the status bar.
        sPublonsUrl = "https://publons.com/wos-op/publon/" & s_CleanDoi(sDoi) & "/"
        frmSearch.sbrStatusBar.Text = sPublonsUrl
        sSaveFileName = s_FilenameNewEnding(sSaveFile, " Publons.htm")
        ' DownloadTextURL2 writes the file only for a non-empty page, so File.Exists separates a
        ' saved page from a failed or empty download.
        DownloadTextURL2(sPublonsUrl, sSaveFileName)
        If File.Exists(sSaveFileName) Then
            swIndexOut.WriteLine(sSaveFileName & Chr(9) & sDoi & Chr(9) & "Publons" & Chr(9) & sPublonsUrl)
        Else
            swIndexOut.WriteLine("" & Chr(9) & sDoi & Chr(9) & "Publons" & Chr(9) & sPublonsUrl)
        End If

    End Sub

    ''' <summary>
    ''' Creates sDirectory if needed, then 34 empty files named 1.txt to 34.txt. File.Create
    ''' truncates any existing file of those names, so earlier contents are lost.
    ''' </summary>
    Public Sub CreateBlankUoaFiles(ByRef sDirectory As String)

        Dim iRevNumber As Integer
        Dim sAdditionalPath As String

        If Not Directory.Exists(sDirectory) Then Directory.CreateDirectory(sDirectory)

        For iRevNumber = 1 To 34
            sAdditionalPath = System.IO.Path.Combine(sDirectory, iRevNumber.ToString() & ".txt")
            ' Dispose closes the handle File.Create opens, so the files can be opened again
            ' straight away.
            File.Create(sAdditionalPath).Dispose()
        Next iRevNumber

    End Sub

End Module
