' Scrapes saved HTML pages from several sites into tab-separated text rows, one row per page or
' profile. Each extractor finds its fields by searching for fixed marker strings with IndexOf and
' the module's s_TextInMiddle and s_StripLfCrTab helpers. It then writes the fields in a fixed
' column order. The two single-page extractors take the page text and an open StreamWriter from
' their caller. The profile and talk extractors open their own output file, write a header row
' whose column order must match the data rows, then loop over files. Talk pages are found by
' walking a folder tree recursively, and the module counter gp is shared across those recursive
' calls for progress display.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports System.IO
Imports System.Web

Partial Module PageScraping

    Private gb As Boolean
    ''' <summary>
    ''' Running count of talk files handled by ExtractTedVideosFromFolderAndSubfolders. Being
    ''' module-level, it keeps counting across the recursive calls, and each multiple of 100 is
    ''' shown in the form caption.
    ''' </summary>
    Private gp As Integer

    ''' <summary>
    ''' Reads one saved download-list page and writes one summary row. The crawler header comes
    ''' after &lt;DOCHDR&gt; and the URL sits in &lt;DOCNO&gt;. Download rows are found by their
    ''' Download image and handed one at a time to GetGoogleCodeTableRowEntries, which accumulates
    ''' dates, sizes and download figures through ByRef arguments.
    ''' </summary>
    Private Sub ExtractGoogleCodeInfoAspectsFromSocSciBotSavedPage(ByRef sHTMLFile As String, ByRef swInfoOut As StreamWriter)
        Dim sResponseHeader As String
        Dim sAuthor As String
        Dim sURL As String
        Dim sTitle As String
        Dim sDescription As String
        Dim sFirstUploadedDate As String
        Dim sLastUploadedDate As String
        Dim sSpanInfo As String
        Dim iTotalUploads As Integer
        Dim iLastNavigationPageNr As Integer
        Dim iTotalFiles As Integer
        Dim iTotalDownloads As Integer
        Dim iRowCount As Integer
        Dim iRowStartPosition As Integer
        Dim iNextRowStartPosition As Integer
        Dim bMoreRows As Boolean
        Dim bErrorInRow As Boolean
        Dim iMaxSize As Integer
        Dim iMaxDownloads As Integer

        sResponseHeader = s_TextInMiddle(sHTMLFile, "<DOCHDR>", "Pragma:").Trim
        If sResponseHeader = "" Then
            sResponseHeader = s_TextInMiddle(sHTMLFile, "<DOCHDR>", "X-Content-Type-Options:").Trim
        End If
        sURL = s_TextInMiddle(sHTMLFile, "<DOCNO>", "</DOCNO>").Trim
        sTitle = s_TextInMiddle(sHTMLFile, "<span itemprop=""name"">", "</span>")
        sDescription = s_TextInMiddle(sHTMLFile, "<span itemprop=""description"">", "</span>")
        sSpanInfo = s_TextInMiddle(sHTMLFile, "<div class=""pagination"">", "</div>").Trim
        ' Despite its name, sAuthor holds the number between the dash and 'of' in the pagination
        ' text. For '1 - 20 of 57' it is '20', so iTotalUploads becomes 20. Val returns 0 for
        ' non-numeric text.
        sAuthor = s_TextInMiddle(sSpanInfo, "-", "of").Trim
        Try
            iTotalUploads = Val(sAuthor)
        Catch ex As Exception
            iTotalUploads = -1
        End Try

        ' The last 'of ' marks the total. In '1 - 20 of 57', Substring from that index plus 2
        ' gives ' 57', trimmed to '57', so iTotalFiles is 57. It stays -1 when there is no 'of '.
        iLastNavigationPageNr = sSpanInfo.LastIndexOf("of ")
        iTotalFiles = -1
        Try
            If iLastNavigationPageNr >= 0 Then
                iTotalFiles = Val(sSpanInfo.Substring(iLastNavigationPageNr + 2).Trim)
            End If
        Catch ex As Exception

        End Try

        bMoreRows = False
        ' Each row begins at a Download image tag. A match at index 0 also leaves bMoreRows False,
        ' so the loop runs only for a match later in the page.
        iRowStartPosition = sHTMLFile.IndexOf("<img alt=""Download""")
        If iRowStartPosition > 0 Then
            bMoreRows = True
        End If
        While bMoreRows
            bErrorInRow = False
            ' Searching from 12 past the current start skips the tag just found. The last row has
            ' no following image, so it ends at the next </table>, or at the end of the page if
            ' there is none, and the loop stops after it.
            iNextRowStartPosition = sHTMLFile.IndexOf("<img alt=""Download""", iRowStartPosition + 12)
            If iNextRowStartPosition < 0 Then
                bMoreRows = False
                iNextRowStartPosition = sHTMLFile.IndexOf("</table>", iRowStartPosition + 12)
            End If
            If iNextRowStartPosition < 0 Then
                iNextRowStartPosition = sHTMLFile.Length - 1
            End If
            ' Dates, sizes and download totals are carried across rows through the ByRef
            ' arguments, so every row adds to the same running values rather than starting fresh.
            GetGoogleCodeTableRowEntries(sHTMLFile, iRowStartPosition, iNextRowStartPosition, bErrorInRow, sFirstUploadedDate, sLastUploadedDate, iMaxSize, iTotalDownloads, iMaxDownloads)
            If Not bErrorInRow Then
                ' bErrorInRow is reset before each row, so iRowCount counts the rows the helper
                ' leaves unflagged.
                iRowCount += 1

            End If
            iRowStartPosition = iNextRowStartPosition
        End While

        ' Thirteen tab-separated columns in fixed order. sHTMLFile.Length records the page size in
        ' characters, and the last three columns are the upload figure, the counted rows and the
        ' total file figure.
        swInfoOut.WriteLine(sResponseHeader & vbTab & sURL & vbTab & sHTMLFile.Length & vbTab & sTitle & vbTab & sDescription & vbTab & sFirstUploadedDate & vbTab & sLastUploadedDate & vbTab & iMaxDownloads & vbTab & iTotalDownloads & vbTab & iTotalUploads & vbTab & iRowCount & vbTab & iTotalFiles & vbTab & iMaxSize)
    End Sub

    ''' <summary>
    ''' Scans the cells of one row between iRowStart and iRowEnd, each cell marked by a nowrap
    ''' style, and sorts its text into a file size, a date or a download count. The caller's Integer
    ''' accumulators arrive as String ByRef parameters. With Option Strict Off they are converted to
    ''' text on entry, compared and added numerically here, and converted back to Integer when the
    ''' call returns.
    ''' </summary>
    Private Sub GetGoogleCodeTableRowEntries(ByRef sHTMLFile As String, ByVal iRowStart As Integer, ByVal iRowEnd As Integer, ByRef bErrorInRow As Boolean, ByRef sFirstUploadedDate As String, ByRef sLastUploadedDate As String, ByRef iMaxSize As String, ByRef iTotalDownloads As String, ByRef iMaxDownloads As String)
        Dim iSearchPos As Integer
        Dim sTagContents As String
        Dim iNewIntegerTemp As Integer
        Dim asTemp() As String
        Dim iTempSize As Integer

        iSearchPos = iRowStart
        Do
            'look for the next cell of the row
            iSearchPos = sHTMLFile.IndexOf("style=""white-space:nowrap"">", iSearchPos + 25)
            ' The cell search starts 25 past the last match so the same cell is not found again.
            ' The row is done once the next cell lies past iRowEnd or there is none.
            If iSearchPos < 0 OrElse iSearchPos > iRowEnd Then
                Exit Do
            End If
            ' Cell text is taken between the first '>' at or after the cell's style attribute and
            ' the next '</a></td>'.
            sTagContents = s_TextInMiddle(sHTMLFile, ">", "</a></td>", iSearchPos).Trim
            ' A unit needs at least one character before its leading space (IndexOf > 0), which is
            ' what tells size cells apart from other cells.
            If sTagContents.IndexOf(" bytes") > 0 OrElse
                sTagContents.IndexOf(" KB") > 0 OrElse
                sTagContents.IndexOf(" MB") > 0 OrElse
                sTagContents.IndexOf(" GB") > 0 Then
                'this is a file size: convert it to bytes
                Try
                    ' The size text splits on spaces into number and unit, so '2.5 MB' gives 2.5 *
                    ' 1024 * 1024 = 2621440 bytes. Val returns Double, so the products are Double.
                    ' A result above Integer.MaxValue, such as '3 GB' = 3221225472, throws on
                    ' assignment and the Catch drops that size.
                    asTemp = sTagContents.Split(" ")
                    Select Case asTemp(1).ToLower
                        Case "bytes"
                            iTempSize = Val(asTemp(0))
                        Case "kb"
                            iTempSize = Val(asTemp(0)) * 1024
                        Case "mb"
                            iTempSize = Val(asTemp(0)) * 1024 * 1024
                        Case "gb"
                            iTempSize = Val(asTemp(0)) * 1024 * 1024 * 1024
                        ' Unknown units give -1, which never exceeds a maximum of 0 or more, so
                        ' they never change iMaxSize.
                        Case Else
                            iTempSize = -1
                    End Select

                    If iTempSize > iMaxSize Then
                        iMaxSize = iTempSize
                    End If
                Catch ex As Exception
                    iTempSize = 0
                End Try
            ElseIf sTagContents.IndexOf("Jan 20") >= 0 OrElse
                sTagContents.IndexOf("Feb 20") >= 0 OrElse
                sTagContents.IndexOf("Mar 20") >= 0 OrElse
                sTagContents.IndexOf("Apr 20") >= 0 OrElse
                sTagContents.IndexOf("May 20") >= 0 OrElse
                sTagContents.IndexOf("Jun 20") >= 0 OrElse
                sTagContents.IndexOf("Jul 20") >= 0 OrElse
                sTagContents.IndexOf("Aug 20") >= 0 OrElse
                sTagContents.IndexOf("Sep 20") >= 0 OrElse
                sTagContents.IndexOf("Oct 20") >= 0 OrElse
                sTagContents.IndexOf("Nov 20") >= 0 OrElse
                sTagContents.IndexOf("Dec 20") >= 0 Then
                'this is a date
                sFirstUploadedDate = sTagContents
                ' Any cell holding a month abbreviation followed by '20' counts as a date.
                ' sFirstUploadedDate is overwritten by every date, so it ends as the last date in
                ' page order. sLastUploadedDate is set only while empty, so it keeps the first
                ' date seen. Both persist across rows through ByRef.
                If sLastUploadedDate = "" Then
                    sLastUploadedDate = sFirstUploadedDate
                End If
            Else
                Try
                    ' Any other cell counts as downloads. Val reads only the leading number, so
                    ' text cells add 0. Each value is added to the total and compared with the
                    ' maximum.
                    iNewIntegerTemp = Val(sTagContents)
                    iTotalDownloads += iNewIntegerTemp
                    If iNewIntegerTemp > iMaxDownloads Then
                        iMaxDownloads = iNewIntegerTemp
                    End If
                Catch ex As Exception
                End Try
            End If
        Loop While Not bErrorInRow
        ' Nothing in the loop sets bErrorInRow, so it is left only through Exit Do. Afterwards
        ' bErrorInRow is cleared when the last size read was positive.
        If iTempSize > 0 Then
            bErrorInRow = False
        End If
    End Sub

    ''' <summary>
    ''' Reads one saved profile page and writes 16 tab-separated fields: URL, name part of the
    ''' title, university, department, position, and text after an '@'. These are followed by bio,
    ''' research interests, supervision text, five section counts and two script URLs. iStartPos is
    ''' moved past the page title so later searches skip the head. Fields whose markers are missing
    ''' are Nothing and are written as empty text.
    ''' </summary>
    Private Sub ExtractAcademiaUserProfileInfoAspectsFromSocSciBotSavedPage(ByRef sHTMLFile As String, ByRef swAuthorOut As StreamWriter)
        Dim sURL As String
        Dim sHonorific As String
        Dim sAcademicTitle As String
        Dim sCategory As String
        Dim sUniversity As String
        Dim sEmail As String
        Dim sBio As String
        Dim sResearchInterests As String
        Dim sSupervisions As String
        Dim sBooks As String
        Dim sPapers As String
        Dim sTalks As String
        Dim sQAndAs As String
        Dim sPosts As String
        Dim sFollowStartsUrl As String
        Dim sFollowersUrl As String
        Dim iStartPos As Integer
        Dim iCurrStartPos As Integer
        Dim iCurrEndPos As Integer
        Dim i As Integer
        Dim j As Integer

        ' The saved file begins with the crawled URL, running from the first 'http' to the next
        ' carriage return. A page lacking either produces no output row at all.
        iStartPos = sHTMLFile.IndexOf("http")
        If iStartPos < 0 Then
            Exit Sub
        End If
        iCurrStartPos = iStartPos
        iCurrEndPos = sHTMLFile.IndexOf(vbCr, iCurrStartPos)
        If iCurrEndPos < 0 Then
            Exit Sub
        End If
        sURL = sHTMLFile.Substring(iCurrStartPos, iCurrEndPos - iCurrStartPos)

        iStartPos = iCurrEndPos
        iStartPos = sHTMLFile.IndexOf("<title>", iStartPos)
        If iStartPos > 0 Then
            iCurrStartPos = iStartPos + 7
            iCurrEndPos = sHTMLFile.IndexOf(" - Academia.edu</title>", iCurrStartPos)
            If iCurrEndPos > 0 Then
                Dim sTitle As String
                Dim iCommaStartPos As Integer
                sTitle = sHTMLFile.Substring(iCurrStartPos, iCurrEndPos - iCurrStartPos)
                ' The title is split on '|'. For 'Name | Uni' the bar is at 5, so Substring(0, 4)
                ' gives 'Name' without the space before the bar, and Substring(6) gives ' Uni'
                ' with its leading space kept. A bar at index 0, or no bar, leaves the whole title
                ' in sHonorific.
                iCommaStartPos = sTitle.IndexOf("|")
                If iCommaStartPos > 0 Then
                    sHonorific = sTitle.Substring(0, iCommaStartPos - 1)
                    sUniversity = sTitle.Substring(iCommaStartPos + 1)
                Else
                    sHonorific = sTitle
                End If
                ' Later searches start just after the title, so markers in the page head are not
                ' picked up.
                iStartPos = iCurrEndPos + 22
            ElseIf sHTMLFile.IndexOf("<h1>Page Not Found</h1>") > 0 Then
                sHonorific = "PAGE NOT FOUND"
                ' Starting 20 characters from the end leaves almost nothing for later searches, so
                ' a missing page writes little more than its URL and the PAGE NOT FOUND marker.
                iStartPos = sHTMLFile.Length - 20
            End If
        Else
            ' Without a title tag, searching starts at a fixed offset of 100 characters.
            iStartPos = 100
            If sHTMLFile.IndexOf("<h1>Page Not Found</h1>") > 0 Then
                sHonorific = "PAGE NOT FOUND"
                iStartPos = sHTMLFile.Length - 20
            End If
        End If

        Dim iAffiliationStart As Integer
        Dim iAffiliationEnd As Integer

        ' The affiliation block runs from just after its 20-character class marker to the
        ' owner-only controls span, or to the first </div> when that span is absent.
        iAffiliationStart = sHTMLFile.IndexOf("class=""affiliation"">", iStartPos)
        If iAffiliationStart > 0 Then
            iAffiliationStart = iAffiliationStart + 20
            iAffiliationEnd = sHTMLFile.IndexOf("<span class=""affiliation_controls owner_only", iAffiliationStart)
            If iAffiliationEnd < 0 Then
                iAffiliationEnd = sHTMLFile.IndexOf("</div>", iAffiliationStart)
            End If
            If iAffiliationEnd > 0 Then
                ' This search starts from iStartPos rather than iAffiliationStart. The iCurrEndPos
                ' <= iAffiliationEnd test is what keeps a link after the block from being taken as
                ' the university; the department search below works the same way.
                iCurrStartPos = sHTMLFile.IndexOf("class=""user_affiliation"">", iStartPos)
                If iCurrStartPos > 0 Then
                    iCurrStartPos = iCurrStartPos + 25
                    iCurrStartPos = sHTMLFile.IndexOf(""">", iCurrStartPos)
                    If iCurrStartPos > 0 Then
                        iCurrStartPos = iCurrStartPos + 2
                        iCurrEndPos = sHTMLFile.IndexOf("</a>", iCurrStartPos)
                        If iCurrEndPos > 0 AndAlso iCurrEndPos <= iAffiliationEnd Then
                            sUniversity = s_StripLfCrTab(sHTMLFile.Substring(iCurrStartPos, iCurrEndPos - iCurrStartPos))
                        End If
                    End If
                End If

                iCurrStartPos = sHTMLFile.IndexOf("/Departments/", iStartPos)
                If iCurrStartPos > 0 Then
                    iCurrStartPos = iCurrStartPos + 25
                    iCurrStartPos = sHTMLFile.IndexOf(""">", iCurrStartPos)
                    If iCurrStartPos > 0 Then
                        iCurrStartPos = iCurrStartPos + 2
                        iCurrEndPos = sHTMLFile.IndexOf("</a>", iCurrStartPos)
                        If iCurrEndPos > 0 AndAlso iCurrEndPos <= iAffiliationEnd Then
                            sCategory = s_StripLfCrTab(sHTMLFile.Substring(iCurrStartPos, iCurrEndPos - iCurrStartPos))
                        End If
                    End If
                End If

                ' The position is the text after the last '</a>, ' before the block end. For
                ' '<a>Uni</a>, <a>Dept</a>, Lecturer' it yields 'Lecturer'. The match must lie
                ' after iAffiliationStart so a comma before the block is not used.
                iCurrStartPos = sHTMLFile.LastIndexOf("</a>, ", iAffiliationEnd)
                If iCurrStartPos > 0 Then
                    If iCurrStartPos > iAffiliationStart Then
                        iCurrStartPos = iCurrStartPos + 6
                        sAcademicTitle = s_StripLfCrTab(sHTMLFile.Substring(iCurrStartPos, iAffiliationEnd - iCurrStartPos))
                    End If
                End If
            End If
        End If

        ' The first '@' after iStartPos is skipped, and the text after the second one, up to the
        ' next '<', is kept. With fewer than two '@' the field stays empty.
        iCurrStartPos = sHTMLFile.IndexOf("@", iStartPos)
        If iCurrStartPos > 0 Then
            iCurrStartPos = sHTMLFile.IndexOf("@", iCurrStartPos + 1)
        End If
        If iCurrStartPos > 0 Then
            iCurrStartPos = iCurrStartPos + 1
            iCurrEndPos = sHTMLFile.IndexOf("<", iCurrStartPos)
            If iCurrEndPos > 0 Then
                sEmail = s_StripLfCrTab(sHTMLFile.Substring(iCurrStartPos, iCurrEndPos - iCurrStartPos))
            End If
        End If

        ' 29 is the length of the complete_text class marker, so the bio starts right after it and
        ' ends at the next </span>.
        iCurrStartPos = sHTMLFile.IndexOf("class=""hidden complete_text"">", iStartPos)
        If iCurrStartPos > 0 Then
            iCurrStartPos = iCurrStartPos + 29
            iCurrEndPos = sHTMLFile.IndexOf("</span>", iCurrStartPos)
            If iCurrEndPos > 0 Then
                sBio = s_StripLfCrTab(sHTMLFile.Substring(iCurrStartPos, iCurrEndPos - iCurrStartPos))
            End If
        End If

        ' Supervision text is whatever precedes the first link after the opening of the
        ' supervisors div.
        iCurrStartPos = sHTMLFile.IndexOf("<div class=""profile_supervisors"">", iStartPos)
        If iCurrStartPos > 0 Then
            iCurrStartPos = iCurrStartPos + 33
            iCurrEndPos = sHTMLFile.IndexOf("<a href=", iCurrStartPos)
            If iCurrEndPos > 0 Then
                sSupervisions = s_StripLfCrTab(sHTMLFile.Substring(iCurrStartPos, iCurrEndPos - iCurrStartPos))
            End If
        End If

        ' Interests run from the label to the owner-only edit link. Without that link the text is
        ' set to empty, which keeps the string calls below working on a non-null value.
        iCurrStartPos = sHTMLFile.IndexOf("<label>Research Interests:</label>", iStartPos)
        If iCurrStartPos > 0 Then
            iCurrStartPos = iCurrStartPos + 34
            iCurrEndPos = sHTMLFile.IndexOf("<a href=""#"" class=""owner_only edit_mode_only edit_link"">", iCurrStartPos)
            If iCurrEndPos > 0 Then
                sResearchInterests = sHTMLFile.Substring(iCurrStartPos, iCurrEndPos - iCurrStartPos)
            Else
                sResearchInterests = ""
            End If
            ' The collapsed 'and N more' link is cut out. Text before it is joined by a space to
            ' the text after 'more</a>' (8 characters), so only the listed interests remain before
            ' tags are stripped.
            i = sResearchInterests.IndexOf("and <a href=""#"" class=""more_link"">")
            If i > 0 Then
                j = sResearchInterests.IndexOf("more</a>", i)
                If j > 0 Then
                    j = j + 8
                    sResearchInterests = sResearchInterests.Substring(0, i) & " " & sResearchInterests.Substring(j)
                End If
            End If
            sResearchInterests = s_StripTagsFromHTML(sResearchInterests)
            ' Any '()' remaining after tag stripping is removed before the final whitespace
            ' cleanup.
            If sResearchInterests.IndexOf("()") >= 0 Then
                sResearchInterests = sResearchInterests.Replace("()", "")
            End If
            sResearchInterests = s_StripLfCrTab(sResearchInterests)

        End If

        ' Each section count sits in the span right after its section name. The added offsets 67,
        ' 68, 41, 51 and 34 equal the marker lengths, so each count is the raw text up to the next
        ' </span>.
        iCurrStartPos = sHTMLFile.IndexOf("<span class=""section_name"">Books</span><span class=""section_count"">", iStartPos)
        If iCurrStartPos > 0 Then
            iCurrStartPos = iCurrStartPos + 67
            iCurrEndPos = sHTMLFile.IndexOf("</span>", iCurrStartPos)
            If iCurrEndPos > 0 Then
                sBooks = sHTMLFile.Substring(iCurrStartPos, iCurrEndPos - iCurrStartPos)
            End If
        End If
        iCurrStartPos = sHTMLFile.IndexOf("<span class=""section_name"">Papers</span><span class=""section_count"">", iStartPos)
        If iCurrStartPos > 0 Then
            iCurrStartPos = iCurrStartPos + 68
            iCurrEndPos = sHTMLFile.IndexOf("</span>", iCurrStartPos)
            If iCurrEndPos > 0 Then
                sPapers = sHTMLFile.Substring(iCurrStartPos, iCurrEndPos - iCurrStartPos)
            End If
        End If
        iCurrStartPos = sHTMLFile.IndexOf(">Talks</span><span class=""section_count"">", iStartPos)
        If iCurrStartPos > 0 Then
            iCurrStartPos = iCurrStartPos + 41
            iCurrEndPos = sHTMLFile.IndexOf("</span>", iCurrStartPos)
            If iCurrEndPos > 0 Then
                sTalks = sHTMLFile.Substring(iCurrStartPos, iCurrEndPos - iCurrStartPos)
            End If
        End If
        iCurrStartPos = sHTMLFile.IndexOf("Questions &amp; Answers<span class=""section_count"">", iStartPos)
        If iCurrStartPos > 0 Then
            iCurrStartPos = iCurrStartPos + 51
            iCurrEndPos = sHTMLFile.IndexOf("</span>", iCurrStartPos)
            If iCurrEndPos > 0 Then
                sQAndAs = sHTMLFile.Substring(iCurrStartPos, iCurrEndPos - iCurrStartPos)
            End If
        End If
        iCurrStartPos = sHTMLFile.IndexOf(">Posts<span class=""section_count"">", iStartPos)
        If iCurrStartPos > 0 Then
            iCurrStartPos = iCurrStartPos + 34
            iCurrEndPos = sHTMLFile.IndexOf("</span>", iCurrStartPos)
            If iCurrEndPos > 0 Then
                sPosts = sHTMLFile.Substring(iCurrStartPos, iCurrEndPos - iCurrStartPos)
            End If
        End If
        ' Both script variables are read from just after their opening quote to the next double
        ' quote; the offsets 17 and 18 are the marker lengths. The followers marker contains two
        ' spaces before '=', so it matches only that exact spacing.
        iCurrStartPos = sHTMLFile.IndexOf("var stats_url = """, iStartPos)
        If iCurrStartPos > 0 Then
            iCurrStartPos = iCurrStartPos + 17
            iCurrEndPos = sHTMLFile.IndexOf("""", iCurrStartPos + 1)
            If iCurrEndPos > 0 Then
                sFollowStartsUrl = sHTMLFile.Substring(iCurrStartPos, iCurrEndPos - iCurrStartPos)
            End If
        End If
        iCurrStartPos = sHTMLFile.IndexOf("followers_url  = """, iStartPos)
        If iCurrStartPos > 0 Then
            iCurrStartPos = iCurrStartPos + 18
            iCurrEndPos = sHTMLFile.IndexOf("""", iCurrStartPos + 1)
            If iCurrEndPos > 0 Then
                sFollowersUrl = sHTMLFile.Substring(iCurrStartPos, iCurrEndPos - iCurrStartPos)
            End If
        End If

        ' Sixteen columns in fixed order, matching the fields listed for this method.
        swAuthorOut.WriteLine(sURL & vbTab & sHonorific & vbTab & sUniversity & vbTab & sCategory & vbTab & sAcademicTitle & vbTab & sEmail & vbTab & sBio & vbTab & sResearchInterests & vbTab & sSupervisions & vbTab & sBooks & vbTab & sPapers & vbTab & sTalks & vbTab & sQAndAs & vbTab & sPosts & vbTab & sFollowStartsUrl & vbTab & sFollowersUrl)
    End Sub

    ''' <summary>
    ''' Reads each listed profile file and writes one row per file under a 15-column header. The
    ''' columns are name, active categories, views, shares and upload count, then one column per
    ''' upload type listing that type's popular uploads. Each file is read whole, and the UI is
    ''' pumped with DoEvents between files.
    ''' </summary>
    Public Sub ExtractInfoFromFighshareProfiles(ByRef sFileList() As String, ByRef sSaveFile As String, ByRef frmForm As Search)
        Dim swOut As New StreamWriter(sSaveFile)
        Dim i As Integer
        Dim j As Integer
        Dim srIn As StreamReader
        Dim sFileContents As String
        Dim sName As String
        Dim sTempText As String
        Dim s2ndTempText As String
        Dim sActiveCategories As String
        Dim sViews As String
        Dim sShares As String
        Dim sUploadsCount As String
        Dim sPaperViewsShares As String
        Dim sFigureViewsShares As String
        Dim sDatasetViewsShares As String
        Dim sFilesetViewsShares As String
        Dim sMediaViewsShares As String
        Dim sPosterViewsShares As String
        Dim sPresentationViewsShares As String
        Dim sThesisViewsShares As String
        Dim sCodeViewsShares As String
        Dim sOtherViewsShares As String

        swOut.WriteLine("Name" & vbTab & "ActiveCategories" & vbTab & "Views" & vbTab & "Shares" & vbTab & "Uploads" & vbTab & "PaperViewsShares" & vbTab & "FigureViewsShares" & vbTab & "DatasetViewsShares" & vbTab & "FilesetViewsShares" & vbTab & "MediaViewsShares" & vbTab & "PosterViewsShares" & vbTab & "PresentationViewsShares" & vbTab & "ThesisViewsShares" & vbTab & "CodeViewsShares" & vbTab & "OtherViewsShares")
        ' For a zero-length array UBound is -1, so an empty list runs no iterations and the output
        ' holds only the header.
        For i = 0 To UBound(sFileList)
            srIn = New StreamReader(sFileList(i))
            sFileContents = srIn.ReadToEnd
            srIn.Close()
            Application.DoEvents()

            ' The name is the trimmed page title, with &#39; turned into an apostrophe.
            sName = s_StripLfCrTab(s_TextInMiddle(sFileContents, "<title>", "</title>")).Trim
            If sName.IndexOf("&#39;") >= 0 Then
                sName = sName.Replace("&#39;", "'")
            End If

            ' The count is first read before ' uploads in total'. When that gives an empty string,
            ' the shorter ' upload' ending is tried, and any <p> left in the text is removed.
            sUploadsCount = s_TextInMiddle(sFileContents, "<div class=""nr_uploads"">", " uploads in total")
            If sUploadsCount = "" Then
                sUploadsCount = s_TextInMiddle(sFileContents, "<div class=""nr_uploads"">", " upload")
            End If
            sUploadsCount = s_StripLfCrTab(sUploadsCount.Replace("<p>", "")).Trim

            ' Views and shares each sit in an egonr span inside their own ego div, so the div is
            ' isolated first to keep the two numbers apart.
            sTempText = s_TextInMiddle(sFileContents, "<div class=""ego"" id=""sview"">", "</div>")
            sViews = s_StripLfCrTab(s_TextInMiddle(sTempText, "<span class=""egonr"">", "</span>")).Trim
            sTempText = s_TextInMiddle(sFileContents, "<div class=""ego"" id=""sshare"">", "</div>")
            sShares = s_StripLfCrTab(s_TextInMiddle(sTempText, "<span class=""egonr"">", "</span>")).Trim


            sTempText = s_TextInMiddle(sFileContents, "<h2>Active categories</h2>", "</div>")
            ' Each link in the categories block adds its text, so two categories give
            ' '|Biology|Ecology|'. The closing bar is added only when at least one was found.
            ' Taking the substring from 6 past the link start lets s_TextInMiddle find that link's
            ' own text.
            j = sTempText.IndexOf("<a href")
            sActiveCategories = ""
            While j > 0
                s2ndTempText = sTempText.Substring(j + 6)
                sActiveCategories = sActiveCategories & "|" & s_StripLfCrTab(s_TextInMiddle(s2ndTempText, """>", "</a>")).Trim
                j = sTempText.IndexOf("<a href", j + 7)
            End While
            If sActiveCategories <> "" Then
                sActiveCategories = sActiveCategories & "|"
            End If

            Dim sTempTitle As String

            ' Popular uploads are read row by row between the two headings. Each row yields
            ' 'title|views|shares', for example 'Title|120|4'.
            sTempText = s_TextInMiddle(sFileContents, "<h2>Most popular uploads</h2>", "<h2>Biographical Information</h2>")
            j = sTempText.IndexOf("<tr>")
            sPaperViewsShares = ""
            sFigureViewsShares = ""
            sDatasetViewsShares = ""
            sFilesetViewsShares = ""
            sMediaViewsShares = ""
            sPosterViewsShares = ""
            sPresentationViewsShares = ""
            sThesisViewsShares = ""
            sCodeViewsShares = ""
            sOtherViewsShares = ""
            While j > 0
                s2ndTempText = s_TextInMiddle(sTempText, "<tr>", "</tr>", j)
                sTempTitle = s_TextInMiddle(s2ndTempText, "<p class=""uptitle"">", "</p>")
                ' The first 20 characters of the title paragraph are dropped before searching for
                ' the link's closing quote and bracket, so the title is taken from the link text.
                If sTempTitle.Length > 20 Then
                    sTempTitle = sTempTitle.Substring(20)
                End If
                sTempTitle = s_StripLfCrTab(s_TextInMiddle(sTempTitle, """>", "</a>")).Trim
                sTempTitle = sTempTitle & "|" & s_StripLfCrTab(s_TextInMiddle(s2ndTempText, "<p class=""nr_views"">", " view")).Trim
                sTempTitle = sTempTitle & "|" & s_StripLfCrTab(s_TextInMiddle(s2ndTempText, "<p class=""nr_shares"">", " share")).Trim
                ' HTML entities for dashes, curly quotes, apostrophes and ampersands become plain
                ' characters; both curly double quotes become a single quote.
                If sTempTitle.IndexOf("<p>") >= 0 Then
                    sTempTitle = sTempTitle.Replace("<p>", "")
                End If
                If sTempTitle.IndexOf("&#8211;") >= 0 Then
                    sTempTitle = sTempTitle.Replace("&#8211;", "-")
                End If
                If sTempTitle.IndexOf("&#8217;") >= 0 Then
                    sTempTitle = sTempTitle.Replace("&#8217;", "'")
                End If
                If sTempTitle.IndexOf("&#8220;") >= 0 Then
                    sTempTitle = sTempTitle.Replace("&#8220;", "'")
                End If
                If sTempTitle.IndexOf("&#8221;") >= 0 Then
                    sTempTitle = sTempTitle.Replace("&#8221;", "'")
                End If
                If sTempTitle.IndexOf("&#39;") >= 0 Then
                    sTempTitle = sTempTitle.Replace("&#39;", "'")
                End If
                If sTempTitle.IndexOf("&amp;") >= 0 Then
                    sTempTitle = sTempTitle.Replace("&amp;", "&")
                End If
                ' The row goes to the first upload type it matches, or to the other column. Each
                ' entry is prefixed with '||', so two papers build '||A|5|1||B|2|0', and the
                ' closing '||' is added after the loop.
                If s2ndTempText.IndexOf("<p class=""uptype"">paper</p>") > 0 Then
                    sPaperViewsShares &= "||" & sTempTitle
                ElseIf s2ndTempText.IndexOf("<p class=""uptype"">figure</p>") > 0 Then
                    sFigureViewsShares &= "||" & sTempTitle
                ElseIf s2ndTempText.IndexOf("<p class=""uptype"">dataset</p>") > 0 Then
                    sDatasetViewsShares &= "||" & sTempTitle
                ElseIf s2ndTempText.IndexOf("<p class=""uptype"">fileset</p>") > 0 Then
                    sFilesetViewsShares &= "||" & sTempTitle
                ElseIf s2ndTempText.IndexOf("<p class=""uptype"">media</p>") > 0 Then
                    sMediaViewsShares &= "||" & sTempTitle
                ElseIf s2ndTempText.IndexOf("<p class=""uptype"">poster</p>") > 0 Then
                    sPosterViewsShares &= "||" & sTempTitle
                ElseIf s2ndTempText.IndexOf("<p class=""uptype"">presentation</p>") > 0 Then
                    sPresentationViewsShares &= "||" & sTempTitle
                ElseIf s2ndTempText.IndexOf("<p class=""uptype"">thesis</p>") > 0 Then
                    sThesisViewsShares &= "||" & sTempTitle
                ElseIf s2ndTempText.IndexOf("<p class=""uptype"">code</p>") > 0 Then
                    sCodeViewsShares &= "||" & sTempTitle
                Else
                    sOtherViewsShares &= "||" & sTempTitle
                End If
                ' Searching from 7 past the current position skips the '<tr>' just handled.
                j = sTempText.IndexOf("<tr>", j + 7)
            End While

            ' The closing '||' is added only to non-empty columns, so types without uploads stay
            ' empty.
            If sPaperViewsShares <> "" Then
                sPaperViewsShares = sPaperViewsShares & "||"
            End If
            If sFigureViewsShares <> "" Then
                sFigureViewsShares = sFigureViewsShares & "||"
            End If
            If sDatasetViewsShares <> "" Then
                sDatasetViewsShares = sDatasetViewsShares & "||"
            End If
            If sFilesetViewsShares <> "" Then
                sFilesetViewsShares = sFilesetViewsShares & "||"
            End If
            If sMediaViewsShares <> "" Then
                sMediaViewsShares = sMediaViewsShares & "||"
            End If
            If sPosterViewsShares <> "" Then
                sPosterViewsShares = sPosterViewsShares & "||"
            End If
            If sPresentationViewsShares <> "" Then
                sPresentationViewsShares = sPresentationViewsShares & "||"
            End If
            If sThesisViewsShares <> "" Then
                sThesisViewsShares = sThesisViewsShares & "||"
            End If
            If sCodeViewsShares <> "" Then
                sCodeViewsShares = sCodeViewsShares & "||"
            End If
            If sOtherViewsShares <> "" Then
                sOtherViewsShares = sOtherViewsShares & "||"
            End If
            swOut.WriteLine(sName & vbTab & sActiveCategories & vbTab & sViews & vbTab & sShares & vbTab & sUploadsCount & vbTab & sPaperViewsShares & vbTab & sFigureViewsShares & vbTab & sDatasetViewsShares & vbTab & sFilesetViewsShares & vbTab & sMediaViewsShares & vbTab & sPosterViewsShares & vbTab & sPresentationViewsShares & vbTab & sThesisViewsShares & vbTab & sCodeViewsShares & vbTab & sOtherViewsShares)
        Next i
        swOut.Close()
    End Sub

    ''' <summary>
    ''' Writes the header row (8 fixed columns, then VideoTag1 to VideoTag15 and Theme1 to Theme10)
    ''' and walks the folder tree below sSocSciBotFolder, writing one row per talk page. The counts
    ''' 15 and 10 must match the loops in ExtractTedVideoInfoFromFile, or data columns shift against
    ''' the header.
    ''' </summary>
    Public Sub ExtractTedVideos(ByRef sSocSciBotFolder As String, ByRef sSaveFileName As String, ByRef frmSearch As Search)
        Dim swOut As New StreamWriter(sSaveFileName)
        Dim i As Integer

        swOut.Write("Title" & vbTab & "Duration" & vbTab & "ReleaseDate" & vbTab & "Description" & vbTab & "URL" & vbTab & "VideoURL" & vbTab & "Comments" & vbTab & "Views")
        For i = 1 To 15
            swOut.Write(vbTab & "VideoTag" & i)
        Next i
        For i = 1 To 10
            swOut.Write(vbTab & "Theme" & i)
        Next i
        swOut.WriteLine()
        ExtractTedVideosFromFolderAndSubfolders(sSocSciBotFolder, swOut, frmSearch)
        swOut.Close()
    End Sub

    ''' <summary>
    ''' Handles the files of one folder before recursing into each subfolder, so output is
    ''' depth-first with a folder's own files first.
    ''' </summary>
    Private Sub ExtractTedVideosFromFolderAndSubfolders(ByRef sSocSciBotFolder As String, ByRef swOut As StreamWriter, ByRef frmSearch As Search)
        Dim outputDirList As String()
        Dim outputFileList As String()
        Dim sDirectory As String
        Dim sFile As String

        outputDirList = Directory.GetDirectories(sSocSciBotFolder, "*.*")
        ' Directory.GetFiles with a three-letter extension pattern also matches longer extensions,
        ' so .html files are included too.
        outputFileList = Directory.GetFiles(sSocSciBotFolder, "*.htm")

        For Each sFile In outputFileList
            ExtractTedVideoInfoFromFile(sFile, swOut)

            gp += 1
            ' The caption is updated and events are pumped only every 100 files, which keeps the
            ' form responsive with little cost per file.
            If gp Mod 100 = 0 Then
                frmSearch.Text = gp
                Application.DoEvents()
            End If

        Next

        For Each sDirectory In outputDirList
            ExtractTedVideosFromFolderAndSubfolders(sDirectory, swOut, frmSearch)
        Next

    End Sub

    ''' <summary>
    ''' Scans one saved talk page line by line. Every marker is checked on every non-empty line and
    ''' later matches overwrite earlier ones, so the last occurrence wins and a tag split across two
    ''' lines is missed. A row is written only when the page has a title and either a duration or a
    ''' release date.
    ''' </summary>
    Private Sub ExtractTedVideoInfoFromFile(ByRef sFile As String, ByRef swOut As StreamWriter)
        ' <meta property="video:duration" content="1092" />
        ' <meta property="video:release_date" content="2008-02-28T00:00:00+00:00" />
        ' <meta property="og:description" content="In this moving and important talk, Maysoon Zayid tap dances through her creative view of life -- and gives the audience a glimpse of a life few can imagine." />
        ' <meta property='og:url' content='http://www.ted.com/talks/maysoon_zayid_i_got_2_legs_and_a_dream_ri.html' />
        ' <meta property="og:video" content="http://www.ted.com/talks/embed/maysoon_zayid_i_got_2_legs_and_a_dream_rir/ted2008/maysoon_zayid-2008P-章" />
        ' <meta property="og:title" content="I got 2 legs and a dream | Maysoon Zayid" />

        ' <meta property="video:tag" content="ted2008" />
        ' <meta property="video:tag" content="function" />
        ' <meta property="video:tag" content="mp4" />
        ' <meta property="video:tag" content="filter:performer=maysoon zayid" />

        Dim sTitle As String
        Dim sDuration As String
        Dim sReleaseDate As String
        Dim sDescription As String
        Dim sURL As String
        Dim sVideoURL As String
        Dim sComments As String
        Dim sViews As String
        ' Tags and themes are stored from index 1 up. Only indexes 1 to 15 and 1 to 10 are
        ' written, so any beyond those counts are dropped.
        Dim asVideoTags(100) As String
        Dim asThemes(100) As String


        Dim sr As StreamReader
        Dim sLine As String
        Dim sArr As String()
        Dim sContent As String
        Dim iPos As Integer
        Dim i As Integer
        Dim iVideoTagCounter As Integer
        Dim iThemeTagCounter As Integer

        sr = New StreamReader(sFile)
        sLine = sr.ReadLine
        While Not sLine Is Nothing
            If sLine <> "" Then

                'get Title
                iPos = sLine.IndexOf("<title>")
                ' The <title> text is taken first. An og:title meta tag replaces it when it
                ' appears on the same or a later line.
                If iPos >= 0 Then
                    sTitle = s_ExtractTagContents(sLine, iPos + 7, "</title>")
                End If

                'get Duration
                iPos = sLine.IndexOf("<meta property=""video:duration""")
                If iPos >= 0 Then
                    sDuration = s_ExtractMetaContent(sLine, iPos)
                End If

                'get Release Date
                iPos = sLine.IndexOf("<meta property=""video:release_date""")
                If iPos >= 0 Then
                    sReleaseDate = s_ExtractMetaContent(sLine, iPos)
                End If

                'get Description
                iPos = sLine.IndexOf("<meta property=""og:description""")
                If iPos >= 0 Then
                    sDescription = s_ExtractMetaContent(sLine, iPos)
                End If

                'get URL
                iPos = sLine.IndexOf("<meta property=""og:url""")
                If iPos >= 0 Then
                    sURL = s_ExtractMetaContent(sLine, iPos)
                End If

                'get Video URL
                iPos = sLine.IndexOf("<meta property=""og:video""")
                If iPos >= 0 Then
                    sVideoURL = s_ExtractMetaContent(sLine, iPos)
                End If

                'get Title
                iPos = sLine.IndexOf("<meta property=""og:title""")
                If iPos >= 0 Then
                    sTitle = s_ExtractMetaContent(sLine, iPos)
                End If

                'get Comments
                iPos = sLine.IndexOf("</span> total comments</span>")
                ' The count comes from the first ' nostyle">' span on the line, searched from the
                ' line start rather than from the matched marker. 10 is that marker's length;
                ' views below are read the same way.
                If iPos >= 0 Then
                    iPos = sLine.IndexOf(" nostyle"">")
                    If iPos > 0 Then
                        sComments = s_ExtractTagContents(sLine, iPos + 10, "</span>")
                    End If

                End If

                'get Views
                iPos = sLine.IndexOf("</span> Views</a></span>")
                If iPos >= 0 Then
                    iPos = sLine.IndexOf(" nostyle"">")
                    If iPos > 0 Then
                        sViews = s_ExtractTagContents(sLine, iPos + 10, "</span>")
                    End If
                End If

                'Get Video Tag
                iPos = sLine.IndexOf("<meta property=""video:tag""")
                If iPos >= 0 Then
                    ' Splitting on '/' separates each self-closing meta tag, so several tags on
                    ' one line are each counted. '<meta property="video:tag" content="mp4" />'
                    ' yields a piece holding 'content="mp4" ', from which s_ExtractMetaContent
                    ' returns 'mp4'.
                    sArr = sLine.Split("/")
                    For Each sContent In sArr
                        iPos = sContent.IndexOf("<meta property=""video:tag""")
                        If iPos >= 0 Then
                            iVideoTagCounter += 1
                            asVideoTags(iVideoTagCounter) = s_ExtractMetaContent(sContent, iPos)
                        End If
                    Next
                End If

                '<li class="theme-heading">Tags</li>
                '<li class="theme-node" id="technology"><a href="/themes/technology_index.html" data-theme="technology">Technology</a></li>
                '<li class="theme-node" id="social-change"><a href="/themes/social-change_index.html" data-theme="social-change"> Social change</a></li>

                iPos = sLine.IndexOf("<a href=""/themes/")
                If iPos > 0 Then
                    ' Splitting on '<' isolates each anchor, so the text after its closing quote
                    ' and bracket is the theme label, such as 'Technology' or ' Social change'
                    ' with its leading space. An empty label rolls the counter back so no blank
                    ' theme is kept.
                    sArr = sLine.Split("<")
                    For Each sContent In sArr
                        iPos = sContent.IndexOf("a href=""/themes/")
                        If iPos >= 0 Then
                            iPos = sContent.IndexOf(""">", iPos)
                            If iPos >= 0 Then
                                iPos = iPos + 2
                                iThemeTagCounter += 1
                                asThemes(iThemeTagCounter) = sContent.Substring(iPos)
                                If asThemes(iThemeTagCounter) = "" Then iThemeTagCounter -= 1
                            End If
                        End If
                    Next
                End If

            End If
            sLine = sr.ReadLine
        End While

        ' Fields never found are Nothing, which VB string comparison treats as equal to "". A page
        ' with no title, or with neither duration nor release date, writes nothing.
        If sTitle <> "" AndAlso (sDuration <> "" OrElse sReleaseDate <> "") Then
            swOut.Write(sTitle & vbTab & sDuration & vbTab & sReleaseDate & vbTab & sDescription & vbTab & sURL & vbTab & sVideoURL & vbTab & sComments & vbTab & sViews)
            For i = 1 To 15
                swOut.Write(vbTab & asVideoTags(i))
            Next i
            For i = 1 To 10
                swOut.Write(vbTab & asThemes(i))
            Next i
            swOut.WriteLine()
        End If
        sr.Close()
    End Sub

    ''' <summary>
    ''' Returns the value of the first content="..." attribute at or after iStartPos, up to the next
    ''' double quote. On '&lt;meta property="video:duration" content="1092" /&gt;' it returns
    ''' '1092'. It returns "" when iStartPos is within 6 characters of the end, the attribute is
    ''' absent, or no closing quote follows.
    ''' </summary>
    Private Function s_ExtractMetaContent(ByRef sHTMLLine As String, ByVal iStartPos As Integer) As String
        Dim iTemp1 As Integer
        Dim iEndPos As Integer

        'from iStartPos look for content=" and return the text up to the next "
        If iStartPos + 6 > sHTMLLine.Length Then
            Return ""
        End If
        iTemp1 = sHTMLLine.IndexOf("content=""", iStartPos)
        If iTemp1 < 0 Then
            Return ""
        End If
        iTemp1 = iTemp1 + 9
        iEndPos = sHTMLLine.IndexOf("""", iTemp1)
        If iEndPos < 0 Then
            Return ""
        ElseIf iEndPos > 0 Then
            Return sHTMLLine.Substring(iTemp1, iEndPos - iTemp1)
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Returns the text from iStartPos up to the next sEndTag, such as a title up to
    ''' '&lt;/title&gt;'. It returns "" when the end tag is not found or iStartPos leaves no room
    ''' for it.
    ''' </summary>
    Private Function s_ExtractTagContents(ByRef sHTMLLine As String, ByVal iStartPos As Integer, ByRef sEndTag As String) As String
        Dim iEndTagPos As Integer
        If iStartPos + sEndTag.Length > sHTMLLine.Length Then
            Return ""
        End If
        iEndTagPos = sHTMLLine.IndexOf(sEndTag, iStartPos)
        If iEndTagPos > 0 Then
            Return sHTMLLine.Substring(iStartPos, iEndTagPos - iStartPos)
        Else
            Return ""
        End If
    End Function


End Module
