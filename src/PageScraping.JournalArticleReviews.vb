' Turns saved HTML pages about journal articles into tab-separated rows, one row per page. Three
' extractors handle BMJ Open, Copernicus and Nature pages. Each finds the title and journal, cuts
' out up to three reviewer texts by searching for text markers, and passes them through a
' journal-specific cleaner. Each then writes a single line to a StreamWriter that the caller owns.
' The two public SciPost functions list a folder's .html files (falling back to .htm), write a
' header row, hand each file to a per-file extractor, update progress, close the writer and return
' the file count.
Imports System.Text.RegularExpressions
Imports System.IO
Partial Module PageScraping
    ''' <summary>
    ''' Reviews are the text between each "GENERAL COMMENTS" marker and the next "REVIEWER" or
    ''' "&lt;b&gt;VERSION " marker. Only markers before the first "AUTHOR RESPONSE" or "VERSION 2"
    ''' are used, so responses and later rounds are excluded.
    ''' </summary>
    Private Sub BmjOpenArticlesExtractFromHtml(ByRef sFile As String, ByRef sHTML As String, ByRef swOut As IO.StreamWriter)
        ' Indices run 0 to 3; iRevNum is incremented before use, so reviews fill slots 1 to 3 and
        ' slot 0 stays empty here.
        Dim sReview(3) As String
        ' sHTML is ByRef, so the caller's string also loses the non-breaking space entities.
        sHTML = sHTML.Replace("&#160;", " ")


        Dim iRevNum As Integer
        Dim iCommPos As Integer
        Dim bComplex As Boolean
        Dim sTitle, sJournal As String
        Dim iStartPos, iEndPos, iPaperEnd, iNextReviewPos, iNextReviewStartPos As Integer


        sTitle = s_TextInMiddle(sHTML, "<b>TITLE (PROVISIONAL) </b><br/>", "<b>AUTHORS").Replace("<br/>", " ")
        sJournal = "Bmj Open"

        CleanAndStandardiseWhitespace(sTitle)
        CleanAndStandardiseWhitespace(sJournal)
        ' Example: " A study. " becomes "A study." after the first trim, then "A study" after the
        ' dot trim.
        sTitle = sTitle.Trim(" ").Trim(".").Trim(" ")

        'Form of the reviews usually: Reviewer name (Reviewer institution) the review, then author response then review 2 then author response...
        iPaperEnd = sHTML.IndexOf("AUTHOR RESPONSE")
        ' Without an author response, the whole page counts as review text.
        If iPaperEnd < 0 Then iPaperEnd = sHTML.Length - 1
        iNextReviewPos = sHTML.IndexOf("VERSION 2")
        ' IndexOf must be above 0, so a "VERSION 2" at position 0 is ignored; the earlier of the
        ' two markers sets the cut-off.
        If iNextReviewPos > 0 And iNextReviewPos < iPaperEnd Then iPaperEnd = iNextReviewPos
        iStartPos = sHTML.IndexOf("GENERAL COMMENTS")
        ' The loop stops after three reviews, when the next marker lies past the cut-off, or after
        ' a review that had to run to </body>.
        Do While iStartPos > 0 And iStartPos < iPaperEnd And Not bComplex And iRevNum < 3
            iRevNum += 1
            ' Both searches start 23 characters past the marker so the current "GENERAL COMMENTS"
            ' heading is not matched.
            iNextReviewStartPos = sHTML.IndexOf("REVIEWER", iStartPos + 23)
            iCommPos = sHTML.IndexOf("<b>VERSION ", iStartPos + 23)
            ' The review ends at whichever following marker comes first. If neither exists, it
            ' ends at </body> (or the last character), and bComplex ends the loop after this
            ' review.
            If iNextReviewStartPos < 0 And iCommPos < 0 Then
                iEndPos = sHTML.IndexOf("</body>", iStartPos + 23)
                bComplex = True
                If iEndPos < 0 Then iEndPos = sHTML.Length - 1
            ElseIf iNextReviewStartPos < 0 Then
                iEndPos = iCommPos
            ElseIf iCommPos < 0 Then
                iEndPos = iNextReviewStartPos
            Else
                ' Example: REVIEWER at 5000 and <b>VERSION at 4200 give an end of 4200.
                iEndPos = Math.Min(iNextReviewStartPos, iCommPos)
            End If
            ' The text starts after the first <br/> following the heading; the +5 skips that tag.
            ' With no <br/>, the slot stays empty and the loop ends.
            iStartPos = sHTML.IndexOf("<br/>", iStartPos + 15)
            If iStartPos < 0 Then Exit Do
            sReview(iRevNum) = sHTML.Substring(iStartPos + 5, iEndPos - iStartPos - 5)
            CleanCopernicusReview(sReview(iRevNum))
            ' The search resumes from the end of this review so the same heading is not found
            ' twice.
            iStartPos = sHTML.IndexOf("GENERAL COMMENTS", iEndPos)
        Loop


        ' Columns: file, journal, title, reviews 1 to 3. Unfilled slots are Nothing and
        ' concatenate as empty text.
        swOut.WriteLine(sFile & vbTab & sJournal & vbTab & sTitle & vbTab & sReview(1) & vbTab & sReview(2) & vbTab & sReview(3))
    End Sub


    ''' <summary>
    ''' Each review section starts at a "&lt;b&gt;Anonymous Referee #" header and runs to the next
    ''' one. The referee number in the header picks the output slot, so sections are placed by
    ''' number rather than by order.
    ''' </summary>
    Private Sub CopernicusArticlesExtractFromHtml(ByRef sFile As String, ByRef sHTML As String, ByRef swOut As IO.StreamWriter)
        Dim sReview(3) As String
        sHTML = sHTML.Replace("&#160;", " ")
        ' This exact link line is removed from the whole page before any extraction.
        sHTML = sHTML.Replace("<a href=""https://www.biogeosciences-discuss.net/bg-2018-170"">Discussion paper</a><br/>", "")
        'works for biogeosciences, earth system dynamics, geosci-model-dev, hydrology-and-earth-system-sciences and probably more

        Dim iRevNum As Integer
        Dim sRevNum As String
        Dim bComplex As Boolean
        Dim sTitle, sJournal, sDoi As String
        Dim iStartPos, iPaperEnd, iNextReviewPos, iReviewPos As Integer

        sTitle = s_TextInMiddle(sHTML, "<b>Interactive comment on ", "<br/>")
        ' Drops the first character of the title, such as the opening quote shown in the typical
        ' format below.
        If sTitle.Length > 1 Then sTitle = sTitle.Substring(1)
        sJournal = s_TextInMiddle(sHTML, "<a name=1></a>", "<br/>").Trim(",")
        ' When the journal text is just "D", the journal is instead read between the first <br/>
        ' and ",<br/>", with leading dots and spaces removed.
        If sJournal = "D" Then
            sJournal = s_TextInMiddle(sHTML, "<br/>", ",<br/>").TrimStart(".").Trim(" ")
        End If

        sDoi = s_TextInMiddle(sHTML, "https://doi.org/", " ").Trim(",")

        CleanAndStandardiseWhitespace(sTitle)
        CleanAndStandardiseWhitespace(sJournal)
        CleanAndStandardiseWhitespace(sDoi)

        'Typical format
        'Interactive comment on "Soil microbial community structure and function under cheatgrass-invaded, healthy and restored sagebrush steppe communities" by ... et al.Anonymous Referee #2 Received and published: 22 May 2018[Reply] Rebuttal Discussion paper
        'Anonymous Referee #2
        'Received and published: 22 May 2018
        '[Reply] Rebuttal Discussion paper
        iStartPos = sHTML.IndexOf("<b>Anonymous Referee #")
        ' Pages without a referee header start at "Received and published: " instead.
        If iStartPos < 0 Then iStartPos = sHTML.IndexOf("Received and published: ")
        ' iRevNum holds the last parsed referee number, so a section numbered 4 or higher ends the
        ' loop after that pass.
        Do While iStartPos > 0 And Not bComplex And iRevNum < 4
            ' The next section begins at the next referee header. If there is none, this is the
            ' last section and it runs to </body> or to the end of the string.
            iNextReviewPos = sHTML.IndexOf("<b>Anonymous Referee #", iStartPos + 23)
            If iNextReviewPos < 0 Then
                iNextReviewPos = sHTML.IndexOf("</body>", iStartPos + 23)
                bComplex = True
            End If
            If iNextReviewPos < 0 Then iNextReviewPos = sHTML.Length - 1
            ' The number is searched only inside the current section, between "Referee #" and
            ' "</b>".
            sRevNum = s_TextInMiddle(sHTML, "Referee #", "</b>", iStartPos, iNextReviewPos)
            Try
                ' Val reads leading digits ("2" gives 2; text with no digits gives 0). A value too
                ' large for Integer throws, and the Catch then falls back to 1.
                iRevNum = Val(sRevNum)
            Catch ex As Exception
                iRevNum = 1
            End Try
            ' Unnumbered sections go to slot 1.
            If iRevNum = 0 Then iRevNum = 1
            If iRevNum <= 3 Then
                ' The first text found for a number wins, so a repeated referee number does not
                ' overwrite it; numbers above 3 are dropped.
                If sReview(iRevNum) Is Nothing OrElse sReview(iRevNum) = "" Then
                    ' Skips the header line by starting after the first <br/> after the header.
                    iReviewPos = sHTML.IndexOf("<br/>", iStartPos)
                    If iReviewPos > 0 And iReviewPos < iNextReviewPos Then
                        ' A "Reviewer #" inside the section ends the review early; otherwise it
                        ' runs to the next section.
                        iPaperEnd = sHTML.IndexOf("Reviewer #", iReviewPos + 5)
                        If iPaperEnd < 0 OrElse iPaperEnd > iNextReviewPos Then
                            iPaperEnd = iNextReviewPos
                        End If
                        sReview(iRevNum) = sHTML.Substring(iReviewPos + 5, iPaperEnd - iReviewPos - 5)
                        CleanCopernicusReview(sReview(iRevNum))
                    End If
                End If
            End If
            ' Continues from the next header, so each pass handles one section.
            iStartPos = iNextReviewPos
        Loop

        ' Unlike the BMJ row, this row carries the DOI in the second column.
        swOut.WriteLine(sFile & vbTab & sDoi & vbTab & sJournal & vbTab & sTitle & vbTab & sReview(1) & vbTab & sReview(2) & vbTab & sReview(3))
    End Sub

    ''' <summary>
    ''' The title comes from the og:title meta tag, then the line after "Peer Review File", then
    ''' "Manuscript Title:". Reviews are cut at each "(Remarks to the Author)" marker, and editorial
    ''' text before the first marker goes to slot 0.
    ''' </summary>
    Private Sub NatureReviewsExtractFromHtml(ByRef sFile As String, ByRef sHTML As String, ByRef swOut As IO.StreamWriter)
        Dim sReview(3) As String

        Dim iRevNum As Integer
        Dim sRevNum As String
        Dim bComplex As Boolean
        Dim sTitle, sJournal As String
        Dim iStartPos, iReviewPos, iEndPos, iPaperEnd, iNextReviewPos As Integer

        sTitle = s_TextInMiddle(sHTML, "<meta property=""og:title"" content=""", """")
        sJournal = "Nature Communications (any)"
        ' The meta title is read before this replacement, so it keeps any &#160; entities.
        sHTML = sHTML.Replace("&#160;", " ")

        iReviewPos = sHTML.IndexOf("Peer Review File<br/>")
        If iReviewPos > 0 AndAlso sTitle = "" Then
            ' Searching from 15 characters into the marker finds the marker's own <br/> first, so
            ' the title is the following line.
            sTitle = s_TextInMiddle(sHTML, "<br/>", "<br/>", iReviewPos + 15).Trim()
            CleanAndStandardiseWhitespace(sTitle)
        End If

        If sTitle = "" Then
            sTitle = s_TextInMiddle(sHTML, "Manuscript Title: </b>", "<br/>").Trim()
            CleanAndStandardiseWhitespace(sTitle)
        End If

        If sHTML.IndexOf("Journal: </b>") >= 0 Then
            sJournal = s_TextInMiddle(sHTML, "Journal: </b>", "<br/>").Trim()
            CleanAndStandardiseWhitespace(sJournal)
        End If


        'Editorial notes
        'NOTES TO AUTHORS
        'Editorial Note: The Transparent Peer Review process includes the publication of the identity of the reviewer, and peer review reports. Reviewer 4 chose to sign the review: Reviewer #2 (Remarks to the Author):

        'Reviewer #1 (Remarks to the Author):
        '<a name=1></a>
        '
        '<a href="">Printer-friendly version</a><br/>

        'Reviewer comment on "Northern Hemisphere experiments using eddy covariance data confirm a wide-spread turnover of peatland ecosystems" <a href="http://www.biogeosciences-discuss.net/bg-2018-97/bg-2018-97-RC1.pdf"><b>by ... et al.</b></a>

        'Title, authors ... some reviews do not have a title
        'Authors: ... some reviews do not include this

        ''Reviewer:
        'This study presents datasets (one is a compilation of literature studies) and highlights the importance of peatlands.  This manuscript is generally 
        '</div>
        '</div>
        '<br/></span></td><td><span style="background:white"><br/>

        '<div id="reviewer1rev" class='review'><a name="C1"></a><h2><a 
        '           href="http://www.geosci-model-dev-discuss.net/gmd-2017-234/gmd-2017-234-RC1.pdf" 
        'class="publicationtitle"></a></h2><p><b>Anonymous Referee #1</b><br/>Received and published: 10 December 2017</p><a href="">Printer-friendly version</a><a href="
        'http://www.geosci-model-dev-discuss.net/gmd-2017-234/gmd-2017-234-RC1.pdf" class="review">Supplement</a></div>
        '<a href="https://www.geosci-model-dev-discuss.net/gmd-2017-262" class="openaccess">Discussion paper</a>
        '<div id="review-page2-unvrfy" class="text-xs-center text-uppercase review-unverifed-reviewer">
        'Review published anonymously 
        '</div>
        '<div id="reviewer1rev" class='review'><a name="C1"></a><h2>
        '<a href="http://www.geosci-model-dev-discuss.net/gmd-2017-262/gmd-2017-262-RC1.pdf" class="publicationtitle"></a></h2><p><b>Referee #1</b><br/>Received and published: 23 February 2018</p><a href="">Printer-friendly version</a><a href="
        'http://www.geosci-model-dev-discuss.net/gmd-2017-262/gmd-2017-262-RC1.pdf" class="review">Supplement</a></div>

        'For version2
        'Editorial Note: The Transparent Peer Review process includes the publication 
        'of the identity of the reviewer, and peer review reports. Reviewer Reviewer 1: 
        '(Remarks to the Author): The authors provide a very high level discussion and analysis for an important topic. New code can never be realistically 
        '<div class='open-rcomments'>

        'Reviewer #1 (Remarks to the Author):
        '</a></strong> (Remarks to the Author):

        'Reviewer: 2 : (Remarks to the Author):

        iPaperEnd = sHTML.IndexOf("Editorial Note")
        ' iRevNum is still 0 here, so any "Editorial Note" text before the first review marker is
        ' stored in slot 0.
        iReviewPos = sHTML.IndexOf("(Remarks to the Author)")
        If iPaperEnd >= 0 AndAlso iPaperEnd < iReviewPos Then
            sReview(iRevNum) = sHTML.Substring(iPaperEnd, iReviewPos - iPaperEnd)
            CleanNatureReview(sReview(0))
        End If

        ' A marker within the first 100 characters never starts the loop; later passes read from
        ' 20 characters before the marker.
        Do While iReviewPos > 100 AndAlso Not bComplex AndAlso iRevNum < 4
            iNextReviewPos = sHTML.IndexOf("(Remarks to the Author)", iReviewPos + 23)
            If iNextReviewPos < 0 Then
                ' With no further marker, the review runs to "Response to reviews" or the end of
                ' the page, and bComplex makes this the last pass.
                iNextReviewPos = sHTML.IndexOf("Response to reviews", iReviewPos + 23)
                bComplex = True
            End If
            If iNextReviewPos < 0 Then iNextReviewPos = sHTML.Length - 1

            ' The number is read between "Reviewer #" and the marker. The fallback handles the
            ' "Reviewer #1:" form by ending at the colon.
            sRevNum = s_TextInMiddle(sHTML, "Reviewer #", " (Remarks to the Author)", iReviewPos - 20, iNextReviewPos)
            If sRevNum = "" Then sRevNum = s_TextInMiddle(sHTML, "Reviewer #", ":", iReviewPos - 20, iNextReviewPos)
            Try
                ' A section with no number gives 0. It fills slot 0 only when no editorial note
                ' was stored there.
                iRevNum = Val(sRevNum)
            Catch ex As Exception
                iRevNum = 0
            End Try
            If iRevNum <= 3 Then
                If sReview(iRevNum) Is Nothing OrElse sReview(iRevNum) = "" Then
                    ' The review starts after the first colon past the marker, normally the one
                    ' closing "(Remarks to the Author):".
                    iStartPos = sHTML.IndexOf(":", iReviewPos + 23)
                    If iStartPos > 0 And iStartPos < iNextReviewPos Then
                        ' The end is the next "Reviewer #" or the next section, whichever is
                        ' earlier.
                        iPaperEnd = sHTML.IndexOf("Reviewer #", iStartPos)
                        If iPaperEnd < 0 OrElse iPaperEnd > iNextReviewPos Then
                            iPaperEnd = iNextReviewPos
                        End If
                        ' Author-response headings are tried in turn. A later one is searched for
                        ' only when the earlier is absent or lies past the end. Any heading found
                        ' before the end cuts the review there, keeping the author's response out.
                        iEndPos = sHTML.IndexOf("Response to reviews", iReviewPos + 23)
                        If iEndPos < 0 OrElse iEndPos > iPaperEnd Then
                            iEndPos = sHTML.IndexOf("Author Responses:", iReviewPos + 23)
                        End If
                        If iEndPos < 0 OrElse iEndPos > iPaperEnd Then
                            iEndPos = sHTML.IndexOf("response to reviewer comments", iReviewPos + 23)
                        End If
                        If iEndPos < 0 OrElse iEndPos > iPaperEnd Then
                            iEndPos = sHTML.IndexOf("Author Rebuttal", iReviewPos + 23)
                        End If
                        If iEndPos > 0 And iEndPos < iPaperEnd Then iPaperEnd = iEndPos
                        sReview(iRevNum) = sHTML.Substring(iStartPos + 1, iPaperEnd - iStartPos - 1)
                        CleanNatureReview(sReview(iRevNum))
                    End If
                End If
            End If
            iReviewPos = iNextReviewPos
        Loop
        ' Columns differ from the other extractors: file, title, reviews 1 to 3, journal, then the
        ' editorial note from slot 0.
        swOut.WriteLine(sFile & vbTab & sTitle & vbTab & sReview(1) & vbTab & sReview(2) & vbTab & sReview(3) & vbTab & sJournal & vbTab & sReview(0))
    End Sub

    ''' <summary>
    ''' Removes anchors, printer and discussion links, and page-break blocks, then drops the
    ''' "Received and published" header. It turns line breaks into "|" and rejoins lines that
    ''' continue a sentence.
    ''' </summary>
    Private Sub CleanCopernicusReview(ByRef sReview As String)
        CleanTextStartToEnd(sReview, "<a name=", "</a>")
        sReview = sReview.Replace("<a href="""">Printer-friendly version</a><br/>", "")
        CleanTextStartToEnd(sReview, "<a href=""https://www.biogeosciences-discuss.net", "<br/>")
        CleanTextStartToEnd(sReview, "<a href=""https://www.geosci-model-dev-discuss.net", "<br/>")
        CleanTextStartToEnd(sReview, "<a href=""https://www.earth-syst-dynam-discuss.net", "<br/>")
        CleanTextStartToEnd(sReview, "<a href=""", "<br/>")

        ' If this is the same text as in later reviews then don't want it in each review,
        'e.g.
        'Interactive discussion
        'Discussion paper | Volume 13, issue 1 | Copyright: © Author(s) 2017. ...
        'Since 2016, EGU has operated as a two-stage open access publishing model...
        'Despite these similarities between the EGU and...

        'This May delete some correct text ("Research article...") but this is address in part by the last three-for the rarer journals
        Dim iStartPos, iEndPos As Integer
        ' For each <hr/>, deletes from the last "C" before it through the tag. Example: "text C1
        ' <hr/>Next" becomes "text Next".
        iStartPos = sReview.IndexOf("<hr/>")
        Do While iStartPos > 0
            iEndPos = sReview.LastIndexOf("C", iStartPos)
            If iEndPos > 0 Then
                sReview = sReview.Substring(0, iEndPos) & sReview.Substring(iStartPos + 5)
                ' Resumes just before the cut so a tag joined by the deletion is still found. If
                ' no "C" precedes the tag, the search simply moves past it.
                iStartPos = iEndPos - 1
            End If
            If iStartPos > sReview.Length - 4 Then Exit Do
            iStartPos = sReview.IndexOf("<hr/>", iStartPos + 1)
        Loop

        'Delete unwanted beginning of text
        iStartPos = sReview.IndexOf("Received and published:")
        ' The header is removed only when it appears within the first 50 characters, by dropping
        ' everything up to the next <br/> at least 20 characters on.
        If iStartPos >= 0 AndAlso iStartPos <= 50 Then
            iStartPos = sReview.IndexOf("<br/>", iStartPos + 20)
            If iStartPos > 0 Then sReview = sReview.Substring(iStartPos + 5)
        End If

        ' "|" marks line breaks until the regex below decides which ones to keep.
        sReview = sReview.Replace("<br/>", "|")
        sReview = sReview.Replace("&#34;", "'")
        sReview = sReview.Replace("<b>", "")
        sReview = sReview.Replace("</b>", "")
        sReview = sReview.Replace("<hr/>", "|")
        CleanAndStandardiseWhitespace(sReview)
        sReview = sReview.Replace("&nbsp;", " ")
        sReview = s_RemoveDuplicateWhitespace(sReview).Trim
        ' A line that begins with a dot loses the dot. Pipes, dots and spaces are then stripped
        ' from both ends.
        sReview = sReview.Replace("|.", "|").Trim("|").Trim(".").Trim(" ")

        ' A break followed by a lowercase letter is taken as a wrapped line within a sentence.
        ' Example: "the|results" becomes "the results", while "end.|New" keeps its break.
        Dim regexObj As New Regex("\|(?=[a-z])")
        sReview = regexObj.Replace(sReview, " ")
        sReview = s_RemoveDuplicateWhitespace(sReview).Trim

    End Sub

    ''' <summary>
    ''' Same steps as the Copernicus cleaner, but tags are converted before anchors are removed,
    ''' licence text is cut, and trailing dots are kept.
    ''' </summary>
    Private Sub CleanNatureReview(ByRef sReview As String)
        sReview = sReview.Replace("<br/>", "|")
        sReview = sReview.Replace("&#34;", "'")
        sReview = sReview.Replace("<b>", "")
        sReview = sReview.Replace("</b>", "")
        sReview = sReview.Replace("<hr/>", "|")

        CleanTextStartToEnd(sReview, "<a name=", "</a>")
        CleanTextStartToEnd(sReview, "Open Access This file is licensed under a Creative Commons", "</a>")
        CleanAndStandardiseWhitespace(sReview)
        sReview = sReview.Replace("&nbsp;", " ")
        sReview = s_RemoveDuplicateWhitespace(sReview).Trim
        sReview = sReview.Replace("|.", "|").Trim("|")

        Dim regexObj As New Regex("\|(?=[a-z])")
        sReview = regexObj.Replace(sReview, " ")
        sReview = s_RemoveDuplicateWhitespace(sReview).Trim
    End Sub


    ''' <summary>
    ''' Returns 0 without creating the results file when the folder has neither .html nor .htm
    ''' files; otherwise it returns the number of files processed.
    ''' </summary>
    Public Function i_SciPostToPlainTextFromHtml(ByRef sHtmlFolder As String, ByRef sResultsFile As String, ByRef frmSearch As Search) As Integer
        Dim asHTMLFiles() As String
        'Directory containing all the files to be analysed.  Should be all .html
        asHTMLFiles = Directory.GetFiles(sHtmlFolder, "*.html")
        ' UBound of an empty array is -1.
        If UBound(asHTMLFiles) < 0 Then
            asHTMLFiles = Directory.GetFiles(sHtmlFolder, "*.htm")
            If UBound(asHTMLFiles) < 0 Then Return 0
        End If
        Dim sHTML As String
        ' The StreamWriter(path) constructor overwrites any existing results file.
        Dim iSwOut As New StreamWriter(sResultsFile)

        ' Ten columns, in the same order as each row written by SciPostToPlainTextFromHtml.
        iSwOut.WriteLine("File" & vbTab & "URL" & vbTab & "Title" & vbTab & "Doi" & vbTab & "Journal submitted to" & vbTab & "Field" & vbTab & "Specialities" & vbTab & "Approach" & vbTab & "Published as" & vbTab & "Preprint URL")

        For i As Integer = 0 To UBound(asHTMLFiles)
            sHTML = s_ReadFile(asHTMLFiles(i))
            SciPostToPlainTextFromHtml(asHTMLFiles(i), sHTML, iSwOut)
            ' Progress is reported after each file using its index in the array.
            LookBusyDoingArray(i, asHTMLFiles, frmSearch)
        Next

        iSwOut.Close()

        Return UBound(asHTMLFiles) + 1

    End Function


    ''' <summary>
    ''' Most fields are found in two steps: first a block between a label and a closing tag, then
    ''' the value inside that block. A missing label gives an empty block, and the second step is
    ''' skipped.
    ''' </summary>
    Private Sub SciPostToPlainTextFromHtml(ByRef sFile As String, ByRef sHTML As String, ByRef swOut As IO.StreamWriter)
        Dim sStudyDoi, sUrlSiteName, sTitleOfPage, sAbstract, sJournal, sPublishedIn, sField, sSpecialties, sApproach, sTopics, sStatus, sPublishedAs, sPreprintLink, sPreprintUrl As String

        sStudyDoi = s_TextInMiddle(sHTML, "is now published as", "</div>")
        ' The href path is appended to the fixed prefix. Example: href "/SciPostPhys.1.2.3" gives
        ' "10.21468/SciPostPhys.1.2.3".
        If Not sStudyDoi = "" Then sStudyDoi = "10.21468" & s_TextInMiddle(sStudyDoi, " href=""", """")

        sUrlSiteName = s_TextInMiddleStartingWithEndText(sHTML, " href=""", """>Login or register</a>")
        If Not sUrlSiteName = "" Then sUrlSiteName = "https://scipost.org" & sUrlSiteName.Replace("/login/?next=", "")

        sTitleOfPage = s_TextInMiddle(sHTML, "<h1 class=""text-primary"">", "</h1>")
        sAbstract = s_TextInMiddle(sHTML, ">Abstract</h3>", "</p>").Trim

        sJournal = s_TextInMiddle(sHTML, "<td>Submitted to:</td>", "</tr>")
        ' The block starts after the label's own "</td>", so "td>" matches the value cell.
        If Not sJournal = "" Then sJournal = s_TextInMiddle(sJournal, "td>", "</td>")

        sPublishedIn = s_TextInMiddle(sHTML, "is now published as", "</span>")
        If Not sPublishedIn = "" Then sPublishedIn = s_TextInMiddle(sPublishedIn, "(", ")")

        sField = s_TextInMiddle(sHTML, "<td>Academic field:</td>", "</tr>")
        If Not sField = "" Then sField = s_TextInMiddle(sField, "<td>", "</td>")

        sSpecialties = s_TextInMiddle(sHTML, "<td>Specialties:</td>", "</td>")
        ' Only the first listed specialty is kept.
        If Not sSpecialties = "" Then sSpecialties = s_TextInMiddle(sSpecialties, "<li>", "</li>")

        sApproach = s_TextInMiddle(sHTML, "<td>Approach:</td>", "</tr>")
        If Not sApproach = "" Then sApproach = s_TextInMiddle(sApproach, "<td>", "</td>")

        sTopics = s_TextInMiddle(sHTML, "Topics</a> database", "</div")
        sStatus = s_TextInMiddle(sHTML, "<div class=""status"">", "</div>")
        If Not sStatus = "" Then sStatus = s_TextInMiddle(sStatus, "<span class=""label label-secondary"">", "</span>")

        sPublishedAs = s_TextInMiddle(sHTML, "This Submission thread is now published as", "</div>")
        If Not sPublishedAs = "" Then sPublishedAs = s_TextInMiddle(sPublishedAs, "<li>", "</li>")
        ' Keeps the link text of the first published item.
        If Not sPublishedAs = "" Then sPublishedAs = s_TextInMiddle(sPublishedAs, """>", "</a>").Trim

        sPreprintLink = s_TextInMiddle(sHTML, "<td>Preprint Link:</td>", "</td>")
        sPreprintUrl = s_TextInMiddle(sPreprintLink, "<a href=""", """")
        ' A relative preprint link (one starting with "/") triggers a second search. It starts
        ' inside the first anchor tag, so a later anchor in the same cell is used when present.
        If Not sPreprintUrl = "" AndAlso sPreprintUrl.IndexOf("/") = 0 Then
            'Check whether an absolute link exists
            Dim iTest = sPreprintLink.IndexOf("<a href=""")
            If iTest >= 0 Then
                sPreprintUrl = s_TextInMiddle(sPreprintLink, "<a href=""", """", iTest + 8)
            End If
        End If

        swOut.WriteLine(sFile & vbTab & sUrlSiteName & vbTab & sTitleOfPage & vbTab & sStudyDoi & vbTab & sJournal & vbTab & sField & vbTab & sSpecialties & vbTab & sApproach & vbTab & sPublishedAs & vbTab & sPreprintUrl)

    End Sub


    ''' <summary>
    ''' Creates or overwrites the text file and writes the title, an "Abstract" line and the cleaned
    ''' abstract.
    ''' </summary>
    Private Sub SciPostPageToPlainText(ByRef sHtml As String, ByRef sTitle As String, ByRef sAbstract As String, ByRef sTextFile As String)
        Dim swOut As New StreamWriter(sTextFile)

        swOut.WriteLine(sTitle)
        ' The abstract is ByRef, so the caller's copy is cleaned as well.
        SciPostCleanHTMLToText(sAbstract)
        swOut.WriteLine("Abstract")
        swOut.Write(sAbstract)


        swOut.Close()
    End Sub

    ''' <summary>
    ''' Strips line breaks, tabs and tags first, so the spacing fixes below apply to plain text.
    ''' Example: "( a , b )" becomes "(a, b)".
    ''' </summary>
    Private Sub SciPostCleanHTMLToText(ByRef sXML As String)
        sXML = s_StripLfCrTab(sXML)
        sXML = s_StripTagsFromHTML(sXML)
        StripMultipleSpaces(sXML)
        ' Hex character codes are converted only when "&#x" is present.
        If Not sXML.IndexOf("&#x") < 0 Then ConvertUnicodeHexCharacterCode(sXML, True)
        If Not sXML.IndexOf("( ") < 0 Then sXML = sXML.Replace("( ", "(")
        If Not sXML.IndexOf(" )") < 0 Then sXML = sXML.Replace(" )", ")")
        If Not sXML.IndexOf(" . ") < 0 Then sXML = sXML.Replace(" . ", ". ")
        If Not sXML.IndexOf(" , ") < 0 Then sXML = sXML.Replace(" , ", ", ")
        ' "&amp;" is decoded after the hex-code conversion, so an "&#x" produced by this step
        ' stays as literal text.
        If Not sXML.IndexOf("&amp;") < 0 Then sXML = sXML.Replace("&amp;", "&")
        sXML = sXML.Trim
    End Sub

    ''' <summary>
    ''' The header has 15 page columns plus 11 per reviewer for four reviewers, 59 in all.
    ''' </summary>
    Public Function i_SciPostReviewsExtractFromHtml(ByRef sHtmlFolder As String,
                                                    ByVal bOnlySaveFirstVersionsSciPostPhysicsWithReviewScores As Boolean,
                                                    ByRef sResultsFile As String, ByRef frmSearch As Search) As Integer
        Dim asHTMLFiles() As String
        'Directory containing all the files to be analysed.  Should be all .html
        asHTMLFiles = Directory.GetFiles(sHtmlFolder, "*.html")
        If UBound(asHTMLFiles) < 0 Then
            asHTMLFiles = Directory.GetFiles(sHtmlFolder, "*.htm")
            If UBound(asHTMLFiles) < 0 Then Return 0
        End If
        Dim sHTML As String
        Dim iSwOut As New StreamWriter(sResultsFile)

        iSwOut.Write("File" & vbTab & "URL" & vbTab & "Title" & vbTab & "Doi" & vbTab & "Journal submitted to" & vbTab & "Field" & vbTab & "Specialities" & vbTab & "Approach" & vbTab & "Abstract" & vbTab & "Author1" & vbTab & "Topics" & vbTab & "Year if published" & vbTab & "Current status" & vbTab & "Published as" & vbTab & "Not the latest submitted version")
        For i As Integer = 1 To 4
            ' Column names carry the reviewer index, such as "Strengths1" through "Grammar4".
            iSwOut.Write(vbTab & "Reviewer" & i & vbTab & "Strengths" & i & vbTab & "Weaknesses" & i & vbTab & "Report" & i & vbTab & "Changes" & i & vbTab & "Validity" & i & vbTab & "Significance" & i & vbTab & "Originality" & i & vbTab & "Clarity" & i & vbTab & "Formatting" & i & vbTab & "Grammar" & i)
        Next
        iSwOut.WriteLine()

        Dim sTitle, sAbstract As String
        ' Declared once outside the loop, so each iteration passes in whatever the previous file
        ' left in these variables.
        Dim bFirstVersionNoReviewScores As Boolean
        For i As Integer = 0 To UBound(asHTMLFiles)
            sHTML = s_ReadFile(asHTMLFiles(i))
            SciPostReviewsExtractFromHtml(asHTMLFiles(i), sHTML, iSwOut, sTitle, sAbstract, bFirstVersionNoReviewScores)
            LookBusyDoingArray(i, asHTMLFiles, frmSearch)

            ' With the filter off, every file gets a text copy. With it on, only files for which
            ' the flag is True do.
            If bFirstVersionNoReviewScores Or Not bOnlySaveFirstVersionsSciPostPhysicsWithReviewScores Then
                ' The text file sits beside the HTML file, with the ending replaced by ".txt".
                SciPostPageToPlainText(sHTML, sTitle, sAbstract, s_FilenameNewEnding(asHTMLFiles(i), ".txt"))
            End If
        Next

        iSwOut.Close()

        Return UBound(asHTMLFiles) + 1

    End Function


End Module
