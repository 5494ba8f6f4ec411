' Turns saved article XML and crawled HTML pages into tab-separated text files: reviewer reports
' from peer-reviewed article XML, "sources to corroborate the impact" sections of case-study
' pages, and reference lists from guideline pages. The public entry points open a UTF-8
' StreamWriter and, for most outputs, write a header row. The recursive walkers visit every *.htm
' file in a folder, then each subfolder, and hand each file plus the shared writer to a per-file
' extractor that appends lines. The writer is closed only after the whole tree has been walked.
' Extraction rests on s_TextInMiddle, which pulls the text between two markers, optionally within
' start and stop positions.
Option Strict Off
Option Explicit On

Imports System.IO

Partial Module PageScraping
#Region "F1000 Research"

    Private Sub F1000ResearchExtractFromXMLFile(ByRef sXMLFiles As String, ByRef swInfoOut As StreamWriter)
        ' Fixed sign-off paragraphs that are removed from each review body, so only the reviewer's
        ' own text is written out. They must match the XML exactly, including the <p> tags,
        ' because String.Replace is an exact ordinal match. Static means they are built once and
        ' kept across calls.
        Static sApprovedResponse As String = "<p>I have read this submission. I believe that I have an appropriate level of expertise to confirm that it is of an acceptable scientific standard.</p>"
        Static sApprovedReject As String = "<p>I confirm that I have read this submission and believe that I have an appropriate level of expertise to confirm that it is of an acceptable scientific standard.</p>"
        Static sApprovedResponsePlural As String = "<p>We confirm that we have read this submission and believe that we have an appropriate level of expertise to confirm that it is of an acceptable scientific standard.</p>"
        Static sRejectResponse As String = "<p>I have read this submission. I believe that I have an appropriate level of expertise to state that I do not consider it to be of an acceptable scientific standard, for reasons outlined above.</p>"
        Static sRejectReject As String = "<p>I confirm that I have read this submission and believe that I have an appropriate level of expertise to state that I do not consider it to be of an acceptable scientific standard, for reasons outlined above.</p>"
        Static sRejectResponsePlural As String = "<p>We confirm that we have read this submission and believe that we have an appropriate level of expertise to state that we do not consider it to be of an acceptable scientific standard, for reasons outlined above.</p>"
        Static sApprovedSignificantResponse As String = "<p>I have read this submission. I believe that I have an appropriate level of expertise to confirm that it is of an acceptable scientific standard, however I have significant reservations, as outlined above.</p>"
        Static sApprovedSignificantReject As String = "<p>I confirm that I have read this submission and believe that I have an appropriate level of expertise to confirm that it is of an acceptable scientific standard, however I have significant reservations, as outlined above.</p>"
        Static sApprovedSignificantResponsePlural As String = "<p>We confirm that we have read this submission and believe that we have an appropriate level of expertise to confirm that it is of an acceptable scientific standard, however we have significant reservations, as outlined above.</p>"
        ' Marks the start of each reviewer report. Searches resume at match + 39, which lands
        ' inside this tag, so the same report is not found twice.
        Static sXMLArticleCentralTag As String = "<sub-article article-type=""reviewer-report"" "
        ' Static flags, so each warning box appears at most once per program run, however many
        ' files are processed.
        Static bGivenNoDOIVersionWarning As Boolean = False
        Static bGivenNoCitationVersionWarning As Boolean = False
        Dim sText As String
        Dim iVersion As Integer
        Dim iPoint As Integer
        Dim sDocType As String
        Dim sSubString As String
        Dim sMainReviewDOI As String
        Dim sReviewerID As String
        Dim sReviewTitle As String
        Dim iReviewVersion As Integer
        Dim sToTest As String
        Dim sFirstAuthorSurname As String, sFirstAuthorFirstName As String
        Dim sFirstAddress As String, sFirstAddressCountry As String
        Dim iFirstPoint As Integer
        Dim sReviewRevision As String
        Dim sReviewerAnonymous As String
        Dim sReviewRole As String, sReviewTitleBis As String, sReviewFullText As String
        Dim sReviewerName As String, sReviewerAddress As String, sReviewerAddressCountry As String
        Dim sReviewEPubDate As String
        Dim sPubDateTagged As String, sArticleDate As String
        Dim iOtherStartPosition As Integer
        Dim iStartPosition As Integer, iStopPosition As Integer
        sText = s_ReadFile(sXMLFiles)
        sToTest = "<article-id pub-id-type=""doi"">"
        ' The first DOI tag in the file belongs to the main article. It supplies both the output
        ' key and the version number.
        sMainReviewDOI = s_TextInMiddle(sText, sToTest, "</article-id>")
        If sMainReviewDOI <> "" Then
            ' The version is the text after the last dot. For example, a suffix "v2" gives
            ' Val("2") = 2, and a suffix "3" gives 3. Val returns 0 for non-numeric text, which
            ' triggers the warning below.
            iPoint = sMainReviewDOI.LastIndexOf(".")
            If iPoint > 0 Then
                sSubString = sMainReviewDOI.Substring(iPoint + 1)
                If sSubString.Length >= 1 Then
                    Try
                        If sSubString.Substring(0, 1) = "v" Then iVersion = Val(sSubString.Substring(1)) Else iVersion = Val(sSubString)
                    Catch excep As Exception

                    End Try
                End If
            End If
            If iVersion = 0 AndAlso bGivenNoDOIVersionWarning = False Then
                MsgBox("Cannot find version number of DOI " & sMainReviewDOI)
                bGivenNoDOIVersionWarning = True
            End If
            ' Takes the first article-type attribute in the file, which comes before any reviewer
            ' report.
            sToTest = "article-type="""
            sDocType = s_TextInMiddle(sText, sToTest, """")
        End If
        ' The main article's author, address, revision notes and date are read only when at least
        ' one report exists at a position after 0.
        iOtherStartPosition = sText.IndexOf(sXMLArticleCentralTag)
        If iOtherStartPosition > 0 Then
            sToTest = "<surname>"
            ' Passing 10 and the first report's position as bounds, as the loop does with its own
            ' bounds, keeps these matches inside the main article rather than in a reviewer's
            ' block.
            sFirstAuthorSurname = s_TextInMiddle(sText, sToTest, "</surname>", 10, iOtherStartPosition)
            sToTest = "<given-names>"
            sFirstAuthorFirstName = s_TextInMiddle(sText, sToTest, "</given-names>", 10, iOtherStartPosition)
            ' Uses the affiliation labelled 1 as the first author's address.
            sToTest = "<label>1</label>"
            sFirstAddress = s_TextInMiddle(sText, sToTest, "</aff>", 10, iOtherStartPosition)
            ExtractCountryFromEndOfAddress(sFirstAddress, sFirstAddressCountry)
            ' These searches are unbounded, so they take the first match in the file, which lies
            ' before the reports.
            iFirstPoint = sText.IndexOf("<body>")
            If iFirstPoint > 0 Then
                sToTest = "<sec sec-type=""version-changes"">"
                sReviewRevision = s_TextInMiddle(sText, sToTest, "</sec>")
                If sReviewRevision <> "" Then
                    ' Strips tags, line breaks, entities and repeated spaces so the revision notes
                    ' fit in one tab-separated field.
                    sReviewRevision = WoSandScopus.s_StripTagsFromHTML(sReviewRevision).Trim
                    StripLfCrTab(sReviewRevision)
                    ConvertUnicodeHexCharacterCode(sReviewRevision)
                    TextProcessing.StripMultipleSpaces(sReviewRevision)
                End If
                sToTest = "<pub-date pub-type=""epub"">"
                sPubDateTagged = s_TextInMiddle(sText, sToTest, "</pub-date>")
                If sPubDateTagged <> "" Then
                    sArticleDate = s_DateFromPubDate(sPubDateTagged)
                End If
            End If
        End If
        ' One iteration per reviewer report. Every field below is searched only between
        ' iStartPosition and iStopPosition.
        Do While iOtherStartPosition > 0
            iStartPosition = iOtherStartPosition
            ' The report ends at the next closing tag, or earlier if another <sub-article> opens
            ' first. If there is no closing tag, the remaining reports are not processed.
            iStopPosition = sText.IndexOf("</sub-article>", iOtherStartPosition + 39)
            If iStopPosition < 0 Then Exit Sub
            iFirstPoint = sText.IndexOf("<sub-article", iOtherStartPosition + 39)
            If iFirstPoint > 0 Then
                If iFirstPoint < iStopPosition Then iStopPosition = iFirstPoint
            End If
            'Now shorten text being searched to that of the article itself
            sToTest = "article-type=""reviewer-report"" id="""
            sReviewerID = s_TextInMiddle(sText, sToTest, """", iStartPosition, iStopPosition)
            sToTest = "<article-title>"
            sReviewTitleBis = s_TextInMiddle(sText, sToTest, "</article-title>", iStartPosition, iStopPosition)
            ' The version is read from the last word of the report title: a title ending " 2"
            ' gives 2. Under Option Strict Off the string is converted implicitly, and a
            ' non-numeric word throws; the exception is swallowed here.
            If sReviewTitleBis <> "" Then
                iPoint = sReviewTitleBis.LastIndexOf(" ")
                If iPoint > 0 Then
                    Try
                        iReviewVersion = sReviewTitleBis.Substring(iPoint + 1)
                    Catch excep As Exception

                    End Try
                End If
            End If
            If iReviewVersion = 0 AndAlso bGivenNoCitationVersionWarning = False Then
                MsgBox("Cannot find version number of review " & sReviewTitleBis & " with DOI " & sMainReviewDOI)
                bGivenNoCitationVersionWarning = True
            End If
            'reviewer names and address...article is also important for review date...and for signoffs.
            sToTest = "<surname>"
            ' Surname and given names are written together as "surname, given" in one output
            ' column.
            sReviewerName = s_TextInMiddle(sText, sToTest, "</surname>", iStartPosition, iStopPosition)
            sToTest = "<given-names>"
            sReviewerAnonymous = s_TextInMiddle(sText, sToTest, "</given-names>", iStartPosition, iStopPosition)
            sToTest = "</label>"
            ' The address runs from the first </label> in the report up to </aff>. The text after
            ' its last comma becomes the country.
            sReviewerAddress = s_TextInMiddle(sText, sToTest, "</aff>", iStartPosition, iStopPosition)
            ExtractCountryFromEndOfAddress(sReviewerAddress, sReviewerAddressCountry)
            sToTest = "<role>"
            sReviewRole = s_TextInMiddle(sText, sToTest, "</role>", iStartPosition, iStopPosition)
            sToTest = "<meta-value>"
            sReviewTitle = s_TextInMiddle(sText, sToTest, "</meta-value>", iStartPosition, iStopPosition)
            sToTest = "<pub-date pub-type=""epub"">"
            sPubDateTagged = s_TextInMiddle(sText, sToTest, "</pub-date>", iStartPosition, iStopPosition)
            ' Set to empty explicitly, so a report without a date does not carry over the previous
            ' report's date.
            If sPubDateTagged <> "" Then
                sReviewEPubDate = s_DateFromPubDate(sPubDateTagged)
            Else
                sReviewEPubDate = ""
            End If
            sToTest = "<body>"
            sReviewFullText = s_TextInMiddle(sText, sToTest, "</body>", iStartPosition, iStopPosition)
            StripLfCrTab(sReviewFullText)
            ' Each boilerplate variant is removed before entity conversion and tag stripping,
            ' because the stored strings contain literal <p> tags and plain characters.
            If sReviewFullText.IndexOf(sApprovedResponse) >= 0 Then sReviewFullText = sReviewFullText.Replace(sApprovedResponse, "")
            If sReviewFullText.IndexOf(sApprovedReject) >= 0 Then sReviewFullText = sReviewFullText.Replace(sApprovedReject, "")
            If sReviewFullText.IndexOf(sApprovedResponsePlural) >= 0 Then sReviewFullText = sReviewFullText.Replace(sApprovedResponsePlural, "")
            If sReviewFullText.IndexOf(sRejectResponse) >= 0 Then sReviewFullText = sReviewFullText.Replace(sRejectResponse, "")
            If sReviewFullText.IndexOf(sRejectReject) >= 0 Then sReviewFullText = sReviewFullText.Replace(sRejectReject, "")
            If sReviewFullText.IndexOf(sRejectResponsePlural) >= 0 Then sReviewFullText = sReviewFullText.Replace(sRejectResponsePlural, "")
            If sReviewFullText.IndexOf(sApprovedSignificantResponse) >= 0 Then sReviewFullText = sReviewFullText.Replace(sApprovedSignificantResponse, "")
            If sReviewFullText.IndexOf(sApprovedSignificantReject) >= 0 Then sReviewFullText = sReviewFullText.Replace(sApprovedSignificantReject, "")
            If sReviewFullText.IndexOf(sApprovedSignificantResponsePlural) >= 0 Then sReviewFullText = sReviewFullText.Replace(sApprovedSignificantResponsePlural, "")
            ConvertUnicodeHexCharacterCode(sReviewFullText)
            ' Paragraph starts become "|" before the tags are stripped, so paragraph boundaries
            ' survive as pipe separators in a single-line field.
            sReviewFullText = sReviewFullText.Replace("<p>", "|")
            sReviewFullText = WoSandScopus.s_StripTagsFromHTML(sReviewFullText)
            TextProcessing.StripMultipleSpaces(sReviewFullText)
            ' The first paragraph leaves a leading " |" once spaces are collapsed. For example, "
            ' |Text|More" becomes "Text|More".
            If sReviewFullText.Length > 2 Then
                If sReviewFullText.Substring(0, 2) = " |" Then
                    sReviewFullText = sReviewFullText.Substring(2).Trim
                End If
            End If
            ' Only reports whose title version equals the DOI version are written, so reports on
            ' other versions of the article are skipped. Each line has 17 tab-separated columns,
            ' and no header row is written here.
            If iReviewVersion = iVersion Then swInfoOut.WriteLine(sMainReviewDOI & vbTab & sDocType & vbTab & iVersion & vbTab & sFirstAuthorSurname & "," & sFirstAuthorFirstName & vbTab & sFirstAddress & vbTab & sFirstAddressCountry & vbTab & sReviewerID & vbTab & sReviewTitleBis & vbTab & sReviewerName & ", " & sReviewerAnonymous & vbTab & sReviewerAddress & vbTab & sReviewerAddressCountry & vbTab & sReviewRole & vbTab & sReviewTitle & vbTab & sReviewFullText & vbTab & sReviewEPubDate & vbTab & sArticleDate & vbTab & sReviewRevision)
            iOtherStartPosition = sText.IndexOf(sXMLArticleCentralTag, iOtherStartPosition + 39)
        Loop
    End Sub

    ''' <summary>
    ''' Splits an address at its last comma, in place. "Dept, Univ, Land" gives country "Land" and
    ''' address "Dept, Univ". With no comma, the address is unchanged and the country is empty. A
    ''' Nothing address becomes empty, as does its country.
    ''' </summary>
    Private Sub ExtractCountryFromEndOfAddress(ByRef sFullAddress As String, ByRef sCountry As String)
        Dim iPosition As Integer
        If sFullAddress = Nothing Then
            sFullAddress = ""
            sCountry = ""
        Else
            iPosition = sFullAddress.LastIndexOf(",")
            If iPosition < 0 Then
                sCountry = ""
            Else
                If iPosition < sFullAddress.Length Then
                    ' A trailing comma gives an empty country, because Substring at Length returns
                    ' "".
                    sCountry = sFullAddress.Substring(iPosition + 1).Trim
                Else
                    sCountry = ""
                End If
                sFullAddress = sFullAddress.Substring(0, iPosition).Trim
            End If
        End If
    End Sub

    ''' <summary>
    ''' Replaces a few lowercase hex entities with plain approximations: curly single and double
    ''' quotes become an apostrophe, a non-breaking space becomes a space, the zero-width space is
    ''' dropped, and the en dash and soft hyphen become "-". These run before HtmlDecode; otherwise
    ''' decoding would already have produced the Unicode characters. Matching is case-sensitive, so
    ''' uppercase forms such as &amp;#x201C; are left for HtmlDecode.
    ''' </summary>
    Public Sub ConvertUnicodeHexCharacterCode(ByRef sText As String, Optional bAlsoConvertCharacters As Boolean = True)
        If sText.IndexOf("&#x2018;") >= 0 Then sText = sText.Replace("&#x2018;", "'")
        If sText.IndexOf("&#x2019;") >= 0 Then sText = sText.Replace("&#x2019;", "'")
        If sText.IndexOf("&#x00a0;") >= 0 Then sText = sText.Replace("&#x00a0;", " ")
        If sText.IndexOf("&#x200b;") >= 0 Then sText = sText.Replace("&#x200b;", "")
        If sText.IndexOf("&#x2013;") >= 0 Then sText = sText.Replace("&#x2013;", "-")
        If sText.IndexOf("&#x201c;") >= 0 Then sText = sText.Replace("&#x201c;", "'")
        If sText.IndexOf("&#x201d;") >= 0 Then sText = sText.Replace("&#x201d;", "'")
        If sText.IndexOf("&#x00ad;") >= 0 Then sText = sText.Replace("&#x00ad;", "-")
        If sText.IndexOf("&#x2334;") >= 0 Then sText = sText.Replace("&#x2334;", "⌴")
        If bAlsoConvertCharacters = True Then
            sText = System.Net.WebUtility.HtmlDecode(sText)
        End If
    End Sub

    ''' <summary>
    ''' Builds a Date from the day, month and year tags. A missing tag gives Val("") = 0, which
    ''' makes the DateTime constructor throw, and the function then returns Today.
    ''' </summary>
    Public Function d_DateFromEpubTaggedDate(ByRef sDateSnippet As String) As Date
        Dim iDay As Integer, iMonth As Integer, iYear As Integer
        Try
            iDay = Val(s_TextInMiddle(sDateSnippet, "<day>", "</day>"))
            iMonth = Val(s_TextInMiddle(sDateSnippet, "<month>", "</month>"))
            iYear = Val(s_TextInMiddle(sDateSnippet, "<year>", "</year>"))
            d_DateFromEpubTaggedDate = New DateTime(iYear, iMonth, iDay)
        Catch excep As Exception
            d_DateFromEpubTaggedDate = Today
        End Try
    End Function

    ''' <summary>
    ''' Formats the date as unpadded day/month/year text. For example, day 7 and month 3 give "7/3/"
    ''' followed by the year. Missing tags show as 0 rather than failing. The Today fallback is
    ''' converted to text using the current culture.
    ''' </summary>
    Public Function s_DateFromPubDate(ByRef sDateSnippet As String) As String
        Dim iDay As Integer, iMonth As Integer, iYear As Integer
        Try
            iDay = Val(s_TextInMiddle(sDateSnippet, "<day>", "</day>"))
            iMonth = Val(s_TextInMiddle(sDateSnippet, "<month>", "</month>"))
            iYear = Val(s_TextInMiddle(sDateSnippet, "<year>", "</year>"))
            s_DateFromPubDate = iDay & "/" & iMonth & "/" & iYear
        Catch excep As Exception
            s_DateFromPubDate = Today
        End Try
    End Function

#End Region

#Region "Ref case studies"
    ''' <summary>
    ''' Writes a six-column header, walks the folder tree, then closes the file.
    ''' </summary>
    Public Sub RefCaseStudyExtractSourcesToCorroborateImpact(ByRef sRootFolder As String, ByRef sSaveFileName As String, ByRef frmSearch As Search)
        Dim swInfoOut As StreamWriter

        swInfoOut = New StreamWriter(sSaveFileName, False, System.Text.Encoding.UTF8)
        swInfoOut.WriteLine("DocNo" & vbTab & "URL" & vbTab & "Institution" & vbTab & "UoA" & vbTab & "Type" & vbTab & "Sources to corroborate the impact")

        RefCaseStudySourcesToCorroborateImpact(sRootFolder, swInfoOut, frmSearch)

        swInfoOut.Close()
    End Sub

    ''' <summary>
    ''' Depth-first walk: the files in a folder are processed before its subfolders. Only *.htm
    ''' files are read.
    ''' </summary>
    Private Sub RefCaseStudySourcesToCorroborateImpact(ByRef sFolder As String, ByRef swInfoOut As StreamWriter, ByRef frmSearch As Search)
        Dim sSubFolder As String, sFileName As String
        Dim asFiles() As String, asSubFolders() As String
        asFiles = System.IO.Directory.GetFiles(sFolder, "*.htm")
        For Each sFileName In asFiles
            RefCaseStudySourcesToCorroborateImpactFromSocSciBotSavedPage(sFileName, swInfoOut, frmSearch)
        Next
        asSubFolders = System.IO.Directory.GetDirectories(sFolder)
        For Each sSubFolder In asSubFolders
            RefCaseStudySourcesToCorroborateImpact(sSubFolder, swInfoOut, frmSearch)
        Next
    End Sub

    ''' <summary>
    ''' Writes exactly one line per saved page, even when every field is empty.
    ''' </summary>
    Private Sub RefCaseStudySourcesToCorroborateImpactFromSocSciBotSavedPage(ByRef sHTMLFilename As String, ByRef swInfoOut As StreamWriter, ByRef frmSearch As Search)
        Dim srSaveFile As StreamReader, sBlogFeed As String
        Dim sToTest As String, sBlogDocNo As String, sPragma As String, sInstitution As String, sUoA As String
        Dim sType As String, sText, sTextBis As String
        srSaveFile = New StreamReader(sHTMLFilename)
        'Treat as single big string
        sBlogFeed = srSaveFile.ReadToEnd
        srSaveFile.Close()
        sToTest = "<DOCNO>"
        sBlogDocNo = s_TextInMiddle(sBlogFeed, sToTest, "</DOCNO>").Trim
        sToTest = "<DOCHDR>"
        ' The second column comes from the page header, cut at the first of three response-header
        ' names tried in turn. This suits headers that lack one of these lines.
        sPragma = s_TextInMiddle(sBlogFeed, sToTest, "Pragma:").Trim
        If sPragma = "" Then
            sToTest = "<DOCHDR>"
            sPragma = s_TextInMiddle(sBlogFeed, sToTest, "X-Content-Type-Options:").Trim
        End If
        If sPragma = "" Then
            sToTest = "<DOCHDR>"
            sPragma = s_TextInMiddle(sBlogFeed, sToTest, "Content-Length:").Trim
        End If
        sToTest = "<strong>Submitting Institution</strong></h4>"
        ' Whitespace runs are converted to spaces, so a field cannot break the tab-separated row.
        sInstitution = zPARSEURL.s_ConvertWhiteSpaceToSpace(s_TextInMiddle(sBlogFeed, sToTest, "</div>")).Trim
        sToTest = "<span class='pill pill-uoa'>"
        sUoA = zPARSEURL.s_ConvertWhiteSpaceToSpace(s_TextInMiddle(sBlogFeed, sToTest, "</span>")).Trim
        sToTest = "<span class='pill pill-pathway'>"
        sType = zPARSEURL.s_ConvertWhiteSpaceToSpace(s_TextInMiddle(sBlogFeed, sToTest, "</span>")).Trim
        sToTest = "<h3><b>Sources to corroborate the impact </b></h3>"
        ' The sources section ends at the next </div>. Its tags are stripped and duplicate
        ' whitespace is collapsed.
        sText = zPARSEURL.s_ConvertWhiteSpaceToSpace(WoSandScopus.s_StripTagsFromHTML(s_TextInMiddle(sBlogFeed, sToTest, "</div>")))
        sTextBis = SearchYouTube.s_RemoveDuplicateWhitespace(sText).Trim

        swInfoOut.WriteLine(sBlogDocNo & vbTab & sPragma & vbTab & sInstitution & vbTab & sUoA & vbTab & sType & vbTab & sTextBis)
    End Sub

#End Region

#Region "Google Code"
    ''' <summary>
    ''' Opens two output files with their own header rows. Both writers are passed to the folder
    ''' walk and closed after it.
    ''' </summary>
    Public Sub ExtractGoogleCodeExtractCrawlInfo(ByRef sRootFolder As String, ByRef sInfoSaveFileName As String, ByRef sOtherInfoSaveFileName As String, ByRef frmSearch As Search)
        Dim swInfoOut As StreamWriter, swOtherInfoOut As StreamWriter
        swInfoOut = New StreamWriter(sInfoSaveFileName, False, System.Text.Encoding.UTF8)
        swOtherInfoOut = New StreamWriter(sOtherInfoSaveFileName, False, System.Text.Encoding.UTF8)
        swInfoOut.WriteLine("URL" & vbTab & "DocNo" & vbTab & "HtmlPageSize" & vbTab & "Name" & vbTab & "Description" & vbTab & "FirstUploadedDate" & vbTab & "LastUploadedDate" & vbTab & "MaxDownloads" & vbTab & "TotalDownloads" & vbTab & "DownloadRecordsInPage" & vbTab & "DownloadRecordsExtracted" & vbTab & "DownloadRecordsTotal" & vbTab & "MaxSize")
        swOtherInfoOut.WriteLine("URL" & vbTab & "DocNo" & vbTab & "HtmlPageSize" & vbTab & "Name" & vbTab & "Description" & vbTab & "CodeLicence" & vbTab & "Stars" & vbTab & "Labels")
        ExtractGoogleCodeInfo(sRootFolder, swInfoOut, swOtherInfoOut, frmSearch)
        swInfoOut.Close()
        swOtherInfoOut.Close()
    End Sub
#End Region

#Region "Google Patent"
    ''' <summary>
    ''' A helper receives the writer before the folder walk; no header row is written in this
    ''' routine itself.
    ''' </summary>
    Public Sub ExtractGooglePatentExtractCrawlInfo(ByRef sRootFolder As String, ByRef sSaveFileName As String, ByRef frmSearch As Search)
        Dim swInfoOut As StreamWriter
        swInfoOut = New StreamWriter(sSaveFileName, False, System.Text.Encoding.UTF8)
        ExtractGooglePatentInfoAspectsFromSocSciBotSavedPageHeaders(swInfoOut)

        ExtractGooglePatentInfo(sRootFolder, swInfoOut, frmSearch)

        swInfoOut.Close()
    End Sub
#End Region
#Region "No WHO consensus guideline yet"
    ''' <summary>
    ''' Resolves to the private overload by its StreamWriter parameter, which does the recursive
    ''' walk.
    ''' </summary>
    Public Sub WHOExtractReferences(ByRef sRootFolder As String, ByRef sWhoSaveFileName As String)
        Dim swWhoOut As StreamWriter

        swWhoOut = New StreamWriter(sWhoSaveFileName, False, System.Text.Encoding.UTF8)
        swWhoOut.WriteLine("File" & vbTab & "ID" & vbTab & "Authors" & vbTab & "Year" & vbTab & "Title" & vbTab & "Journal" & vbTab & "VolPartPages" & vbTab & "DOI" & vbTab & "URL" & vbTab & "Reference")

        WHOExtractReferences(sRootFolder, swWhoOut)

        swWhoOut.Close()
    End Sub

    ''' <summary>
    ''' Same depth-first order as the case-study walker: the folder's files first, then its
    ''' subfolders.
    ''' </summary>
    Private Sub WHOExtractReferences(ByRef sFolder As String, ByRef swWhoOut As StreamWriter)
        Dim sSubFolder As String, sFileName As String
        Dim asFiles() As String, asSubFolders() As String
        asFiles = System.IO.Directory.GetFiles(sFolder, "*.htm")
        For Each sFileName In asFiles
            ExtractReferencesFromHTML(sFileName, swWhoOut)
        Next
        asSubFolders = System.IO.Directory.GetDirectories(sFolder)
        For Each sSubFolder In asSubFolders
            WHOExtractReferences(sSubFolder, swWhoOut)
        Next
    End Sub

    ''' <summary>
    ''' Each file is read whole into one string and closed before parsing.
    ''' </summary>
    Public Sub ExtractReferencesFromHTML(ByRef sHTMLFile As String, ByRef swWhoOut As StreamWriter)
        Dim srReadFile As StreamReader, sHTML As String
        Static iFileNumber As Integer

        iFileNumber += 1
        srReadFile = New StreamReader(sHTMLFile)
        sHTML = srReadFile.ReadToEnd
        srReadFile.Close()
        ExtractWhoReferenceListFromHTML(sHTML, sHTMLFile, swWhoOut)
    End Sub

    Private Sub ExtractWhoReferenceListFromHTML(ByRef sHTML As String, ByRef sFileName As String, ByRef swWhoOut As StreamWriter)
        'Search from "References" to next occurrence of "Annex" or "Appendix", or the rest of the whole article
        Dim sLower As String
        Dim iRefStart As Integer, iAnnexStart As Integer, iAppendixStart As Integer
        Dim sReferenceSection As String, i1 As Integer, i2 As Integer

        'WHO uses HTML
        sHTML = WoSandScopus.s_StripTagsFromHTML(sHTML)
        ' A lowercase copy is used for searching, and its positions are reused to cut the original
        ' text.
        sLower = sHTML.ToLower
        ' Taking the last "references" skips earlier mentions such as a contents list. Spanish,
        ' then French, headings are tried only when the English one is absent.
        iRefStart = sLower.LastIndexOf("references")
        If iRefStart < 0 Then iRefStart = sLower.LastIndexOf("referencias") 'in case of Spanish language version
        If iRefStart < 0 Then iRefStart = sLower.LastIndexOf("références") 'in case of French language version
        If iRefStart < 0 Then
            ' A file with no reference heading still gets one line, flagged as none found.
            swWhoOut.WriteLine(sFileName & vbTab & "[None found]")
            Exit Sub
        End If
        iAnnexStart = sLower.IndexOf("annex", iRefStart)
        iAppendixStart = sLower.IndexOf("appendix", iRefStart)
        ' The section ends at whichever of annex or appendix comes first after the heading. For
        ' example, references at 500, appendix at 700 and annex at 900 give a section from 500 to
        ' 699.
        If iAppendixStart > 0 And (iAnnexStart < 0 Or iAppendixStart < iAnnexStart) Then iAnnexStart = iAppendixStart
        ' With neither marker, the section runs to the end of the text, excluding the final
        ' character.
        If iAnnexStart < 0 Then iAnnexStart = sHTML.Length - 1
        sReferenceSection = sHTML.Substring(iRefStart, iAnnexStart - iRefStart)

        i1 = sReferenceSection.IndexOf("[1]")
        i2 = sReferenceSection.IndexOf("[2]")
        ' Both "[1]" and "[2]" must appear after the section's first character for the bracketed
        ' style to be chosen.
        If i1 > 0 AndAlso i2 > 0 Then
            'A numbered list
            PrintNumberedBracketedReferences(sFileName, sReferenceSection, swWhoOut)
            Exit Sub
        End If

        'lowercase "references" does not guarantee that 1. and 2. will signify a list since may have been started in mid-points, listing perhaps points 9. and 10.
        'same point might be detected as 1 is (in case of 11, 12, etc.)
        i1 = sLower.IndexOf("1. ", iRefStart)
        i2 = sLower.IndexOf("2. ", iRefStart)
        If i1 > 0 AndAlso i2 > 0 Then
            'Different style of numbered list 1. 2. 3. rather than [1] [2] [3]
            PrintNumberedReferences(sFileName, sReferenceSection, swWhoOut)
            Exit Sub
        End If
        'again same problem of sequence being broken by double-digit numbers
        i1 = sLower.IndexOf("1 ", iRefStart)
        i2 = sLower.IndexOf("2 ", iRefStart)
        If i1 > 0 AndAlso i2 > 0 Then
            PrintNumberedReferencesNoDots(sFileName, sReferenceSection, swWhoOut)
            Exit Sub
        End If

        ' With no numbering detected, the whole section is written.
        PrintPrintWholeReferenceSection(sFileName, sReferenceSection, swWhoOut)
    End Sub

#End Region


End Module
