' Scrapes Goodreads shelf, forum folder and topic pages, and a folder tree of saved Meetup crawl
' files, into tab-separated text. It also holds file-to-file utilities: genderize.io lookups of
' first names, a t-test summary of a numeric table, editor and chapter-author pairing through a
' trie index, and trimming of bracketed suffixes in names. The Goodreads page routines hand the
' next page's URL back through a ByRef argument, so each outer loop runs until the page routine
' blanks it. Each Goodreads page download is followed by a ResponsiveSleep2(1000) pause. Fields
' are cut out with s_TextInMiddle between marker pairs, often bounded by the start of the next
' record.
Option Strict Off
Option Explicit On

Imports System.Text
Imports System.IO
Imports System.IO.Compression
Imports System.Text.RegularExpressions

Partial Module PageScraping
    ''' <summary>
    ''' Splits the shelf HTML into records, each starting at an '&lt;a title="' marker and ending
    ''' just before the next one or at the end of the text, and writes one tab-separated line per
    ''' record. Records without both a title and an author are skipped and not counted, so the
    ''' return value is the number of lines written. Two tabs follow the shelf URL, leaving an empty
    ''' second column.
    ''' </summary>
    Private Function i_GoodreadsExtractBooksFromShelf(ByRef sHTML As String,
                                                      ByRef sShelfURL As String,
                                                      ByRef swOut As StreamWriter) As Integer
        Dim i As Integer
        Dim iPosNext As Integer
        ' This marker both starts each record and opens the title attribute, so it is used for
        ' splitting and for the title search.
        Dim sEndOfHTML As String = "<a title=" & Chr(34)
        Dim sTitleURL As String
        Dim sTitle As String
        Dim sAuthor As String
        Dim sDateAdded As String
        Dim sRatingInfo As String
        Dim sRating As String
        Dim sRatings As String
        Dim sComments As String
        Dim sReviews As String

        i = sHTML.IndexOf(sEndOfHTML)
        Do While i > 0
            ' Searching from i + length - 1 steps past the marker just found so the next match is
            ' the following record; with the 10-character marker at 500 the search starts at 509.
            iPosNext = sHTML.IndexOf(sEndOfHTML, i + sEndOfHTML.Length - 1)
            ' With no later record the slice runs to the end of the HTML, and this exact value is
            ' tested below to end the loop.
            If iPosNext < 0 Then iPosNext = sHTML.Length
            sTitleURL = s_TextInMiddle(sHTML, " href=" & Chr(34), Chr(34) & ">", i, iPosNext)
            sTitle = s_TextInMiddle(sHTML, "<a title=" & Chr(34), Chr(34) & " class=", i, iPosNext)
            sAuthor = s_TextInMiddle(sHTML, "<span itemprop=" & Chr(34) & "name" & Chr(34) & ">", "</span>", i, iPosNext)
            sDateAdded = s_TextInMiddle(sHTML, "published ", "</span>", i, iPosNext).Trim
            sRatingInfo = s_TextInMiddle(sHTML, "<span class=" & Chr(34) & "greyText smallText" & Chr(34) & ">", "</span>", i, iPosNext)
            ' The grey rating span holds both numbers: the average is the text between 'avg rating
            ' ' and the next space, and the ratings count is the text between the em dash and '
            ' rating'.
            If sRatingInfo <> "" Then
                sRating = s_TextInMiddle(sRatingInfo, "avg rating ", " ")
                sRatings = s_TextInMiddle(sRatingInfo, "—", " rating").Trim
            Else
                sRating = ""
                sRatings = ""
            End If

            If sTitle <> "" AndAlso sAuthor <> "" Then
                swOut.WriteLine(sShelfURL + Chr(9) + Chr(9) + sTitleURL + Chr(9) + sTitle + Chr(9) + sAuthor + Chr(9) + sDateAdded + Chr(9) + sRating + Chr(9) + sRatings + Chr(9) + sComments + Chr(9) + sReviews)
                i_GoodreadsExtractBooksFromShelf += 1
            End If
            ' iPosNext equal to the HTML length means the last record has just been written;
            ' setting i to 0 fails the Do While i > 0 test.
            If iPosNext = sHTML.Length Then
                i = 0
            Else
                i = iPosNext
            End If

        Loop
    End Function

    ''' <summary>
    ''' Returns the text between '/topic/list_group/' and the first hyphen after it, or an empty
    ''' string when either is missing. 18 is the length of that marker, so for
    ''' '.../topic/list_group/1234-book-club' the result is '1234'.
    ''' </summary>
    Private Function s_GoodreadsGroupID(ByRef sForumDiscussionsURL As String) As String
        Dim iPos1, iPos2 As Integer
        Dim sGroupID As String

        iPos1 = sForumDiscussionsURL.IndexOf("/topic/list_group/")
        If iPos1 < 0 Then Return ""
        iPos2 = sForumDiscussionsURL.IndexOf("-", iPos1)
        If iPos2 < 0 Then Return ""
        iPos1 += 18
        sGroupID = sForumDiscussionsURL.Substring(iPos1, iPos2 - iPos1)
        Return sGroupID
    End Function


    ''' <summary>
    ''' Downloads one forum page and stores an absolute URL for each 'folderLink' anchor's folder
    ''' path, from index 1, setting iListOfDiscussionsCount to the number stored. The array is not
    ''' resized here, so the caller must size it for every folder on the page. A missing path or
    ''' closing quote ends the scan keeping the folders found so far.
    ''' </summary>
    Private Sub GoodreadsDiscussionsList(ByRef sForumDiscussionsURL As String,
                                         ByRef sListOfDiscussions() As String,
                                         ByRef iListOfDiscussionsCount As Integer)
        Dim iPos1, iPos2 As Integer
        Dim sHTML As String

        iListOfDiscussionsCount = 0

        sHTML = FileDownload.s_GetHTML(sForumDiscussionsURL)
        twitterMonitor.ResponsiveSleep2(1000)
        iPos1 = sHTML.IndexOf("<a class=" & Chr(34) & "folderLink" & Chr(34))
        Do While iPos1 > 0
            ' Stepping 17 characters past the anchor start moves past the current match before
            ' looking for the folder path.
            iPos1 = sHTML.IndexOf("/topic/group_folder/", iPos1 + 17)
            If iPos1 < 0 Then Exit Sub
            ' '/topic/group_folder/' is 20 characters, so a quote search from offset 17 starts
            ' inside the path and finds the quote that closes the href.
            iPos2 = sHTML.IndexOf(Chr(34), iPos1 + 17)
            If iPos2 < 0 Then Exit Sub
            iListOfDiscussionsCount += 1
            sListOfDiscussions(iListOfDiscussionsCount) = "https://www.goodreads.com" + sHTML.Substring(iPos1, iPos2 - iPos1)
            ' The next anchor is searched from the end of this path so the same link is never read
            ' twice.
            iPos1 = sHTML.IndexOf("<a class=" & Chr(34) & "folderLink" & Chr(34), iPos2)
        Loop
    End Sub

    ''' <summary>
    ''' Collects the topic URLs of a forum folder across all its pages: each call of
    ''' GoodreadsTopicsListPage appends that page's topics and replaces sTopicPageURL with the next
    ''' page's link, or an empty string on the last page, which ends the loop. The count is reset
    ''' only here, so topics accumulate over pages.
    ''' </summary>
    Private Sub GoodreadsTopicsList(ByRef sForumDiscussionTopicURL As String,
                                    ByRef sListOfTopics() As String,
                                    ByRef iListOfTopicsCount As Integer)
        Dim sTopicPageURL As String


        iListOfTopicsCount = 0
        sTopicPageURL = sForumDiscussionTopicURL
        Do While sTopicPageURL <> ""
            GoodreadsTopicsListPage(sTopicPageURL, sListOfTopics, iListOfTopicsCount)
        Loop
    End Sub

    ''' <summary>
    ''' Reads one folder page, overwrites the ByRef URL with the next page's link for the caller's
    ''' loop, and appends topic URLs after the current count, from index iListOfTopicsCount + 1.
    ''' </summary>
    Private Sub GoodreadsTopicsListPage(ByRef sForumDiscussionTopicPageURL As String,
                                        ByRef sListOfTopics() As String,
                                        ByRef iListOfTopicsCount As Integer)
        Dim iPos1, iPos2 As Integer
        Dim sHTML As String

        sHTML = FileDownload.s_GetHTML(sForumDiscussionTopicPageURL)
        ' Clearing the URL right after the download means a page with no usable next link ends the
        ' caller's paging loop.
        sForumDiscussionTopicPageURL = ""
        twitterMonitor.ResponsiveSleep2(1000)
        iPos1 = sHTML.IndexOf("<a class=" & Chr(34) & "next_page" & Chr(34) & " rel=" & Chr(34) & "next" & Chr(34))
        If iPos1 > 0 Then
            ' The next page link is expected to point at a '/topic/group_folder/' path; anything
            ' else leaves the URL empty.
            iPos1 = sHTML.IndexOf("/topic/group_folder/", iPos1)
            If iPos1 > 0 Then
                iPos2 = sHTML.IndexOf(Chr(34), iPos1 + 10)
                If iPos2 > 0 Then
                    sForumDiscussionTopicPageURL = "https://www.goodreads.com" + sHTML.Substring(iPos1, iPos2 - iPos1)
                End If
            End If
        End If
        ' Topic links are anchors with an empty class; 18 is the length of '<a class="" href="',
        ' so the stored text starts at '/topic/show/'. The quote search from offset 25 starts
        ' inside this 30-character marker, past its own quotes, so it finds the quote closing the
        ' href.
        iPos1 = sHTML.IndexOf("<a class=" & Chr(34) & Chr(34) & " href=" & Chr(34) & "/topic/show/")
        Do While iPos1 > 0
            iPos2 = sHTML.IndexOf(Chr(34), iPos1 + 25)
            If iPos2 < 0 Then Exit Sub
            iListOfTopicsCount += 1
            sListOfTopics(iListOfTopicsCount) = "https://www.goodreads.com" + sHTML.Substring(iPos1 + 18, iPos2 - iPos1 - 18)
            iPos1 = sHTML.IndexOf("<a class=" & Chr(34) & Chr(34) & " href=" & Chr(34) & "/topic/show/", iPos2)
        Loop
    End Sub

    ''' <summary>
    ''' Writes the messages of one topic across all its pages, using the same pattern as
    ''' GoodreadsTopicsList: the page routine replaces sTopicPageURL with the next link or an empty
    ''' string.
    ''' </summary>
    Private Sub WriteGoodreadsDiscussionTopicMessages(ByRef sTopicURL As String,
                                                      ByRef swOut As StreamWriter)
        Dim sTopicPageURL As String

        sTopicPageURL = sTopicURL
        Do While sTopicPageURL <> ""
            WriteGoodreadsDiscussionTopicMessagesPage(sTopicPageURL, swOut)
        Loop
    End Sub

    ''' <summary>
    ''' Writes one tab-separated line per message on a topic page. Group name, folder name and date
    ''' are read once per page and repeated on every line; user, profile URL, moderator flag,
    ''' rating, message number and comment are read per message. The ByRef URL becomes the next
    ''' page's link or an empty string.
    ''' </summary>
    Private Sub WriteGoodreadsDiscussionTopicMessagesPage(ByRef sTopicPageURL As String,
                                                          ByRef swOut As StreamWriter)
        Dim sHTML As String
        Dim iPos1, iPos2 As Integer
        Dim sGroup, sGroupFolder, sDateTime As String
        Dim sMessageNumber As String
        Dim sUserName As String
        Dim sUserPageURL As String
        Dim sModerator As String
        Dim sComment As String
        Dim sRating As String

        sHTML = FileDownload.s_GetHTML(sTopicPageURL)
        sTopicPageURL = ""
        twitterMonitor.ResponsiveSleep2(1000)
        iPos1 = sHTML.IndexOf("<a class=" & Chr(34) & "next_page" & Chr(34) & " rel=" & Chr(34) & "next" & Chr(34))
        If iPos1 > 0 Then
            iPos1 = sHTML.IndexOf("/topic/show/", iPos1)
            If iPos1 > 0 Then
                ' '/topic/show/' is 12 characters, so a quote search from offset 10 starts within
                ' the path and finds the quote closing it.
                iPos2 = sHTML.IndexOf(Chr(34), iPos1 + 10)
                If iPos2 > 0 Then
                    sTopicPageURL = "https://www.goodreads.com" + sHTML.Substring(iPos1, iPos2 - iPos1)
                End If
            End If
        End If

        ' The group name is the link text of the first '/group/show/' link: from just after its
        ' '">' (2 characters) up to '</a>'. When a marker is missing the variable stays Nothing,
        ' which VB concatenates as an empty string, so the column is blank.
        iPos1 = sHTML.IndexOf("/group/show/")
        If iPos1 > 0 Then
            iPos1 = sHTML.IndexOf(Chr(34) + ">", iPos1 + 10)
            If iPos1 > 0 Then
                iPos1 += 2
                iPos2 = sHTML.IndexOf("</a>", iPos1)
                If iPos2 > 0 Then
                    sGroup = sHTML.Substring(iPos1, iPos2 - iPos1)
                End If
            End If
        End If

        ' The folder name is read the same way from the first link into a '/topic/group_folder/'
        ' path.
        iPos1 = sHTML.IndexOf("<a href=" & Chr(34) & "/topic/group_folder/")
        If iPos1 > 0 Then
            iPos1 = sHTML.IndexOf(Chr(34) + ">", iPos1 + 10)
            If iPos1 > 0 Then
                iPos1 += 2
                iPos2 = sHTML.IndexOf("</a>", iPos1)
                If iPos2 > 0 Then
                    sGroupFolder = sHTML.Substring(iPos1, iPos2 - iPos1)
                End If
            End If
        End If


        ' The date is the text after the first "&gt;" up to the next <br/>; 4 is the length of
        ' "&gt;".
        iPos1 = sHTML.IndexOf("&gt;")
        If iPos1 > 0 Then
            iPos1 += 4
            iPos2 = sHTML.IndexOf("<br/>", iPos1)
            If iPos2 > 0 Then
                sDateTime = s_StripLfCrTab(sHTML.Substring(iPos1, iPos2 - iPos1).Trim)
            End If
        End If


        ' Each message runs from '<strong>message ' to the next '<div class="right">', and every
        ' field is searched only inside that range. A message with no such div ends the page early
        ' without writing it.
        iPos1 = sHTML.IndexOf("<strong>message ")
        Do While iPos1 > 0
            iPos2 = sHTML.IndexOf("<div class=" & Chr(34) & "right" & Chr(34) & ">", iPos1 + 25)
            If iPos2 < 0 Then Exit Sub
            sModerator = ""
            sMessageNumber = s_TextInMiddle(sHTML, "<strong>message ", ":", iPos1, iPos2)
            sUserName = s_TextInMiddle(sHTML, "<a title=" & Chr(34), Chr(34), iPos1, iPos2)
            sUserPageURL = s_TextInMiddle(sHTML, " href=" & Chr(34), Chr(34), iPos1, iPos2)
            sRating = s_TextInMiddle(sHTML, "<div class=" & Chr(34) & "right" & Chr(34) & " title=" & Chr(34), Chr(34), iPos1, iPos2)
            ' The comment body starts at the review-text div; when it is absent or lies past this
            ' message's end the comment is written empty.
            iPos1 = sHTML.IndexOf("<div class=" & Chr(34) & "mediumText reviewText" & Chr(34) & " style=" & Chr(34) & "margin-top: 10px" & Chr(34) & ">", iPos1)
            If iPos1 > 0 AndAlso iPos1 < iPos2 Then
                sComment = s_StripLfCrTab(WoSandScopus.s_StripTagsFromHTML(sHTML.Substring(iPos1, iPos2 - iPos1))).Trim
                ' A comment starting with 'Mod' sets sModerator to "1" and drops its first four
                ' characters; 'Mod: see rules' becomes 'see rules' after trimming.
                If sComment.Length > 4 AndAlso sComment.Substring(0, 3) = "Mod" Then
                    sModerator = "1"
                    sComment = sComment.Substring(4).Trim
                End If
            Else
                sComment = ""
            End If
            swOut.WriteLine(sGroup + Chr(9) + sGroupFolder + Chr(9) + sDateTime + Chr(9) + sUserName + Chr(9) + sUserPageURL + Chr(9) + sModerator + Chr(9) + sRating + Chr(9) + sMessageNumber + Chr(9) + sComment)
            ' The next message is searched from the end of this one.
            iPos1 = sHTML.IndexOf("<strong>message ", iPos2)
        Loop
    End Sub

    ''' <summary>
    ''' Loads a tab-separated table with a heading row into a grid indexed by column and row, then
    ''' for each field 4 to 160 and each field from 161 on, gathers the later field's values in rows
    ''' where the earlier field is positive and passes them to Stats.TTest. The output has one row
    ''' per field 4 to 160 and, for each field from 161 on, four columns: first mean, probability
    ''' and second mean to three decimals, then the count of values used.
    ''' </summary>
    Public Sub FigshareStats(ByRef sInputFile As String,
                             ByRef sOutputFile As String)
        'output dataset gendered forenames stats and significance tests
        Dim iLines As Integer = i_CountLinesInFile(sInputFile, False) 'could the file be corrupted/invalid?
        ' Lets the window process pending messages after the line count.
        Application.DoEvents()
        Dim i As Integer
        ' Fields up to 160 are the ones tested for presence in a row; fields from 161 on hold the
        ' measured values summarised per group.
        Dim iMIN_FIELD As Integer = 4
        Dim iMAX_QUALITATIVE_FIELD As Integer = 160
        Dim iGENDER_N As Integer = 161
        Dim sr As StreamReader = New StreamReader(sInputFile)
        Dim s As String = sr.ReadLine
        Dim sLine() As String
        Dim asHeadings() As String = s.Split(Chr(9))
        s = sr.ReadLine()
        Dim iFields As Integer = UBound(asHeadings)
        ' The grid is sized from the file's line count; rows are filled from 1 and columns from 1,
        ' so index 0 in both directions stays 0.
        Dim adInputValues(iFields, iLines) As Double
        Dim adTTestTValue(iFields, iFields) As Double
        Dim adTTestProbability(iFields, iFields) As Double
        Dim adMeanA(iFields, iFields) As Double
        Dim adMeanB(iFields, iFields) As Double
        ' Reused for every field pair; only its first iCountGroupB entries, from index 1, belong
        ' to the current pair.
        Dim adGroupB(iLines) As Double
        Dim aiCountGroupA(iFields, iFields) As Integer
        Dim iCountGroupB As Integer
        Dim iRow As Integer
        Dim iCol As Integer
        Dim sw As StreamWriter
        Dim iPtr As Integer
        Dim ex As Exception


        Do While Not s Is Nothing
            sLine = s.Split(Chr(9))
            iRow += 1
            For iCol = 1 To UBound(asHeadings)
                Try
                    ' A row with fewer fields than the heading raises an index error here, which
                    ' the Catch records as -1, the missing marker.
                    adInputValues(iCol, iRow) = Val(sLine(iCol)) 'convert values to numbers
                    ' Apart from the -1 marker, values in fields after 160 are replaced by log(1 +
                    ' x), so 9 becomes about 2.303 and 0 stays 0.
                    If adInputValues(iCol, iRow) <> -1.0 Then
                        If iCol > iMAX_QUALITATIVE_FIELD Then
                            adInputValues(iCol, iRow) = Math.Log(1 + adInputValues(iCol, iRow)) 'make all but qualitative fields & the Male fraction field logged because highly skewed
                        End If
                    End If
                Catch ex
                    adInputValues(iCol, iRow) = -1  'If value is non numeric, set to -1.
                End Try
            Next iCol
            s = sr.ReadLine
        Loop

        sr.Close()
        sw = New StreamWriter(sOutputFile)
        sw.Write("Category")
        ' One group of four heading columns is written for each measured field.
        For iPtr = iGENDER_N To UBound(asHeadings)
            sw.Write(Chr(9) & asHeadings(iPtr) & "_Lower95" & Chr(9) & asHeadings(iPtr) & "_LogMean" & Chr(9) & asHeadings(iPtr) & "_Upper95" & Chr(9) & asHeadings(iPtr) & "_N")
        Next iPtr
        sw.WriteLine()
        For i = iMIN_FIELD To iMAX_QUALITATIVE_FIELD
            ' Pipe characters are removed from the heading used as the row label.
            sw.Write(asHeadings(i).Replace("|", ""))
            For iPtr = iGENDER_N To UBound(asHeadings)
                iCountGroupB = 0
                For iRow = 1 To iLines
                    ' A row counts when the selector field is positive and the measured value is
                    ' not negative, which leaves out -1 missing values; And evaluates both
                    ' conditions.
                    If adInputValues(i, iRow) > 0 And adInputValues(iPtr, iRow) >= 0 Then
                        iCountGroupB += 1
                        adGroupB(iCountGroupB) = adInputValues(iPtr, iRow)
                    End If
                Next iRow
                aiCountGroupA(i, iPtr) = iCountGroupB
                ' The probability, t value and both means for this field pair are read from the
                ' (i, iPtr) cells after the call.
                Stats.TTest(adGroupB, iCountGroupB, adTTestProbability(i, iPtr), adTTestTValue(i, iPtr), adMeanA(i, iPtr), adMeanB(i, iPtr))
                sw.Write(Chr(9) & Format(adMeanA(i, iPtr), "0.000") & Chr(9) & Format(adTTestProbability(i, iPtr), "0.000") & Chr(9) & Format(adMeanB(i, iPtr), "0.000") & Chr(9) & iCountGroupB)
            Next
            sw.WriteLine()
        Next i
        sw.Close()
    End Sub


    ''' <summary>
    ''' Looks up each non-empty name in the input with the genderize.io API and writes the returned
    ''' name, gender, probability, count and country ahead of the original line. A line with a tab
    ''' is read as name then country, and the country is sent only when it is exactly two
    ''' characters. A first line containing 'name' in any case is treated as a heading and kept
    ''' after the new column titles.
    ''' </summary>
    Public Sub GenderizeFirstNames(ByRef sInfile As String,
                                   ByRef sSaveFile As String,
                                   ByRef frmSearch As Search)
        Dim sLine, sHTML, sName, sCountry As String
        Dim asArray() As String
        Dim bHasCountry As Boolean
        Dim iCount As Integer
        Dim iLines As Integer = i_CountLinesInFile(sInfile, False) 'could the file be corrupted/invalid?
        Application.DoEvents()
        Dim sReturnedFirstName, sGender, sProb, sCoverage, sProbableCountry As String

        Dim srInput As New StreamReader(sInfile)
        Dim swOutput As New StreamWriter(sSaveFile)

        sLine = srInput.ReadLine
        If Not sLine Is Nothing AndAlso sLine.ToLower.IndexOf("name") >= 0 Then
            swOutput.WriteLine("Name" & vbTab & "Gender" & vbTab & "Prob" & vbTab & "Coverage" & vbTab & "Country" & vbTab & sLine)
            sLine = srInput.ReadLine
        Else
            swOutput.WriteLine("Name" & vbTab & "Gender" & vbTab & "Prob" & vbTab & "Coverage" & vbTab & "Country" & vbTab & "FirstName")
        End If

        Do While Not sLine Is Nothing
            If sLine <> "" Then
                If sLine.IndexOf(vbTab) >= 0 Then
                    asArray = sLine.Split(vbTab)
                    sName = asArray(0).Trim.ToLower
                    ' The line contains a tab, so the split gives at least two fields and index 1
                    ' exists.
                    sCountry = asArray(1).Trim.ToLower
                    If sCountry.Length = 2 Then
                        bHasCountry = True
                    Else
                        bHasCountry = False
                    End If
                Else
                    sName = sLine.Trim.ToLower
                    bHasCountry = False
                End If
                If sName <> "" Then
                    Dim sURL As String
                    If bHasCountry Then
                        ' The name is percent-encoded with Uri.EscapeDataString; the two-character
                        ' country is appended as read, in lower case.
                        sURL = "https://api.genderize.io/?name=" + Uri.EscapeDataString(sName) + "&country_id=" + sCountry
                    Else
                        sURL = "https://api.genderize.io/?name=" + Uri.EscapeDataString(sName)
                    End If
                    iCount += 1
                    ' The caption shows progress as count/total and the request, for example
                    ' '12/300: ' followed by the URL.
                    frmSearch.Text = iCount & "/" & iLines & ": " & sURL
                    sHTML = JSON.s_GetPageWaitAndPause24On403(sURL, frmSearch.Text)
                    ' Fields are cut from the JSON text by marker pairs rather than parsed: string
                    ' values end at the next quote, while probability and count are bare numbers
                    ' ending at a comma, with '}' tried for count when it is the last member.
                    sReturnedFirstName = s_TextInMiddle(sHTML, Chr(34) & "name" & Chr(34) & ":" & Chr(34), Chr(34))
                    sGender = s_TextInMiddle(sHTML, Chr(34) & "gender" & Chr(34) & ":" & Chr(34), Chr(34))
                    sProb = s_TextInMiddle(sHTML, Chr(34) & "probability" & Chr(34) & ":", ",")
                    sCoverage = s_TextInMiddle(sHTML, Chr(34) & "count" & Chr(34) & ":", ",")
                    If sCoverage = "" Then sCoverage = s_TextInMiddle(sHTML, Chr(34) & "count" & Chr(34) & ":", "}")
                    sProbableCountry = s_TextInMiddle(sHTML, Chr(34) & "country_id" & Chr(34) & ":" & Chr(34), Chr(34))
                    ' The original input line is appended unchanged so the added columns can be
                    ' joined back to it.
                    swOutput.WriteLine(sReturnedFirstName & vbTab & sGender & vbTab & sProb & vbTab & sCoverage & vbTab & sProbableCountry & vbTab & sLine)
                End If
            End If

            sLine = srInput.ReadLine
        Loop
        srInput.Close()
        swOutput.Close()
    End Sub

    ''' <summary>
    ''' Indexes the editors file by book ID, then for each chapters line whose book ID is found
    ''' writes one row per editor and chapter author pair, leaving out pairs where both names are
    ''' equal. When sMustBeInAuthorName is non-empty, only lines, editors and authors containing it
    ''' are used. sMsg reports the number of rows written and of indexed books.
    ''' </summary>
    Public Sub MatchEditorsWithAuthors(ByRef sEditorsFile As String,
                                               ByRef sChaptersFile As String,
                                               ByRef sMustBeInAuthorName As String,
                                               ByRef sOutputFile As String,
                                               ByRef sMsg As String)

        ' Two slots beyond the editors file's line count size the index arrays passed to the trie.
        Dim iBooks As Integer = 2 + i_CountLinesInFile(sEditorsFile, False) 'could the file be corrupted/invalid?
        Application.DoEvents()
        Dim sBookID(iBooks), sFlemishEditors(iBooks) As String
        Dim iExcludedCantFindBookID, iExcludedMissingBookID As Integer
        Dim sMissingID As String
        Dim iTriePosition, iLessPtr(iBooks), iMorePtr(iBooks), iCount As Integer
        ' Fills sBookID, the less and more pointer arrays and iCount, and stores each accepted
        ' editor line at its book's trie position.
        ReadEditorListAndIndexByBookID(sEditorsFile, sMustBeInAuthorName, sBookID, iLessPtr, iMorePtr, iCount, sFlemishEditors)
        Dim i, j As Integer
        Dim sInputLine As String
        Dim sParts(), sAuthors() As String
        Dim swOutput As New StreamWriter(sOutputFile, False, System.Text.Encoding.UTF8)
        Dim sr As New StreamReader(sChaptersFile)
        Dim iPairsCount As Integer

        swOutput.WriteLine("EditedBookID" & vbTab & "Editor" & vbTab & "ChapterAuthor")
        sInputLine = sr.ReadLine
        Do While Not sInputLine Is Nothing
            If (sMustBeInAuthorName = "" AndAlso sInputLine <> "") OrElse (sMustBeInAuthorName <> "" AndAlso sInputLine.IndexOf(sMustBeInAuthorName) >= 0) Then
                sParts = sInputLine.Split(vbTab)
                For j = 1 To UBound(sParts)
                    sParts(j) = sParts(j).Trim
                Next j
                ' Called with True here and with False while indexing; a result of 0 or less is
                ' counted as a book that is not in the index.
                iTriePosition = Trie.i_GetTriePositionForString(sParts(0).Trim, sBookID, iLessPtr, iMorePtr, iCount, True)
                If iTriePosition > 0 Then
                    ' Field 0 of the stored editor line is the book ID, so editors are read from
                    ' index 1.
                    sAuthors = sFlemishEditors(iTriePosition).Split(vbTab)
                    For i = 1 To UBound(sAuthors)
                        sAuthors(i) = sAuthors(i).Trim
                        If sAuthors(i) <> "" AndAlso (sMustBeInAuthorName = "" OrElse (sAuthors(i).IndexOf(sMustBeInAuthorName) >= 0)) Then
                            For j = 1 To UBound(sParts)
                                ' Every editor is paired with every chapter author, so 2 editors
                                ' and 3 authors give up to 6 rows.
                                If sParts(j) <> "" AndAlso (sMustBeInAuthorName = "" OrElse sParts(j).IndexOf(sMustBeInAuthorName) >= 0) AndAlso sParts(j) <> sAuthors(i) Then
                                    swOutput.WriteLine(sParts(0) & vbTab & sAuthors(i) & vbTab & sParts(j))
                                    iPairsCount += 1
                                End If
                            Next j
                        End If
                    Next

                    iExcludedMissingBookID += 1
                Else
                    iExcludedCantFindBookID += 1
                    sMissingID = sParts(0)
                End If
            End If
            sInputLine = sr.ReadLine
        Loop
        sr.Close()
        swOutput.Close()
        sMsg = iPairsCount & " author-editor pairings made from " & iCount & " edited books with at least one Flemish author."
    End Sub

    ''' <summary>
    ''' Builds the book ID index: each accepted line's trimmed first field is passed to the trie,
    ''' which returns a position, and the whole raw line is stored at that position for
    ''' MatchEditorsWithAuthors to split later.
    ''' </summary>
    Private Sub ReadEditorListAndIndexByBookID(ByRef sEditorsFile As String,
                                               ByRef sMustBeInAuthorName As String,
                                               ByRef sEditedBookID() As String,
                                               ByRef iEditedBookIDLessPtr() As Integer,
                                               ByRef iEditedBookIDMorePtr() As Integer,
                                               ByRef iEditedBookIDCount As Integer,
                                               ByRef sEditorLine() As String)
        Dim iTriePosition As Integer
        Dim sInputLine As String
        Dim sParts() As String
        Dim sr As New StreamReader(sEditorsFile)

        'trie ordering is irrelevant for a search of all items.
        'However a binary tree structure is necessary to speed up the search
        'sorting is determine dymamically.
        sInputLine = sr.ReadLine
        Do While Not sInputLine Is Nothing
            ' Without a filter only empty lines are skipped; with a filter a line must contain the
            ' filter text.
            If (sMustBeInAuthorName = "" AndAlso sInputLine <> "") OrElse (sMustBeInAuthorName <> "" AndAlso sInputLine.IndexOf(sMustBeInAuthorName) >= 0) Then
                sParts = sInputLine.Split(vbTab)
                iTriePosition = Trie.i_GetTriePositionForString(sParts(0).Trim, sEditedBookID, iEditedBookIDLessPtr, iEditedBookIDMorePtr, iEditedBookIDCount, False)
                sEditorLine(iTriePosition) = sInputLine
            End If
            sInputLine = sr.ReadLine
        Loop
        sr.Close()
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Copies the file line by line, deleting a colon and single digit that sit directly before a
    ''' closing bracket, and reports the number of deletions. 'Smith[abc:3]' becomes 'Smith[abc]';
    ''' ':12]' is untouched because the digit before ']' is not preceded by a colon.
    ''' </summary>
    Public Sub RemoveSingleDigitsAtAloiEnd(ByRef sInputFile As String,
                                           ByRef sOutputFile As String,
                                           ByRef sLogFile As String,
                                           ByRef sMsg As String)
        Dim sInputLine As String
        Dim iChanges, iDigit, iPos As Integer
        Dim sr As New StreamReader(sInputFile)
        Dim swOutput As New StreamWriter(sOutputFile, False, System.Text.Encoding.UTF8)
        Dim swLog As New StreamWriter(sLogFile, False, System.Text.Encoding.UTF8)

        sInputLine = sr.ReadLine
        Do While Not sInputLine Is Nothing
            For iDigit = 0 To 9
                iPos = sInputLine.IndexOf(":" & iDigit & "]")
                ' The search restarts from the line's start after each deletion, so every
                ' occurrence of this digit on the line is removed.
                Do While iPos > 0
                    sInputLine = sInputLine.Substring(0, iPos) & sInputLine.Substring(iPos + 2)
                    iChanges += 1
                    iPos = sInputLine.IndexOf(":" & iDigit & "]")
                Loop
            Next iDigit
            swOutput.WriteLine(sInputLine)
            sInputLine = sr.ReadLine
        Loop
        sr.Close()
        swOutput.Close()
        swLog.Close()
        sMsg = iChanges & " changes made."
    End Sub

    ''' <summary>
    ''' Replaces each tab-separated field that contains a bracketed part with just that part,
    ''' logging the new and old values and counting each replacement. Fields without one are copied
    ''' as they are, and empty lines are dropped from the output.
    ''' </summary>
    Public Sub StripNamesFromNamesAndALOIs(ByRef sInputFile As String,
                                           ByRef sOutputFile As String,
                                           ByRef sLogFile As String,
                                           ByRef sMsg As String)
        Dim sInputLine As String
        Dim sParts() As String
        Dim sALOI As String
        Dim iChanges, i As Integer
        Dim sr As New StreamReader(sInputFile)
        Dim swOutput As New StreamWriter(sOutputFile, False, System.Text.Encoding.UTF8)
        Dim swLog As New StreamWriter(sLogFile, False, System.Text.Encoding.UTF8)

        sInputLine = sr.ReadLine
        Do While Not sInputLine Is Nothing
            If sInputLine <> "" Then
                sParts = sInputLine.Split(vbTab)
                sALOI = s_GetALOI(sParts(0))
                If sALOI <> "" Then
                    swOutput.Write(sALOI)
                    swLog.WriteLine(sALOI & vbTab & sParts(0))
                    iChanges += 1
                Else
                    swOutput.Write(sParts(0))
                End If
                For i = 1 To UBound(sParts)
                    sALOI = s_GetALOI(sParts(i))
                    If sALOI <> "" Then
                        swOutput.Write(vbTab & sALOI)
                        swLog.WriteLine(sALOI & vbTab & sParts(i))
                        iChanges += 1
                    Else
                        swOutput.Write(vbTab & sParts(i))
                    End If
                Next i
                swOutput.WriteLine()
            End If
            sInputLine = sr.ReadLine
        Loop
        sr.Close()
        swOutput.Close()
        swLog.Close()
        sMsg = iChanges & " changes made."
    End Sub

    ''' <summary>
    ''' Returns the text from the last '[' through the last ']', brackets included, so 'Name [A1]'
    ''' gives '[A1]'. An empty string is returned when either bracket is missing, the ']' comes
    ''' first, or the '[' is at position 0.
    ''' </summary>
    Private Function s_GetALOI(ByRef sNamePlusAloi As String) As String
        Dim iStart As Integer = sNamePlusAloi.LastIndexOf("[")
        Dim iEnd As Integer = sNamePlusAloi.LastIndexOf("]")
        If iStart > 0 And iEnd > iStart Then
            Return sNamePlusAloi.Substring(iStart, iEnd - iStart + 1)
        Else
            Return ""
        End If
    End Function


    ''' <summary>
    ''' Writes the column headings once, then processes every .htm file under the crawl folder,
    ''' subfolders included, into the same list.
    ''' </summary>
    Public Sub MeetupCrawlInfo(ByRef sMeetupCrawlFolder As String,
                               ByRef sSaveFile As String,
                               ByRef frmSearch As Search)
        Dim swOutList As New StreamWriter(sSaveFile)

        MeetupProcessCrawlFilePrintListHeader(swOutList)
        MeetupProcessCrawlFolder(sMeetupCrawlFolder, swOutList, frmSearch)

        swOutList.Close()
    End Sub


    ''' <summary>
    ''' Handles the .htm files in this folder before recursing into each subfolder; the caption
    ''' shows a subfolder only after its whole tree is done.
    ''' </summary>
    Private Sub MeetupProcessCrawlFolder(ByRef sCrawlFolder As String,
                                         ByRef swOutList As StreamWriter,
                                         ByRef frmSearch As Search)
        Dim asFilesList() As String = Directory.GetFiles(sCrawlFolder, "*.htm")
        Dim iFile As Integer
        Dim asSubFolders() As String

        For iFile = 0 To UBound(asFilesList)
            MeetupProcessCrawlFile(asFilesList(iFile), swOutList)
        Next
        asSubFolders = Directory.GetDirectories(sCrawlFolder)
        For iFile = 0 To UBound(asSubFolders)
            MeetupProcessCrawlFolder(asSubFolders(iFile), swOutList, frmSearch)
            frmSearch.Text = asSubFolders(iFile)
            Application.DoEvents()
        Next
    End Sub

    Private Sub MeetupProcessCrawlFilePrintListHeader(ByRef swOutList As StreamWriter)
        swOutList.WriteLine("DocNo" + Chr(9) + "URL" + Chr(9) + "Title" + Chr(9) + "Keywords" + Chr(9) + "Country" + Chr(9) + "State" + Chr(9) + "Location" + Chr(9) + "Topic" + Chr(9) + "Group" + Chr(9) + "Members")
    End Sub

    ''' <summary>
    ''' Parses one crawl file: the header's first line is the page URL, followed by the document
    ''' number, title, keywords, and topic, country, state and location taken from the '/topics/'
    ''' part of the URL. It writes one row per group card, repeating these page fields. Files
    ''' shorter than 100 characters and pages with no group card write nothing.
    ''' </summary>
    Private Sub MeetupProcessCrawlFile(ByRef sCrawlFile As String,
                                       ByRef swOutList As StreamWriter)
        Dim sr As StreamReader
        Dim sData As String
        Dim iPos1, iPos2 As Integer
        Dim sType, sDocID, sTitle, sKeywords, sLine, sCountry, sTopic, sLocation, sState, sGroup, sMembers As String
        Dim asLine() As String

        sr = New StreamReader(sCrawlFile)
        sData = sr.ReadToEnd
        sr.Close()
        If sData.Length < 100 Then
            Exit Sub
        End If

        ' The header text before 'X-Meetup-server:' is cut at its first CRLF, leaving only the
        ' first line, which is written as the URL column.
        sType = s_TextInMiddle(sData, "<DOCHDR>", "X-Meetup-server:").Trim

        If sType.IndexOf(vbCrLf) >= 0 Then
            sType = sType.Substring(0, sType.IndexOf(vbCrLf))
        End If
        sDocID = s_TextInMiddle(sData, "<DOCNO>", "</DOCNO>").Trim
        sTitle = s_StripLfCrTab(s_TextInMiddle(sData, "<title>", "</title>").Trim.Replace("&amp;quot;", "''").Replace("&amp;", "&").Replace("&#x27;", "'")).Replace("  - Meetup", "")
        ' Keywords stop before the site's fixed trailing keyword list; when that tail is absent
        ' the whole content attribute is used.
        sKeywords = s_TextInMiddle(sData, "<meta name=" & Chr(34) & "keywords" & Chr(34) & " content=" & Chr(34), ",group,club,event,community,local,networking,meet,sharing,Meetup").Trim
        If sKeywords = "" Then
            sKeywords = s_TextInMiddle(sData, "<meta name=" & Chr(34) & "keywords" & Chr(34) & " content=" & Chr(34), Chr(34)).Trim
        End If

        iPos1 = sType.IndexOf("/topics/")
        If iPos1 > 0 Then
            ' 8 is the length of '/topics/'. 'hiking/us/ca/san-francisco/' splits into 5 parts
            ' (UBound 4): topic 'hiking', country 'us', state 'ca', location 'san-francisco', the
            ' part before the trailing empty one.
            sLine = sType.Substring(iPos1 + 8)
            asLine = sLine.Split("/")
            If UBound(asLine) >= 0 Then
                sTopic = asLine(0)
            End If
            If UBound(asLine) >= 1 Then
                sCountry = asLine(1)
            End If
            If UBound(asLine) > 0 Then
                sLocation = asLine(UBound(asLine) - 1)
            End If
            ' A 4-part path such as 'hiking/gb/london/' has no state; only the 5-part form sets
            ' one.
            Select Case UBound(asLine)
                Case 3
                Case 4
                    sState = asLine(2)
            End Select
        End If

        iPos1 = sData.IndexOf("<div class=" & Chr(34) & "groupCard--content")
        Do While iPos1 > 0
            sGroup = s_TextInMiddle(sData, "<h3 class=" & Chr(34) & "padding-none inline-block loading" & Chr(34) & " itemprop=" & Chr(34) & "name" & Chr(34) & ">", "</h3>", iPos1).Trim
            If sGroup.IndexOf("&#x27;") >= 0 Then
                sGroup = sGroup.Replace("&#x27;", "'")
            End If
            If sGroup.IndexOf("&amp;") >= 0 Then
                sGroup = sGroup.Replace("&amp;", "&")
            End If
            If sGroup.IndexOf("&quot;") >= 0 Then
                ' &quot; is turned into a single quote, not a double one.
                sGroup = sGroup.Replace("&quot;", "'")
            End If
            sMembers = s_TextInMiddle(sData, "<p class=" & Chr(34) & "small ellipsize" & Chr(34) & ">", "</p>", iPos1).Trim
            ' A member line containing ' wanted' is written as 0; otherwise the text before the
            ' first space is kept, so '1,234 Members' gives '1,234'.
            If sMembers.IndexOf(" wanted") > 0 Then
                sMembers = "0"
            Else
                iPos2 = sMembers.IndexOf(" ")
                If iPos2 > 0 Then
                    sMembers = sMembers.Substring(0, iPos2)
                End If
            End If
            swOutList.WriteLine(sDocID + Chr(9) + sType + Chr(9) + sTitle + Chr(9) + sKeywords + Chr(9) + sCountry + Chr(9) + sState + Chr(9) + sLocation + Chr(9) + sTopic + Chr(9) + sGroup + Chr(9) + sMembers)
            ' The next card is searched 30 characters past this one's start, beyond its opening
            ' marker.
            iPos1 = sData.IndexOf("<div class=" & Chr(34) & "groupCard--content", iPos1 + 30)
        Loop
    End Sub

    ''' <summary>
    ''' Reads a table in the column layout written by MeetupCrawlInfo into fixed-size group and
    ''' topic tables plus per-line group and topic pointers, then writes a groups file named from
    ''' the save file with '_groups.txt' added and a topics file at the save file itself. Capacities
    ''' are 100000 groups, 10000 topics and the input's line count for lines; the limits are passed
    ''' to the reading routine.
    ''' </summary>
    Public Sub MeetupSummariseExtractedRecords(ByRef sInputFile As String,
                                               ByRef sSaveFile As String,
                                               ByRef frmSearch As Search)

        'Threads:	docnum		URL	HTMLtitle		Keywords             Country	State  Location Topic Group 	Members

        Dim iMAX_GROUPS As Integer = 100000
        Dim sGroupPath(iMAX_GROUPS), sGroupName(iMAX_GROUPS) As String
        Dim iGroupMembers(iMAX_GROUPS), iGroupEvents(iMAX_GROUPS), iGroupTopicCount(iMAX_GROUPS) As Integer
        Dim iGroupCount As Integer
        Dim iMAX_TOPICS As Integer = 10000
        Dim sTopic(iMAX_TOPICS) As String
        Dim iTopicGroups(iMAX_TOPICS), iTopicMembers(iMAX_TOPICS) As Integer
        Dim iTopicCount As Integer
        Dim iMAX_STRINGS As Integer = i_CountLinesInFile(sInputFile, False)
        Dim iGroupPtr(iMAX_STRINGS), iTopicPtr(iMAX_STRINGS) As Integer
        Dim iStringCount As Integer

        MeetupReadExtractedRecords(sInputFile, sGroupPath, sGroupName, iGroupMembers, iGroupEvents, iGroupTopicCount, iGroupCount, iMAX_GROUPS,
                            sTopic, iTopicGroups, iTopicMembers, iTopicCount, iMAX_TOPICS,
                            iGroupPtr, iTopicPtr, iStringCount, iMAX_STRINGS, frmSearch)

        frmSearch.Text = "Saving groups..."
        Application.DoEvents()
        Dim sSaveGroupFile As String
        sSaveGroupFile = s_ChopFileNameExtension(sSaveFile) + "_groups.txt"
        MeetupSaveGroups(sGroupPath, sGroupName, iGroupMembers, iGroupEvents, iGroupTopicCount, iGroupCount, sSaveGroupFile)
        frmSearch.Text = "Saving topics..."
        Application.DoEvents()
        MeetupSaveTopics(sGroupPath, sGroupName, iGroupMembers, iGroupEvents, iGroupTopicCount, iGroupCount, sTopic, iTopicGroups, iTopicMembers, iTopicCount, iGroupPtr, iTopicPtr, iStringCount, sSaveFile, frmSearch)
    End Sub
End Module
