Imports System.ComponentModel
Imports System.Net 'For: System.Net.WebClient, System.Net.ServicePointManager, SecurityProtocolType
Imports System.Xml 'for XMLTextReader, XmlNodeType.Text

Partial Module PageScraping

#Region "Service reviews"

    Private Sub SciPostReviewsExtractFromHtml(ByRef sFile As String, ByRef sHTML As String, ByRef swOut As System.IO.StreamWriter, ByRef sTitle As String, ByRef sAbstract As String, ByRef bFirstVersionSciPostPhysicsWithReviewScores As Boolean)
        Dim sD(), sV(), sW(), sR(), sS() As String 'arrays of string for a review
        Dim sTxt As String, sV1 As String, sURL As String, sJournal As String, sAcadField As String, sSpecialties As String, sAsked As String, sRatings As String
        Dim sApproach As String, sSubmittedBy As String, sAbout As String, sStatus As String, sPublished As String
        Dim nRev As Integer = 0, bRevAll = False, nNextRev As Integer
        Dim nStart As Integer 'used to delineate a review by the start of its report
        Dim nVal() As String, nSig() As String, nOrig() As String, nClar() As String, nForm() As String, nGramm() As String
        Dim bReviewsOK As Boolean, bVersion1 As Boolean

        ' sV1, sAsked and sPublished all start from the "is now published as" text. They take the
        ' link target, the bracketed part and the link text respectively.
        sV1 = s_TextInMiddle(sHTML, "is now published as", "</div>")
        If sV1 <> "" Then sV1 = "10.21468" & s_TextInMiddle(sV1, " href=""", """")
        sURL = s_TextInMiddleStartingWithEndText(sHTML, " href=""", """>Login or register</a>")
        ' Dropping the login redirect prefix leaves the submission path, which is then made
        ' absolute.
        If sURL <> "" Then sURL = "https://scipost.org" & sURL.Replace("/login/?next=", "")
        bVersion1 = False
        ' An empty URL gives -1, which leaves bVersion1 False.
        If sURL.IndexOf("v1/") > 0 Then bVersion1 = True
        sTitle = s_TextInMiddle(sHTML, "<h1 class=""text-primary"">", "</h1>")
        sJournal = s_TextInMiddle(sHTML, "<td>Submitted to:</td>", "</tr>")
        If sJournal <> "" Then sJournal = s_TextInMiddle(sJournal, "td>", "</td>")
        sAsked = s_TextInMiddle(sHTML, "is now published as", "</span>")
        If sAsked <> "" Then sAsked = s_TextInMiddle(sAsked, "(", ")")
        sAbstract = s_TextInMiddle(sHTML, ">Abstract</h3>", "</p>").Trim
        sAbstract = s_StripTagsFromHTML(sAbstract)
        CleanAndStandardiseWhitespace(sAbstract)

        sAcadField = s_TextInMiddle(sHTML, "<td>Academic field:</td>", "</tr>")
        If sAcadField <> "" Then sAcadField = s_TextInMiddle(sAcadField, "<td>", "</td>")

        sSpecialties = s_TextInMiddle(sHTML, "<td>Specialties:</td>", "</td>")
        If sSpecialties <> "" Then sSpecialties = s_TextInMiddle(sSpecialties, "<li>", "</li>")

        sApproach = s_TextInMiddle(sHTML, "<td>Approach:</td>", "</tr>")
        If sApproach <> "" Then sApproach = s_TextInMiddle(sApproach, "<td>", "</td>")
        sSubmittedBy = s_TextInMiddle(sHTML, "<td>Submitted by:</td>", "</tr>")
        If sSubmittedBy <> "" Then sSubmittedBy = s_TextInMiddle(sSubmittedBy, "<td>", "</td>")
        sAbout = s_TextInMiddle(sHTML, "Topics</a> database", "</div")
        sStatus = s_TextInMiddle(sHTML, "<div class=""status"">", "</div>")
        If sStatus <> "" Then sStatus = s_TextInMiddle(sStatus, "<span class=""label label-secondary"">", "</span>")
        sPublished = s_TextInMiddle(sHTML, "This Submission thread is now published as", "</div>")
        If sPublished <> "" Then sPublished = s_TextInMiddle(sPublished, "<li>", "</li>")
        If sPublished <> "" Then sPublished = s_TextInMiddle(sPublished, """>", "</a>").Trim
        sTxt = ""
        ' Left empty, rather than "False", when the notice is absent.
        If sHTML.IndexOf("This is not the latest submitted version.") > 0 Then sTxt = "True"

        If sAbout <> "" Then
            sAbout = sAbout.Replace("</a>", ";")                'Ensures the last keyword is ended by a separator
            sAbout = s_StripTagsFromHTML(sAbout)
            CleanAndStandardiseWhitespaceEnhanced(sAbout)
        End If

        'Scan the review(s)
        bReviewsOK = False
        ' Index 0 is never used. Reviews go in slots 1 to 4, so at most four are kept and any
        ' fifth report is dropped.
        ReDim sD(4), sV(4), sW(4), sR(4), sS(4), nVal(4), nSig(4), nOrig(4), nClar(4), nForm(4), nGramm(4)
        nStart = sHTML.IndexOf("<div class=""reportid"">")
        Do While nStart > 0 AndAlso nRev < 4 And Not bRevAll

            ' Searching from 20 characters on skips the marker just found, so the same review is
            ' not matched again.
            nNextRev = sHTML.IndexOf("<div class=""reportid"">", nStart + 20)

            ' With no later report marker, the review ends at the login prompt, and bRevAll stops
            ' the loop after this pass.
            If nNextRev < 0 Then
                nNextRev = sHTML.IndexOf("Login to report Or comment", nStart + 20)
                bRevAll = True
            End If

            ' If neither marker follows, the last review runs to near the end of the page.
            If nNextRev < 0 Then nNextRev = sHTML.Length - 3


            nRev += 1
            ' nStart and nNextRev are passed as bounds so that this review's headings are not
            ' taken from the next one.
            sD(nRev) = s_TextInMiddle(sHTML, "<h3>", "</h3>", nStart, nNextRev)
            sD(nRev) = s_StripTagsFromHTML(sD(nRev)).Trim
            CleanAndStandardiseWhitespaceEnhanced(sD(nRev))
            sV(nRev) = s_TextInMiddle(sHTML, "<h3 class=""highlight tight"">Strengths</h3>", "</div>", nStart, nNextRev)
            sW(nRev) = s_TextInMiddle(sHTML, "<h3 class=""highlight tight"">Weaknesses</h3>", "</div>", nStart, nNextRev)
            sR(nRev) = s_TextInMiddle(sHTML, "<h3 class=""highlight tight"">Report</h3>", "</div>", nStart, nNextRev)
            sS(nRev) = s_TextInMiddle(sHTML, "<h3 class=""highlight tight"">Requested changes</h3>", "</div>", nStart, nNextRev)
            SciPostReviewTextClean(sV(nRev)) 'Get rid of HTML and excessive whitespace...
            SciPostReviewTextClean(sW(nRev))
            SciPostReviewTextClean(sR(nRev))
            SciPostReviewTextClean(sS(nRev))
            sRatings = s_TextInMiddle(sHTML, "<div class=""ratings"">", "</div>", nStart, nNextRev)
            If sRatings <> "" Then
                nVal(nRev) = s_TextInMiddle(sRatings, "validity: ", "</li>")
                nSig(nRev) = s_TextInMiddle(sRatings, "significance: ", "</li>")
                nOrig(nRev) = s_TextInMiddle(sRatings, "originality: ", "</li>")
                nClar(nRev) = s_TextInMiddle(sRatings, "clarity: ", "</li>")
                nForm(nRev) = s_TextInMiddle(sRatings, "formatting: ", "</li>")
                nGramm(nRev) = s_TextInMiddle(sRatings, "grammar: ", "</li>")
                ' Set once any review has validity, significance and originality each longer than
                ' one character. It is never reset within a page.
                If nVal(nRev).Length > 1 AndAlso nSig(nRev).Length > 1 AndAlso nOrig(nRev).Length > 1 Then bReviewsOK = True
            End If
            nStart = nNextRev
        Loop
        ' No line end yet, because the review columns are appended to this same row.
        swOut.Write(sFile & vbTab & sURL & vbTab & sTitle & vbTab & sV1 & vbTab & sJournal & vbTab & sAcadField & vbTab & sSpecialties & vbTab & sApproach & vbTab & sAbstract & vbTab & sSubmittedBy & vbTab & sAbout & vbTab & sAsked & vbTab & sStatus & vbTab & sPublished & vbTab & sTxt)

        'Write out the reviews extracted from the HTML file
        nRev = 1
        Do
            ' Always writes four blocks of 11 columns, empty for absent reviews, so every row has
            ' 15 + 44 = 59 columns whatever the review count.
            swOut.Write(vbTab & sD(nRev) & vbTab & sV(nRev) & vbTab & sW(nRev) & vbTab & sR(nRev) & vbTab & sS(nRev) & vbTab & nVal(nRev) & vbTab & nSig(nRev) & vbTab & nOrig(nRev) & vbTab & nClar(nRev) & vbTab & nForm(nRev) & vbTab & nGramm(nRev))
            nRev += 1
        Loop While nRev <= 4
        swOut.WriteLine()
        ' True only when scores were found, the URL contains "v1/" and the journal is exactly
        ' "SciPost Physics". It is returned to the caller through the ByRef flag.
        If bReviewsOK And bVersion1 And sJournal = "SciPost Physics" Then
            bFirstVersionSciPostPhysicsWithReviewScores = True
        Else
            bFirstVersionSciPostPhysicsWithReviewScores = False
        End If
        Exit Sub
    End Sub

    ''' <summary>
    ''' Paragraph and line breaks become "| " before tags are stripped, so they survive as pipe
    ''' separators in the tab-separated output. Both &amp;#x27; and &amp;quot; end up as a single
    ''' quote.
    ''' </summary>
    Public Sub SciPostReviewTextClean(ByRef sReview As String)
        'Keep latex formulae... could be tag=<span class="texLike">
        'math tag = "<span class=""MJX_Assistive_MathML MJX_Assistive_MathML_Block"" role=""presentation"">"
        sReview = s_StripTagsFromHTML(sReview.Trim.Replace("<br>", "| ").Replace("</p>", "| "))
        CleanAndStandardiseWhitespaceEnhanced(sReview)
        If sReview.IndexOf("&") >= 0 Then
            If sReview.IndexOf("&#x27;") >= 0 Then      'The site used an escaped character for a quote mark
                sReview = sReview.Replace("&#x27;", "'")
            End If
            If sReview.IndexOf("&quot;") >= 0 Then      'The site used an escaped character for a quote mark
                sReview = sReview.Replace("&quot;", "'")
            End If
        End If
        sReview = sReview.Trim.Trim("|"c)
    End Sub

    Public Function i_PlosReviewsExtractFromHtml(ByRef sHtmlFolder As String, ByRef sResultsFile As String, ByRef frmSearch As Search) As Integer 'Reads in PLoS Peer Review Files in HTML and extracts reviews
        ' .htm files are read only when the folder has no .html files.
        Dim sFiles() As String = System.IO.Directory.GetFiles(sHtmlFolder, "*.html")
        Dim nFiles As Integer, nFile As Integer
        Dim sHTML As String
        Dim swOut As System.IO.StreamWriter

        '1. First get the files and check that there are some to process...
        If UBound(sFiles) < 0 Then
            sFiles = System.IO.Directory.GetFiles(sHtmlFolder, "*.htm")
            ' Returns 0 without creating the results file.
            If UBound(sFiles) < 0 Then Return 0
        End If
        ' Overwrites any existing results file.
        swOut = New System.IO.StreamWriter(sResultsFile)
        ' The 15 header columns are in the same order as the row written for each file.
        swOut.WriteLine("File" & vbTab & "URL" & vbTab & "Title" & vbTab & "Doi" & vbTab & "Journal" & vbTab & "Type" & vbTab & "Date" & vbTab & "Abtract" & vbTab &
                                                            "Keywords" & vbTab & "Author1" & vbTab & "Decision" & vbTab & "Questions" & vbTab & "Review1" & vbTab & "Review2" & vbTab & "Review3")

        'Run through the files and extract the peer review information...
        nFiles = UBound(sFiles)
        Try
            For nFile = 0 To nFiles
                sHTML = s_ReadFile(sFiles(nFile))
                PlosReviewsExtractFromHtml(sFiles(nFile), sHTML, swOut)
                LookBusyDoingArray(nFile, sFiles, frmSearch)
            Next nFile
        Finally
            swOut.Close()
        End Try
        ' Returns the number of files processed.
        Return UBound(sFiles) + 1
    End Function

    Private Sub PlosReviewsExtractFromHtml(ByRef sFile As String, ByRef sHTML As String, ByRef swOut As System.IO.StreamWriter)
        Dim sKeywords As String, sType As String, sDate As String, sAbstract As String, sAuthor As String
        Dim sDoi As String, sURL As String, sTitle As String, sJournal As String
        ' Index 0 is unused. Slots 1 to 3 are written, and they are empty when fewer reviews were
        ' found.
        Dim sReviews(3), sDecision As String 'decision is the time for the revision, sReviews the reviewer comments
        Dim sQuestions As String

        sDoi = s_TextInMiddle(sHTML, "https://doi.org/", """")
        sURL = s_TextInMiddle(sHTML, "<link rel=""canonical"" href=""", """")
        sTitle = s_TextInMiddle(sHTML, "<meta name=""citation_title"" content=""", """")
        sJournal = s_TextInMiddle(sHTML, "<meta name=""citation_journal_title"" content=""", """")
        sDate = s_TextInMiddle(sHTML, "<meta name=""citation_date"" content=""", """")
        sAbstract = s_TextInMiddle(sHTML, "<meta name=""citation_abstract"" content=""", """")
        sKeywords = s_TextInMiddle(sHTML, "<meta name=""keywords"" content=""", """")
        sAuthor = s_TextInMiddle(sHTML, "<meta name=""citation_author"" content=""", """")
        sType = s_TextInMiddle(sHTML, "<meta name=""citation_article_type"" content=""", """")
        ' Only an exact "PLOS ONE" title gets the parser that also fills sQuestions. Other
        ' journals leave it empty.
        If sJournal = "PLOS ONE" Then
            PlosOneExtractReviews(sHTML, sDecision, sQuestions, sReviews)
        Else
            PlosOthersExtractReviews(sHTML, sDecision, sQuestions, sReviews)
        End If
        swOut.WriteLine(sFile & vbTab & sURL & vbTab & sTitle & vbTab & sDoi & vbTab & sJournal & vbTab & sType & vbTab & sDate & vbTab & sAbstract & vbTab & sKeywords & vbTab & sAuthor & vbTab & sDecision & vbTab & sQuestions & vbTab & sReviews(1) & vbTab & sReviews(2) & vbTab & sReviews(3))
        Exit Sub
    End Sub

    Private Sub PlosOthersExtractReviews(ByRef sHtml As String, ByRef sDecision As String, ByRef sQuestions As String, ByRef sReview() As String)
        'Assume up to 3 reiviews only, style is like: http://journals.plos.org/plosmedicine/article/asset?unique&id=info:doi/10.1371/journal.pmed.1001848
        Dim nRev As Integer, nTemp As Integer, nRevStart As Integer, nRevEnd As Integer, bReallyLastEnd As Boolean
        Dim nDecisionStart(10) As Integer, nDecisionEnd As Integer, nTrim As Integer

        'The decision text is at start of review. The start of Revision text is right after "href=""#"">Decision letter</a>".
        'Then starts "Dear ..," and ends before one of three strings.
        nTemp = sHtml.IndexOf("href=""#"">Decision Letter</a>")
        If nTemp > 0 Then
            ' 28 is the length of href="#">Decision Letter</a>, so nTemp now points just past the
            ' link.
            nTemp += 28                 'This is the start of "Dear X," now. Find the end...
            nDecisionStart(0) = sHtml.IndexOf("Please submit your revised manuscript by", nTemp)
            nDecisionStart(1) = sHtml.IndexOf("We would appreciate receiving your revised manuscript", nTemp)
            nDecisionStart(2) = sHtml.IndexOf("When you are ready to submit your revision", nTemp)
            nDecisionStart(3) = sHtml.IndexOf("Please include the following items when submitting your revised manuscript", nTemp)
            nDecisionStart(4) = sHtml.IndexOf("Please re-submit your manuscript", nTemp)
            nDecisionStart(5) = sHtml.IndexOf("Login to Editorial Manager here", nTemp)
            nDecisionStart(6) = sHtml.IndexOf("When you are ready to resubmit,", nTemp)
            nDecisionStart(7) = sHtml.IndexOf("We expect to receive your revised manuscript by", nTemp)
            nDecisionStart(8) = sHtml.IndexOf("Please prepare and submit your revised manuscript within", nTemp)
            ' Slots 0 to 8 hold each phrase's position, or -1 when it is absent. Slots 9 and 10
            ' are not passed.
            nDecisionEnd = i_MinNumberInSet(nDecisionStart, 0, 8, nTemp)
            ' A looser phrase, tried only when none of the nine gave an end.
            If nDecisionEnd < 0 Then nDecisionEnd = sHtml.IndexOf("your revised manuscript by", nTemp)
            If nDecisionEnd > 0 Then    'Yes, we found a start and an end
                ' The -1 also drops the character just before the closing phrase. The PLOS ONE
                ' version keeps it.
                sDecision = sHtml.Substring(nTemp, nDecisionEnd - nTemp - 1)
                TidyReviewTextAndHtml(sDecision)
                ' Cuts the text before " Dear ", and +1 drops the leading space. A match at
                ' position 0 is left as it is.
                nTrim = sDecision.IndexOf(" Dear ")    'extract the reviews after trimming that little bit off the start
                If nTrim > 0 Then sDecision = sDecision.Substring(nTrim + 1)
            End If
        End If

        'The review starts after the string "REVIEWS:" or "<p>Reviewers’ comments</p>" or a similar heading (one per file!!)
        nTemp = sHtml.IndexOf("REVIEWS:")
        ' Headings are tried in this order, and the first one found is used even if another
        ' appears earlier in the page.
        If nTemp < 0 Then nTemp = sHtml.IndexOf("<p>Reviewers’ comments</p>")
        If nTemp < 0 Then nTemp = sHtml.IndexOf("<p>Reviewer's Responses</p>")
        If nTemp < 0 Then nTemp = sHtml.IndexOf("<p>REVIEWERS' COMMENTS:</p>")
        If nTemp < 0 Then nTemp = sHtml.IndexOf("<p>REVIEWER'S COMMENTS:</p>")
        If nTemp < 0 Then nTemp = sHtml.IndexOf("<p>Reviewer remarks:</p>")
        If nTemp < 0 Then nTemp = sHtml.IndexOf("Reviewer's Responses to Questions")
        If nTemp < 0 Then nTemp = sHtml.IndexOf("<p>Comments from the reviewers:</p>")
        If nTemp < 0 Then nTemp = sHtml.IndexOf("<p>Reviewer remarks:</p>")
        If nTemp < 0 Then nTemp = sHtml.IndexOf("<p>Reviews</p>")
        If nTemp > 0 Then
            'We schould try to get some bounds: first the end.
            nDecisionEnd = sHtml.IndexOf("<th class=""revision""><span class=""letter__title"">", nTemp)
            ' The section ends at the revision header if present, else at the first </div> after
            ' the heading, else at the star line.
            If nDecisionEnd < 0 Then nDecisionEnd = sHtml.IndexOf("</div>", nTemp)
            If nDecisionEnd < 0 Then nDecisionEnd = sHtml.IndexOf("**********", nTemp)   'This seems to indicate the last displayed character
            'The only other way to get the end is when we find that Reviewer #1 is the end...

            'Get the review score and the reviewer number - 1, 2 or 3
            nRev = 0
            nRevStart = sHtml.IndexOf("Reviewer #", nTemp)
            If nRevStart < 0 Then nRevStart = sHtml.IndexOf("Rev. ", nTemp)

            bReallyLastEnd = False
            ' At most three reviews. A start at or after the section end stops the loop.
            Do While nRevStart > 0 AndAlso nRevStart < nDecisionEnd AndAlso nRev < 3 AndAlso Not bReallyLastEnd
                nRev += 1
                ' Skips the 10-character "Reviewer #" plus two more, so for "Reviewer #1: text"
                ' the review starts at " text". The same 12 characters are skipped when the match
                ' was "Rev. ".
                nRevStart += 12
                nRevEnd = sHtml.IndexOf("Reviewer #", nRevStart)
                If nRevEnd < 0 Then
                    nRevEnd = sHtml.IndexOf("Rev. ", nRevStart)
                End If
                'End looks to be unreliable: so search for the end of the review section
                If nRevEnd < 0 OrElse nRevEnd >= nDecisionEnd Then
                    ' The last review runs to the next </div>, and bReallyLastEnd ends the loop
                    ' after it.
                    nRevEnd = sHtml.IndexOf("</div>", nRevStart)
                    bReallyLastEnd = True
                End If
                ' When no end is found the slot stays unset, and nRevStart becomes -1, which ends
                ' the loop.
                If nRevEnd > 0 Then
                    sReview(nRev) = sHtml.Substring(nRevStart, nRevEnd - nRevStart)
                    TidyReviewTextAndHtml(sReview(nRev))
                End If
                nRevStart = nRevEnd
            Loop
        End If
    End Sub

    Private Sub PlosOneExtractReviews(ByRef sHtml As String, ByRef sDecision As String, ByRef sQuestions As String, ByRef sReview() As String)
        Dim nRev As Integer, nTemp As Integer, nRevStart As Integer, nRevEnd As Integer, bReallyLastEnd As Boolean
        Dim nSkip As Integer = 46
        Dim nDecisionStart(10) As Integer, nDecisionEnd As Integer, nTrim As Integer

        'The decision text is at start of review. Then starts "Dear ..," and ends before one of three strings.
        nTemp = sHtml.IndexOf("href=""#"">Decision Letter</a>")
        If nTemp > 0 Then
            ' 28 is the length of href="#">Decision Letter</a>, so nTemp now points just past the
            ' link.
            nTemp += 28                 'This is the start of "Dear X," now. Find the end...
            nDecisionStart(0) = sHtml.IndexOf("Please submit your revised manuscript by", nTemp)
            nDecisionStart(1) = sHtml.IndexOf("We would appreciate receiving your revised manuscript", nTemp)
            nDecisionStart(2) = sHtml.IndexOf("We look forward to receiving your revised manuscript", nTemp)
            nDecisionStart(3) = sHtml.IndexOf("When you are ready to submit your revision", nTemp)
            nDecisionStart(4) = sHtml.IndexOf("Please include the following items when submitting your revised manuscript", nTemp)
            ' Only slots 0 to 4 are considered here.
            nDecisionEnd = i_MinNumberInSet(nDecisionStart, 0, 4, nTemp)
            If nDecisionEnd > 0 Then    'Yes, we found a start and an end
                sDecision = sHtml.Substring(nTemp, nDecisionEnd - nTemp)
                TidyReviewTextAndHtml(sDecision)
                nTrim = sDecision.IndexOf(" Dear ")    'extract the reviews after trimming that little bit off the start
                If nTrim > 0 Then sDecision = sDecision.Substring(nTrim + 1)
            End If
        End If

        'PLOS One has a set of questions prepared before the reviewers make comments. These start with "<p><strong>Comments to the Author</strong></p>"
        nTemp = sHtml.IndexOf("<p><strong>Comments to the Author</strong></p>")
        If nTemp < 0 Then
            nTemp = sHtml.IndexOf("Comments to the Author")
            nSkip = 22
        End If
        If nTemp > 0 Then
            ' nSkip is the length of the heading found: 46 for <p><strong>Comments to the Author</strong></p>, 22 for the bare text.
            nTemp += nSkip                                      'This is the end of the heading now.
            ' The questions run up to the review heading. Without that heading sQuestions stays
            ' unset and is written as empty.
            nDecisionEnd = sHtml.IndexOf("5. Review Comments to the Author", nTemp)
            If nDecisionEnd > 0 Then    'Yes, we found a start and an end
                sQuestions = sHtml.Substring(nTemp, nDecisionEnd - nTemp)
                TidyReviewTextAndHtml(sQuestions)
                sQuestions = sQuestions.Replace("| **********|", "||")     'So we can identify where one question ends and another starts
            End If
        End If

        'The reviews start after "5. Review Comments to the Author" or "<p>Review Comments to the Author</p>"
        nTemp = sHtml.IndexOf("5. Review Comments to the Author")
        If nTemp < 0 Then nTemp = sHtml.IndexOf("<p>Review Comments to the Author</p>")
        If nTemp > 0 Then
            'We schould try to get some bounds: first the end. It ends with a line break at the end of the last ....... line.
            'Usually, it ends with a sequeunce of dots that has usually 10 characters. But some cases have 6 dots only!
            'And some PLOS Genetics cases have large numbers of dots...
            nDecisionEnd = sHtml.IndexOf("**********", nTemp)   'This seems to indicate the last displayed character
            'The only other way to get the end is when we find that Reviewer #1 is the end...
            If nDecisionEnd < 0 Then nDecisionEnd = sHtml.IndexOf("6. PLOS authors", nTemp)
            'updated 4 November 2016. Assume a review ends when "[NOTE: If reviewer comments were submitted as an attachment"
            If nDecisionEnd < 0 Then nDecisionEnd = sHtml.IndexOf("[NOTE: If reviewer comments were submitted as an attachment", nTemp)
            'updated 19 December 2016. "While revising your submission, please upload your figure files "
            If nDecisionEnd < 0 Then nDecisionEnd = sHtml.IndexOf("While revising your submission, please upload your figure files ", nTemp)
            If nDecisionEnd < 0 Then nDecisionEnd = sHtml.IndexOf("<th class=""revision""><span class=""letter__title"">", nTemp)

            'Get the review score and the reviewer number - 1, 2 or 3
            nRev = 0
            nRevStart = sHtml.IndexOf("Reviewer #", nTemp)
            Do While nRevStart > 0 AndAlso nRevStart < nDecisionEnd AndAlso nRev < 3 AndAlso Not bReallyLastEnd
                nRev += 1
                ' Skips "Reviewer #" plus two characters, e.g. the number and colon in "Reviewer
                ' #2:".
                nRevStart += 12
                nRevEnd = sHtml.IndexOf("Reviewer #", nRevStart)
                'End looks to be unreliable: so search for the end of the review section
                If nRevEnd < 0 OrElse nRevEnd >= nDecisionEnd Then
                    ' The last review ends at the next star line, and the loop stops after it.
                    nRevEnd = sHtml.IndexOf("**********", nRevStart)
                    bReallyLastEnd = True
                End If
                If nRevEnd > 0 Then
                    sReview(nRev) = sHtml.Substring(nRevStart, nRevEnd - nRevStart)
                    TidyReviewTextAndHtml(sReview(nRev))
                End If
                nRevStart = nRevEnd
            Loop
        End If
    End Sub

    Public Sub TidyReviewText(ByRef sReview As String)
        Dim sFirstResp As String, nTrim As Integer, nResponseEnd As Integer

        ' The second replace catches "nbsp;" whose ampersand was already lost.
        If sReview.IndexOf("nbsp;") >= 0 Then 'strip the no-break spaces - was seen at least once in a review
            sReview = sReview.Replace("&nbsp;", " ")    'In case replace isn't right...
            If sReview.IndexOf("nbsp;") >= 0 Then sReview = sReview.Replace("nbsp;", " ")
        End If
        CleanAndStandardiseWhitespace(sReview)
        sReview = s_RemoveDuplicateWhitespace(sReview).Trim
        ReplaceEscapedCharactersInWordOrTextFairlyCompleteDoubleToSingleQuotes(sReview)
        ' The length check keeps the first- and last-character tests within the string.
        If sReview.Length > 10 Then
            ' Trims spaces, then pipes, then spaces again, because removing pipes can expose
            ' spaces: " | text | " becomes "text".
            If sReview.Substring(0, 1) = " " OrElse sReview.Substring(sReview.Length - 1, 1) = " " Then sReview = sReview.Trim(" "c)
            If sReview.Substring(0, 1) = "|" OrElse sReview.Substring(sReview.Length - 1, 1) = "|" Then sReview = sReview.Trim("|"c)
            If sReview.Substring(0, 1) = " " OrElse sReview.Substring(sReview.Length - 1, 1) = " " Then sReview = sReview.Trim(" "c)
        End If

        'Initial summary statement tidied
        If sReview.Length > 80 Then
            'Give reviews starting with "Dear xyz" the opening pleasantries removed
            sFirstResp = sReview.Substring(0, 40).ToLower
            nTrim = sFirstResp.IndexOf("dear ")
            If nTrim >= 0 Then
                nTrim = sFirstResp.IndexOf("editor")
                If nTrim < 0 Then nTrim = sFirstResp.IndexOf("author")
                If nTrim < 0 Then nTrim = sFirstResp.IndexOf("colleague")
                If nTrim < 0 Then nTrim = sFirstResp.IndexOf("prof")
                If nTrim < 0 Then nTrim = sFirstResp.IndexOf("dr")
                ' When a salutation word follows "dear", the greeting is cut through the first
                ' pipe found from position 10, provided that pipe lies before position 40.
                If nTrim > 0 Then
                    nTrim = sReview.IndexOf("|", 10)
                    If nTrim > 0 And nTrim < 40 Then sReview = sReview.Substring(nTrim + 1)
                End If
                ' Refreshed so the later checks see the new opening.
                sFirstResp = sReview.Substring(0, 40).ToLower
            End If

            'Try to get rid of duff review introduction
            'Around the 1st |, look for: <10chars>in the manuscript " " in the paper", " review of"...in..."
            'If "in the manuscript", look for 1st ", remove it and everything before it
            'or look for the 1st opening curly quote, remove it and everything before it" etc
            nTrim = sFirstResp.IndexOf("in the manuscript")
            ' "in the manuscript" and "in the paper" must start within the first 11 characters,
            ' but "review of" is accepted anywhere in the 40.
            If nTrim < 0 OrElse nTrim > 10 Then nTrim = sFirstResp.IndexOf("in the paper")
            If nTrim < 0 OrElse nTrim > 10 Then nTrim = sFirstResp.IndexOf("review of")
            If nTrim >= 0 Then
                ' Looks from position 10 for an opening curly quote, else an apostrophe. If it
                ' lies before 100, everything through the matching closing quote is cut, such as a
                ' quoted title.
                nResponseEnd = sReview.IndexOf(ChrW(&H201C), 10)
                If nResponseEnd < 0 Then nResponseEnd = sReview.IndexOf("'", 10)
                If nResponseEnd > 0 AndAlso nResponseEnd < 100 Then
                    nTrim = sReview.IndexOf(ChrW(&H201D), nResponseEnd + 1)
                    If nTrim < 0 Then nTrim = sReview.IndexOf("'", nResponseEnd + 1)
                    If nTrim > 0 Then sReview = sReview.Substring(nTrim + 1)
                End If
                sFirstResp = sReview.Substring(0, Math.Min(40, sReview.Length)).ToLower
            End If
            ' Each offset is the phrase length plus one, e.g. "in this manuscript" is 18
            ' characters, so 19 also drops the space or comma after it. Only phrases starting in
            ' the first 10 characters are cut.
            nTrim = sFirstResp.IndexOf("in this manuscript") : If nTrim >= 0 AndAlso nTrim < 10 Then sReview = sReview.Substring(nTrim + 19)
            nTrim = sFirstResp.IndexOf("in this paper") : If nTrim >= 0 AndAlso nTrim < 10 Then sReview = sReview.Substring(nTrim + 14)
            nTrim = sFirstResp.IndexOf("in this study") : If nTrim >= 0 AndAlso nTrim < 10 Then sReview = sReview.Substring(nTrim + 14)
            nTrim = sFirstResp.IndexOf("in this work") : If nTrim >= 0 AndAlso nTrim < 10 Then sReview = sReview.Substring(nTrim + 13)

            'Looking for duff PLOS record and review name/info
            nResponseEnd = sReview.IndexOf("|")
            ' Applies only when the first pipe is within 45 characters. A manuscript ID prefix in
            ' the first 30 characters marks a header line, which is cut through the next pipe if
            ' that lies before 45. Later prefixes override earlier matches.
            If nResponseEnd >= 0 AndAlso nResponseEnd < 45 Then
                nResponseEnd = -1
                nTrim = sReview.IndexOf("PONE-")
                If nTrim >= 0 AndAlso nTrim < 30 Then nResponseEnd = sReview.IndexOf("|", nTrim + 5)
                nTrim = sReview.IndexOf("PCOMPBIOL-")
                If nTrim >= 0 AndAlso nTrim < 30 Then nResponseEnd = sReview.IndexOf("|", nTrim + 10)
                nTrim = sReview.IndexOf("PPATHOGENS-")
                If nTrim >= 0 AndAlso nTrim < 30 Then nResponseEnd = sReview.IndexOf("|", nTrim + 12)
                nTrim = sReview.IndexOf("PGENETICS-")
                If nTrim >= 0 AndAlso nTrim < 30 Then nResponseEnd = sReview.IndexOf("|", nTrim + 10)
                If nResponseEnd > 0 AndAlso nResponseEnd < 45 Then sReview = sReview.Substring(nResponseEnd + 1)
            End If
        End If
        sReview = sReview.Trim(" "c)
        Exit Sub
    End Sub

    Public Sub TidyReviewTextAndHtml(ByRef sReview As String)
        'Tidy up the review. Start with replacing paragraph markers with "|" and stripping that and all other tags
        sReview = sReview.Replace("</p>", "|")
        sReview = s_StripTagsFromHTML(sReview)
        TidyReviewText(sReview)
    End Sub

    Public Function i_BmcReviewsExtractFromHtml(ByRef sHtmlFolder As String, ByRef sResultsFile As String, ByRef frmSearch As Search) As Integer
        Return 0
    End Function

    Public Function i_PeerJReviewsExtractFromHtml(ByRef sHtmlFolder As String, ByRef sResultsFile As String, ByRef frmSearch As Search) As Integer 'Reads in PeerJ Peer Review Files in HTML and extracts reviews and decisions where available
        Dim sFiles() As String = System.IO.Directory.GetFiles(sHtmlFolder, "*.html")
        Dim nFiles As Integer, nFile As Integer
        Dim sHTML As String
        Dim swOut As System.IO.StreamWriter

        '1. First get the files and check that there are some to process...
        If UBound(sFiles) < 0 Then
            sFiles = System.IO.Directory.GetFiles(sHtmlFolder, "*.htm")
            If UBound(sFiles) < 0 Then Return 0
        End If
        swOut = New System.IO.StreamWriter(sResultsFile)
        swOut.WriteLine("File" & vbTab & "Url" & vbTab & "Title" & vbTab & "Doi" & vbTab & "Journal" & vbTab &
                                                            "Author1" & vbTab & "Decision" & vbTab & "EditorSummary" & vbTab & "Review1" & vbTab & "Review2" & vbTab & "Review3")

        'Run through the files and extract the peer review information...
        nFiles = UBound(sFiles)
        For nFile = 0 To nFiles
            sHTML = s_ReadFile(sFiles(nFile))
            PeerJReviewsExtractFromHtml(sFiles(nFile), sHTML, swOut)
            LookBusyDoingArray(nFile, sFiles, frmSearch)
        Next nFile

        swOut.Close()
        Return UBound(sFiles) + 1
    End Function

    Public Function i_ElifeReviewsExtractFromHtml(ByRef sElifeFolder As String, ByRef sResultsFile As String, ByRef frmSearch As Search) As Integer 'Reads in eLife Peer Review Files in HTML and extracts reviews
        Dim sFiles() As String = System.IO.Directory.GetFiles(sElifeFolder, "*.html")
        Dim nFiles As Integer, nFile As Integer
        Dim sHTML As String
        Dim swOut As System.IO.StreamWriter

        '1. First get the files and check that there are some to process...
        If UBound(sFiles) < 0 Then
            sFiles = System.IO.Directory.GetFiles(sElifeFolder, "*.htm")
            If UBound(sFiles) < 0 Then Return 0
        End If
        swOut = New System.IO.StreamWriter(sResultsFile)
        swOut.WriteLine("File" & vbTab & "URL" & vbTab & "Title" & vbTab & "Doi" & vbTab & "Year" & vbTab & "Journal" & vbTab & "ArticleSubjects" & vbTab &
                                                            "ArticleType" & vbTab & "Author1" & vbTab & "Abstract" & vbTab & "ReviewSummary" & vbTab & "ReviewRemainder" & vbTab & "EditorNote")

        'Run through the files and extract the peer review information...
        nFiles = UBound(sFiles)
        For nFile = 0 To nFiles
            sHTML = s_ReadFile(sFiles(nFile))
            ElifeReviewsExtractFromHtml(sFiles(nFile), sHTML, swOut)
            LookBusyDoingArray(nFile, sFiles, frmSearch)
        Next nFile

        swOut.Close()
        Return UBound(sFiles) + 1
    End Function

    Public Function i_PublonsReviewsExtractFromHtml(ByRef sPublonsFolder As String, ByRef sPublonsResultsFile As String, ByRef frmSearch As Search) As Integer 'Reads in Publons review pages in HTML, lists the reviews and merges them with the article details
        Dim sFiles() As String = System.IO.Directory.GetFiles(sPublonsFolder, "*.html")
        Dim nFiles As Integer, nFile As Integer
        Dim sHTML As String, sListFile As String
        Dim swOut As System.IO.StreamWriter, swList As System.IO.StreamWriter
        Dim sMergedFile As String
        Dim bHeaders As Boolean

        '1. First get the files and check that there are some to process...
        If UBound(sFiles) < 0 Then
            sFiles = System.IO.Directory.GetFiles(sPublonsFolder, "*.htm")
            If UBound(sFiles) < 0 Then Return 0
        End If
        ' The list file name is derived from the results file name.
        sListFile = s_FilenameNewEnding(sPublonsResultsFile, " list.txt")
        swOut = New System.IO.StreamWriter(sPublonsResultsFile)
        swList = New System.IO.StreamWriter(sListFile)
        swOut.WriteLine("URL" & vbTab & "Title" & vbTab & "Doi" & vbTab & "PubYear" & vbTab & "Journal" & vbTab & "Authors" & vbTab & "Abstract")
        swList.WriteLine("File" & vbTab & "URL" & vbTab & "Article Title" & vbTab & "Round" & vbTab & "Type" & vbTab & "Author" & vbTab & "Date" & vbTab & "Review")

        'Run through the files and extract the article details and the list of reviews...
        nFiles = UBound(sFiles)
        For nFile = 0 To nFiles
            sHTML = s_ReadFile(sFiles(nFile))
            PublonsReviewsExtractFromHtml(sHTML, swOut)
            ' Progress is reported with a 1-based count out of the file total.
            LookBusyAgain("", frmSearch, nFile + 1, UBound(sFiles) + 1)
            PublonsReviewsListFromHtml(sFiles(nFile), sHTML, swList)
        Next nFile

        ' Both writers are closed so their contents are flushed before the merge reads them.
        swOut.Close()
        swList.Close()

        'Merge the article details with the reviews
        LookBusyAgain("Merging files...", frmSearch, 0, 0)
        sMergedFile = s_FilenameNewEnding(sPublonsResultsFile, " and reviews.txt")
        bHeaders = True
        ' Matches column 0 of the article file (URL) with column 1 of the list file (URL), writing
        ' the merged file.
        i_Match2FilesByCols(sPublonsResultsFile, sListFile, 0, 1, True, True, True, True, sMergedFile, True, True, False, 0)
        Return UBound(sFiles) + 1
    End Function

#End Region

End Module
