Imports System.IO
Partial Module YouTubeV3
    ' Browser Key is ONLY to be used by web-pages etc. which rely on Javascript and which run in browsers istead of in a program.
    ' Therefore, we MUST keep our real KEY secret for use on the server (e.g. in VB) where no one else can see it.
    Private Const sgYouTubeV3ServerKeyNOTWORKING As String = "YOUR_YOUTUBE_SERVER_KEY"

    Dim sgYouTubeTopicID() As String
    Dim sgYouTubeTopicName() As String
    Dim igYouTubeTopicCount As Integer
    Public clsYouTubeComments As YouTubeComments

    Public sgYouTubeV3BrowserKey As String = "YOUR_YOUTUBE_API_KEY"
    Public sgYouTubeV3BrowserKeyRenvevik3 As String = "YOUR_YOUTUBE_API_KEY_2"
    Public sgYouTubeV3BrowserKeyDraravan As String = "YOUR_YOUTUBE_API_KEY_3"
    Public sgYouTubeV3BrowserKeyWelvavel As String = "YOUR_YOUTUBE_API_KEY_4"
    Public sgYouTubeV3BrowserKeyIxmelixFoster As String = "YOUR_YOUTUBE_API_KEY_5"

    '=====================================================================
    'Constants & global variables for storing YouTube JSON comment records
    Dim igCommentCountMax As Integer = 10050
    ''' <summary>
    ''' Each array is dimensioned to igCommentCountMax, giving 10051 slots, index 0 to 10050.
    ''' </summary>
    Dim sgCommentID(igCommentCountMax) As String
    Dim sgCommentPublished(igCommentCountMax) As String
    Dim sgCommentUpdated(igCommentCountMax) As String
    Dim sgCommentTextDisplay(igCommentCountMax) As String
    Dim sgCommentInReplyTo(igCommentCountMax) As String
    Dim sgCommentAuthorName(igCommentCountMax) As String
    Dim sgCommentAuthorURI(igCommentCountMax) As String
    Dim sgCommentCanReply(igCommentCountMax) As String
    Dim sgCommentTotalReplyCount(igCommentCountMax) As String
    Dim sgCommentisPublic(igCommentCountMax) As String
    Dim sgCommentLikeCount(igCommentCountMax) As String
    Dim sgCommentVewerRating(igCommentCountMax) As String
    Dim igCommentIsReply(igCommentCountMax) As Integer
    Dim sgCommentPosterInfo(igCommentCountMax) As String
    Dim igCommentCount As Integer
    Dim igCommentOverallTotal As Integer

    ''' <summary>
    ''' Every comment array is indexed by the same comment number, so all of them must be grown
    ''' together. Each call doubles the bound, e.g. 10050 -&gt; 20100.
    ''' </summary>
    Private Sub IncreaseCommentArrayDimensions()
        igCommentCountMax = igCommentCountMax * 2

        ReDim Preserve sgCommentID(igCommentCountMax)
        ReDim Preserve sgCommentPublished(igCommentCountMax)
        ReDim Preserve sgCommentUpdated(igCommentCountMax)
        ReDim Preserve sgCommentTextDisplay(igCommentCountMax)
        ReDim Preserve sgCommentInReplyTo(igCommentCountMax)
        ReDim Preserve sgCommentAuthorName(igCommentCountMax)
        ReDim Preserve sgCommentAuthorURI(igCommentCountMax)
        ReDim Preserve sgCommentCanReply(igCommentCountMax)
        ReDim Preserve sgCommentTotalReplyCount(igCommentCountMax)
        ReDim Preserve sgCommentisPublic(igCommentCountMax)
        ReDim Preserve sgCommentLikeCount(igCommentCountMax)
        ReDim Preserve sgCommentVewerRating(igCommentCountMax)
        ReDim Preserve igCommentIsReply(igCommentCountMax)
        ReDim Preserve sgCommentPosterInfo(igCommentCountMax)
    End Sub

    '=====================================================================
    'Constants & global variables for storing Youtube V3 ID list - used for searching. Added to globally at start of search and checked when each new
    'search returns; if an ID found already - then ignored.


    Dim sgYouTubeV3IdList() As String
    ''' <summary>
    ''' Kept parallel to sgYouTubeV3IdList and passed with it to the trie. All three must keep the
    ''' same bounds.
    ''' </summary>
    Dim igYouTubeV3IdListLessPtr() As Integer
    Dim igYouTubeV3IdListMorePtr() As Integer
    Dim igYouTubeV3IdListCount As Integer
    Dim igYouTubeV3IdListMax As Integer

    ''' <summary>
    ''' This discards every ID seen so far, so the next search can return videos that an earlier
    ''' search already wrote.
    ''' </summary>
    Private Sub InitialiseYouTubeV3IdList()
        igYouTubeV3IdListMax = 10000
        igYouTubeV3IdListCount = 0
        ReDim sgYouTubeV3IdList(igYouTubeV3IdListMax)
        ReDim igYouTubeV3IdListLessPtr(igYouTubeV3IdListMax)
        ReDim igYouTubeV3IdListMorePtr(igYouTubeV3IdListMax)
    End Sub

    Private Function b_AddToYouTubeV3IdList(ByRef sYouTubeVideoID As String) As Boolean
        'Returns true if string added, false if string already there
        'This is used to check new queries return no matches from previous queries when used to harvest JSON results data

        Dim iStartListCount As Integer

        ' Max is zero only before InitialiseYouTubeV3IdList has run, so this sets up the list on
        ' first use.
        If igYouTubeV3IdListMax = 0 Then

            'This only happens if the tool is in a development/debug session and the static variables have been lost but the form not re-loaded
            'When the program is properly compiled this should no longer happen as all will be initialised in the form-load event
            InitialiseYouTubeV3IdList()
        End If

        ' The arrays are dimensioned to Max, so they hold Max + 1 slots and the list is full when
        ' Count reaches Max. All three arrays are doubled together because the same index ties an
        ' ID to its two pointers.
        If igYouTubeV3IdListMax = igYouTubeV3IdListCount Then
            'Redimension the arrays
            igYouTubeV3IdListMax = igYouTubeV3IdListMax * 2
            ReDim Preserve sgYouTubeV3IdList(igYouTubeV3IdListMax)
            ReDim Preserve igYouTubeV3IdListLessPtr(igYouTubeV3IdListMax)
            ReDim Preserve igYouTubeV3IdListMorePtr(igYouTubeV3IdListMax)
        End If
        ' A new ID is detected only by the count changing across the trie call. An unchanged count
        ' is taken as "already present", so this must be read before the call.
        iStartListCount = igYouTubeV3IdListCount

        Call Trie.i_GetTriePositionForString(sYouTubeVideoID, sgYouTubeV3IdList, igYouTubeV3IdListLessPtr, igYouTubeV3IdListMorePtr, igYouTubeV3IdListCount, False)
        If iStartListCount = igYouTubeV3IdListCount Then Return False
        Return True

    End Function

    '=========================CODE FOR SEARCHING FOR VIDEOS ===============================

    Private Sub WriteYouTubeVideoHeader(ByRef swOut As StreamWriter)

        swOut.WriteLine("Search" & vbTab & "VideoID" & vbTab & "PublishedAt" & vbTab & "ChannelId" & vbTab & "ChannelTitle" & vbTab & "Title" & vbTab & "Description")

    End Sub
    Public Sub SearchForYouTubeVideosQuery(ByRef sQuery As String, ByRef sLanguage As String, ByRef sResultsOrder As String, ByVal bYT3SaveJson As Boolean, _
                                           ByRef iMaxResults As Integer, ByVal bSearchCategory As Boolean, ByVal bSearchChannel As Boolean, ByVal bSearchFreebase As Boolean, ByRef sSaveFileName As String, _
                                           ByRef iResultsGotTotal As Integer, ByRef frmSearch As Search)

        ' An existing results file of this name is overwritten.
        Dim swOut As New StreamWriter(sSaveFileName)
        Dim swOutLog As StreamWriter

        ' swOutLog stays unassigned unless JSON saving is on. It is passed on and closed only
        ' under that same flag.
        If bYT3SaveJson = True Then swOutLog = New StreamWriter(sSaveFileName & ".log")
        ' The ID list is reset once, so a video matching several pages of this query is written
        ' only once.
        Call InitialiseYouTubeV3IdList()
        Call WriteYouTubeVideoHeader(swOut)
        Call SearchForYouTubeVideos(sQuery, sLanguage, -1, sResultsOrder, bYT3SaveJson, iMaxResults, iResultsGotTotal, bSearchCategory, bSearchChannel, bSearchFreebase, swOut, swOutLog, frmSearch)

        swOut.Close()
        If bYT3SaveJson = True Then swOutLog.Close()
    End Sub
    Public Sub AllowOnlyOnePostFromEachUser(ByRef sSourceFolder As String, ByRef sFileNameEndingPattern As String, _
                                       ByVal iAuthorCol As Integer)

        Dim iFile As Integer
        Dim bOverWriteOK As Boolean = False
        Dim sFiles() As String
        Dim sOriginalFile As String


        ' With no matching files, UBound is -1 and the loop does not run.
        sFiles = Directory.GetFiles(sSourceFolder, sFileNameEndingPattern)
        For iFile = 0 To UBound(sFiles)
            ' Each file is moved to this name and then rebuilt under its own name from that copy,
            ' using column iAuthorCol.
            sOriginalFile = s_ChopFileNameExtension(sFiles(iFile)) & "_original.txt"

            'The first time run, chack if any copies exist and overwrite questions
            If File.Exists(sOriginalFile) = True Then
                If bOverWriteOK = False Then
                    ' Any answer but Yes ends the whole program, not just this routine. After one
                    ' Yes, later existing copies are deleted without asking.
                    If MsgBox("OK to overwrite the following existing file(s)?" & vbCrLf & sOriginalFile, MsgBoxStyle.YesNoCancel) <> MsgBoxResult.Yes Then End
                    bOverWriteOK = True
                End If

                'Delete the existing copy 
                File.Delete(sOriginalFile)
                Application.DoEvents()
            End If

            ' File.Move will not overwrite, so any existing copy must be deleted first.
            File.Move(sFiles(iFile), sOriginalFile)
            Application.DoEvents()

            Application.DoEvents()
            s_CopyLinesWithColnValueNew(sOriginalFile, iAuthorCol, sFiles(iFile))
        Next iFile


    End Sub
    Public Sub SearchForYouTubeVideosFile(ByRef sQueryFile As String, ByRef sLanguage As String, ByRef sResultsOrder As String, ByVal bYT3SaveJson As Boolean, _
                                          ByRef iMaxResults As Integer, ByVal bSearchCategories As Boolean, ByVal bSearchChannel As Boolean, ByVal bSearchFreebase As Boolean, _
                                          ByVal bIgnoreVideosMatchingPreviousQueries As Boolean, ByRef sSaveFileName As String, _
                                          ByRef iResultsGotTotal As Integer, ByRef frmSearch As Search)

        '- but YouTube have decided to NOT support result ordering by title (alphabetic order) so this option will be removed from teh form
        'sResultsOrder - options are date, rating, relevance, title, videoCount, viewCount
        'Search results returned are in descending order depending on result order chosen, date = most recent first
        'Rating should order best rated video first and others in descending order

        'if new file then existing=false default = false; if true the appened to existing file and no new header row
        Dim bFileExists As Boolean = File.Exists(sSaveFileName)

        Dim srIn As StreamReader = New StreamReader(sQueryFile)
        Dim sQueryRaw As String

        Dim iResultsGot As Integer
        Dim iNumSubqueries As Integer
        Dim i As Integer

        ' The output is appended, and the header row is written only when the file did not exist
        ' beforehand.
        Dim swOut As StreamWriter = New StreamWriter(sSaveFileName, True) '2nd param appended to file
        Dim swOutLog As StreamWriter

        If bYT3SaveJson = True Then swOutLog = New StreamWriter(sSaveFileName & ".log", True) '2nd param appended to file
        Call InitialiseYouTubeV3IdList()
        'call this once, when blank file created
        If bFileExists = False Then Call WriteYouTubeVideoHeader(swOut)

        sQueryRaw = srIn.ReadLine()

        While sQueryRaw IsNot Nothing
            ' Only the text before the first tab is used as the query, so extra columns in the
            ' query file are ignored.
            If sQueryRaw.IndexOf(vbTab) >= 0 Then sQueryRaw = sQueryRaw.Substring(0, sQueryRaw.IndexOf(vbTab))

            If sQueryRaw <> "" Then
                ' With this set, each query line starts a fresh ID list. Otherwise a video found
                ' by an earlier line in the file is skipped for all later lines.
                If bIgnoreVideosMatchingPreviousQueries = True Then Call InitialiseYouTubeV3IdList()

                'A search query followed by | indicates a multiple query, with the following character being a delimiter
                If sQueryRaw.IndexOf("|") > 0 Then ' multiquery search, run each seperately with OR against same as above
                    ' The sub-query count is one more than the pipes left after trimming outer
                    ' pipes, e.g. "a|b|c" has 2 pipes, so i runs 0 to 2 for three searches.
                    iNumSubqueries = i_CountMatchingCharsInString(sQueryRaw.Trim("|"c), "|") '|windsurfing ||surfing|kite surfing
                    For i = 0 To iNumSubqueries 'if only single query as in a file with no | then no loops here
                        Call SearchForYouTubeVideos(sQueryRaw, sLanguage, i, sResultsOrder, bYT3SaveJson, iMaxResults, iResultsGot, bSearchCategories, bSearchChannel, bSearchFreebase, swOut, swOutLog, frmSearch)
                        ' iResultsGot is zeroed inside each search, so it holds only that
                        ' sub-query's results.
                        iResultsGotTotal += iResultsGot
                    Next i
                Else
                    Call SearchForYouTubeVideos(sQueryRaw, sLanguage, -1, sResultsOrder, bYT3SaveJson, iMaxResults, iResultsGot, bSearchCategories, bSearchChannel, bSearchFreebase, swOut, swOutLog, frmSearch)
                    iResultsGotTotal += iResultsGot
                End If
            End If

            sQueryRaw = srIn.ReadLine()

        End While

        swOut.Close()
        srIn.Close()
        If bYT3SaveJson = True Then swOutLog.Close()
    End Sub
    Private Sub SearchForYouTubeVideos(ByRef sQuery As String, ByRef sLanguage As String, ByVal iQueryListPos As Integer, ByRef sResultsOrder As String, ByVal bYT3SaveJson As Boolean, _
                                       ByVal iMaxResults As Integer, ByRef iResultsGotTotal As Integer, ByVal bSearchCategories As Boolean, ByVal bSearchChannel As Boolean, ByVal bSearchFreebase As Boolean, _
                                       ByRef swOut As StreamWriter, ByRef swLog As StreamWriter, ByRef frmSearch As Search)
        Dim sPageUrlTemplate As String
        Dim sPageUrlBeforeSearchInfo As String
        Dim sPageUrlAfter As String

        Dim sPageString As String
        Dim sNextPageToken As String

        Dim iResultsGotThisPage As Integer
        Dim iResultsGotThisSearch As Integer
        Dim iSearchPassIteration As Integer
        Dim sEarliestVideoDateStr As String    'stores earliest video date in this page
        Dim sLastNextPageToken As String
        Dim dEarliestVideoDate As Date
        Dim iResultsTotalNotYetGot As Integer
        Dim sSearchInfoAppendString As String

        Dim sQueryRaw As String

        ' With no order given, the default is newest first.
        If sResultsOrder = "" Then sResultsOrder = "date"
        dEarliestVideoDate = Now

        Dim sRelevanceLanguageCat As String = ""
        If sLanguage <> "" Then sRelevanceLanguageCat = "&relevanceLanguage=" & sLanguage
        ' A negative position searches the whole query text. Otherwise only the sub-query at that
        ' index in the "|" split is used.
        If iQueryListPos < 0 Then
            sQueryRaw = sQuery
        Else
            Dim sAllQueries() As String = sQuery.Split("|"c)
            sQueryRaw = sAllQueries(iQueryListPos)
        End If

        If bSearchCategories = True Then
            sPageUrlTemplate = "https://www.googleapis.com/youtube/v3/search?part=snippet&videoCategoryId=" & zPARSEURL.s_URLEncode(sQueryRaw) & sRelevanceLanguageCat & _
            "&order=" & sResultsOrder & "&type=video&maxResults=50&key=" & sgYouTubeV3BrowserKey

        ElseIf bSearchChannel = True Then

            ' Channel IDs must be exactly 24 characters. Any other length writes nothing and
            ' leaves the result count at zero.
            If sQueryRaw.Length <> 24 Then
                Exit Sub
            End If

            sPageUrlTemplate = "https://www.googleapis.com/youtube/v3/search?part=snippet&channelId=" & zPARSEURL.s_URLEncode(sQueryRaw) & sRelevanceLanguageCat & _
            "&order=" & sResultsOrder & "&type=video&maxResults=50&key=" & sgYouTubeV3BrowserKey

        ElseIf bSearchFreebase = True Then
            sPageUrlTemplate = "https://www.googleapis.com/youtube/v3/search?part=snippet&topicId=" & zPARSEURL.s_URLEncode(sQueryRaw) & sRelevanceLanguageCat & _
            "&order=" & sResultsOrder & "&type=video&maxResults=50&key=" & sgYouTubeV3BrowserKey
        Else
            sPageUrlTemplate = "https://www.googleapis.com/youtube/v3/search?part=snippet&q=" & zPARSEURL.s_URLEncode(sQueryRaw) & sRelevanceLanguageCat & _
                    "&order=" & sResultsOrder & "&type=video&maxResults=50&key=" & sgYouTubeV3BrowserKey
        End If

        ' This is reset for each call, so the caller must add it to its own running total after
        ' every call.
        iResultsGotTotal = 0

        sLastNextPageToken = ""
        sNextPageToken = ""
        sSearchInfoAppendString = ""
        iResultsGotThisSearch = 0

        If iResultsGotTotal = 0 Then
            sPageUrlBeforeSearchInfo = sPageUrlTemplate
        Else
            'This is the very first time we start store earliest date for each separate query
            'Then at end of query return to that date and reset for next query
            'It is collected in associated SaveYouTubeSearchJson.. function
            sPageUrlBeforeSearchInfo = sPageUrlTemplate & "&publishedBefore=" & sEarliestVideoDateStr
            sSearchInfoAppendString = "&publishedBefore=" & sEarliestVideoDateStr
        End If
        ' Paging stops when there is no next token, or the running total reaches iMaxResults, or a
        ' page adds no new IDs, or the same token comes back twice. The total is checked only
        ' after a whole page, so up to 49 results past iMaxResults can be written.
        Do
            Try
                iSearchPassIteration = iSearchPassIteration + 1
                iResultsGotThisPage = 0 'set this outside do when adding loop
                ' The token from the previous page is saved before the fetch replaces it, so a
                ' repeated token can end the loop.
                sLastNextPageToken = sNextPageToken

                If sNextPageToken = "" Then
                    sPageUrlAfter = sPageUrlBeforeSearchInfo
                Else
                    sPageUrlAfter = sPageUrlBeforeSearchInfo & "&pageToken=" & sNextPageToken
                    sSearchInfoAppendString = sSearchInfoAppendString & "&pageToken=" & sNextPageToken
                End If

                sPageString = s_GetYouTubePageWaitAndTryAgainIfCantGet(sPageUrlAfter, False, frmSearch)
                ' This sets sNextPageToken, by reference, from the page just fetched. An empty
                ' token means there are no further pages.
                Call SaveYouTubeSearchJsonToFile(sPageString, sQuery, swOut, sNextPageToken, dEarliestVideoDate, sEarliestVideoDateStr, iResultsGotThisPage, iResultsTotalNotYetGot)
                If bYT3SaveJson = True Then
                    swLog.WriteLine(sPageUrlAfter)
                    swLog.WriteLine(sPageString)
                    swLog.WriteLine()
                End If
                iResultsGotThisSearch = iResultsGotThisSearch + iResultsGotThisPage 'for sum of series of searches for this one query watnew page of results
                iResultsGotTotal = iResultsGotTotal + iResultsGotThisPage 'for overall cumulative total number of results
                ' Each page asks for 50 results, so the "checked" figure is pages times 50, e.g. 3
                ' pages -> "out of 150 checked".
                frmSearch.Text = sQueryRaw & " " & iResultsGotTotal & " out of " & iSearchPassIteration * 50 & " checked, est max. " & iResultsTotalNotYetGot
                Application.DoEvents()

            Catch e As Exception
                ' Any failure while fetching or parsing clears the token. That ends the search
                ' with whatever was written so far, and the error is not reported.
                sNextPageToken = ""
            End Try
        Loop While sNextPageToken <> "" AndAlso iResultsGotTotal < iMaxResults AndAlso iResultsGotThisPage <> 0 AndAlso sLastNextPageToken <> sNextPageToken
    End Sub
    '-----------------------------------------------------------------------------------------------------------------
    Private Sub SaveYouTubeSearchJsonToFile(ByRef sJson As String, ByRef sSearchLabel As String, ByRef swOut As StreamWriter, ByRef sNextPageToken As String, ByRef dEarliestVideoDate As Date, ByRef sEarliestVideoDate As String, _
    ByRef iResultsGot As Integer, ByRef iTotalResults As Integer)
        'iResultsGot can lead to total omitting some because they are repeats.....
        'Output to swOut is of search_stub combined with the result stream as a separate row
        '.. and next page token (for info only)
        'dEarliestVideoDate is date for the next search iteration and passed to the cahcing routine
        '.. so result is always set to return NEXT BEFORE that, first ever is usually now (if no date filter set)
        Dim sId As String
        Dim sPublished As String
        Dim sChannelId As String
        Dim sTitle As String
        Dim sDescription As String
        Dim sChannelTitle As String
        Dim sLine As String
        Dim iStartPos As Integer
        Dim iEndPos As Integer
        Dim dPublished As DateTime
        Dim sTotalResults As String

        ' This is empty when the response has no nextPageToken.
        sNextPageToken = JSON.s_GetValueForQuotedNameQuotedValuePair(sJson, "nextPageToken", 0, -1)

        'May split API searches into sub-searches (prev separate search runs)
        'Totalresults is for this (sub)search query, resultsperpage is generally 5 in "next page" and max 50 if none specified
        'As well as cacheing for earliest date for each separate search and sub-search
        sTotalResults = JSON.s_GetValueForQuotedNameUnquotedValuePair(sJson, "totalResults", 0)
        Try
            ' Val gives 0 for text with no leading number, so an absent total shows as 0 rather
            ' than -1.
            iTotalResults = Val(sTotalResults)
        Catch e As Exception
            iTotalResults = -1
        End Try

        ' Records are located by this exact text, including one space after each colon. JSON laid
        ' out any other way yields no rows.
        iStartPos = sJson.IndexOf("""kind"": ""youtube#searchResult"",")

        Do While iStartPos > 0
            'Find the start and end of the comment record in the JSON data
            iStartPos = iStartPos + 27

            'Find the end pos and if can't find it then must be last comment so end pos is end of Json
            iEndPos = sJson.IndexOf("""kind"": ""youtube#searchResult"",", iStartPos)
            ' The last record runs to three characters before the end, leaving off the closing
            ' brackets of the response.
            If iEndPos < 0 Then iEndPos = sJson.Length - 3


            sLine = sJson.Substring(iStartPos, iEndPos - iStartPos)


            ' The ID, date and channel ID are read before escaped quotes are replaced, so they
            ' come straight from the record.
            sId = JSON.s_GetValueForQuotedNameQuotedValuePair(sLine, "videoId", 0, -1)
            sPublished = JSON.s_GetValueForQuotedNameQuotedValuePair(sLine, "publishedAt", 0, -1)
            sChannelId = JSON.s_GetValueForQuotedNameQuotedValuePair(sLine, "channelId", 0, -1)
            'replace any two '' back to ..cause replace all other quste join arguments with '
            If sLine.IndexOf("\""") >= 0 Then sLine = sLine.Replace("\""", "'")
            ' These fields are read after each \" has been turned into ', so a quote inside a
            ' title or description does not cut the value short.
            sTitle = JSON.s_GetValueForQuotedNameQuotedValuePair(sLine, "title", 0, -1)
            sDescription = JSON.s_GetValueForQuotedNameQuotedValuePair(sLine, "description", 0, -1)
            sChannelTitle = JSON.s_GetValueForQuotedNameQuotedValuePair(sLine, "channelTitle", 0, -1)

            'if new video ID not already here then add and write, if new then overall results total not YetGot count omit 1
            If b_AddToYouTubeV3IdList(sId) = True Then
                ' Every row is labelled with the full query text, so all sub-queries of a "|" line
                ' share one label. Line breaks and tabs are stripped so each video stays on one
                ' row with a fixed column count.
                swOut.WriteLine(sSearchLabel & vbTab & sId & vbTab & sPublished & vbTab & sChannelId & vbTab & s_StripLfCrTab(sChannelTitle) & vbTab & s_StripLfCrTab(sTitle) & vbTab & s_StripLfCrTab(sDescription))
                ' Only IDs not seen before are counted. A page made up entirely of repeats counts
                ' 0, which ends paging.
                iResultsGot = iResultsGot + 1
            End If

            'prepare for next loop
            iStartPos = sJson.IndexOf("""kind"": ""youtube#searchResult"",", iEndPos)

            Try
                ' The earliest date is carried across pages by reference, starting from Now. A
                ' date that fails to parse is skipped without changing it.
                dPublished = DateTime.Parse(sPublished)
                'find the earliest VideoDate but just use last one since all videos from same second likely
                If dPublished < dEarliestVideoDate Then
                    dEarliestVideoDate = dPublished
                    sEarliestVideoDate = sPublished
                End If
            Catch e As Exception
            End Try
        Loop

    End Sub

    'ABANDONED AS CLOSED CAPTIONS EXTRACTION MORE ACCESSIBLE WITHT API v1 - which seems to still work
    'BUT REQUIRING I-FRAME VIDEO HIDDEN STILL - yuk
    'And the json for closed captions is not very accessible
    'fOR bV3API FALSE, we will use the version 1 of the api
    Public Sub GetYouTubeClosedCaptionsAllIDsInFile(ByVal sInputYouTubeVideoIDFile As String, ByVal iIDColumn As Integer, ByVal bSaveJson As Boolean, ByVal bV3API As Boolean, _
                                                    ByVal iPause As Integer, ByRef sOutputYouTubeVideoIDClosedCaptionsFile As String, ByRef frmSearch As Search)

        Dim srIn As StreamReader
        Dim swOut As StreamWriter
        Dim swOutLog As StreamWriter
        Dim sVideoIDOrLine As String
        Dim asColumns() As String
        Dim iVideoInfoCount As Integer
        Dim iNumVideosInAll As Integer = i_CountLinesInFile(sInputYouTubeVideoIDFile, False)
        Try
            srIn = New StreamReader(sInputYouTubeVideoIDFile)
        Catch e As Exception
            MsgBox("Error, can't open file " & sInputYouTubeVideoIDFile & vbCrLf & e.Message)
            Exit Sub
        End Try
        Try
            ' The output file is appended to, and the heading row is added on every run.
            swOut = New StreamWriter(sOutputYouTubeVideoIDClosedCaptionsFile, True)
            swOut.WriteLine("VideoID" & vbTab & "Closed captions")

            If bSaveJson = True Then swOutLog = New StreamWriter(s_ChopFileNameExtension(sOutputYouTubeVideoIDClosedCaptionsFile) & "_CCJson.txt", True)
        Catch e As Exception
            MsgBox("Can't open results files!", , e.Message)
            srIn.Close()
            If swOut IsNot Nothing Then swOut.Close()
            Exit Sub
        End Try

        sVideoIDOrLine = srIn.ReadLine()

        While sVideoIDOrLine IsNot Nothing

            ' Here the column is a zero-based index, and a negative value means the whole line is the ID.
            If iIDColumn >= 0 Then
                asColumns = sVideoIDOrLine.Split(vbTab)
                If asColumns.Length > iIDColumn Then
                    sVideoIDOrLine = asColumns(iIDColumn)
                End If

            End If

            ' Only values from 11 to 14 characters long are looked up. Others are skipped without
            ' a message.
            If sVideoIDOrLine <> "" AndAlso sVideoIDOrLine.Length > 10 AndAlso sVideoIDOrLine.Length < 15 Then

                iVideoInfoCount += 1
                frmSearch.Text = iVideoInfoCount & "/" & iNumVideosInAll & " " & Format(iVideoInfoCount / iNumVideosInAll, "0.000%") & " " & sVideoIDOrLine
                Application.DoEvents()

                If bV3API = True Then
                    GetYouTubeVideoClosedCaptions__NotWorking(s_YouTubeVideoID(sVideoIDOrLine), bSaveJson, swOut, swOutLog, frmSearch)
                Else
                    GetYouTubeVideoClosedCaptionsV1(s_YouTubeVideoID(sVideoIDOrLine), bSaveJson, swOut, swOutLog, frmSearch)
                End If

            End If

            sVideoIDOrLine = srIn.ReadLine()
        End While

        srIn.Close()
        swOut.Close()
        If bSaveJson = True Then swOutLog.Close()
    End Sub

    Public Sub GetYouTubeVideoInfoForAllIDsInFile(ByVal sInputYouTubeVideoIDFile As String, ByVal iIDColumn As Integer, ByVal bSaveJson As Boolean, ByVal iPauseMillisecs As Integer, ByVal bPause24IfFail As Boolean, _
                                                  ByVal sVideoInfoToGetPartList As String, ByRef sOutputYouTubeVideoIDandInfoFile As String, ByRef frmSearch As Search)

        Dim srIn As StreamReader
        Dim swOut As StreamWriter
        Dim swOutLog As StreamWriter
        Dim sVideoIDOrLine As String
        Dim asColumns() As String
        Dim iVideoInfoCount As Integer
        Dim sInFileNameNoExt As String = s_FileNameOfFileWithoutExtension(sInputYouTubeVideoIDFile)
        Dim iNumVideosInAll As Integer

        ' The column is given 1-based. After this, a negative value means the whole line is taken as the ID
        ' without splitting.
        iIDColumn -= 1 'so 0 not used; first field is 1
        iNumVideosInAll = i_CountLinesInFile(sInputYouTubeVideoIDFile, False)

        Try
            srIn = New StreamReader(sInputYouTubeVideoIDFile)
        Catch e As Exception
            MsgBox("Error, can't open file " & sInputYouTubeVideoIDFile & vbCrLf & e.Message)
            Exit Sub
        End Try
        Try
            swOut = New StreamWriter(sOutputYouTubeVideoIDandInfoFile, True)
            Call SaveSingleYouTubeVideoInfoJsonToFileHeadings(sVideoInfoToGetPartList, swOut)
            If bSaveJson = True Then swOutLog = New StreamWriter(s_ChopFileNameExtension(sOutputYouTubeVideoIDandInfoFile) & "_VideoJson.txt", True)
        Catch e As Exception
            MsgBox("Can't open results files!", , e.Message)
            srIn.Close()
            If swOut IsNot Nothing Then swOut.Close()
            Exit Sub
        End Try

        sVideoIDOrLine = srIn.ReadLine()
        ' A first line containing "youtube" in any case is taken as a header and skipped.
        If sVideoIDOrLine IsNot Nothing AndAlso sVideoIDOrLine.ToLower.IndexOf("youtube") >= 0 Then 'Avoid header
            sVideoIDOrLine = srIn.ReadLine()
        End If

        While sVideoIDOrLine IsNot Nothing
            ' This optional pause comes before every line, including ones skipped below. The 500
            ' ms sleep further down applies on top of it for each video looked up.
            If iPauseMillisecs > 0 Then ResponsiveSleep(iPauseMillisecs)
            If iIDColumn >= 0 Then
                asColumns = sVideoIDOrLine.Split(vbTab)
                If asColumns.Length > iIDColumn Then
                    sVideoIDOrLine = asColumns(iIDColumn)
                End If
            End If

            ' Values of 8 characters or fewer, and a "videoid" heading, are skipped.
            If sVideoIDOrLine <> "" AndAlso sVideoIDOrLine.Length > 8 AndAlso sVideoIDOrLine.ToLower <> "videoid" Then

                iVideoInfoCount += 1
                frmSearch.Text = iVideoInfoCount & "/" & iNumVideosInAll & " " & Format(iVideoInfoCount / iNumVideosInAll, "0.0%") & " " & sVideoIDOrLine
                frmSearch.sbrStatusBar.Text = sInFileNameNoExt & " " & sVideoIDOrLine & " " & Format(iVideoInfoCount / iNumVideosInAll, "0.0%")
                Call twitterMonitor.ResponsiveSleep2(500)

                GetYouTubeVideoInfo(s_YouTubeVideoID(sVideoIDOrLine), _
                                    sVideoInfoToGetPartList, bSaveJson, _
                                    bPause24IfFail, swOut, _
                                    swOutLog, frmSearch)
            End If

            sVideoIDOrLine = srIn.ReadLine()
        End While

        srIn.Close()
        swOut.Close()
        If bSaveJson = True Then swOutLog.Close()
    End Sub
    Public Sub GetYouTubeChannelSubcriptionsForAllIdsInFile(ByVal sInputYouTubeChannelIdFile As String, ByVal iIDColumn As Integer, ByVal bSaveJson As Boolean, ByVal iPause As Integer, ByVal sOutputYouTubeChannelSubscriptionsFile As String, ByRef frmSearch As Search)
        Dim srIn As StreamReader
        Dim swOut As StreamWriter
        Dim swOutLog As StreamWriter
        Dim sChannelOrLine As String
        Dim asColumns() As String
        Dim iChannelInfoCount As Integer
        Dim iNumChannelsInAll As Integer = i_CountLinesInFile(sInputYouTubeChannelIdFile, False)

        Try
            srIn = New StreamReader(sInputYouTubeChannelIdFile)
            sChannelOrLine = srIn.ReadLine()
            ' An empty input file ends here, before any output file is opened.
            If sChannelOrLine Is Nothing Then
                srIn.Close()
                Exit Sub
            End If
        Catch e As Exception
            MsgBox("Error, can't open file " & sInputYouTubeChannelIdFile & vbCrLf & e.Message)
            Exit Sub
        End Try

        Try
            swOut = New StreamWriter(sOutputYouTubeChannelSubscriptionsFile, True)
            swOut.WriteLine("ChannelID" & vbTab & "SubChannelID" & vbTab & "Title" & vbTab & "Description" & vbTab & "PublishedDate")
            ' The first line read above is discarded, so the first line of the file is always
            ' treated as a header.
            sChannelOrLine = srIn.ReadLine()
            If bSaveJson = True Then swOutLog = New StreamWriter(s_ChopFileNameExtension(sOutputYouTubeChannelSubscriptionsFile) & "_ChannelJson.txt", True)
        Catch e As Exception
            MsgBox("Can't open results files!", , e.Message)
            srIn.Close()
            If swOut IsNot Nothing Then swOut.Close()
            Exit Sub
        End Try

        While sChannelOrLine IsNot Nothing
            asColumns = sChannelOrLine.Split(vbTab)
            ' The column index is used zero-based here. Rows whose value is shorter than 24
            ' characters are skipped silently. Longer values are trimmed of spaces and must then
            ' be exactly 24.
            If UBound(asColumns) >= iIDColumn AndAlso asColumns(iIDColumn).Length > 23 Then
                If asColumns(iIDColumn).IndexOf(" ") >= 0 Then asColumns(iIDColumn) = asColumns(iIDColumn).Trim()
                If asColumns(iIDColumn).Length <> 24 Then
                    ' Yes stops processing the rest of the file. No skips only this row.
                    If MsgBox("Warning! 24 character channel IDs expected (not usernames)" & vbCrLf & asColumns(iIDColumn) & vbCrLf & "Give up?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then Exit While
                Else
                    iChannelInfoCount += 1
                    frmSearch.Text = iChannelInfoCount & "/" & iNumChannelsInAll & " " & Format(iChannelInfoCount / iNumChannelsInAll, "0.000%") & " " & asColumns(iIDColumn)
                    Application.DoEvents()

                    GetYouTubeChannelSubscriptions(asColumns(iIDColumn), bSaveJson, iPause, swOut, swOutLog, frmSearch)
                End If
            End If

            sChannelOrLine = srIn.ReadLine()
        End While

        srIn.Close()
        swOut.Close()
        If bSaveJson = True Then swOutLog.Close()

    End Sub
End Module
