' Turns pages saved to disk by SocSciBot from ResearchGate, Academia.edu, GBIF and Google searches
' into tab-separated rows, with one StreamWriter per output table. Folder walkers recurse through
' directories and hand each .htm file to a reader, which counts files for the progress caption,
' loads the whole text and passes it to one or more parsers. Each page parser takes the page URL
' from the first "http" up to the next carriage return. It then finds each field by searching
' forward for fixed HTML markers, mostly starting where the previous search stopped, so fields are
' expected in page order. A field whose marker is missing is left empty or at a default, and its
' row is still written.
Imports System.IO
Partial Module PageScraping
    ''' <summary>
    ''' Reads one saved publication page and writes a single row with the URL, type, title, abstract
    ''' and author, in that order. The fields are found by a chain of nested searches, each starting
    ''' from the last match, so one missing marker leaves that field and every later one empty. The
    ''' row is written anyway. The text must hold an "http" followed by a carriage return, or
    ''' nothing is written.
    ''' </summary>
    Private Sub ExtractResearchGatePublicationInfoAspectsFromSocSciBotSavedPublicationPage(ByRef sHTMLFile As String, ByRef swPublicationOut As StreamWriter)
        'Extract relevant data from a publication page saved with SocSciBot from ResearchGate, return a table of key values

        Dim sURL As String
        Dim sType As String
        Dim sTitle As String
        Dim sAuthor As String
        Dim sAbstract As String
        Dim iPos As Integer
        Dim secondPos As Integer
        Dim thirdPos As Integer

        'Find the link
        iPos = sHTMLFile.IndexOf("http")
        ' Without "http" there is no URL to lead the row, so the method writes nothing; the same
        ' happens at the next check when no carriage return follows.
        If iPos < 0 Then Exit Sub
        secondPos = iPos
        thirdPos = sHTMLFile.IndexOf(vbCr, secondPos)
        If thirdPos < 0 Then Exit Sub
        ' sURL is the text from the first "http" up to, but not including, the first carriage
        ' return after it. The searches for the later fields begin at that carriage return.
        sURL = sHTMLFile.Substring(secondPos, thirdPos - secondPos)
        iPos = thirdPos

        'Find the publication type
        '<div class="type-label">
        iPos = sHTMLFile.IndexOf("<div class=""type-label"">", iPos)
        If iPos > 0 Then
            ' 24 is the length of the type-label div marker, so iPos lands on the first character
            ' of the type text, which runs to the colon before the closing div.
            iPos += 24
            thirdPos = sHTMLFile.IndexOf(":</div>", iPos)
            If thirdPos > 0 Then
                'Save the type
                sType = sHTMLFile.Substring(iPos, thirdPos - iPos)
                'Find the title of the publication
                'class="pub-title">
                iPos = sHTMLFile.IndexOf(" class=""pub-title"">", iPos)
                If iPos > 0 Then
                    ' 19 is the length of the title marker including its leading space. The title
                    ' runs to the closing h1 tag and has line breaks and tabs removed.
                    iPos += 19
                    thirdPos = sHTMLFile.IndexOf("</h1>", iPos)
                    If thirdPos > 0 Then
                        sTitle = s_StripLfCrTab(sHTMLFile.Substring(iPos, thirdPos - iPos))
                        'Find the author of the publication
                        'class="pub-authors">
                        iPos = sHTMLFile.IndexOf(" class=""pub-authors"">", iPos)
                        ' The author search starts from the start of the title text, not after the
                        ' closing h1, so the authors block only has to follow the title marker.
                        If iPos > 0 Then
                            '<p>
                            iPos = sHTMLFile.IndexOf("<p>", iPos)
                            If iPos > 0 Then
                                ' 3 skips the opening p tag. The author paragraph has its tags
                                ' stripped before line breaks and tabs are removed, so several
                                ' linked names become one run of text.
                                iPos += 3
                                thirdPos = sHTMLFile.IndexOf("</p>", iPos)
                                If thirdPos > 0 Then
                                    sAuthor = s_StripLfCrTab(WoSandScopus.s_StripTagsFromHTML(sHTMLFile.Substring(iPos, thirdPos - iPos)))
                                    'Find the abstract
                                    '<div class="pub-details">
                                    iPos = sHTMLFile.IndexOf("<div class=""pub-details"">", iPos)
                                    If iPos > 0 Then
                                        ' 25 is the length of the pub-details marker. The abstract
                                        ' is everything from there up to the ad-section HTML
                                        ' comment, with tags removed.
                                        iPos += 25
                                        thirdPos = sHTMLFile.IndexOf("<!-- google_ad_section_start -->", iPos)
                                        If thirdPos > 0 Then
                                            sAbstract = s_StripLfCrTab(WoSandScopus.s_StripTagsFromHTML(sHTMLFile.Substring(iPos, thirdPos - iPos)))
                                        End If 'found end
                                    End If 'found details
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        End If
        ' The columns are URL, type, title, abstract and author. A field left unset by a failed
        ' search concatenates as an empty string, so the row always has five columns.
        swPublicationOut.WriteLine(sURL & vbTab _
                               & sType & vbTab _
                               & sTitle & vbTab _
                               & sAbstract & vbTab _
                               & sAuthor)
    End Sub
    ''' <summary>
    ''' Scans a saved profile listing and writes one row per publication-type span, using the same
    ''' five columns as the single-publication scraper. Each pass reads the type up to its colon,
    ''' then the first link target after it, then the following authors and details divs. The next
    ''' pass resumes from where the last successful search stopped.
    ''' </summary>
    Private Sub ExtractResearchGatePublicationInfoAspectsFromSocSciBotSavedProfilePage(ByRef sHTMLFile As String, ByRef swPublicationOut As StreamWriter)
        'Extract relevant data from a publication page saved with SocSciBot from ResearchGate, return a table of key values

        Dim sURL As String
        Dim sType As String
        Dim sTitle As String
        Dim sAuthor As String
        Dim sAbstract As String
        Dim iPos As Integer
        Dim secondPos As Integer
        Dim thirdPos As Integer

        'Find the link
        iPos = sHTMLFile.IndexOf("http")
        If iPos < 0 Then Exit Sub
        secondPos = iPos
        thirdPos = sHTMLFile.IndexOf(vbCr, secondPos)
        If thirdPos < 0 Then Exit Sub
        sURL = sHTMLFile.Substring(secondPos, thirdPos - secondPos)
        iPos = thirdPos

        'Find the publication type
        '<span class="publication-type">
        iPos = sHTMLFile.IndexOf("<span class=""publication-type"">", iPos)
        ' Each loop pass handles one listed entry. 31 is the length of the publication-type span
        ' marker.
        While iPos > 0
            iPos += 31
            thirdPos = sHTMLFile.IndexOf(":</span>", iPos)
            If thirdPos > 0 Then
                'Save the type
                sType = sHTMLFile.Substring(iPos, thirdPos - iPos)
                'Find the title of the publication
                '<a href=
                iPos = sHTMLFile.IndexOf("<a href=""", iPos)
                If iPos > 0 Then
                    ' 9 skips the opening anchor up to its quote. The value read up to the closing
                    ' quote and bracket is therefore the link target of the first anchor after the
                    ' type, and it is stored in the title column.
                    iPos += 9
                    thirdPos = sHTMLFile.IndexOf(""">", iPos)
                    If thirdPos > 0 Then
                        sTitle = s_StripLfCrTab(sHTMLFile.Substring(iPos, thirdPos - iPos))
                        'Find the author of the publication
                        '<div class="authors">
                        iPos = sHTMLFile.IndexOf("<div class=""authors"">", iPos)
                        If iPos > 0 Then
                            ' 21 is the length of both the authors and the details div markers.
                            ' Each block ends at the first closing div after it and is
                            ' tag-stripped and trimmed.
                            iPos += 21
                            thirdPos = sHTMLFile.IndexOf("</div>", iPos)
                            If thirdPos > 0 Then
                                sAuthor = s_StripLfCrTab(WoSandScopus.s_StripTagsFromHTML(sHTMLFile.Substring(iPos, thirdPos - iPos))).Trim
                                'Find the abstract
                                '<div class="details">
                                iPos = sHTMLFile.IndexOf("<div class=""details"">", iPos)
                                If iPos > 0 Then
                                    iPos += 21
                                    thirdPos = sHTMLFile.IndexOf("</div>", iPos)
                                    If thirdPos > 0 Then
                                        sAbstract = s_StripLfCrTab(WoSandScopus.s_StripTagsFromHTML(sHTMLFile.Substring(iPos, thirdPos - iPos))).Trim
                                    End If 'found end
                                End If 'found details
                            End If
                        End If
                    End If
                End If
            End If
            ' A row is written for every publication-type match, even when the later searches
            ' inside the entry fail.
            swPublicationOut.WriteLine(sURL & vbTab _
                                               & sType & vbTab _
                                               & sTitle & vbTab _
                                               & sAbstract & vbTab _
                                               & sAuthor)
            ' iPos is -1 here when a search inside the entry failed. In that case the next-entry
            ' search is skipped and the While test ends the loop. Otherwise the next search starts
            ' from the last match, which lies past the current entry's type marker.
            If iPos > secondPos Then
                iPos = sHTMLFile.IndexOf("<span class=""publication-type"">", iPos)
            End If
        End While
    End Sub
    ''' <summary>
    ''' Reads one saved researcher page and writes a row with the URL, name, institution,
    ''' department, keywords, publication count, reads and citations. The name comes from the page
    ''' title, and later sections are searched from near the end of it. The numeric columns print 0
    ''' when their markers are absent.
    ''' </summary>
    Private Sub ExtractResearchGateUserProfileInfoAspectsFromSocSciBotSavedPage(ByRef sHTMLFile As String, ByRef swAuthorOut As StreamWriter)
        'Extract relevant data from a researcher page saved with SocSciBot from ResearchGate, return a table of key values

        Dim sURL As String
        Dim sAuthor As String
        Dim sInstitution As String
        Dim sDepartment As String
        Dim iNumberPublications As Integer
        Dim sTopFourKeywords As String
        Dim iTotalReads As Integer
        Dim iTotalCitations As Integer
        Dim iPos As Integer
        Dim secondPos As Integer
        Dim thirdPos As Integer

        'Find the link
        iPos = sHTMLFile.IndexOf("http")
        If iPos < 0 Then Exit Sub
        secondPos = iPos
        thirdPos = sHTMLFile.IndexOf(vbCr, secondPos)
        If thirdPos < 0 Then Exit Sub
        sURL = sHTMLFile.Substring(secondPos, thirdPos - secondPos)
        iPos = thirdPos

        'Find the author name
        iPos = sHTMLFile.IndexOf("<title>", iPos)
        If iPos > 0 Then
            secondPos = iPos + 7
            ' The name is the title text before the " |  ResearchGate" suffix, with two spaces
            ' after the bar as in the marker. If the title lacks this suffix, the name stays empty
            ' unless the page is a not-found page.
            thirdPos = sHTMLFile.IndexOf(" |  ResearchGate</title>", secondPos)
            If thirdPos > 0 Then
                sAuthor = sHTMLFile.Substring(secondPos, thirdPos - secondPos)
                iPos = thirdPos + 23
            Else
                ' A not-found page is labelled in the name column. Moving iPos to 20 characters
                ' before the end makes the later marker searches start near the end of the text.
                If sHTMLFile.IndexOf("<h1>Page Not Found</h1>") > 0 Then
                    sAuthor = "PAGE NOT FOUND"
                    iPos = sHTMLFile.Length - 20
                End If
            End If
        Else
            ' With no title, the later searches start at offset 100, or at the end of a shorter page.
            iPos = Math.Min(100, sHTMLFile.Length)
            If sHTMLFile.IndexOf("<h1>Page Not Found</h1>") > 0 Then
                sAuthor = "PAGE NOT FOUND"
                iPos = sHTMLFile.Length - 20
            End If
        End If

        'Find the institution and dpt
        secondPos = sHTMLFile.IndexOf("class=""institution org"">", iPos)
        ' The institution and department share one span. secondPos is used for the search so that
        ' iPos stays just after the name for the sections below. 24 is the marker length.
        If secondPos > 0 Then
            secondPos += 24
            thirdPos = sHTMLFile.IndexOf("</span>", secondPos)
            If thirdPos > 0 Then
                sInstitution = s_StripLfCrTab(WoSandScopus.s_StripTagsFromHTML(sHTMLFile.Substring(secondPos, thirdPos - secondPos))).Trim
                ' "&middot;" separates institution from department: "Univ X &middot; Dept Y" gives
                ' institution "Univ X" and department "Dept Y". 8 is the entity length. Entities
                ' are decoded only in the department.
                Dim pos3 As Integer = sInstitution.IndexOf("&middot;")
                If pos3 > 0 Then
                    sDepartment = sInstitution.Substring(pos3 + 8).Trim
                    If sDepartment.IndexOf("&amp;") > 0 Then sDepartment = sDepartment.Replace("&amp;", "&")
                    If sDepartment.IndexOf("&#39;") > 0 Then sDepartment = sDepartment.Replace("&#39;", "'")
                    sInstitution = sInstitution.Substring(0, pos3).Trim
                End If
            End If
        End If

        ' Assigning Nothing to an Integer gives 0, which is what the column prints when the count
        ' is not found.
        iNumberPublications = Nothing
        'Find the number of publications
        '<a href="/author/.../publications/">(937)</a>
        secondPos = sHTMLFile.IndexOf("/publications/"">(", iPos)
        If secondPos > 0 Then
            ' 17 is the length of the marker, which ends in the opening bracket. Val reads the
            ' digits up to the closing bracket, so "(937)" gives 937.
            secondPos += 17
            thirdPos = sHTMLFile.IndexOf(")</a></small>", secondPos)
            If thirdPos > 0 Then
                iNumberPublications = Val(sHTMLFile.Substring(secondPos, thirdPos - secondPos))
            End If
        End If

        ' Reads and citations also stay 0 when the totals section is missing or has fewer than
        ' three labelled totals.
        iTotalReads = Nothing
        iTotalCitations = Nothing

        'Find the keywords
        secondPos = sHTMLFile.IndexOf("class=""keyword-list-token-text"">", iPos)
        ' Every keyword token after the name is appended, each followed by a comma, so the column
        ' can hold more than four keywords. Each next search starts inside the current token's
        ' text, past its marker, so the loop always moves forward.
        While secondPos > 0
            secondPos += 32
            thirdPos = sHTMLFile.IndexOf("</a>", secondPos)
            If thirdPos > 0 Then
                sTopFourKeywords &= s_StripLfCrTab(sHTMLFile.Substring(secondPos, thirdPos - secondPos)).Trim & ","
            End If
            secondPos = sHTMLFile.IndexOf("class=""keyword-list-token-text"">", secondPos)
        End While
        ' Drops the trailing comma, so "a,b," becomes "a,b". With no keywords the value stays
        ' Nothing and prints as an empty column.
        If sTopFourKeywords IsNot Nothing AndAlso sTopFourKeywords <> "" Then sTopFourKeywords = sTopFourKeywords.Substring(0, sTopFourKeywords.Length - 1)
        'Find totals
        '<strong class="lf">408</strong>
        '<small>(Citations)</small>
        secondPos = sHTMLFile.IndexOf("strong class=""lf"">", iPos)
        ' x counts the labelled totals. The second one found is taken as reads and the third as
        ' citations; the first and any later ones are ignored.
        Dim x As String = 0
        While secondPos > 0
            ' 18 is the length of the bold total marker, so the number starts right after it.
            Dim iStrongPos As Integer = secondPos + 18
            Dim iStrongEnd As Integer = sHTMLFile.IndexOf("</strong>", iStrongPos)
            If iStrongEnd < 0 Then iStrongEnd = iStrongPos
            ' The label search starts at the bold marker, so each bold number is paired with the
            ' next bracketed small label. If no label follows, the loop stops.
            secondPos = sHTMLFile.IndexOf("<small>(", secondPos)
            If secondPos < 0 Then Exit While
            secondPos += 8
            thirdPos = sHTMLFile.IndexOf(")</small>", secondPos)
            If thirdPos > 0 Then
                ' Only a label with its closing bracket advances the count. If a bold number has
                ' no closing strong tag, the substring is empty and Val gives 0 for that total.
                x += 1
                If x = 2 Then
                    iTotalReads = Val(sHTMLFile.Substring(iStrongPos, iStrongEnd - iStrongPos))
                ElseIf x = 3 Then
                    iTotalCitations = Val(sHTMLFile.Substring(iStrongPos, iStrongEnd - iStrongPos))
                End If
            End If
            ' The next bold marker is searched from just after the current label's opening
            ' bracket, so each label is counted once.
            secondPos = sHTMLFile.IndexOf("strong class=""lf"">", secondPos)
        End While

        ' The columns are URL, name, institution, department, keywords, publication count, reads
        ' and citations.
        swAuthorOut.WriteLine(sURL & vbTab _
                              & sAuthor & vbTab _
                              & sInstitution & vbTab _
                              & sDepartment & vbTab _
                              & sTopFourKeywords & vbTab _
                              & iNumberPublications & vbTab _
                              & iTotalReads & vbTab _
                              & iTotalCitations)
    End Sub
    ''' <summary>
    ''' Walks sFolder depth first. Every .htm file directly in the folder is parsed before each
    ''' subdirectory is processed the same way, and all files share one output writer, so rows
    ''' appear in walk order.
    ''' </summary>
    Private Sub ExtractAcademiaInstitutionalProfileInfo(ByRef sFolder As String, ByRef swInstitutionOut As System.IO.StreamWriter, ByRef frmSearch As Search)
        Dim sURL As String

        'Work through the current directory first
        For Each sURL In Directory.GetFiles(sFolder, "*.htm")
            ExtractAcademiaInstitutionalProfileInfoFromSocSciBotSavedPage(sURL, swInstitutionOut, frmSearch)
        Next sURL

        'Work through the subdirectories recursively
        Dim sd As String
        For Each sd In Directory.GetDirectories(sFolder)
            ExtractAcademiaInstitutionalProfileInfo(sd, swInstitutionOut, frmSearch)
        Next

    End Sub
    ''' <summary>
    ''' Same recursive walk as the Academia institution walker: files in a folder are parsed first,
    ''' then each subdirectory, all writing to swInfoOut.
    ''' </summary>
    Private Sub ExtractGooglePatentInfo(ByRef sFolder As String, ByRef swInfoOut As System.IO.StreamWriter, ByRef frmSearch As Search)
        Dim sURL As String

        'Work through the current directory first
        For Each sURL In Directory.GetFiles(sFolder, "*.htm")
            ExtractGooglePatentInfoFromSocSciBotSavedPage(sURL, swInfoOut, frmSearch)
        Next sURL

        'Work through the subdirectories recursively
        Dim sd As String
        For Each sd In Directory.GetDirectories(sFolder)
            ExtractGooglePatentInfo(sd, swInfoOut, frmSearch)
        Next

    End Sub
    ''' <summary>
    ''' Same recursive walk. Both writers are passed to every file: one receives the main row and
    ''' the other receives associated content.
    ''' </summary>
    Private Sub ExtractGoogleCodeInfo(ByRef sFolder As String, ByRef swInfoOut As System.IO.StreamWriter, ByRef swOtherInfoOut As System.IO.StreamWriter, ByRef frmSearch As Search)
        Dim sURL As String

        'Work through the current directory first
        For Each sURL In Directory.GetFiles(sFolder, "*.htm")
            ExtractGoogleCodeInfoFromSocSciBotSavedPage(sURL, swInfoOut, swOtherInfoOut, frmSearch)
        Next sURL

        'Work through the subdirectories recursively
        Dim sd As String
        For Each sd In Directory.GetDirectories(sFolder)
            ExtractGoogleCodeInfo(sd, swInfoOut, swOtherInfoOut, frmSearch)
        Next

    End Sub
    ''' <summary>
    ''' Same recursive walk. Each profile page feeds both the author writer and the publication
    ''' writer.
    ''' </summary>
    Private Sub ExtractAcademiaUserProfileInfo(ByRef sFolder As String, ByRef swAuthorOut As StreamWriter, ByRef swPublicationOut As StreamWriter, ByRef frmSearch As Search)
        Dim sURL As String

        'Work through the current directory first
        For Each sURL In Directory.GetFiles(sFolder, "*.htm")
            ExtractAcademiaUserProfileInfoFromSocSciBotSavedPage(sURL, swAuthorOut, swPublicationOut, frmSearch)
        Next sURL

        'Work through the subdirectories recursively
        Dim sd As String
        For Each sd In Directory.GetDirectories(sFolder)
            ExtractAcademiaUserProfileInfo(sd, swAuthorOut, swPublicationOut, frmSearch)
        Next

    End Sub

    'For GBIF
    Private Sub ExtractGBIFDataPagesInfoFromSocSciBotSavedPage(ByRef sHTMLFile As String, ByRef swGBIFDataOut As StreamWriter _
                                                , ByRef frmSearch As Search)
        'Extract relevant data from a researcher profile page saved with SocSciBot in GBIF, return a table of key values
        Static iFileCount As Integer

        ' The Static counter lasts for the whole run and is not reset between folder walks. Every
        ' 100th file updates the form caption and lets Windows handle pending messages, so the
        ' window stays responsive during a long walk.
        iFileCount += 1
        If iFileCount Mod 100 = 0 Then
            frmSearch.Text = CStr(iFileCount) & " GBIF data files processed"
            Application.DoEvents()
        End If

        Dim sHTMLText As String
        ' The whole file is read into memory and the reader is closed before parsing, so the
        ' parser works on a single string.
        Dim sr As StreamReader = New StreamReader(sHTMLFile)
        sHTMLText = sr.ReadToEnd()
        sr.Close()
        ' The text, not the path, goes to the GBIF parser below, which writes at most one row per
        ' file.
        ExtractGBIFDataPagesFromSocSciBotPage(sHTMLText, swGBIFDataOut)

    End Sub

    'For ResearchGate
    Private Sub ExtractResearchGatePublicationInfoFromSocSciBotSavedPage(ByRef sHTMLFile As String, ByRef swPublicationsOut As StreamWriter _
                                                    , ByRef frmSearch As Search)
        'Extract relevant data from a researcher profile page saved with SocSciBot in ResearchGate, return a table of key values
        Static iFileCount As Integer
        ' This counter is separate from the other readers' counters, because each method has its
        ' own Static variable.
        iFileCount += 1
        If iFileCount Mod 100 = 0 Then
            frmSearch.Text = CStr(iFileCount) & " ResearchGate institutional profile files processed"
            Application.DoEvents()
        End If

        Dim sHTMLText As String
        Dim sr As StreamReader = New StreamReader(sHTMLFile)
        sHTMLText = sr.ReadToEnd()
        sr.Close()
        ExtractResearchGatePublicationInfoFromSocSciBotPage(sHTMLText, swPublicationsOut)
    End Sub

    'For ResearchGate
    Private Sub ExtractResearchGateInstitutionProfileInfoFromSocSciBotSavedPage(ByRef sHTMLFile As String, ByRef swInstitutionalOut As StreamWriter, ByRef swInstitutionStatsOut As StreamWriter _
                                                    , ByRef frmSearch As Search)
        'Extract relevant data from a researcher profile page saved with SocSciBot in ResearchGate, return a table of key values
        Static iFileCount As Integer
        iFileCount += 1
        If iFileCount Mod 100 = 0 Then
            frmSearch.Text = CStr(iFileCount) & " ResearchGate institutional profile files processed"
            Application.DoEvents()
        End If

        Dim sHTMLText As String
        Dim sr As StreamReader = New StreamReader(sHTMLFile)
        sHTMLText = sr.ReadToEnd()
        sr.Close()
        'Get the URL
        Dim iPos As Integer = sHTMLText.IndexOf("http")
        If iPos < 0 Then Exit Sub
        Dim secondPos As Integer = iPos
        Dim thirdPos As Integer = sHTMLText.IndexOf(vbCr, secondPos)
        If thirdPos < 0 Then Exit Sub
        Dim sURL As String = sHTMLText.Substring(secondPos, thirdPos - secondPos)
        ' URLs shorter than ten characters are skipped, as are URLs with no slash.
        If sURL.Length < 10 Then Exit Sub
        Dim iSlashPos As Integer = sURL.LastIndexOf("/")
        If iSlashPos < 0 Then Exit Sub
        ' sPageType is the text after the last slash. A URL ending in "/stats" gives "stats",
        ' while a URL ending in a slash gives an empty string and falls to Case Else.
        Dim sPageType As String = sURL.Substring(iSlashPos + 1)
        'Depending on the page type, send to the appropriate page scraper
        Select Case sPageType
            ' Stats pages go to their own writer. Publications, departments and members listings
            ' produce no output. Any other page, such as the main institution page, goes to the
            ' profile scraper.
            Case "stats"
                ExtractResearchGateInstitutionalStatsProfileInfoAspectsFromSocSciBotSavedPage(sHTMLText, swInstitutionStatsOut)
            Case "publications", "departments", "members"
                'Leave these alone
            Case Else
                ExtractResearchGateInstitutionalProfileInfoAspectsFromSocSciBotSavedPage(sHTMLText, swInstitutionalOut)
        End Select
    End Sub

    'For Academia.edu
    Private Sub ExtractAcademiaInstitutionalProfileInfoFromSocSciBotSavedPage(ByRef sHTMLFile As String, ByRef swInstitutionalOut As StreamWriter _
                                                    , ByRef frmSearch As Search)
        'Extract relevant data from an institution profile page saved with SocSciBot in Academia, return a table of key values
        Static iFileCount As Integer
        iFileCount += 1
        If iFileCount Mod 100 = 0 Then
            frmSearch.Text = CStr(iFileCount) & " Academia.edu files processed"
            Application.DoEvents()
        End If

        Dim sHTMLText As String
        Dim sr As StreamReader = New StreamReader(sHTMLFile)
        sHTMLText = sr.ReadToEnd()
        sr.Close()
        ExtractAcademiaInstitutionalProfileInfoAspectsFromSocSciBotSavedPage(sHTMLText, swInstitutionalOut)
    End Sub

    'For Google Patent Search
    Private Sub ExtractGooglePatentInfoFromSocSciBotSavedPage(ByRef sHTMLFile As String, ByRef swInfoOut As StreamWriter _
                                                      , ByRef frmSearch As Search)
        'Extract relevant data from a Google Scholar patent page saved with SocSciBot, return a table of key values
        Static iFileCount As Integer

        iFileCount += 1
        If iFileCount Mod 100 = 0 Then
            frmSearch.Text = CStr(iFileCount) & " Google crawl files processed"
            Application.DoEvents()
        End If

        Dim sHTMLText As String
        Dim sr As StreamReader = New StreamReader(sHTMLFile)
        sHTMLText = sr.ReadToEnd()
        sr.Close()
        'Extract the info and create one output line
        ExtractGooglePatentInfoAspectsFromSocSciBotSavedPage(sHTMLText, swInfoOut)

    End Sub

    'For Google Code Search
    Private Sub ExtractGoogleCodeInfoFromSocSciBotSavedPage(ByRef sHTMLFile As String, ByRef swInfoOut As StreamWriter _
                                                    , ByRef swOtherInfoOut As StreamWriter _
                                                    , ByRef frmSearch As Search)
        'Extract relevant data from a Google Scholar project page saved with SocSciBot, return a table of key values
        Static iFileCount As Integer

        iFileCount += 1
        If iFileCount Mod 100 = 0 Then
            frmSearch.Text = CStr(iFileCount) & " Google crawl files processed"
            Application.DoEvents()
        End If

        ' The same text goes to two scrapers in turn: one writes the main row to swInfoOut and the
        ' other writes associated content to swOtherInfoOut.
        Dim sHTMLText As String
        Dim sr As StreamReader = New StreamReader(sHTMLFile)
        sHTMLText = sr.ReadToEnd()
        sr.Close()
        'Extract the main info and create one output line
        ExtractGoogleCodeInfoAspectsFromSocSciBotSavedPage(sHTMLText, swInfoOut)
        'Now, if there is associated content, extract it from the file
        ExtractGoogleCodeOtherInfoAspectsFromSocSciBotSavedPage(sHTMLText, swOtherInfoOut)

    End Sub

    'For Academia.edu
    Private Sub ExtractAcademiaUserProfileInfoFromSocSciBotSavedPage(ByRef sHTMLFile As String, ByRef swAuthorOut As StreamWriter, ByRef swPublicationOut As StreamWriter _
                                                    , ByRef frmSearch As Search)
        'Extract relevant data from a researcher profile page saved with SocSciBot in Academia, return a table of key values
        Static iFileCount As Integer
        iFileCount += 1
        If iFileCount Mod 100 = 0 Then
            frmSearch.Text = CStr(iFileCount) & " Academia.edu files processed"
            Application.DoEvents()
        End If

        Dim sHTMLText As String
        Dim sr As StreamReader = New StreamReader(sHTMLFile)
        sHTMLText = sr.ReadToEnd()
        sr.Close()
        ' The text is parsed twice, once for the author row and once for every listed work, and
        ' each result goes to its own writer.
        ExtractAcademiaUserProfileInfoAspectsFromSocSciBotSavedPage(sHTMLText, swAuthorOut)
        ExtractAcademiaPublicationInfoAspectsFromSocSciBotSavedPage(sHTMLText, swPublicationOut)
    End Sub

    ''' <summary>
    ''' Writes the works listed on a researcher profile, section by section, and tags each row with
    ''' the section name as its type.
    ''' </summary>
    Private Sub ExtractAcademiaPublicationInfoAspectsFromSocSciBotSavedPage(ByRef sHTMLFile As String, ByRef swPublicationOut As StreamWriter)
        'Extract relevant data from a researcher profile page saved with SocSciBot in Academia, return a table of key values

        Dim sURL As String
        Dim iPos As Integer
        Dim secondPos As Integer
        Dim thirdPos As Integer

        'Find the link (saved by SocSciBot as the first line)
        iPos = sHTMLFile.IndexOf("http")
        If iPos < 0 Then Exit Sub
        secondPos = iPos
        thirdPos = sHTMLFile.IndexOf(vbCr, secondPos)
        If thirdPos < 0 Then Exit Sub
        sURL = sHTMLFile.Substring(secondPos, thirdPos - secondPos)
        iPos = thirdPos

        ' Each section search starts from the end of the URL line, not from the previous section,
        ' so sections are found in any order on the page. A missing section writes nothing.
        PrintAcademiaPublicationInfoInSection(sHTMLFile, "data-name=""Papers"">", "<div class=""works_section""", "Papers", iPos, sURL, swPublicationOut)
        PrintAcademiaPublicationInfoInSection(sHTMLFile, "data-name=""Talks"">", "<div class=""works_section""", "Talks", iPos, sURL, swPublicationOut)
        PrintAcademiaPublicationInfoInSection(sHTMLFile, "data-name=""Books"">", "<div class=""works_section""", "Books", iPos, sURL, swPublicationOut)
        PrintAcademiaPublicationInfoInSection(sHTMLFile, "data-name=""Teaching Documents"">", "<div class=""works_section""", "Teaching Documents", iPos, sURL, swPublicationOut)

    End Sub

    ''' <summary>
    ''' Writes one row per work entry in the first section that starts with sSectionStart. The
    ''' section is bounded by the next sSectionEnd after it, or by the end of the text. Each entry
    ''' is bounded by the share bar that follows it, so field markers from a later entry are not
    ''' picked up.
    ''' </summary>
    Private Sub PrintAcademiaPublicationInfoInSection(ByRef sHTMLFile As String, ByRef sSectionStart As String, ByRef sSectionEnd As String, ByRef sType As String, ByVal iStartPos As Integer, ByRef sURL As String, ByRef swPublicationOut As StreamWriter)

        Dim iPos As Integer

        Dim thirdPos As Integer

        Dim sIdentifier As String
        Dim sTitle As String
        Dim sAuthor As String
        Dim sPublisher As String
        Dim sDate As String
        Dim sSource As String
        Dim sResearchInterests As String
        Dim sAbstract As String
        Dim sDownloads As String

        'Find the FIRST publication ID
        iPos = sHTMLFile.IndexOf(sSectionStart, iStartPos)
        If iPos > 0 Then
            ' The section-end search starts 20 characters past the start of the section marker.
            iPos += 20
            thirdPos = sHTMLFile.IndexOf(sSectionEnd, iPos)
            ' Without a closing section marker, the section runs to the last character of the
            ' text.
            If thirdPos < 0 Then thirdPos = sHTMLFile.Length - 1

            ' The loop stops once iPos is outside the section. Each pass either moves iPos forward
            ' to the current entry or sets it past the section end, so the loop ends.
            While iPos > 0 AndAlso iPos < thirdPos
                Dim iDivPos As Integer = sHTMLFile.IndexOf("<div class=""work clearfix"" ", iPos)

                ' An entry marker found past the section end belongs to a later section. In that
                ' case the Else branch ends the loop.
                If iDivPos > 0 AndAlso iDivPos < thirdPos Then
                    'The next entry
                    iDivPos += 34
                    Dim divEndPos As Integer = sHTMLFile.IndexOf("<div class=""share_this  bottom_bar_tools"">", iDivPos)
                    ' With no share bar, the entry runs to the section end, so its fields are
                    ' searched within the rest of the section.
                    If divEndPos < 0 Then divEndPos = thirdPos
                    ' Each field is the text between its label and its closing tag, and both must
                    ' lie before divEndPos. A missing field is an empty string, so the row keeps
                    ' its eleven columns.
                    sIdentifier = s_ExtractTextBetweenLimits(sHTMLFile, "var id = ", ";", iDivPos, divEndPos)
                    sTitle = s_ExtractTextBetweenLimits(sHTMLFile, " class=""title_link"">", "</a>", iDivPos, divEndPos)
                    sAuthor = WoSandScopus.s_StripTagsFromHTML(s_ExtractTextBetweenLimits(sHTMLFile, " itemprop=""url"" rel=""author"">", "</a>", iDivPos, divEndPos))
                    sPublisher = s_ExtractTextBetweenLimits(sHTMLFile, "<span class=""label"">Publisher: </span>", "</div>", iDivPos, divEndPos)
                    sDate = s_ExtractTextBetweenLimits(sHTMLFile, "<span class=""label"">Publication Date: </span>", "</div>", iDivPos, divEndPos)
                    sSource = s_ExtractTextBetweenLimits(sHTMLFile, "<span class=""label"">Publication Name: </span>", "</div>", iDivPos, divEndPos)
                    sResearchInterests = s_ExtractTextBetweenLimits(sHTMLFile, "<span class=""label"">Research Interests: </span>", "<a href=""#"" class=""owner_only edit_mode_only edit_link"">", iDivPos, divEndPos)
                    sResearchInterests = WoSandScopus.s_StripTagsFromHTML(sResearchInterests)
                    ' Removes every empty pair of brackets left in the interests text after tag
                    ' stripping.
                    If Not sResearchInterests.IndexOf("()") < 0 Then sResearchInterests = sResearchInterests.Replace("()", "")
                    sAbstract = WoSandScopus.s_StripTagsFromHTML(s_ExtractTextBetweenLimits(sHTMLFile, "<span class=""label"">More Info: </span>", "</div>", iDivPos, divEndPos))
                    sDownloads = s_ExtractTextBetweenLimits(sHTMLFile, "> Download <span class=""light"">", "</span>", iDivPos, divEndPos)
                    ' The columns are URL, section type, id, title, author, publisher, date,
                    ' source, downloads, abstract and research interests.
                    swPublicationOut.WriteLine(sURL & vbTab _
                                               & sType & vbTab _
                                               & sIdentifier & vbTab _
                                               & sTitle & vbTab _
                                               & sAuthor & vbTab _
                                               & sPublisher & vbTab _
                                               & sDate & vbTab _
                                               & sSource & vbTab _
                                               & sDownloads & vbTab _
                                               & sAbstract & vbTab _
                                               & sResearchInterests)
                    'Reset iPos, to advance the pointer
                    iPos = iDivPos
                Else
                    'Go to the next entry
                    iPos = thirdPos + 1
                End If

            End While
        End If

    End Sub
    ''' <summary>
    ''' Returns the text between the first sStartText at or after iMin and the first sEndText after
    ''' it, with line breaks and tabs stripped. Both must lie before iMax; otherwise it returns an
    ''' empty string. A match at index 0 counts as not found. Example: in
    ''' "xx&lt;b&gt;Hi&lt;/b&gt;yy" with limits 0 and 13, "&lt;b&gt;" is at 2, so the text starts at
    ''' 5; "&lt;/b&gt;" is at 7, which gives "Hi".
    ''' </summary>
    Function s_ExtractTextBetweenLimits(ByRef sText As String, ByRef sStartText As String, ByRef sEndText As String, ByVal iMin As Integer, ByVal iMax As Integer) As String
        Dim iPos, secondPos As Integer
        'Find the start text within the limits
        iPos = sText.IndexOf(sStartText, iMin)
        If iPos > 0 And iPos < iMax Then
            iPos += sStartText.Length
            secondPos = sText.IndexOf(sEndText, iPos)
            If secondPos > 0 AndAlso secondPos < iMax Then
                Return s_StripLfCrTab(sText.Substring(iPos, secondPos - iPos))
            End If 'found end
        End If 'found start link
        Return ""
    End Function
    ''' <summary>
    ''' Reads an institution page and writes a row with the URL, name, two section values, score,
    ''' impact factor and location. Missing numbers print -1, which shows as -1.00 in the two
    ''' formatted columns. Each found marker moves iPos forward, so the markers are expected in the
    ''' order location, score, first section, impact factor, second section.
    ''' </summary>
    Private Sub ExtractResearchGateInstitutionalProfileInfoAspectsFromSocSciBotSavedPage(ByRef sHTMLFile As String, ByRef swInstitutionOut As StreamWriter)
        'Extract relevant data from a researcher profile page saved with SocSciBot in ResearchGate, return a table of key values
        Dim sURL As String
        Dim sName As String
        Dim sLocation As String
        Dim sInstitutionScore As String
        Dim iScoreInstitution As Single = -1
        Dim i75ScoreInstitution As Integer = -1
        Dim sInstitutionScore75 As String
        Dim sImpactFactorInstitutionn As String
        Dim sLevel3 As String
        Dim iPos As Integer
        Dim secondPos As Integer
        Dim thirdPos As Integer
        Dim iImpactFactorInstitution As Single = -1
        Dim iImpactFactorDepartment As Single = -1

        'Find the link
        iPos = sHTMLFile.IndexOf("http")
        If iPos < 0 Then Exit Sub
        secondPos = iPos
        thirdPos = sHTMLFile.IndexOf(vbCr, secondPos)
        If thirdPos < 0 Then Exit Sub
        sURL = sHTMLFile.Substring(secondPos, thirdPos - secondPos)
        iPos = thirdPos

        'Find the title
        iPos = sHTMLFile.IndexOf("<title>", iPos)
        If iPos > 0 Then
            ' 7 skips the opening title tag, and the name runs to the closing title tag.
            secondPos = iPos + 7
            thirdPos = sHTMLFile.IndexOf("</title>", secondPos)
            If thirdPos > 0 Then
                sName = sHTMLFile.Substring(secondPos, thirdPos - secondPos)
            End If
            ' HtmlDecode is applied only when the title contains ";" after its first character, so
            ' "&amp;" becomes "&".
            If sName.IndexOf(";") > 0 Then sName = System.Net.WebUtility.HtmlDecode(sName)
        Else
            ' With no title, the later searches start at offset 100, or at the end of a shorter page.
            iPos = Math.Min(100, sHTMLFile.Length)
        End If
        'Find the location
        '<div class="meta" itemprop="location">
        secondPos = sHTMLFile.IndexOf("<div class=""meta"" itemprop=""location"">", iPos)
        If secondPos > 0 Then
            secondPos += 38
            iPos = secondPos
            thirdPos = sHTMLFile.IndexOf("</div>", secondPos)
            If thirdPos > 0 Then
                sLocation = TextProcessing.s_ChopBeforeLastComma(sHTMLFile.Substring(secondPos, thirdPos - secondPos))
                sLocation = s_StripLfCrTab(sLocation).Trim
            End If
        End If
        'Find the institution score
        '<span class="ico-rgscore-m"></span>{17,394}</div>
        secondPos = sHTMLFile.IndexOf("<span class=""ico-rgscore-m""></span>", iPos)
        If secondPos > 0 Then
            ' 35 is the length of the score icon span marker including its closing tag, so the
            ' number text starts right after it.
            secondPos += 35
            iPos = secondPos
            thirdPos = sHTMLFile.IndexOf("</div>", secondPos)
            If thirdPos > 0 Then
                ' Commas are removed before Val, so "17,394" becomes "17394", and Val gives 17394.
                sInstitutionScore = s_StripLfCrTab(sHTMLFile.Substring(secondPos, thirdPos - secondPos)).Trim.Replace(",", "")
                iScoreInstitution = Val(sInstitutionScore)
            End If
        End If
        '<div class="section second">
        '.....             <div class="section-value">27</div>
        secondPos = sHTMLFile.IndexOf("<div class=""section second"">", iPos)
        ' The first section-second div after the score holds the value for the third output
        ' column. Its value div is searched from inside that section.
        If secondPos > 0 Then
            secondPos += 25
            iPos = secondPos
            secondPos = sHTMLFile.IndexOf("<div class=""section-value"">", secondPos)
            If secondPos > 0 Then
                ' 27 is the length of the section-value div marker. The value runs to the next
                ' closing div and has commas removed before Val.
                secondPos += 27
                thirdPos = sHTMLFile.IndexOf("</div>", secondPos)
                If thirdPos > 0 Then
                    sInstitutionScore75 = s_StripLfCrTab(sHTMLFile.Substring(secondPos, thirdPos - secondPos)).Trim.Replace(",", "")
                    i75ScoreInstitution = Val(sInstitutionScore75)
                End If
            End If
        End If
        'Find the impact factor
        '<span class="ico-impact-factor-m"></span> 3.42<div class="note">
        secondPos = sHTMLFile.IndexOf("<span class=""ico-impact-factor-m""></span>", iPos)
        If secondPos > 0 Then
            ' 41 is the marker length. The text runs to the next closing div, so " 3.42<div
            ' class="note">..." trims to "3.42<div..." and Val stops at the "<", giving 3.42.
            secondPos += 41
            iPos = secondPos
            thirdPos = sHTMLFile.IndexOf("</div>", secondPos)
            If thirdPos > 0 Then
                sImpactFactorInstitutionn = s_StripLfCrTab(sHTMLFile.Substring(secondPos, thirdPos - secondPos)).Trim.Replace(",", "")
                iImpactFactorInstitution = Val(sImpactFactorInstitutionn)
            End If
        End If
        '<div class="section second">
        '.....             <div class="section-value">2.33</div>
        secondPos = sHTMLFile.IndexOf("<div class=""section second"">", iPos)
        ' A second section-second div, searched from after the impact factor, supplies the fifth
        ' column, for example "2.33".
        If secondPos > 0 Then
            secondPos += 25
            iPos = secondPos
            secondPos = sHTMLFile.IndexOf("<div class=""section-value"">", secondPos)
            If secondPos > 0 Then
                secondPos += 27
                thirdPos = sHTMLFile.IndexOf("</div>", secondPos)
                If thirdPos > 0 Then
                    sLevel3 = s_StripLfCrTab(sHTMLFile.Substring(secondPos, thirdPos - secondPos)).Trim.Replace(",", "")
                    iImpactFactorDepartment = Val(sLevel3)
                End If
            End If
        End If

        ' The columns are URL, name, first section value, score to two decimals, second section
        ' value, impact factor to two decimals, and location.
        swInstitutionOut.WriteLine(sURL & vbTab _
                                   & sName & vbTab _
                                   & i75ScoreInstitution & vbTab _
                                   & Format(iScoreInstitution, "0.00") & vbTab _
                                   & iImpactFactorDepartment & vbTab _
                                   & Format(iImpactFactorInstitution, "0.00") & vbTab _
                                   & sLocation)

    End Sub

    ''' <summary>
    ''' Reads a saved GBIF dataset page and writes the ID, URL, name, DOI and citation as one row.
    ''' Apart from the URL, each field is found by searching the whole text rather than from the URL
    ''' onward.
    ''' </summary>
    Private Sub ExtractGBIFDataPagesFromSocSciBotPage(ByRef sHTMLFile As String, ByRef swGBIFDataFileOut As StreamWriter)
        'Extract relevant data from a data page stats page saved with SocSciBot, return a table of key values

        Dim sDataFileURL As String
        Dim sDataFileID As String
        Dim sDataFileName As String
        Dim sDOI As String
        Dim sCitation As String

        Dim iPos As Integer
        Dim secondPos As Integer
        Dim thirdPos As Integer

        'Find the link
        iPos = sHTMLFile.IndexOf("http")
        If iPos < 0 Then Exit Sub
        secondPos = iPos
        thirdPos = sHTMLFile.IndexOf(vbCr, secondPos)
        If thirdPos < 0 Then Exit Sub
        sDataFileURL = sHTMLFile.Substring(secondPos, thirdPos - secondPos)
        iPos = thirdPos

        'ID "<DOCNO>"     "<DOCNO>fd4902b9-7cfa-4de8-83eb-abfa6857260f</DOCNO>"
        sDataFileID = WoSandScopus.s_ExtractTextBetweenTwoStrings(sHTMLFile, "<DOCNO>", "</DOCNO>")
        'Title getTitle('...')
        Dim titleString As String = WoSandScopus.s_ExtractTextBetweenTwoStrings(sHTMLFile, "getTitle('", "')").Trim
        sDataFileName = WebCitationSearch.s_StripQuotes(s_StripLfCrTab(titleString))
        'DOI "citation_doi" content="10.15468/FHBI7J"
        sDOI = WoSandScopus.s_ExtractTextBetweenTwoStrings(sHTMLFile, """citation_doi"" content=""", """").Trim
        'Citation
        '<h2>Citation</h2> ... accessed via
        sCitation = s_StripLfCrTab(WoSandScopus.s_StripTagsFromHTML(s_TextInMiddle(sHTMLFile, "<h2>Citation</h2>", "accessed via"))).Trim

        ' Here the ID comes first, whereas the other scrapers' rows lead with the URL.
        swGBIFDataFileOut.WriteLine(sDataFileID & vbTab _
                                    & sDataFileURL & vbTab _
                                    & sDataFileName & vbTab _
                                    & sDOI & vbTab _
                                    & sCitation)

    End Sub

End Module
