Imports System.Math
Imports System.Text
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Web
Imports System.Collections.Generic
Imports Microsoft.VisualBasic
Imports Microsoft.VisualBasic.FileIO

Partial Module PageScraping

    ''' <summary>
    ''' Writes one tab-separated line of 15 fields for a saved ResearchGate publication page. If the
    ''' page has no "http" or no carriage return after it, the method returns without writing
    ''' anything, so that page gets no row at all.
    ''' </summary>
    Private Sub ExtractResearchGatePublicationInfoFromSocSciBotPage(ByRef sHTMLFile As String, _
                                                                     ByRef swPublicationsOut As StreamWriter)
        'This routine extracts SocSciBot publication info including ResearchGate-specific fields
        'from a ResearchGate publication page that has been downloaded and saved by SocSciBot.

        Dim iPos1 As Integer
        Dim iPos2 As Integer
        Dim sURL As String
        Dim sDocNo As String
        Dim sPublicationTitle As String
        Dim sPublicationDate As String
        Dim sDoi As String
        Dim sFirstAuthor As String
        Dim sFullTextUploadDate As String
        Dim sfulltextavailable As String
        Dim sConference As String
        Dim sJournal As String
        Dim sCitations As String
        Dim sReferences As String
        Dim sComments As String
        Dim sProjects As String

        ' The URL is everything from the first "http" in the saved file up to the next carriage
        ' return. The saved file starts with the crawler's own header lines, so this is the first
        ' URL on the page.
        iPos1 = sHTMLFile.IndexOf("http")
        If iPos1 < 0 Then Exit Sub
        iPos2 = iPos1
        iPos2 = sHTMLFile.IndexOf(vbCr, iPos2)
        If iPos2 < 0 Then Exit Sub
        sURL = sHTMLFile.Substring(iPos1, iPos2 - iPos1)
        sDocNo = WoSandScopus.s_ExtractTextBetweenTwoStrings(sHTMLFile, "<DOCNO>", "</DOCNO>")
        sPublicationTitle = WoSandScopus.s_ExtractTextBetweenTwoStrings(sHTMLFile, "<meta property=""citation_title"" content=""", """").Trim
        sPublicationTitle = WebCitationSearch.s_StripQuotes(modBasicFileOperations.s_StripLfCrTab(sPublicationTitle))
        ' Takes the page title as a fallback when the citation_title meta tag gives nothing. The
        ' title text is cut off at " - ResearchGate".
        If sPublicationTitle = "" Then
            'Missing title has been seen (id=77022568) so looking for an alternative title
            sPublicationTitle = WoSandScopus.s_ExtractTextBetweenTwoStrings(sHTMLFile, "<title>", " - ResearchGate").Trim
        End If

        ' Takes the first "date" key in the page's embedded JSON. Later keys with the same name
        ' are ignored.
        sPublicationDate = WoSandScopus.s_ExtractTextBetweenTwoStrings(sHTMLFile, """date"":""", """").Trim
        sFirstAuthor = WoSandScopus.s_ExtractTextBetweenTwoStrings(sHTMLFile, "<meta property=""citation_author"" content=""", """ />").Trim
        sDoi = WoSandScopus.s_ExtractTextBetweenTwoStrings(sHTMLFile, "<meta property=""citation_doi"" content=""", """ />").Trim
        sFullTextUploadDate = WoSandScopus.s_ExtractTextBetweenTwoStrings(sHTMLFile, "<meta property=""citation_publication_date"" content=""", """ />").Trim
        sConference = WoSandScopus.s_ExtractTextBetweenTwoStrings(sHTMLFile, """conference"":{""title"":""", """").Trim
        sJournal = WoSandScopus.s_ExtractTextBetweenTwoStrings(sHTMLFile, """journal"":{""title"":""", """").Trim
        ' The count fields are read as the raw JSON value up to the next comma and kept as text.
        ' They are not converted to numbers.
        sCitations = WoSandScopus.s_ExtractTextBetweenTwoStrings(sHTMLFile, """citationsCount"":", ",").Trim
        sReferences = WoSandScopus.s_ExtractTextBetweenTwoStrings(sHTMLFile, """referencesCount"":", ",").Trim
        sComments = WoSandScopus.s_ExtractTextBetweenTwoStrings(sHTMLFile, """Comments"":", ",").Trim
        sProjects = WoSandScopus.s_ExtractTextBetweenTwoStrings(sHTMLFile, """projectsCount"":", ",").Trim

        ' The full-text flag depends only on whether a "date" value was found. It is "Y" for any
        ' non-empty date and "N" otherwise.
        If sPublicationDate <> "" Then sfulltextavailable = "Y" Else sfulltextavailable = "N"
        ' The fields are joined with tabs in this exact order, so adding or moving a field changes
        ' every column after it.
        swPublicationsOut.WriteLine(sDocNo & vbTab _
                                    & sHTMLFile.Length & vbTab _
                                    & sURL & vbTab _
                                    & sPublicationTitle & vbTab _
                                    & sFirstAuthor & vbTab _
                                    & sPublicationDate & vbTab _
                                    & sFullTextUploadDate & vbTab _
                                    & sDoi & vbTab _
                                    & sfulltextavailable & vbTab _
                                    & sJournal & vbTab _
                                    & sConference & vbTab _
                                    & sCitations & vbTab _
                                    & sReferences & vbTab _
                                    & sProjects & vbTab _
                                    & sComments)


    End Sub

    ''' <summary>
    ''' Writes the 12 column names for the GBIF dataset file. Any data row for this file has to use
    ''' the same order. The spellings are written as they stand, and anything that reads the file by
    ''' column name depends on them.
    ''' </summary>
    Private Sub WriteGBIFDataDetsInfoHeader(ByRef swGBIFDatasetOut As StreamWriter)

        swGBIFDatasetOut.WriteLine("DatasetKey" & vbTab _
                                   & "PublishingOrganizationKey" & vbTab _
                                   & "DOI" & vbTab _
                                   & "Type" & vbTab _
                                   & "Title" & vbTab _
                                   & "sDescription" & vbTab _
                                   & "Langauge" & vbTab _
                                   & "NumConstituents" & vbTab _
                                   & "Homepage" & vbTab _
                                   & "Citation" & vbTab _
                                   & "Created" & vbTab _
                                   & "Modified" _
                                   )

    End Sub

    ''' <summary>
    ''' Writes the 5 column names for the GBIF page file.
    ''' </summary>
    Private Sub WriteGBIFDataPageInfoHeader(ByRef swGBIFDatasetOut As StreamWriter)

        swGBIFDatasetOut.WriteLine("SocSciBotID" & vbTab _
                                   & "URL" & vbTab _
                                   & "Title" & vbTab _
                                   & "Doi" & vbTab _
                                   & "Citation" _
                                   )

    End Sub


    Private Sub WriteResearchGatePublicationInfoHeader(ByRef swPublicationsOut As StreamWriter)
        swPublicationsOut.WriteLine("SocSciBotID" & vbTab _
                                     & "PageSize" & vbTab _
                                     & "URL" & vbTab _
                                     & "Title" & vbTab _
                                     & "FirstAuthor" & vbTab _
                                     & "FullTextUploadDate" & vbTab _
                                     & "PubDate" & vbTab _
                                     & "DOI" & vbTab _
                                     & "FullText" & vbTab _
                                     & "Journal" & vbTab _
                                     & "Conference" & vbTab _
                                     & "Citations" & vbTab _
                                     & "References" & vbTab _
                                     & "Projects" & vbTab _
                                     & "Comments")
    End Sub

    ''' <summary>
    ''' Writes one line of 37 tab-separated fields for a saved ResearchGate institution stats page.
    ''' These are 17 summary fields followed by 10 downloading members and 10 viewing members. The
    ''' line is built with Write and ended by the WriteLine at the end of the method.
    ''' </summary>
    Private Sub ExtractResearchGateInstitutionalStatsProfileInfoAspectsFromSocSciBotSavedPage(ByRef sHTMLFile As String,
                                                                                             ByRef swInstitutionStatsOut As StreamWriter)

        Dim iPos As Integer
        Dim iPos1 As Integer
        Dim iPos2 As Integer
        Dim sURL As String
        Dim sTitle As String
        Dim sCountry As String
        Dim sTotalDownloads As String
        Dim sTotalViews As String
        ' -1 means "not found on the page". This keeps a missing count distinct from a real count
        ' of zero in the output.
        Dim iTotalDownloads As Integer = -1
        Dim iTotalViews As Integer = -1
        Dim sTopDownloadingCountry(2) As String
        Dim iTopDownloadingCountryDownloads(2) As Integer
        Dim sTopViewingCountry(2) As String
        Dim iTopViewingCountryViews(2) As Integer
        Dim sDownloadingMember(9) As String
        Dim sViewingMember(9) As String
        Dim m As Integer

        ' The helper only overwrites the country counts it finds, so slots it does not fill keep
        ' this -1.
        For m = 0 To 2
            iTopDownloadingCountryDownloads(m) = -1
            iTopViewingCountryViews(m) = -1
        Next

        ' If there is no URL line, the method returns without writing, so the page gets no row.
        iPos = sHTMLFile.IndexOf("http")
        If iPos < 0 Then Exit Sub
        iPos1 = iPos
        iPos2 = sHTMLFile.IndexOf(vbCr, iPos1)
        If iPos2 < 0 Then Exit Sub
        sURL = sHTMLFile.Substring(iPos1, iPos2 - iPos1)
        iPos = iPos2

        iPos = sHTMLFile.IndexOf("<title>", iPos)
        If iPos > 0 Then
            iPos1 = iPos + 7
            iPos2 = sHTMLFile.IndexOf("</title>", iPos1)
            If iPos2 > 0 Then
                sTitle = sHTMLFile.Substring(iPos1, iPos2 - iPos1)
            End If
        Else
            ' A failed title search leaves iPos at -1, and IndexOf rejects a negative start index.
            ' The later searches therefore start at offset 100, or at the end of a shorter page.
            iPos = Math.Min(100, sHTMLFile.Length)
        End If
        iPos1 = sHTMLFile.IndexOf("<div class=""meta"" itemprop=""location"">", iPos)
        If iPos1 > 0 Then
            ' 38 is the length of the location div marker, so the country text starts right after
            ' it.
            iPos1 = iPos1 + 38
            ' Every later search starts from this point. The download, view and top-list sections
            ' are therefore only found if they appear after the location block, or after the title
            ' when there is no location.
            iPos = iPos1
            iPos2 = sHTMLFile.IndexOf("</div>", iPos1)
            If iPos2 > 0 Then
                sCountry = modBasicFileOperations.s_StripLfCrTab(TextProcessing.s_ChopBeforeLastComma(sHTMLFile.Substring(iPos1, iPos2 - iPos1))).Trim
            End If
        End If

        ' The search starts from iPos, not from iPos1, so the views search below does not depend
        ' on whether this section was found.
        iPos1 = sHTMLFile.IndexOf("""Downloads of members' publications""", iPos) ' Format 01Mar2024
        If iPos1 > 0 Then
            ' Moves the start past the label. The totalCount key searched for next has to begin
            ' after this point.
            iPos1 = iPos1 + 38
            iPos1 = sHTMLFile.IndexOf("""totalCount"":""", iPos1)
            If iPos1 > 0 Then
                ' 14 is the length of "totalCount":". The closing quote is searched from one
                ' character further on, so the value is at least one character long.
                iPos1 = iPos1 + 14
                iPos2 = sHTMLFile.IndexOf("""", iPos1 + 1)
                If iPos2 > 0 Then
                    ' Thousands separators are removed before conversion, so "1,234" becomes 1234.
                    ' Val reads only the leading number, and text with no leading number gives 0.
                    sTotalDownloads = sHTMLFile.Substring(iPos1, iPos2 - iPos1).Trim.Replace(",", "")
                    Try
                        ' Val returns a Double. CInt throws for values beyond the Integer range,
                        ' and the empty Catch then leaves the -1 in place.
                        iTotalDownloads = CInt(Val(sTotalDownloads))
                    Catch ex As Exception
                    End Try
                End If
            End If
        End If
        ' Same steps as the downloads block, applied to the views section.
        iPos1 = sHTMLFile.IndexOf("""Views of members' publications""", iPos) ' Format 01Mar2024
        If iPos1 > 0 Then
            iPos1 = iPos1 + 38
            iPos1 = sHTMLFile.IndexOf("""totalCount"":""", iPos1)
            If iPos1 > 0 Then
                iPos1 = iPos1 + 14
                iPos2 = sHTMLFile.IndexOf("""", iPos1 + 1)
                If iPos2 > 0 Then
                    sTotalViews = sHTMLFile.Substring(iPos1, iPos2 - iPos1).Trim.Replace(",", "")
                    Try
                        iTotalViews = CInt(Val(sTotalViews))
                    Catch ex As Exception
                    End Try
                End If
            End If
        End If

        'Top 3 country downloaders
        Call ExtractCountriesOrInstitutionsFromSection(sHTMLFile, "<h4>Top downloading countries</h4>", "<hr/>", iPos, _
                                    sTopDownloadingCountry, iTopDownloadingCountryDownloads)

        'Top 3 country viewers
        Call ExtractCountriesOrInstitutionsFromSection(sHTMLFile, "<h4>Top viewing countries</h4>", "<hr/>", iPos, _
                                    sTopViewingCountry, iTopViewingCountryViews)

        'Top 10 downloaders
        Call ExtractPopularMembersFromSection(sHTMLFile, "by publication downloads</span>", "</table>", iPos, sDownloadingMember)

        'Top 10 viewers
        Call ExtractPopularMembersFromSection(sHTMLFile, "by publication views</span>", "</table>", iPos, sViewingMember)

        ' Fields that were never found are Nothing and come out as empty text. Counts that were
        ' never found come out as -1.
        swInstitutionStatsOut.Write(sURL & vbTab & _
                                    sTitle & vbTab & _
                                    sCountry & vbTab & _
                                    iTotalDownloads & vbTab & _
                                    sTopDownloadingCountry(0) & vbTab & _
                                    iTopDownloadingCountryDownloads(0) & vbTab & _
                                    sTopDownloadingCountry(1) & vbTab & _
                                    iTopDownloadingCountryDownloads(1) & vbTab & _
                                    sTopDownloadingCountry(2) & vbTab & _
                                    iTopDownloadingCountryDownloads(2) & vbTab & _
                                    iTotalViews & vbTab & _
                                    sTopViewingCountry(0) & vbTab & _
                                    iTopViewingCountryViews(0) & vbTab & _
                                    sTopViewingCountry(1) & vbTab & _
                                    iTopViewingCountryViews(1) & vbTab & _
                                    sTopViewingCountry(2) & vbTab & _
                                    iTopViewingCountryViews(2))
        'Top 10 downloaders
        For m = 0 To 9
            ' Exactly 10 member columns are always written, including empty ones, so every row has
            ' the same number of fields.
            swInstitutionStatsOut.Write(vbTab & sDownloadingMember(m))
        Next m
        'Top 10 viewers
        For m = 0 To 9
            swInstitutionStatsOut.Write(vbTab & sViewingMember(m))
        Next m

        ' Ends the row started by the Write calls above.
        swInstitutionStatsOut.WriteLine()

    End Sub


    ''' <summary>
    ''' Fills sMemberName with up to 10 member names, taken from the facility-top-member table rows
    ''' between sStartText and sEndText. Each name comes from the alt attribute inside its row.
    ''' sMemberName must have at least 10 elements.
    ''' </summary>
    Private Sub ExtractPopularMembersFromSection(ByRef sHTMLFile As String,
                                                 ByRef sStartText As String,
                                                 ByRef sEndText As String,
                                                 ByVal iPos As Integer,
                                                 ByRef sMemberName() As String)
        'This routine extracts the top popular downloaders and viewers of a ResearchGate Institution BIME profile.
        'EXAMPLE
        '<tr class="facility-top-member">
        '<td class="member-container">
        'Top 1: Name deleted for privacy
        '</td>
        '<td class="value" style="white-space: pre">       
        '<div>
        '<a href="/profile/EXAMPLE_NAME_DELETED_FOR_PRIVACY" title="View profile">
        '<img class="profile" height="90px" src="//EXAMPLE_NAME_DELETED_FOR_PRIVACY/public.pf?file_id=394509484&amp;size=large&amp;photoId=394509484" alt="Name deleted for privacy"/></a>
        '<a href="/profile/EXAMPLE_NAME_DELETED_FOR_PRIVACY" title="View profile">
        'Name deleted for privacy</a>
        '</div>
        '</td>
        '</tr>

        Dim iTopMemberStartPos As Integer
        Dim iStartPos As Integer
        Dim iEndPos As Integer
        Dim i As Integer
        Dim j1 As Integer
        Dim j2 As Integer
        Dim iTopN As Integer = 10

        ' Slots for rows that are not found stay empty rather than Nothing.
        For i = 0 To iTopN - 1
            sMemberName(i) = ""
        Next

        iStartPos = sHTMLFile.IndexOf(sStartText, iPos)
        i = 0 'Array index
        ' A start marker at position 0 is treated as not found. The saved file never starts with
        ' page content, so this makes no difference in practice.
        If iStartPos > 0 Then
            iStartPos = iStartPos + sStartText.Length
            iEndPos = sHTMLFile.IndexOf(sEndText, iStartPos)
            If iEndPos > 0 Then
                iTopMemberStartPos = iStartPos
                ' i advances on every pass, even when no row is found. The loop therefore always
                ' runs exactly 10 times and then stops, and it does not spin when the section has
                ' fewer rows.
                Do While i < iTopN
                    ' After a row has been read, iTopMemberStartPos holds that row's </tr>, so the
                    ' next search continues after it. After a miss, it is unchanged and the same
                    ' search simply fails again.
                    iStartPos = sHTMLFile.IndexOf("<tr class=""facility-top-member""", iTopMemberStartPos + 1)
                    If iStartPos > 0 AndAlso iStartPos < iEndPos Then
                        ' The step of 20 only needs to land inside the row's opening tag. Both the
                        ' </tr> and the alt searches then start within the row.
                        iStartPos = iStartPos + 20
                        iTopMemberStartPos = sHTMLFile.IndexOf("</tr>", iStartPos)
                        ' A row counts only if its </tr> comes before the end of the section.
                        ' Otherwise the next table's rows would be taken.
                        If iTopMemberStartPos > 0 AndAlso iTopMemberStartPos < iEndPos Then
                            j1 = sHTMLFile.IndexOf(""" alt=""", iStartPos + 1)
                            If j1 > 0 AndAlso j1 < iTopMemberStartPos Then
                                ' 7 is the length of " alt=", so j1 points at the first character
                                ' of the name.
                                j1 = j1 + 7
                                j2 = sHTMLFile.IndexOf("""", j1 + 1)
                                ' The name has to close before the row's </tr>, so an image from a
                                ' later row is never used.
                                If j2 > 0 AndAlso j2 < iTopMemberStartPos Then
                                    sMemberName(i) = modBasicFileOperations.s_StripLfCrTab(sHTMLFile.Substring(j1, j2 - j1).Trim)
                                End If
                            End If
                        End If
                    End If
                    i = i + 1
                Loop
            End If
        End If

    End Sub


    ''' <summary>
    ''' Fills up to 3 name and count pairs from the value spans between sStartText and sEndText.
    ''' Both arrays need at least 3 elements. Slots that are not found keep whatever the caller put
    ''' in them, so the caller must initialise them first.
    ''' </summary>
    Private Sub ExtractCountriesOrInstitutionsFromSection(ByRef sHTMLFile As String,
                                                          ByRef sStartText As String,
                                                          ByRef sEndText As String,
                                                          ByVal iPos As Integer,
                                                          ByRef sTopDownloadingCountry() As String,
                                                          ByRef iTopDownloadingCountryDownloads() As Integer)
        'This routine extracts the top 3 country (or institution) downloaders and viewers of a ResearchGate Institution BIME profile.
        'EXAMPLE
        ' <h4>Top downloading countries</h4>
        '<div class="c-property__label">
        '<span class="value">108</span>
        'France
        '</div>

        Dim iStartPos As Integer
        Dim iEndPos As Integer
        Dim i As Integer
        Dim j As Integer

        iStartPos = sHTMLFile.IndexOf(sStartText, iPos)
        i = 0 'Array index
        If iStartPos > 0 Then
            iStartPos = iStartPos + sStartText.Length
            iEndPos = sHTMLFile.IndexOf(sEndText, iStartPos)
            If iEndPos > 0 Then
                ' i advances on every pass, so at most 3 spans are tried whether or not each one
                ' is found.
                Do While i < 3 'Only the top 3 values are required
                    ' Searching from one past the previous position makes each pass move forward
                    ' in the file.
                    iStartPos = sHTMLFile.IndexOf("<span class=""value"">", iStartPos + 1) ' Format 01Mar2024
                    If iStartPos > 0 AndAlso iStartPos < iEndPos Then
                        ' 20 is the length of <span class="value">, so iStartPos points at the
                        ' number.
                        iStartPos = iStartPos + 20
                        j = sHTMLFile.IndexOf("</span>", iStartPos)
                        If j > 0 AndAlso j < iEndPos Then
                            ' Commas are removed before Val, so "1,108" becomes 1108. A value with
                            ' no leading digits gives 0, not -1.
                            Dim s As String = sHTMLFile.Substring(iStartPos, j - iStartPos).Trim.Replace(",", "")
                            Try
                                ' An out-of-range value throws in CInt. The empty Catch keeps the
                                ' caller's value for that slot, while the name below is still
                                ' read.
                                iTopDownloadingCountryDownloads(i) = CInt(Val(s))
                            Catch ex As Exception

                            End Try
                            ' 7 is the length of </span>. The name is the text between the count's
                            ' </span> and the next </div>, as in the France example.
                            iStartPos = j + 7
                            j = sHTMLFile.IndexOf("</div>", iStartPos)
                            ' A name whose </div> lies past the section end is skipped, but its
                            ' count has already been stored.
                            If j > 0 AndAlso j < iEndPos Then
                                sTopDownloadingCountry(i) = sHTMLFile.Substring(iStartPos, j - iStartPos).Trim
                            End If
                        End If
                    End If
                    i = i + 1
                Loop
            End If
        End If

    End Sub

    ''' <summary>
    ''' Writes one line per Academia.edu institution page with 5 fields: URL, title, people,
    ''' documents and the number of user_count spans. If the page has no URL line, nothing is
    ''' written.
    ''' </summary>
    Private Sub ExtractAcademiaInstitutionalProfileInfoAspectsFromSocSciBotSavedPage(ByRef sHTMLFile As String, _
                                                                                     ByRef swInstitutionOut As StreamWriter)
        'This routine extracts institutional profile info from an Academia.edu institutional profile
        'page and writes a tab separated line for it.
        'The page has been downloaded and saved by SocSciBot.

        Dim iPos As Integer
        Dim iPos1 As Integer
        Dim iPos2 As Integer
        Dim sURL As String
        Dim sTitle As String
        Dim iFollowers As Integer = 0
        Dim iPeople As Integer = 0
        Dim iDocuments As Integer = 0
        Dim sSegment As String
        Dim sTempSegment As String
        Dim iDocPos As Integer

        iPos = sHTMLFile.IndexOf("http")
        If iPos < 0 Then Exit Sub
        iPos1 = iPos
        iPos2 = sHTMLFile.IndexOf(vbCr, iPos1)
        If iPos2 < 0 Then Exit Sub
        sURL = sHTMLFile.Substring(iPos1, iPos2 - iPos1)
        iPos = iPos2
        iPos = sHTMLFile.IndexOf("<title>", iPos)
        If iPos > 0 Then
            iPos1 = iPos + 7
            iPos2 = sHTMLFile.IndexOf(" - Academia.edu</title>", iPos1)
            If iPos2 > 0 Then
                sTitle = sHTMLFile.Substring(iPos1, iPos2 - iPos1)
            Else
                ' Pages without the " - Academia.edu" title suffix are checked for the not-found
                ' heading. If that heading is absent, the title stays empty and the page is still
                ' scanned.
                If sHTMLFile.IndexOf("<h1>Page Not Found</h1>") > 0 Then
                    sTitle = "PAGE NOT FOUND"
                    ' Starting the user_count search within the last 20 characters finds nothing.
                    ' A missing page is therefore written with zero counts.
                    iPos = sHTMLFile.Length - 20
                End If
            End If
        Else
            ' Same reason as in the ResearchGate method: iPos is -1 here and cannot be used as a
            ' start index.
            iPos = Math.Min(100, sHTMLFile.Length)
            If sHTMLFile.IndexOf("<h1>Page Not Found</h1>") > 0 Then
                sTitle = "PAGE NOT FOUND"
                iPos = sHTMLFile.Length - 20
            End If
        End If

        iPos1 = sHTMLFile.IndexOf("<span class=""user_count"">", iPos)
        ' Every user_count span adds 1 to iFollowers and may add to the people and document
        ' totals. The totals are summed over all spans.
        Do While iPos1 > 0
            ' 25 is the length of <span class="user_count">. The segment runs to the next "<", so
            ' only plain text inside the span is read.
            iPos1 = iPos1 + 25
            iPos2 = sHTMLFile.IndexOf("<", iPos1)
            If iPos2 > 0 Then
                iFollowers = iFollowers + 1
                sSegment = modBasicFileOperations.s_StripLfCrTab(sHTMLFile.Substring(iPos1, iPos2 - iPos1)).Trim

                sTempSegment = sSegment
                ' "person" is tried first so that "1 person" is handled; "people" covers the
                ' plural.
                iDocPos = sTempSegment.IndexOf("person")
                If iDocPos < 0 Then
                    iDocPos = sTempSegment.IndexOf("people")
                End If
                ' The slice stops one character before the word, which drops the space. "12
                ' people" gives "12", and Val returns 12. A word at position 0 adds nothing.
                If iDocPos > 0 Then
                    iPeople = CInt(iPeople + Val(sTempSegment.Substring(0, iDocPos - 1)))
                End If
                sTempSegment = sSegment
                ' For example, "3 people, 45 documents" is cut to "3 people, 45". The text after
                ' its last space, " 45", gives Val 45.
                iDocPos = sTempSegment.IndexOf("document")
                If iDocPos > 0 Then
                    sTempSegment = sTempSegment.Substring(0, iDocPos - 1)
                    iDocPos = sTempSegment.LastIndexOf(" ")
                    If iDocPos > 0 Then
                        sTempSegment = sTempSegment.Substring(iDocPos)
                    End If
                    iDocuments = CInt(iDocuments + Val(sTempSegment))
                End If

            End If
            ' The next search starts after the current marker, so each span is counted once and
            ' the loop ends when no more are found.
            iPos1 = sHTMLFile.IndexOf("<span class=""user_count"">", iPos1)
        Loop
        swInstitutionOut.WriteLine(sURL & vbTab & sTitle & vbTab _
                                   & iPeople & vbTab _
                                   & iDocuments & vbTab _
                                   & iFollowers)

    End Sub

    ''' <summary>
    ''' Writes one line of 8 tab-separated fields for a saved Google Code page. The labels list goes
    ''' into sCodeLicense and the code-license link text into sLastUpdate, and the output takes them
    ''' in that order.
    ''' </summary>
    Private Sub ExtractGoogleCodeOtherInfoAspectsFromSocSciBotSavedPage(ByRef sHTMLFile As String, _
                                                                        ByRef swInfoOut As StreamWriter)
        'This routine extracts other info aspects from a Google Code other page 
        '(https://code.google.com/p/google-refine/downloads/detail?name=google-refine-2.5-r2407.tar.gz or, 
        'https://code.google.com/p/emd52w33dn2dcktf/downloads/detail)
        '.It captures information stored in the line identifying the downloaded file, after the <DOCNO> line,
        'and then writes a csv Google Code format file for importing into SocSciBot.
        'The page has been downloaded and saved by SocSciBot.

        'Sample extracted HTML lines
        '-------------------- Project page Test -----------------
        '<DOCNO>https://code.google.com/p/google-refine/downloads/</DOCNO>
        '<DOCHDR>
        'HTTP/1.1 200 OK
        'X-Content-Type-Options: nosniff
        'Pragma: no-cache
        'Expires: Mon, 01 Jan 1990 00:00:00 GMT
        'Content-Disposition: attachment; filename="f.txt"
        'Accept-Ranges: bytes
        'Date: Thu, 24 Sep 2015 08:31:33 GMT
        'Alternate-Protocol: 80:quic
        'Connection: keep-alive
        'Server: GSE
        'Content-Type: text/plain; charset=UTF-8
        'Cache-Control: no-cache, must-revalidate
        'Content-Length: 23492
        'Vary: Accept-Encoding

        '------------------- Version Test ---------------------------
        '<DOCNO>https://code.google.com/p/google-refine/downloads-list?num=500&start=500</DOCNO>
        '<DOCHDR>
        'HTTP/1.1 200 OK
        'X-Frame-Options: SAMEORIGIN
        'Content-Security-Policy-Report-Only: default-src https:; connect-src https: wss:; font-src https: data:; frame-ancestors 'none'; img-src https: data:; media-src https:; object-src https:; script-src 'unsafe-inline' https:; style-src 'unsafe-inline' https:; report-uri /cspreport
        'Date: Thu, 06 Oct 2011 07:04:16 GMT
        'Pragma: no-store, no-cache
        'Expires: Fri, 01 Jan 1990 00:00:00 GMT
        'Content-Type: text/html; charset=utf-8
        'Server: fpc/3.0
        'Cache-Control: private, max-age=0, must-revalidate
        'X-Content-Type-Options: nosniff
        'X-XSS-Protection: 1; mode=block
        'X-Frame-Options: SAMEORIGIN
        'Alternate-Protocol: 443:quic
        'Transfer-Encoding: chunked

        Dim sURL As String
        Dim sFirstAuthor As String
        Dim sDocNo As String
        Dim sDescription As String
        Dim sComments As String
        Dim sLabels As String
        Dim sCodeLicense As String
        Dim sLastUpdate As String
        Dim iLastPos As Integer
        Dim iPos As Integer


        sURL = modBasicFileOperations.s_TextInMiddle(sHTMLFile, "<DOCHDR>", "Pragma:").Trim
        If sURL = "" Then
            'Format for version pages (examples https://code.google.com/p/emd52w33dn2dcktf/downloads/list 18/4/2019)
            sURL = modBasicFileOperations.s_TextInMiddle(sHTMLFile, "<DOCHDR>", "X-Content-Type-Options:").Trim
        End If
        sDocNo = modBasicFileOperations.s_TextInMiddle(sHTMLFile, "<DOCNO>", "</DOCNO>").Trim
        sFirstAuthor = modBasicFileOperations.s_TextInMiddle(sHTMLFile, "<span itemprop=""name"">", "</span>")
        sDescription = modBasicFileOperations.s_TextInMiddle(sHTMLFile, "<span itemprop=""description"">", "</span>")
        sComments = modBasicFileOperations.s_TextInMiddle(sHTMLFile, "<span id=""star_count"">", "</span>")
        sLabels = modBasicFileOperations.s_TextInMiddle(sHTMLFile, "<b>Labels</b><br/>", "</span>")
        ' Each label is the text between the last ">" before a "</a>" and that "</a>". Each label
        ' is followed by a comma, so a non-empty list always ends with one.
        If sLabels <> "" Then
            iPos = sLabels.IndexOf("</a>")
            Do While iPos > 0
                ' LastIndexOf with a start index searches backwards from the "</a>". This finds
                ' the end of that link's opening tag.
                iLastPos = sLabels.LastIndexOf(">", iPos)
                If iLastPos > 0 Then
                    sCodeLicense = sCodeLicense & modBasicFileOperations.s_StripLfCrTab(sLabels.Substring(iLastPos + 1, iPos - iLastPos - 1)).Trim & ","
                End If
                ' Searching past the 4-character "</a>" moves to the next label and ends the loop
                ' when none is left.
                iPos = sLabels.IndexOf("</a>", iPos + 4)
            Loop
        End If
        ' sLabels is reused here for the code-license block. Only the text after its last ">" is
        ' kept.
        sLabels = modBasicFileOperations.s_TextInMiddle(sHTMLFile, "<b>Code license</b>", "</a>")
        If sLabels <> "" Then
            iLastPos = sLabels.LastIndexOf(">")
            If iLastPos > 0 Then
                sLastUpdate = modBasicFileOperations.s_StripLfCrTab(sLabels.Substring(iLastPos + 1)).Trim
            End If
        End If

        swInfoOut.WriteLine(sURL & vbTab & sDocNo & vbTab _
                            & sHTMLFile.Length & vbTab _
                            & sFirstAuthor & vbTab & sDescription & vbTab _
                            & sLastUpdate & vbTab _
                            & sComments & vbTab _
                            & sCodeLicense)


    End Sub


    ''' <summary>
    ''' Writes one line of 24 tab-separated fields for a saved Google Patents page. The column order
    ''' matches ExtractGooglePatentInfoAspectsFromSocSciBotSavedPageHeaders.
    ''' </summary>
    Private Sub ExtractGooglePatentInfoAspectsFromSocSciBotSavedPage(ByRef sHTMLFile As String, _
                                                                        ByRef swInfoOut As StreamWriter)
        'This routine extracts other info aspects from a Google Patent other page 
        '(https://www.google.com/patents/US2629710 or
        'https://patents.google.com/patent/US2629710A/en)
        '.It captures information stored in the line identifying the downloaded page, after the <DOCNO> line,
        'and then writes a csv Google Patent format file for importing into SocSciBot.
        'The page has been downloaded and saved by SocSciBot.

        'Sample retained extracted HTML lines
        '-------------------- Patent page Test -----------------
        '<DOCNO>https://www.google.com/patents/US2629710</DOCNO>
        '<DOCHDR>
        'HTTP/1.1 200 OK
        'X-Content-Type-Options: nosniff
        'Pragma: no-cache
        'Expires: Mon, 01 Jan 1990 00:00:00 GMT
        'Content-Disposition: attachment; filename="f.txt"
        'Accept-Ranges: bytes
        'Date: 18 Apr 2019 06:41:19 GMT
        'Server: GSE
        'Content-Type: text/html; charset=UTF-8
        'Cache-Control: no-cache, must-revalidate
        'X-XSS-Protection: 1; mode=block
        'X-Frame-Options: SAMEORIGIN
        'Alternate-Protocol: 80:quic
        'Content-Length: 127092
        'Vary: Accept-Encoding
        'Content-Encoding: gzip


        'DOCNO>https://patents.google.com/patent/US2629710A/en</DOCNO>
        '<DOCHDR>
        'HTTP/1.1 200 OK
        'X-Frame-Options: SAMEORIGIN
        'Content-Type-Options: nosniff
        'X-XSS-Protection: 1; mode=block
        'Strict-Transport-Security: max-age=31536000
        'Expires: Tue, 05 Dec 2017 23:02:04 GMT
        'Date: Tue, 05 Dec 2017 23:02:04 GMT
        'Cache-Control: public, max-age=0, no-transform
        'Content-Type: text/html; charset=UTF-8
        'P3P: CP="This is not a P3P policy! See g.co/p3phelp for more info."
        'Server: GSE
        'Alt-Svc: quic=":443"; ma=2592000; v="41,39,38,37,35"
        'Accept-Ranges: none
        'Vary: Accept-Encoding
        'Transfer-Encoding: chunked

        Dim sURL As String
        Dim sDocNo As String
        Dim sPatentName As String
        Dim sPatentNumber As String
        Dim sPatentType As String
        Dim sApplicationNumber As String
        Dim sPublicationDate As String
        Dim sFilingDate As String
        Dim sPriorityDate As String
        Dim sFeeStatus As String
        Dim sPatentNumber2 As String
        Dim sInventors As String
        Dim sOriginalAssignee As String
        Dim sUSClassifications As String
        Dim sInternationalClassifications As String
        Dim sCooperativeClassifications As String
        Dim sEuropeanClassifications As String
        Dim sClassifications As String
        Dim sPatentCitations As String
        Dim sNonpatentCitations As String
        Dim sReferencedBy As String
        Dim sLegalEvents As String
        Dim sLinkList As String
        Dim sNonPatentReferenceList As String
        Dim sNonPatentCitationText As String
        Dim sTempNonPatentCitations As String
        Dim iStartPos As Integer
        Dim iEndPos As Integer

        sURL = modBasicFileOperations.s_TextInMiddle(sHTMLFile, "<DOCHDR>", "X-Frame-Options:").Trim
        ' If there is no X-Frame-Options header, the first line after <DOCHDR> is used.
        If sURL = "" Then
            sURL = modBasicFileOperations.s_TextInMiddle(sHTMLFile, "<DOCHDR>", vbCr).Trim
        End If

        sDocNo = modBasicFileOperations.s_TextInMiddle(sHTMLFile, "<DOCNO>", "</DOCNO>").Trim
        sPatentName = modBasicFileOperations.s_TextInMiddle(sHTMLFile, "<meta name=""DC.title"" content=""", """>")

        ' Get Patent Number
        ' <td class="single-patent-bibdata">US2629710A</td></tr><tr id="type">
        ' Fixed failure to process 'WO20101123998A1 on 06Jun2023
        ' <tr class="patent-bibdata-list-row alternate-patent-number"><td class="patent-bibdata-heading">Publication number</td>
        ' <td class="patent-bibdata-value">WO2011023998A1</td></tr><tr class="patent-bibdata-list-row image-fig-reference-number"><td class="patent-bibdata-heading">Figure number for thumbnail</td><td 
        sPatentNumber = modBasicFileOperations.s_TextInMiddle(sHTMLFile, ">Publication number</td><td class=""single-patent-bibdata"">", "</td>")

        ' Get Publication Type
        ' <tr class="patent-bibdata-list-row kind-code"><td class="patent-bibdata-heading">Publication type</td>
        sPatentType = modBasicFileOperations.s_TextInMiddle(sHTMLFile, ">Publication type</td><td class=""single-patent-bibdata"">", "</td>").Trim

        ' Get Application Number
        'tr class="patent-bibdata-list-row application-number-event-number"><td class="patent-bibdata-heading">Application number</td>
        sApplicationNumber = modBasicFileOperations.s_TextInMiddle(sHTMLFile, ">Application number</td><td class=""single-patent-bibdata"">", "</td>").Trim

        ' Get Publication Date
        'tr class="patent-bibdata-list-row publication-date-event-date"><td class="patent-bibdata-heading">Publication date</td>
        sPublicationDate = modBasicFileOperations.s_TextInMiddle(sHTMLFile, ">Publication date</td><td class=""single-patent-bibdata"">", "</td>").Trim

        ' Get Filing Date
        'tr class="patent-bibdata-list-row filing-date-event-date"><td class="patent-bibdata-heading">Filing date</td>
        sFilingDate = modBasicFileOperations.s_TextInMiddle(sHTMLFile, ">Filing date</td><td class=""single-patent-bibdata"">", "</td>").Trim

        ' Get Priority Date
        ' tr class="patent-bibdata-list-row priority-date-event-date"><td class="patent-bibdata-heading">Priority date<
        sPriorityDate = modBasicFileOperations.s_TextInMiddle(sHTMLFile, ">Priority date<", "</tr>")
        ' The priority date is found in two steps: first the whole row, then the value cell within
        ' it. Any markup between the heading and the value cell is therefore tolerated.
        If sPriorityDate <> "" Then
            sPriorityDate = modBasicFileOperations.s_TextInMiddle(sPriorityDate, "single-patent-bibdata"">", "</td>")
        End If

        ' Get Fee Status
        'tr class="patent-bibdata-list-row maintenance-fee-event-date"><td class="patent-bibdata-heading">Fee status<
        sFeeStatus = modBasicFileOperations.s_TextInMiddle(sHTMLFile, ">Fee status<", "</tr>")
        ' Same two-step lookup as the priority date.
        If sFeeStatus <> "" Then
            sFeeStatus = modBasicFileOperations.s_TextInMiddle(sFeeStatus, "single-patent-bibdata"">", "</td>")
        End If

        ' Get the other data fields
        sPatentNumber2 = WoSandScopus.s_StripTagsFromHTML(modBasicFileOperations.s_TextInMiddle(sHTMLFile, "<tr class=""patent-bibdata-list-row alternate-patent-number""><td class=""patent-bibdata-heading"">Publication number</td>", "</td>")).Trim

        sInventors = WoSandScopus.s_StripTagsFromHTML(modBasicFileOperations.s_TextInMiddle(sHTMLFile, "Inventors</td><td>", "</td>")).Trim

        ' <dd id="assignees">Google Inc</dd></dl>
        sOriginalAssignee = WoSandScopus.s_StripTagsFromHTML(modBasicFileOperations.s_TextInMiddle(sHTMLFile, "Original Assignee</td><td>", "</td>")).Trim

        ' <div class="patent-dropdown-title">Patent Citations (19)</div>
        sPatentCitations = modBasicFileOperations.s_TextInMiddle(sHTMLFile, "#backward-citations"">Patent Citations</a> (", ")").Trim

        ' <div class="patent-dropdown-title">Non-Patent Citations (1)</div>
        sNonpatentCitations = modBasicFileOperations.s_TextInMiddle(sHTMLFile, "#npl-citations"">Non-Patent Citations</a> (", ")").Trim

        '  <div class="patent-dropdown-title">Referenced by (2)</div>
        sReferencedBy = modBasicFileOperations.s_TextInMiddle(sHTMLFile, "#forward-citations"">Referenced by</a> (", ")").Trim

        ' <div class="patent-dropdown-title">Classifications</div>
        sClassifications = modBasicFileOperations.s_TextInMiddle(sHTMLFile, "#classifications"">Classifications</a> (", ")").Trim

        ' <div class="patent-dropdown-title">Legal Events</div>
        sLegalEvents = modBasicFileOperations.s_TextInMiddle(sHTMLFile, "#legal-events"">Legal Events</a> (", ")").Trim

        ' U.S. Classification
        ' At July 2024 this is not found
        sUSClassifications = WoSandScopus.s_StripTagsFromHTML(modBasicFileOperations.s_TextInMiddle(sHTMLFile, "<td class=""patent-data-table-td "">U.S. Classification</td>", "</tr>")).Trim
        ' International Classification
        ' At July 2024 this is not found
        sInternationalClassifications = WoSandScopus.s_StripTagsFromHTML(modBasicFileOperations.s_TextInMiddle(sHTMLFile, "<td class=""patent-data-table-td "">International Classification</td>", "</tr>")).Trim

        ' Capture all the Cooperative classifications.
        'Sample line
        '
        '<tr>
        ' <td class="patent-data-table-td patent-classification-table-rowheader">Cooperative Classification
        '</td>
        ' <td class="patent-data-table-td patent-classification-table-value"></td>
        '
        'Or
        '
        ' <td class="patent-data-table-td patent-classification-table-rowheader">Cooperative Classification</td>
        ' <td class="patent-data-table-td patent-classification-table-value">
        'G06K7/1447
        '</td>
        '</tr>
        ' At July2024 this does not always occur and the routine bombs
        sCooperativeClassifications = WoSandScopus.s_StripTagsFromHTML(modBasicFileOperations.s_TextInMiddle(sHTMLFile, "<td class=""patent-data-table-td "">Cooperative Classification</td>", "</tr>")).Trim

        ' Capture all the European classifications.
        'Sample line
        'At July2024 this does not always occur and the routine bombs
        '<td class="patent-data-table-td patent-classification-table-rowheader">European Classification
        '</td>
        sEuropeanClassifications = WoSandScopus.s_StripTagsFromHTML(modBasicFileOperations.s_TextInMiddle(sHTMLFile, "<td class=""patent-data-table-td "">European Classification</td>", "</tr>")).Trim

        ' Capture all the hyperlinks.
        sLinkList = TextProcessing.s_MakeListOfHyperlinksFromText(sHTMLFile, "|")

        ' Capture all the non-patent citations, which occur in the following lines.
        '<span class="patent-section-title">Non-Patent Citations</span>  </h2>
        ' <table class="patent-data-table">
        ' <tr>
        '<td class="patent-data-table-td patent-data-table-citation-id">1</td>
        '<td>...citation text...</td> </tr></table>
        ' </div>
        ' </div>

        sNonPatentReferenceList = modBasicFileOperations.s_TextInMiddle(sHTMLFile, "<span class=""patent-section-title"">Non-Patent Citations</span>", "</table>")
        ' The list is split at each "<tr>". Each slice runs from one "<tr>" to the next, or to the
        ' end of the list for the last row.
        iStartPos = sNonPatentReferenceList.IndexOf("<tr>")
        sTempNonPatentCitations = ""
        ' The loop ends when no further "<tr>" exists, because iStartPos is then set to the list
        ' length. A "<tr>" at position 0 of the list does not start the loop.
        Do While ((iStartPos > 0) _
                 AndAlso (iStartPos < sNonPatentReferenceList.Length))

            iEndPos = iStartPos
            ' Searching 4 characters on, past the current "<tr>", always moves forward.
            iStartPos = sNonPatentReferenceList.IndexOf("<tr>", iEndPos + 4)
            If iStartPos < 0 Then
                iStartPos = sNonPatentReferenceList.Length
            End If
            sNonPatentCitationText = sNonPatentReferenceList.Substring(iEndPos, iStartPos - iEndPos)
            ' The citation text lies between the first </td>, which closes the numbering cell, and
            ' </tr>. For example, "<tr><td ...>1</td><td>Text</td> </tr>" gives "Text".
            sNonPatentCitationText = WoSandScopus.s_StripTagsFromHTML(modBasicFileOperations.s_TextInMiddle(sNonPatentCitationText, "</td>", "</tr>")).Trim

            If sTempNonPatentCitations = "" Then
                sTempNonPatentCitations = sNonPatentCitationText
            Else
                ' Citations are joined with "||". A single "|" already separates the link list
                ' column.
                sTempNonPatentCitations = sTempNonPatentCitations & "||" & sNonPatentCitationText
            End If
        Loop

        'Clean up the data so no issues with a write to file
        If sTempNonPatentCitations.IndexOf("&amp;") >= 0 Then   ' Handles ampersand conversion
            ' &amp; is decoded before &lt; and &gt;. Text that has already been decoded once is
            ' decoded again by the later steps.
            sTempNonPatentCitations = sTempNonPatentCitations.Replace("&amp;", "&")
        End If

        If sTempNonPatentCitations.IndexOf("""") >= 0 Then      ' Handles 2 set of quote marks
            ' Double quotes become single quotes, so the field contains no double quote
            ' characters.
            sTempNonPatentCitations = sTempNonPatentCitations.Replace("""", "'")
        End If

        If sTempNonPatentCitations.IndexOf("&lt;") >= 0 Then   ' Handles less than conversion
            sTempNonPatentCitations = sTempNonPatentCitations.Replace("&lt;", "<")
        End If

        If sTempNonPatentCitations.IndexOf("&gt;") >= 0 Then   ' Handles greater than conversion
            sTempNonPatentCitations = sTempNonPatentCitations.Replace("&gt;", ">")
        End If

        If sTempNonPatentCitations.IndexOf(vbCrLf) >= 0 Then   ' Handles CRLF
            ' CRLF is replaced before lone CR and LF, so each CRLF becomes one space rather than
            ' two.
            sTempNonPatentCitations = sTempNonPatentCitations.Replace(vbCrLf, " ")
        End If

        If sTempNonPatentCitations.IndexOf(vbCr) >= 0 Then   ' Handles CR
            sTempNonPatentCitations = sTempNonPatentCitations.Replace(vbCr, " ")
        End If

        If sTempNonPatentCitations.IndexOf(vbLf) >= 0 Then   ' Handles LF
            sTempNonPatentCitations = sTempNonPatentCitations.Replace(vbLf, " ")
        End If


        ' 24 columns in the same order as the header method. Adding or reordering a field here
        ' needs the same change there.
        swInfoOut.WriteLine(sURL & vbTab & sDocNo & vbTab _
                            & sPatentName & vbTab _
                            & sPatentNumber & vbTab _
                            & sPatentType & vbTab _
                            & sApplicationNumber & vbTab _
                            & sPublicationDate & vbTab _
                            & sFilingDate & vbTab _
                            & sPriorityDate & vbTab _
                            & sFeeStatus & vbTab _
                            & sPatentNumber2 & vbTab _
                            & sInventors & vbTab _
                            & sOriginalAssignee & vbTab _
                            & sUSClassifications & vbTab _
                            & sInternationalClassifications & vbTab _
                            & sCooperativeClassifications & vbTab _
                            & sEuropeanClassifications & vbTab _
                            & sClassifications & vbTab _
                            & sPatentCitations & vbTab _
                            & sNonpatentCitations & vbTab _
                            & sReferencedBy & vbTab _
                            & sLegalEvents & vbTab _
                            & sLinkList & vbTab _
                            & sTempNonPatentCitations)

    End Sub


    ''' <summary>
    ''' Writes the 24 column names for the Google Patents file, in the order used by
    ''' ExtractGooglePatentInfoAspectsFromSocSciBotSavedPage. "FeeStaus" is written as spelled.
    ''' </summary>
    Private Sub ExtractGooglePatentInfoAspectsFromSocSciBotSavedPageHeaders(ByRef swInfoOut As StreamWriter)
        'This routine writes the header line for the Google Patents info file
        '(example: googlepatents_savedpagesbysocscibot_18Apr2019_My_20190419090546_100.txt)

        swInfoOut.WriteLine("URL" & vbTab & "DocNo" & vbTab _
                            & "Name" & vbTab _
                            & "PublicationNumber" & vbTab _
                            & "PublicationType" & vbTab _
                            & "ApplicationNumber" & vbTab _
                            & "PublicationDate" & vbTab _
                            & "FilingDate" & vbTab _
                            & "PriorityDate" & vbTab _
                            & "FeeStaus" & vbTab _
                            & "PublicationNumber2" & vbTab _
                            & "Inventors" & vbTab _
                            & "OriginalAssignee" & vbTab _
                            & "USClassifications" & vbTab _
                            & "InternationalClassifications" & vbTab _
                            & "CooperativeClassifications" & vbTab _
                            & "EuropeanClassifications" & vbTab _
                            & "Classifications" & vbTab _
                            & "PatentCitations" & vbTab _
                            & "NonpatentCitations" & vbTab _
                            & "ReferencedBy" & vbTab _
                            & "LegalEvents" & vbTab _
                            & "LinkList" & vbTab _
                            & "NonpatentReferenceList")

    End Sub



End Module
