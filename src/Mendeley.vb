' Queries the Mendeley API for publications and per-paper reader statistics, then reshapes the
' resulting tab-separated files for comparison over time and against citation counts. A search
' runs from SearchForPublications through GetAndSavePublicationsForSearch and GetAllSearchMatches
' to DownloadMendeleyPage and ParseSearchResults. The module-level arrays and counters hold one
' query's results until they are written out. Every download first calls
' Oauth2AuthoriseOrReauthoriseIfNecessary to keep the shared token fields valid, and leaves the
' reply in sgDownloadedPage for the parsers. Later passes de-duplicate, expand JSON breakdowns
' into columns, merge, consolidate and correlate files, and the last group reads saved HTML pages
' and sitemaps.
Option Strict Off

''' <summary>
''' Being a Module, every member is shared and each field exists once for the whole application, so
''' tokens, counters and result arrays left by one call are still present when the next call starts.
''' </summary>
Module Mendeley
    Public sgConsumerKey As String = "PLACEHOLDER_CONSUMER_KEY"
    Public sgConsumerSecret As String = "PLACEHOLDER_CONSUMER_SECRET"
    ''' <summary>
    ''' When False, GetAllSearchMatches stops after the first results page whatever total_pages
    ''' reports.
    ''' </summary>
    Public bgGetAllSearchMatches As Boolean = True
    ''' <summary>
    ''' Search URLs are this root plus the URL-encoded query, then "/?items=500&amp;page=N" as built
    ''' in GetAllSearchMatches.
    ''' </summary>
    Private sgRootSearchURL As String = "https://api-oauth2.mendeley.com/oapi/documents/search/"
    ''' <summary>
    ''' Details URLs are this root plus an ID followed by "/" for a Mendeley ID, or by "/?type=doi"
    ''' or "/?type=pmid"; see s_GetMendeleyInfoForPaper.
    ''' </summary>
    Private sgRootGetDocInfoURL As String = "https://api-oauth2.mendeley.com/oapi/documents/details/"
    ''' <summary>
    ''' Number of results parsed for the current query; it is also the last filled index in the sg*
    ''' arrays, which are used from index 1 with slot 0 left empty.
    ''' </summary>
    Private igSearchResultsCount As Integer = 0
    ''' <summary>
    ''' Upper bound of the result arrays. GetAllSearchMatches stops asking for pages once the count
    ''' reaches this minus the 500-row page size, 10010 - 500 = 9510, so a final page of at most 500
    ''' results still fits at index 10009 or below.
    ''' </summary>
    Private igMaxSearchResults As Integer = 10010
    ''' <summary>
    ''' Parallel arrays describing search result i at index i, filled by ParseSearchResults and read
    ''' straight afterwards by GetAndSavePublicationsForSearch. They are allocated once and
    ''' overwritten from index 1 for each query, so entries past igSearchResultsCount can be left
    ''' over from an earlier query and are never read.
    ''' </summary>
    Private sgID() As String
    Private sgTitle() As String
    Private sgPublicationOutlet() As String
    Private sgYear() As String
    Private sgMendeleyURL() As String
    Private sgDOI() As String
    Private sgAuthors() As String
    ''' <summary>
    ''' total_results and total_pages from the most recently parsed page; SearchForPublications
    ''' writes them into each search results row.
    ''' </summary>
    Private igHitCount As Integer
    Private igTotalPages As Integer
    ''' <summary>
    ''' Form whose caption and status bar show progress; DownloadMendeleyPage writes to it, so
    ''' SearchForPublications or GetPaperInfo must set it before the first download.
    ''' </summary>
    Private sgSearchForm As Search
    ''' <summary>
    ''' Body of the last response. DownloadMendeleyPage clears it before each download, so after a
    ''' failed request the parsers see an empty string and find no fields.
    ''' </summary>
    Private sgDownloadedPage As String = ""
    ''' <summary>
    ''' End of the assumed hourly request window. It starts at DateTime.MinValue, which the
    ''' time-only literal #12:00:00 AM# also equals, so the first download sets it to one hour
    ''' ahead; each rate-limit pause moves it to one hour after the pause.
    ''' </summary>
    Private dgEndOfRequestHour As DateTime = DateTime.MinValue
    ''' <summary>
    ''' Pause in milliseconds after every search page and every details request, spacing out calls
    ''' to the API.
    ''' </summary>
    Private igMillisecsDelay As Integer = 100
    ''' <summary>
    ''' Client credentials sent in the body of both token requests; the client ID also goes into the
    ''' authorisation URL.
    ''' </summary>
    Private sgOAuth2ConsumerSecret As String = "PLACEHOLDER_CLIENT_SECRET"
    Private sgOAuth2ClientID As String = "PLACEHOLDER_CLIENT_ID"
    ''' <summary>
    ''' Token fields hold the raw text cut out of the token reply; expires_in is a count of seconds
    ''' turned into a time with Val. All four are written through ByRef by
    ''' GetMendeleyCredentialsFromJson.
    ''' </summary>
    Private access_token As String
    Private token_type As String
    Private expires_in As String
    Private refresh_token As String
    ''' <summary>
    ''' Local time one second before the access token expires; once Now reaches it,
    ''' Oauth2AuthoriseOrReauthoriseIfNecessary refreshes the token.
    ''' </summary>
    Private dgTokenExpires As DateTime

    ''' <summary>
    ''' Runs the OAuth2 authorisation-code flow by hand: the user signs in through a browser, is
    ''' redirected, and pastes the redirect URL back, from which the code is taken and exchanged for
    ''' tokens. Used only when no access token is held.
    ''' </summary>
    Private Sub Oauth2Authorise()
        ' The redirect_uri text here must match the one in both token requests, because an OAuth2
        ' token endpoint rejects a code exchange whose redirect_uri differs from the one used to
        ' obtain the code.
        Dim sAuthorisationURL As String = "https://api-oauth2.mendeley.com/oauth/authorize?client_id=" & sgOAuth2ClientID & "&redirect_uri=" & "http://redirect.example/" & "&response_type=code&scope=all"

        MsgBox("Please log in to Mendeley to gain permission to search Mendeley." & vbCrLf & "(1) click OK" & vbCrLf & "(2) sign in to Mendeley in the web page that will appear" & vbCrLf & "(3) copy (control-C the ***URL*** of the webpage that Mendeley takes you to, and " & vbCrLf & "(4) return to this application and enter this URL." & vbCrLf & "Your account information will not be accessed or saved by PelneRel - this step just gives it permission to search Mendeley automatically.")
        Try
            ' Process.Start with a URL opens it in the default browser; if that throws, the
            ' InputBox shows the URL pre-filled so it can be copied, and its return value is
            ' ignored.
            Process.Start(sAuthorisationURL)
        Catch ex As Exception
            InputBox("Unable to open link " & sAuthorisationURL & vbCrLf & "Please copy and paste the URL below into your browser. PelneRel will NOT access or modify your account.", , sAuthorisationURL)
        End Try
        Dim sPastedAuthorisationURL As String = InputBox("Please copy and paste there the full URL of the page that Mendeley has just been directed you to.").Trim
        ' The code is everything after the last "=". For a pasted URL ending "?code=abc12" the
        ' grant is "abc12". With no "=" (i is -1) or "=" as the first character, the whole text is
        ' used, so pasting the bare code also works.
        Dim i As Integer = sPastedAuthorisationURL.LastIndexOf("=")
        Dim sAuthorisationGrant As String
        If i > 0 Then
            sAuthorisationGrant = sPastedAuthorisationURL.Substring(i + 1)
        Else
            sAuthorisationGrant = sPastedAuthorisationURL
        End If

        'read in tokens!
        GetMendeleyCredentials(sAuthorisationGrant, access_token, token_type, expires_in, refresh_token)
        ' Expiry is set one second early: with expires_in "3600" the token counts as expired 3599
        ' s from now. If expires_in is empty, Val gives 0 and the time is already past, so the
        ' next check goes to the refresh branch.
        dgTokenExpires = Now().AddSeconds(Val(expires_in) - 1)
    End Sub
    ''' <summary>
    ''' Loops until access_token is non-empty: no token starts a new authorisation, a token before
    ''' dgTokenExpires is left alone, and an expired one is refreshed. Every download calls this
    ''' first.
    ''' </summary>
    Private Sub Oauth2AuthoriseOrReauthoriseIfNecessary()
        Do
            If access_token Is Nothing OrElse access_token = "" Then
                Oauth2Authorise()
            ElseIf Now < dgTokenExpires Then
                'Do nothing
            Else
                ' refresh_token is passed both as the old token and as a ByRef output, so both
                ' parameters refer to the same field. The form body is built from it before the
                ' reply is parsed, so the request carries the old value and the field takes a new
                ' one only if the reply contains it.
                RefreshMendeleyCredentials(refresh_token, access_token, token_type, expires_in, refresh_token)
                dgTokenExpires = Now().AddSeconds(Val(expires_in) - 1)
            End If
            ' A failed exchange or refresh leaves access_token as it was; on a first authorisation
            ' it stays empty, and the user is asked whether to retry.
            If access_token IsNot Nothing AndAlso access_token <> "" Then Exit Do
            ' Any answer but Yes runs End, which stops the whole application at once.
            If MsgBox("Failed to get permission to access Mendeley- try again? Information will be lost if you give up, sorry.", MsgBoxStyle.YesNoCancel) <> MsgBoxResult.Yes Then End
        Loop
    End Sub
    ''' <summary>
    ''' Exchanges an authorisation code for tokens with a form-encoded POST. On success the JSON
    ''' reply is parsed into the ByRef outputs; on any failure the outputs keep their previous
    ''' values and a message is shown.
    ''' </summary>
    Private Sub GetMendeleyCredentials(ByRef sAuthorisationGrant As String, ByRef sAccess_token As String, ByRef sToken_type As String, ByRef sExpires_in As String, ByRef sRefresh_token As String)
        Dim wrRequest As System.Net.HttpWebRequest
        wrRequest = System.Net.WebRequest.Create("https://api-oauth2.mendeley.com/oauth/token")
        wrRequest.Method = "POST"
        wrRequest.ContentType = "application/x-www-form-urlencoded"

        ' Form body for the authorization_code grant; the values are joined as given, and
        ' redirect_uri and client_id must match those in the authorisation URL from
        ' Oauth2Authorise.
        Dim sPostData As String = "grant_type=authorization_code&" & _
                "code=" & sAuthorisationGrant & "&" & _
                "redirect_uri=" & "http://redirect.example/" & "&" & _
                "client_id=" & sgOAuth2ClientID & "&" & _
                "client_secret=" & sgOAuth2ConsumerSecret
        Dim encoding As New System.Text.ASCIIEncoding()
        Dim postByteArray() As Byte = encoding.GetBytes(sPostData)
        ' ContentLength must equal the number of bytes written to the request stream, so it is set
        ' from the encoded array before the stream is opened; HttpWebRequest raises an error when
        ' the two differ.
        wrRequest.ContentLength = postByteArray.Length
        Try
            Dim postStream As IO.Stream = wrRequest.GetRequestStream()

            postStream.Write(postByteArray, 0, postByteArray.Length)
            ' GetResponse throws a WebException for an HTTP error status, such as a rejected code,
            ' which sends control to the Catch block.
            Dim wrResponse As System.Net.WebResponse = wrRequest.GetResponse()

            Dim strmResponse As IO.Stream = wrResponse.GetResponseStream()

            ' The reply is decoded as UTF-8 whatever charset the response headers name.
            Dim encResponse As System.Text.Encoding = System.Text.Encoding.GetEncoding("utf-8")

            Dim stmReader As New IO.StreamReader(strmResponse, encResponse)
            Dim strMendeleyCredentialsJson = ""
            strMendeleyCredentialsJson = stmReader.ReadToEnd
            stmReader.Close()

            wrResponse.Close()
            ' Only fields found in the JSON overwrite the ByRef outputs; the rest keep their
            ' earlier values.
            GetMendeleyCredentialsFromJson(strMendeleyCredentialsJson, sAccess_token, sToken_type, sExpires_in, sRefresh_token)
        Catch ex As Exception
            ' With bgVerbose set, an immediate message gives the exception text before the fuller
            ' report built below.
            If bgVerbose Then MsgBox("Error getting Mendeley credentials:" & vbCrLf & ex.Message, MsgBoxStyle.OkOnly, "GetMendeleyCredentials")
            Dim sHeaders As String = ""
            Dim sKeyString As String = ""
            Dim i As Integer
            Dim j As Integer

            ' Builds a text dump of the request headers, one header name per line followed by its
            ' values separated by spaces, for the failure message.
            Dim coll As System.Collections.Specialized.NameValueCollection
            coll = wrRequest.Headers
            For i = 0 To coll.AllKeys.GetUpperBound(0)
                sKeyString = coll.AllKeys(i)
                sHeaders = sHeaders & vbCrLf & sKeyString
                Dim values() As String
                values = coll.GetValues(i)
                For j = 0 To values.GetUpperBound(0)
                    sHeaders = sHeaders & " " & values(j)
                Next
            Next
            ' With bgRestrictedVersion set, only the exception text is shown; otherwise the
            ' headers and the form body are appended, and that body contains the client ID and
            ' secret.
            If bgRestrictedVersion Then
                MsgBox("FAIL - Not able to GetMendeleyCredentials: " & ex.Message)
            Else
                MsgBox("FAIL - Not able to GetMendeleyCredentials: " & ex.Message & sHeaders & vbCrLf & sPostData)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Reads the four token fields by plain text search, not a JSON parser, so the reply must be
    ''' compact with no space after each colon. The offsets 16, 14, 13 and 17 are the lengths of the
    ''' searched keys with quotes and colon, e.g. "access_token":" is 16 characters, so iTagPos
    ''' lands on the first character of the value. An absent key leaves its output untouched.
    ''' </summary>
    Private Sub GetMendeleyCredentialsFromJson(ByRef sJson As String, ByRef sAccess_token As String, ByRef sToken_type As String, ByRef sExpires_in As String, ByRef sRefresh_token As String)
        Dim iTagPos As Integer
        Dim iCommaPos As Integer
        'Json = {"access_token":"...", "token_type":"bearer", "expires_in":..., "refresh_token":"..."}
        iTagPos = sJson.IndexOf("""access_token"":""")
        If iTagPos >= 0 Then
            iTagPos = iTagPos + 16
            ' The closing quote is searched from one past the value start; for
            ' "access_token":"xyz" the value runs from iTagPos up to that quote, giving xyz.
            iCommaPos = sJson.IndexOf("""", iTagPos + 1)
            If iCommaPos > 0 Then
                sAccess_token = sJson.Substring(iTagPos, iCommaPos - iTagPos)
            End If
        End If
        iTagPos = sJson.IndexOf("""token_type"":""")
        If iTagPos >= 0 Then
            iTagPos = iTagPos + 14
            iCommaPos = sJson.IndexOf("""", iTagPos + 1)
            If iCommaPos > 0 Then
                sToken_type = sJson.Substring(iTagPos, iCommaPos - iTagPos)
            End If
        End If
        ' expires_in is a number with no opening quote, so its value runs to the next comma; if no
        ' comma follows it, sExpires_in keeps its earlier value.
        iTagPos = sJson.IndexOf("""expires_in"":")
        If iTagPos >= 0 Then
            iTagPos = iTagPos + 13
            iCommaPos = sJson.IndexOf(",", iTagPos + 1)
            If iCommaPos > 0 Then
                sExpires_in = sJson.Substring(iTagPos, iCommaPos - iTagPos)
            End If
        End If
        iTagPos = sJson.IndexOf("""refresh_token"":""")
        If iTagPos >= 0 Then
            iTagPos = iTagPos + 17
            iCommaPos = sJson.IndexOf("""", iTagPos + 1)
            If iCommaPos > 0 Then
                sRefresh_token = sJson.Substring(iTagPos, iCommaPos - iTagPos)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Same request and parsing as GetMendeleyCredentials but with the refresh_token grant, used
    ''' once the stored token has passed dgTokenExpires; no verbose message precedes the failure
    ''' report.
    ''' </summary>
    Private Sub RefreshMendeleyCredentials(ByRef sPreviousRefreshToken As String, ByRef sAccess_token As String, ByRef sToken_type As String, ByRef sExpires_in As String, ByRef sRefresh_token As String)
        Dim wrRequest As System.Net.HttpWebRequest
        wrRequest = System.Net.WebRequest.Create("https://api-oauth2.mendeley.com/oauth/token")
        wrRequest.Method = "POST"
        wrRequest.ContentType = "application/x-www-form-urlencoded"

        ' The form body is fixed here from the previous refresh token, so overwriting the aliased
        ' refresh_token field while parsing does not change the request already sent.
        Dim sPostData As String = "grant_type=refresh_token&" & _
                "refresh_token=" & sPreviousRefreshToken & "&" & _
                "redirect_uri=" & "http://redirect.example/" & "&" & _
                "client_id=" & sgOAuth2ClientID & "&" & _
                "client_secret=" & sgOAuth2ConsumerSecret
        Dim encoding As New System.Text.ASCIIEncoding()
        Dim postByteArray() As Byte = encoding.GetBytes(sPostData)
        wrRequest.ContentLength = postByteArray.Length
        Try
            Dim postStream As IO.Stream = wrRequest.GetRequestStream()

            postStream.Write(postByteArray, 0, postByteArray.Length)
            Dim wrResponse As System.Net.WebResponse = wrRequest.GetResponse()

            Dim strmResponse As IO.Stream = wrResponse.GetResponseStream()

            Dim encResponse As System.Text.Encoding = System.Text.Encoding.GetEncoding("utf-8")

            Dim stmReader As New IO.StreamReader(strmResponse, encResponse)
            Dim strMendeleyCredentialsJson = ""
            strMendeleyCredentialsJson = stmReader.ReadToEnd
            stmReader.Close()

            wrResponse.Close()
            GetMendeleyCredentialsFromJson(strMendeleyCredentialsJson, sAccess_token, sToken_type, sExpires_in, sRefresh_token)
        Catch ex As Exception
            Dim sHeaders As String = ""
            Dim sKeyString As String = ""
            Dim i As Integer
            Dim j As Integer

            Dim coll As System.Collections.Specialized.NameValueCollection
            coll = wrRequest.Headers
            For i = 0 To coll.AllKeys.GetUpperBound(0)
                sKeyString = coll.AllKeys(i)
                sHeaders = sHeaders & vbCrLf & sKeyString
                Dim values() As String
                values = coll.GetValues(i)
                For j = 0 To values.GetUpperBound(0)
                    sHeaders = sHeaders & " " & values(j)
                Next
            Next
            ' Same failure report as for the first exchange; bgRestrictedVersion hides the headers
            ' and the form body containing the client secret.
            If bgRestrictedVersion Then
                MsgBox("FAIL - Not able to RefreshMendeleyCredentials: " & ex.Message)
            Else
                MsgBox("FAIL - Not able to RefreshMendeleyCredentials: " & ex.Message & sHeaders & vbCrLf & sPostData)
            End If
        End Try
    End Sub

    Private Sub Oauth2DownloadMendeleySearchMatches()
    End Sub

    ''' <summary>
    ''' Zeroes the counters written into each search results row, so the first row of a batch does
    ''' not carry numbers from an earlier batch.
    ''' </summary>
    Private Sub ResetMendeley()
        igSearchResultsCount = 0
        igHitCount = 0
        igTotalPages = 0
    End Sub
    ''' <summary>
    ''' Runs one search per non-empty input line and appends to two files: found publications, one
    ''' row per match, and search results, one row per input line with the counters, the query and
    ''' the original line. With bGetPaperInfo the found file is then merged with the results and
    ''' expanded into columns. Column arguments are 1-based, as in s_MakeQueryFromLine.
    ''' </summary>
    Public Sub SearchForPublications(ByVal sInputFile As String, ByVal bHeaderLine As Boolean, ByVal iMaxInfoPagesPerQuery As Integer, _
                                    ByVal iQueryCol As Integer, ByVal iTitleCol As Integer, ByVal iAuthorCol As Integer, ByVal iYearCol As Integer, ByVal iMinTitleWordsToRunQuery As Integer, _
                                    ByVal bGetPaperInfo As Boolean, ByVal sOutputPubsFoundFile As String, ByVal sOutputSearchResultsFile As String, _
                                    ByVal bTitleInQuotes As Boolean, ByVal bUseAuthorLastNameOnly As Boolean, ByVal iMaxAuthors As Integer, ByRef frmForm As Search)
        ' Asks a source of publications to provide a list of all publications that match a set of citations and saves the results in a file.

        Oauth2AuthoriseOrReauthoriseIfNecessary()
        ' Authorisation comes first, so any browser sign-in happens before files are counted or
        ' opened.
        ResetMendeley()

        'Open file of citations ( input file), read in and call search
        Dim iTotalLines As Integer = i_CountLinesInFile(sInputFile, False)

        Dim sQuery As String
        Dim iLine As Integer
        sgSearchForm = frmForm
        System.Windows.Forms.Application.DoEvents()

        ' Both writers are opened with append set to True, so rerunning with the same names adds
        ' another header and block of rows to the existing files.
        Dim srInputFile As New System.IO.StreamReader(sInputFile)
        Dim swSearchFoundPubsFile As New System.IO.StreamWriter(sOutputPubsFoundFile, True, System.Text.Encoding.UTF8)
        Dim swSearchResults As New System.IO.StreamWriter(sOutputSearchResultsFile, True, System.Text.Encoding.UTF8)
        ' This header has no line end; the input's own header line, or an empty line when there is
        ' none, completes it, so four counter and query columns come first and the rest mirror the
        ' input columns.
        swSearchResults.Write("HitCount" & vbTab & "TotalPages" & vbTab & "SearchResultsCount" & vbTab & "Query" & vbTab)
        Call PrintPublicationHeaderForSearch(bGetPaperInfo, swSearchFoundPubsFile)
        Dim sLine1 As String = srInputFile.ReadLine
        ' With bHeaderLine the first input line is treated as a header and not searched; an empty
        ' input file leaves sLine1 Nothing and the loop is skipped.
        If sLine1 IsNot Nothing AndAlso bHeaderLine Then
            swSearchResults.WriteLine(sLine1)
            sLine1 = srInputFile.ReadLine
        Else
            swSearchResults.WriteLine()
        End If
        Do While sLine1 IsNot Nothing
            iLine = iLine + 1
            ' Blank lines still advance iLine but are neither searched nor written to the search
            ' results file.
            If sLine1 = "" Then
                'Do nothing
            Else
                ' Progress reads, for the fifth of 200 lines, "5 / 200: 2.5%"; iTotalLines counts
                ' every line in the file, including the header.
                sgSearchForm.Text = iLine & " / " & iTotalLines & ": " & Format(iLine / iTotalLines, "0.0%")
                System.Windows.Forms.Application.DoEvents()
                ' sQuery is ByRef and returns the URL-encoded query, so the row below records
                ' exactly what was sent; the counters beside it are the module fields
                ' GetAllSearchMatches set for this query.
                Call GetAndSavePublicationsForSearch(sLine1, iQueryCol, iTitleCol, iAuthorCol, iYearCol, iMinTitleWordsToRunQuery, iMaxInfoPagesPerQuery, bGetPaperInfo, bTitleInQuotes, bUseAuthorLastNameOnly, iMaxAuthors, swSearchFoundPubsFile, sQuery)
                swSearchResults.WriteLine(igHitCount & vbTab & igTotalPages & vbTab & igSearchResultsCount & vbTab & sQuery & vbTab & sLine1)
            End If
            sLine1 = srInputFile.ReadLine
        Loop
        ' The writers are closed before the merge so every row is flushed to disk before the files
        ' are read again.
        srInputFile.Close()
        swSearchFoundPubsFile.Close()
        swSearchResults.Close()
        System.Windows.Forms.Application.DoEvents()
        If bGetPaperInfo Then 'Get doc info
            ' Pairs column 0 of the found-publications file, which holds the query, with column 3
            ' of the search results file, which also holds the query, writing a _mergedraw file
            ' named after the results file.
            i_Match2FilesByCols(sOutputPubsFoundFile, sOutputSearchResultsFile, 0, 3, True, False, True, s_ChopFileNameExtension(sOutputSearchResultsFile) & "_mergedraw.txt", True, False, False, False, 0)
            ' Nothing is passed for the four ByRef output-name arguments, so the names computed
            ' inside are not returned here.
            Call MendeleyConvertInfoToColumns(sOutputPubsFoundFile, sOutputSearchResultsFile, Nothing, Nothing, Nothing, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Post-processing chain for a found-publications file. It keeps one line per run of equal
    ''' column-1 values (the query) with the highest column-12 value (Readers, the twelfth heading
    ''' when info was fetched). It then expands the Status, Country and Discipline JSON into columns
    ''' for both the de-duplicated and the full file, and merges three outputs with the search
    ''' results file on the query. Output names are the input name from s_ChopFileNameExtension plus
    ''' fixed suffixes; four are returned ByRef.
    ''' </summary>
    Public Sub MendeleyConvertInfoToColumns(ByRef sPubsFoundFile As String, ByRef sSearchResultsFile As String, ByRef sMergedFileWithCols As String, ByRef sMergedFileWithColsXPercent As String, ByRef sPubsFoundFileWithCols As String, ByRef sPubsFoundFileWithColsXPercent As String)
        Dim sPubsFoundWithCounts As String = s_ChopFileNameExtension(sPubsFoundFile) & "_nodup.txt"
        Dim sPubsFoundWithCountsCols As String = s_ChopFileNameExtension(sPubsFoundWithCounts) & "_cols.txt"
        Dim sPubsFoundWithCountsColsXpercent As String = s_ChopFileNameExtension(sPubsFoundWithCounts) & "_colsXpercent.txt"
        ' Lines that lose to a higher Readers value for the same query go to a _dup file beside
        ' the input.
        FilterRemoveLinesWithIdenticalColNButLowerColM(sPubsFoundFile, 1, 12, sPubsFoundWithCounts, s_ChopFileNameExtension(sPubsFoundFile) & "_dup.txt")
        ConvertStatusCountryDisciplineInfoToColumns(sPubsFoundWithCounts, sPubsFoundWithCountsCols, sPubsFoundWithCountsColsXpercent)
        sPubsFoundFileWithCols = s_ChopFileNameExtension(sPubsFoundFile) & "_PercentagesInCols.txt"
        sPubsFoundFileWithColsXPercent = s_ChopFileNameExtension(sPubsFoundFile) & "_EstimatedNumbersInCols.txt"
        ConvertStatusCountryDisciplineInfoToColumns(sPubsFoundFile, sPubsFoundFileWithCols, sPubsFoundFileWithColsXPercent)
        sMergedFileWithCols = s_ChopFileNameExtension(sPubsFoundWithCountsCols) & "_SRmerged.txt"
        sMergedFileWithColsXPercent = s_ChopFileNameExtension(sPubsFoundWithCountsColsXpercent) & "_SRmerged.txt"
        ' Each merge runs only when the search results file exists, so the chain also works on a
        ' found-publications file alone.
        If IO.File.Exists(sSearchResultsFile) Then
            i_Match2FilesByCols(sPubsFoundWithCountsCols, sSearchResultsFile, 0, 3, True, False, True, sMergedFileWithCols, True, False, False, False, 0)
        End If
        If IO.File.Exists(sSearchResultsFile) Then
            i_Match2FilesByCols(sPubsFoundWithCountsColsXpercent, sSearchResultsFile, 0, 3, True, False, True, sMergedFileWithColsXPercent, True, False, False, False, 0)
        End If
        If IO.File.Exists(sSearchResultsFile) Then
            i_Match2FilesByCols(sPubsFoundWithCounts, sSearchResultsFile, 0, 3, True, False, True, s_ChopFileNameExtension(sPubsFoundWithCounts) & "_SRmerged.txt", True, False, False, False, 0)
        End If
    End Sub
    ''' <summary>
    ''' One pass that keeps, for each run of adjacent lines with the same key column, the line with
    ''' the largest compare value; equal keys must be adjacent, as after sorting. Column numbers are
    ''' 1-based. Example keys and values A 3, A 5, B 2: A 3 goes to the reject file when A 5 beats
    ''' it, A 5 is written when B starts, and B 2 is written at the end. An equal or lower later
    ''' line, such as A 5 then A 4, is written to neither file.
    ''' </summary>
    Public Sub FilterRemoveLinesWithIdenticalColNButLowerColM(ByRef sInputFile As String, ByVal iColSame As Integer, ByVal iColCompare As Integer, ByRef sOutputFile As String, ByRef sBadOutputFile As String)
        ' Removes lines with the same value in column N (iColSame) but lower values in colum M (iColCompare)

        Dim srInput As System.IO.StreamReader
        Dim swOutput As System.IO.StreamWriter
        Dim swRejectFile As System.IO.StreamWriter
        Dim sLine1 As String
        Dim sLine2 As String
        Dim sID1 As String
        Dim fValue1 As Single
        Dim fValue2 As Single
        Dim sFields() As String

        Dim iColMax As Integer = Math.Max(iColCompare, iColSame)

        srInput = New System.IO.StreamReader(sInputFile)
        swOutput = New System.IO.StreamWriter(sOutputFile)
        swRejectFile = New System.IO.StreamWriter(sBadOutputFile)

        ' Switch to 0-based indexes for array access.
        iColSame = iColSame - 1
        iColCompare = iColCompare - 1

        ' The first line, normally the header, becomes the first kept line; its key differs from
        ' the first data key, so it is written out unchanged as soon as the data begins.
        sLine1 = srInput.ReadLine
        If sLine1 IsNot Nothing Then
            sFields = sLine1.Split(vbTab)
            If UBound(sFields) > iColMax Then sID1 = sFields(iColSame)
            ' The Try covers a first line with too few fields, leaving fValue1 at 0.
            Try : fValue1 = Val(sFields(iColCompare)) : Catch ex As Exception : End Try
        End If
        Do While sLine1 IsNot Nothing
            sLine2 = srInput.ReadLine
            If sLine2 IsNot Nothing Then
                sFields = sLine2.Split(vbTab)
                ' Lines too short to hold both columns go to the reject file and do not disturb
                ' the line being kept.
                If UBound(sFields) >= iColMax Then
                    If sFields(iColSame) = sID1 Then
                        fValue2 = Val(sFields(iColCompare))
                        ' Strictly greater, so among lines sharing the highest value the earliest
                        ' is kept.
                        If fValue2 > fValue1 Then
                            swRejectFile.WriteLine(sLine1)
                            sLine1 = sLine2
                            fValue1 = fValue2
                        End If
                    Else
                        swOutput.WriteLine(sLine1)
                        sLine1 = sLine2
                        sID1 = sFields(iColSame)
                        fValue1 = Val(sFields(iColCompare))
                    End If
                Else
                    swRejectFile.WriteLine(sLine2)
                End If
            Else
                Exit Do
            End If
        Loop
        ' Writes the last kept line, which the loop itself never writes.
        If sLine1 IsNot Nothing Then swOutput.WriteLine(sLine1)
        srInput.Close()
        swOutput.Close()
        swRejectFile.Close()
    End Sub
    ''' <summary>
    ''' Three passes over the input. The first finds the Country, Status and Discipline headings and
    ''' collects every distinct name from their JSON lists; the second copies each line to
    ''' sOutputFile followed by one column per name with its value; the third copies each line to
    ''' the third file followed by estimates, readers times value divided by 100. Names sit in
    ''' lookup arrays filled through i_GetTriePositionForString, whose positions 1 to count become
    ''' the column order.
    ''' </summary>
    Public Sub ConvertStatusCountryDisciplineInfoToColumns(ByVal sInputFile As String, ByVal sOutputFile As String, ByVal sOutputReadersTimesPercentagesFile As String)
        ' Converts a column containing multi-value records into a series of columns containing single values

        Dim sLine1 As String
        Dim sNameList() As String
        Dim iCountryCol As Integer
        Dim iStatusCol As Integer
        Dim iDisciplineCol As Integer
        Dim iReadersCol As Integer
        Dim iReaders As Integer
        ' Each name table has slots up to index 1000 and is not enlarged in this method, so each
        ' category can hold about a thousand distinct names.
        Dim sCountries() As String = New String(1000) {}
        Dim sStatuses() As String = New String(1000) {}
        Dim sDisciplines() As String = New String(1000) {}
        Dim iNumberCountries As Integer
        Dim iNumberStatuses As Integer
        Dim iNumberDisciplines As Integer
        Dim iCountryLessPtr() As Integer = New Integer(1000) {}
        Dim iStatusLessPtr() As Integer = New Integer(1000) {}
        Dim iDisciplineLessPtr() As Integer = New Integer(1000) {}
        Dim iCountryMorePtr() As Integer = New Integer(1000) {}
        Dim iStatusMorePtr() As Integer = New Integer(1000) {}
        Dim iDisciplineMorePtr() As Integer = New Integer(1000) {}

        Dim srInputFile As New System.IO.StreamReader(sInputFile)

        'Scan to get headers
        sLine1 = srInputFile.ReadLine

        ' The country, status and discipline indexes come back -1 when a heading is missing, and
        ' the per-line tests below then skip that category.
        Call IdentifyColumnsFromHeading(sLine1, iCountryCol, iStatusCol, iDisciplineCol, iReadersCol)

        'Scan to get lists of countries, statuses and disciplines
        'NB this can only be done if there are a relatively small number of possibilities!
        sLine1 = srInputFile.ReadLine
        ' First pass only registers names: each line is split on tabs and its three JSON cells are
        ' fed to AddNamesToList.
        Do While sLine1 IsNot Nothing
            sNameList = Split(sLine1, vbTab)
            If iCountryCol >= 0 AndAlso iCountryCol <= UBound(sNameList) Then Call AddNamesToList(sNameList(iCountryCol), sCountries, iCountryLessPtr, iCountryMorePtr, iNumberCountries)
            If iStatusCol >= 0 AndAlso iStatusCol <= UBound(sNameList) Then Call AddNamesToList(sNameList(iStatusCol), sStatuses, iStatusLessPtr, iStatusMorePtr, iNumberStatuses)
            If iDisciplineCol >= 0 AndAlso iDisciplineCol <= UBound(sNameList) Then Call AddNamesToList(sNameList(iDisciplineCol), sDisciplines, iDisciplineLessPtr, iDisciplineMorePtr, iNumberDisciplines)
            sLine1 = srInputFile.ReadLine
        Loop
        srInputFile.Close()
        System.Windows.Forms.Application.DoEvents()

        'Rescan & output
        Dim swOutputFile As New System.IO.StreamWriter(sOutputFile)
        System.Windows.Forms.Application.DoEvents()
        srInputFile = New System.IO.StreamReader(sInputFile)
        sLine1 = srInputFile.ReadLine
        ' The header is the original header followed by cleaned name headings for countries, then
        ' statuses, then disciplines, the same order in which values are written for each row.
        swOutputFile.Write(sLine1)
        Call WriteHeaders(sCountries, iNumberCountries, swOutputFile, True)
        Call WriteHeaders(sStatuses, iNumberStatuses, swOutputFile, True)
        Call WriteHeaders(sDisciplines, iNumberDisciplines, swOutputFile, True)
        swOutputFile.WriteLine()
        sLine1 = srInputFile.ReadLine

        ' Second pass: each category adds its full name count of columns whenever its cell exists
        ' in the line, so values line up under the headings; a line too short for a category gets
        ' no columns for it.
        Do While sLine1 IsNot Nothing
            swOutputFile.Write(sLine1)
            sNameList = Split(sLine1, vbTab)
            If iCountryCol >= 0 AndAlso iCountryCol <= UBound(sNameList) Then Call WriteNamedValuesToCols(sNameList(iCountryCol), sCountries, iCountryLessPtr, iCountryMorePtr, iNumberCountries, swOutputFile)
            If iStatusCol >= 0 AndAlso iStatusCol <= UBound(sNameList) Then Call WriteNamedValuesToCols(sNameList(iStatusCol), sStatuses, iStatusLessPtr, iStatusMorePtr, iNumberStatuses, swOutputFile)
            If iDisciplineCol >= 0 AndAlso iDisciplineCol <= UBound(sNameList) Then Call WriteNamedValuesToCols(sNameList(iDisciplineCol), sDisciplines, iDisciplineLessPtr, iDisciplineMorePtr, iNumberDisciplines, swOutputFile)
            swOutputFile.WriteLine()
            sLine1 = srInputFile.ReadLine
        Loop
        swOutputFile.Close()
        srInputFile.Close()
        System.Windows.Forms.Application.DoEvents()

        'Rescan & output readers time percentage
        swOutputFile = New System.IO.StreamWriter(sOutputReadersTimesPercentagesFile)
        System.Windows.Forms.Application.DoEvents()
        srInputFile = New System.IO.StreamReader(sInputFile)
        sLine1 = srInputFile.ReadLine
        swOutputFile.Write(sLine1)
        Call WriteHeaders(sCountries, iNumberCountries, swOutputFile, True)
        Call WriteHeaders(sStatuses, iNumberStatuses, swOutputFile, True)
        Call WriteHeaders(sDisciplines, iNumberDisciplines, swOutputFile, True)
        swOutputFile.WriteLine()
        sLine1 = srInputFile.ReadLine

        Do While sLine1 IsNot Nothing
            swOutputFile.Write(sLine1)
            sNameList = Split(sLine1, vbTab)
            ' Readers comes from the Readers column when that cell exists and is not blank;
            ' otherwise -1, which the writer below repeats in every column of the row.
            If iReadersCol >= 0 AndAlso iReadersCol <= UBound(sNameList) AndAlso sNameList(iReadersCol).Trim <> "" Then
                iReaders = Val(sNameList(iReadersCol))
            Else
                iReaders = -1
            End If

            If iCountryCol >= 0 AndAlso iCountryCol <= UBound(sNameList) Then Call WriteNamedValuesToColsAfterMultiplyingByReaders(iReaders, sNameList(iCountryCol), sCountries, iCountryLessPtr, iCountryMorePtr, iNumberCountries, swOutputFile)
            If iStatusCol >= 0 AndAlso iStatusCol <= UBound(sNameList) Then Call WriteNamedValuesToColsAfterMultiplyingByReaders(iReaders, sNameList(iStatusCol), sStatuses, iStatusLessPtr, iStatusMorePtr, iNumberStatuses, swOutputFile)
            If iDisciplineCol >= 0 AndAlso iDisciplineCol <= UBound(sNameList) Then Call WriteNamedValuesToColsAfterMultiplyingByReaders(iReaders, sNameList(iDisciplineCol), sDisciplines, iDisciplineLessPtr, iDisciplineMorePtr, iNumberDisciplines, swOutputFile)
            swOutputFile.WriteLine()
            sLine1 = srInputFile.ReadLine
        Loop
        srInputFile.Close()
        swOutputFile.Close()
    End Sub
    ''' <summary>
    ''' Writes one column per known name holding the name's value scaled by readers: readers / 100 ×
    ''' value, formatted with no decimals, so 40 readers and a value of 25 give 10. If no name has a
    ''' positive value every column is -1, and if iReaders is 0 or less every column repeats
    ''' iReaders, so -1 marks a missing reader count.
    ''' </summary>
    Private Sub WriteNamedValuesToColsAfterMultiplyingByReaders(ByVal iReaders As Integer, ByRef sNameList As String, ByRef sList() As String, ByRef iListLessPtr() As Integer, ByRef iListMorePtr() As Integer, ByRef iCount As Integer, ByRef swOut As System.IO.StreamWriter)
        Dim i As Integer
        Dim iPos As Integer
        Dim sIndividualValues() As String
        Dim iValueCount() As Integer
        Dim iTotal As Integer

        ' No names were collected for this category, so no columns are written, matching the
        ' headings.
        If iCount < 1 Then Exit Sub
        If iReaders > 0 Then
            Call ConvertBracketListToTabSeparated(sNameList)

            ' Indexes 1 to iCount match the name positions; names absent from this row keep 0 and
            ' are written as 0.
            ReDim iValueCount(iCount)
            sIndividualValues = sNameList.Split(vbTab)
            ' After conversion the list alternates name and value, so even indexes are names with
            ' the value at the next index; a trailing name without a value is skipped.
            For i = 0 To UBound(sIndividualValues) Step 2
                If i + 1 <= UBound(sIndividualValues) AndAlso sIndividualValues(i) <> "" Then
                    iPos = i_GetTriePositionForString(sIndividualValues(i), sList, iListLessPtr, iListMorePtr, iCount, False)
                    ' Values land in an Integer array, so a decimal such as 12.6 becomes 13 before
                    ' scaling.
                    iValueCount(iPos) = Val(sIndividualValues(i + 1))
                    iTotal = iTotal + iValueCount(iPos)
                End If
            Next
            If iTotal > 0 Then
                For i = 1 To iCount
                    If iValueCount(i) = 0 Then
                        swOut.Write(vbTab & "0")
                    Else
                        swOut.Write(vbTab & Format(iReaders / 100 * iValueCount(i), "#"))
                    End If
                Next
            Else
                For i = 1 To iCount
                    swOut.Write(vbTab & "-1")
                Next
            End If
        Else
            For i = 1 To iCount
                swOut.Write(vbTab & iReaders)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Same decoding as the readers variant, but writes the raw values, one column per known name,
    ''' with 0 for names missing from this row.
    ''' </summary>
    Private Sub WriteNamedValuesToCols(ByRef sNameList As String, ByRef sList() As String, ByRef iListLessPtr() As Integer, ByRef iListMorePtr() As Integer, ByRef iCount As Integer, ByRef swOut As System.IO.StreamWriter)
        Dim i As Integer
        Dim iPos As Integer
        Dim sIndividualValues() As String
        Dim iValueCount() As Integer

        If iCount < 1 Then Exit Sub
        Call ConvertBracketListToTabSeparated(sNameList)

        ReDim iValueCount(iCount)
        sIndividualValues = sNameList.Split(vbTab)
        For i = 0 To UBound(sIndividualValues) Step 2
            If i + 1 <= UBound(sIndividualValues) AndAlso sIndividualValues(i) <> "" Then
                iPos = i_GetTriePositionForString(sIndividualValues(i), sList, iListLessPtr, iListMorePtr, iCount, False)
                iValueCount(iPos) = Val(sIndividualValues(i + 1))
            End If
        Next
        For i = 1 To iCount
            swOut.Write(vbTab & iValueCount(i))
        Next
    End Sub
    ''' <summary>
    ''' Writes one tab-prefixed heading per name at positions 1 to iListCount. With cleaning on,
    ''' spaces, brackets and dots are removed first and a few long status names are then shortened,
    ''' so those replacement patterns are written in the form the text has after the removals.
    ''' </summary>
    Private Sub WriteHeaders(ByRef sList() As String, ByVal iListCount As Integer, ByRef swOut As System.IO.StreamWriter, ByVal bClearOutDotsBracketsSpaces As Boolean)
        Dim i As Integer
        If bClearOutDotsBracketsSpaces Then
            For i = 1 To iListCount
                swOut.Write(vbTab & sList(i).Replace(" ", "").Replace("(", "").Replace(")", "").Replace(".", "").Replace("ResearcherataNon-AcademicInsitution", "ResearcherNonAcademic").Replace("ResearcheratanAcademicInsitution", "ResearcherAcademic").Replace("StudentPostgraduate", "Postgrad"))
            Next
        Else
            For i = 1 To iListCount
                swOut.Write(vbTab & sList(i))
            Next
        End If

    End Sub

    ''' <summary>
    ''' Decodes one JSON list cell and registers each name; i_GetTriePositionForString is called
    ''' here only for its effect on the list and the count, and its return value is ignored.
    ''' </summary>
    Private Sub AddNamesToList(ByRef sNameList As String, ByRef sList() As String, ByRef iListLessPtr() As Integer, ByRef iListMorePtr() As Integer, ByRef iCount As Integer)
        Call ConvertBracketListToTabSeparated(sNameList)
        Dim sIndividualValues() As String
        Dim i As Integer
        sIndividualValues = sNameList.Split(vbTab)
        For i = 0 To UBound(sIndividualValues) Step 2
            If i + 1 <= UBound(sIndividualValues) AndAlso sIndividualValues(i) <> "" Then i_GetTriePositionForString(sIndividualValues(i), sList, iListLessPtr, iListMorePtr, iCount, False)
        Next
    End Sub
    ''' <summary>
    ''' Turns a compact JSON array body of {"id":..,"name":"..","value":..} objects into name TAB
    ''' value TAB name TAB value text; callers pass the text between the brackets, as cut by
    ''' s_TagValueAfterColonBeforeComma. Example:
    ''' {"id":29,"name":"X","value":9264},{"id":38,"name":"Y","value":12} first loses its id
    ''' members, and the replacements then leave X, 9264, Y and 12 separated by tabs once the final
    ''' } is dropped.
    ''' </summary>
    Private Sub ConvertBracketListToTabSeparated(ByRef sNameList As String)
        'In:   [{"id": 29, "name": "United States", "value": 9264}, {"id" :38, "name": "United Kingdom"
        'Out:  United States 9264 United Kingdom 
        Dim iPos As Integer
        Dim iPos2 As Integer

        If sNameList = "" Then Exit Sub

        'remove starting id details
        iPos = sNameList.IndexOf("{""id"":")
        ' Each pass removes one id member by keeping the "{" and continuing from just past the
        ' comma before "name"; the search restarts from the beginning because the string has
        ' changed. If an object has no ,"name" after its id, the whole list becomes empty.
        Do While iPos >= 0
            iPos2 = sNameList.IndexOf(",""name""", iPos + 5)
            If iPos2 > 0 Then
                sNameList = sNameList.Substring(0, iPos + 1) & sNameList.Substring(iPos2 + 1)
            Else
                sNameList = ""
                Exit Sub
            End If
            iPos = sNameList.IndexOf("{""id"":")
        Loop
        ' These patterns assume compact JSON with no spaces; spaced JSON does not match and passes
        ' through unchanged.
        sNameList = sNameList.Replace("},{""name"":""", vbTab)
        sNameList = sNameList.Replace(""",""value"":", vbTab)
        sNameList = sNameList.Replace("{""name"":""", "")
        ' Drops the final character, the closing } of the last object.
        sNameList = sNameList.Substring(0, sNameList.Length - 1)
    End Sub
    ''' <summary>
    ''' Finds columns by exact, case-sensitive heading text; when a heading appears more than once
    ''' the last one wins. The country, status and discipline indexes are reset to -1 first, while
    ''' iReadersCol keeps its incoming value when no Readers heading exists.
    ''' </summary>
    Private Sub IdentifyColumnsFromHeading(ByRef sLine As String, ByRef iStatusCol As Integer, ByRef iCountryCol As Integer, ByRef iDisciplineCol As Integer, ByRef iReadersCol As Integer)
        Dim sArray() As String
        Dim i As Integer
        iCountryCol = -1
        iStatusCol = -1
        iDisciplineCol = -1
        sArray = Split(sLine, vbTab)
        For i = 0 To UBound(sArray)
            If sArray(i) = "Country" Then iCountryCol = i
            If sArray(i) = "Status" Then iStatusCol = i
            If sArray(i) = "Discipline" Then iDisciplineCol = i
            If sArray(i) = "Readers" Then iReadersCol = i
        Next
    End Sub
    ''' <summary>
    ''' Fetches the details record for each ID listed one per line in sInputFile and writes the ID
    ''' followed by the info columns from s_GetMendeleyInfoForPaper. The one ID type applies to
    ''' every line; blank lines are counted for progress but skipped.
    ''' </summary>
    Public Sub GetPaperInfo(ByVal sInputFile As String, ByVal sOutputFile As String, ByRef frmForm As Search, Optional ByVal iIDType As Integer = 0)
        ' Get Mendeley info for manually added article IDs.
        '
        'Possible ID types are:
        '0=Mendeley ID
        '1=DOI
        '2=PMID

        Dim iTotalLines As Integer = i_CountLinesInFile(sInputFile, False)
        Dim k As Integer = 0
        Dim sID As String
        Dim sInfo As String

        System.Windows.Forms.Application.DoEvents()
        sgSearchForm = frmForm
        Dim srInputFile As New System.IO.StreamReader(sInputFile)
        Dim swMatchFile As New System.IO.StreamWriter(sOutputFile)
        ' The header and each row come from s_GetInfoHeader and s_GetMendeleyInfoForPaper, which
        ' keep the same column order.
        swMatchFile.WriteLine("ID" & s_GetInfoHeader())
        sID = srInputFile.ReadLine
        Do While sID IsNot Nothing
            k = k + 1
            sID = sID.Trim
            If sID = "" Then 'Do nothing
            Else
                sgSearchForm.Text = k & " / " & iTotalLines
                System.Windows.Forms.Application.DoEvents()
                sInfo = s_GetMendeleyInfoForPaper(sID, iIDType)
                swMatchFile.WriteLine(sID & sInfo)
            End If
            sID = srInputFile.ReadLine
        Loop
        srInputFile.Close()
        swMatchFile.Close()
    End Sub
    ''' <summary>
    ''' Builds and encodes one query from a tab-separated line, fetches all its result pages, then
    ''' writes one row per result. Details are requested only for results 1 to
    ''' iMaxPagesToGetInformationAbout; later rows get no info columns and are shorter than the
    ''' header.
    ''' </summary>
    Private Sub GetAndSavePublicationsForSearch(ByRef sTabSeparatedLine As String, ByVal iQueryCol As Integer, ByVal iTitleCol As Integer, ByVal iAuthorCol As Integer, ByVal iYearCol As Integer, ByVal iMinTitleWordsToRunQuery As Integer, ByVal iMaxPagesToGetInformationAbout As Integer, ByVal bGetPaperInfo As Boolean, ByVal bTitleInQuotes As Boolean, ByVal bUseAuthorLastNameOnly As Boolean, ByVal iMaxAuthors As Integer, ByRef swOut As System.IO.StreamWriter, ByRef sQuery As String)
        'Column numbers from zero!
        Dim sInfo As String
        Dim i As Integer
        ' The query is URL-encoded because it goes straight into the search URL path; the encoded
        ' form is also what both output files record.
        sQuery = zPARSEURL.s_URLEncode(s_MakeQueryFromLine(sTabSeparatedLine, iQueryCol, iTitleCol, iAuthorCol, iYearCol, iMinTitleWordsToRunQuery, bTitleInQuotes, bUseAuthorLastNameOnly, iMaxAuthors))
        sgSearchForm.Text &= " " & sQuery
        System.Windows.Forms.Application.DoEvents()
        ' s_MakeQueryFromLine returns empty text when a title has too few words; no request is
        ' then made and no found-publications row is written.
        If sQuery = "" Then
            'Do nothing
        Else
            Call GetAllSearchMatches(sQuery, iMaxPagesToGetInformationAbout)
            ' Results are read from index 1 to igSearchResultsCount, which ParseSearchResults has
            ' just set for this query.
            For i = 1 To igSearchResultsCount
                If bGetPaperInfo AndAlso i <= iMaxPagesToGetInformationAbout Then
                    sInfo = s_GetMendeleyInfoForPaper(sgID(i), 0)
                Else
                    sInfo = ""
                End If
                ' Columns follow PrintPublicationHeaderForSearch: query, ID, title, outlet, year,
                ' URL, DOI, authors, then any info columns.
                swOut.WriteLine(sQuery & vbTab & sgID(i) & vbTab & sgTitle(i) & vbTab & sgPublicationOutlet(i) & vbTab & sgYear(i) & vbTab & sgMendeleyURL(i) & vbTab & sgDOI(i) & vbTab & sgAuthors(i) & sInfo)
            Next
        End If
    End Sub

    ''' <summary>
    ''' When bGetPaperInfo is False, sInfoHead stays Nothing, which concatenates as empty text, so
    ''' the header has only the eight search columns.
    ''' </summary>
    Private Sub PrintPublicationHeaderForSearch(ByVal bGetPaperInfo As Boolean, ByRef swOut As System.IO.StreamWriter)
        Dim sInfoHead As String
        If bGetPaperInfo Then
            sInfoHead = s_GetInfoHeader()
        End If
        swOut.WriteLine("Search" & vbTab & "Mendeley_ID" & vbTab & "Title" & vbTab & "PublicationOutlet" & vbTab & "Year" & vbTab & "MendeleyURL" & vbTab & "DOI" & vbTab & "Authors" & sInfoHead)
    End Sub
    ''' <summary>
    ''' Opens the two files and delegates to the private overload, which VB picks because the first
    ''' argument here is a StreamReader.
    ''' </summary>
    Public Sub ConvertWoSToMendeleyQueries(ByRef sInputWosFile As String, ByVal iAuthorsCol As Integer, ByVal iYearCol As Integer, ByVal iTitleCol As Integer, ByRef sOutputMendeleyQueryFile As String)
        ' Reads in a Web of Science submit file and writes out a file of queries.
        Dim srInputWosFile As New System.IO.StreamReader(sInputWosFile)
        Dim swOutputMendeleyQueryFile As New System.IO.StreamWriter(sOutputMendeleyQueryFile)

        Call ConvertWoSToMendeleyQueries(srInputWosFile, iAuthorsCol, iYearCol, iTitleCol, swOutputMendeleyQueryFile)

        srInputWosFile.Close()
        swOutputMendeleyQueryFile.Close()
    End Sub
    ''' <summary>
    ''' Writes the queries from every .txt file directly in sInputFolder into one output file, in
    ''' the order GetFiles returns them; the private overload skips each file's first line as a
    ''' header.
    ''' </summary>
    Public Sub ConvertWoSToMendeleyQueriesAllFiles(ByRef sInputFolder As String, ByVal iAuthorsCol As Integer, ByVal iYearCol As Integer, ByVal iTitleCol As Integer, ByRef sOutputMendeleyQueryFile As String)
        ' Reads in a folder of Web of Science submit files and writes out a file of queries.
        Dim i As Integer
        Dim sInputWosFile As String
        Dim sInputWoSFiles() As String = System.IO.Directory.GetFiles(sInputFolder, "*.txt")
        Dim srInputWosFile As System.IO.StreamReader
        Dim swOutputMendeleyQueryFile As System.IO.StreamWriter = New System.IO.StreamWriter(sOutputMendeleyQueryFile)

        'Loop through files
        For i = 0 To UBound(sInputWoSFiles)
            sInputWosFile = sInputWoSFiles(i)

            'Open file
            srInputWosFile = New System.IO.StreamReader(sInputWosFile)

            'Extract queries
            Call ConvertWoSToMendeleyQueries(srInputWosFile, iAuthorsCol, iYearCol, iTitleCol, swOutputMendeleyQueryFile)

            'Close file
            srInputWosFile.Close()
            System.Windows.Forms.Application.DoEvents()
        Next

        swOutputMendeleyQueryFile.Close()
    End Sub
    ''' <summary>
    ''' Turns each data row of a tab-separated export into TAB title TAB authors TAB year. The empty
    ''' first column leaves a blank query column, so the output suits SearchForPublications with
    ''' query column 1, title 2, author 3 and year 4. Column arguments are 1-based, and rows with
    ''' too few fields are skipped.
    ''' </summary>
    Private Sub ConvertWoSToMendeleyQueries(ByRef srInputWosFile As System.IO.StreamReader, ByVal iAuthorsCol As Integer, ByVal iYearCol As Integer, ByVal iTitleCol As Integer, ByRef swOutputMendeleyQueryFile As System.IO.StreamWriter)
        ' Reads in a Web of Science submit file and writes out a file of queries.
        Dim sDataLine As String
        Dim sData() As String
        Dim iColMax As Integer

        iAuthorsCol = iAuthorsCol - 1
        iYearCol = iYearCol - 1
        iTitleCol = iTitleCol - 1
        iColMax = Math.Max(iAuthorsCol, iYearCol)
        iColMax = Math.Max(iColMax, iTitleCol)

        ' The first line is the export's header and is read past without being written.
        sDataLine = srInputWosFile.ReadLine
        If sDataLine IsNot Nothing Then
            sDataLine = srInputWosFile.ReadLine
        End If
        Do While sDataLine IsNot Nothing
            If sDataLine = "" Then
                'Do nothing
            Else
                sData = sDataLine.Split(vbTab)
                If UBound(sData) >= iColMax Then
                    swOutputMendeleyQueryFile.Write(vbTab)
                    If sData(iTitleCol) <> "" Then swOutputMendeleyQueryFile.Write(sData(iTitleCol))
                    swOutputMendeleyQueryFile.Write(vbTab)
                    If sData(iAuthorsCol) <> "" Then swOutputMendeleyQueryFile.Write(sData(iAuthorsCol))
                    swOutputMendeleyQueryFile.Write(vbTab)
                    If sData(iYearCol) <> "" Then
                        swOutputMendeleyQueryFile.WriteLine(sData(iYearCol))
                    Else
                        swOutputMendeleyQueryFile.WriteLine()
                    End If
                End If
            End If
            If sDataLine IsNot Nothing Then
                sDataLine = srInputWosFile.ReadLine
            End If
        Loop
    End Sub
    ''' <summary>
    ''' Builds a search string from one input line. A line without tabs is returned unchanged as a
    ''' ready-made query; otherwise the query column, title, authors and year are combined, each
    ''' only when its column exists and is non-empty, with 1-based column numbers and 0 or less
    ''' disabling a part. Example: title "A B C" in quotes, authors "Lastname, F|Other, G" with last
    ''' names only and iMaxAuthors 1, year "2010-2012" and an empty query cell give title:"A B C"
    ''' AND author:Lastname AND year:2010.
    ''' </summary>
    Private Function s_MakeQueryFromLine(ByRef sLine As String, ByVal iQueryCol As Integer, ByVal iTitleCol As Integer, ByVal iAuthorCol As Integer, ByVal iYearCol As Integer, ByVal iMinTitleWordsToRunQuery As Integer, ByVal bPutTitleInQuotes As Boolean, ByVal bUseAuthorLastNameOnly As Boolean, ByVal iMaxAuthors As Integer) As String
        Dim iCommaPos As Integer
        Dim sData() As String
        Dim sQuery As String
        Dim sAuthors() As String
        Dim i As Integer
        Dim iMaxLastAuthor As Integer

        iQueryCol = iQueryCol - 1
        iTitleCol = iTitleCol - 1
        iAuthorCol = iAuthorCol - 1
        iYearCol = iYearCol - 1

        If sLine.IndexOf(vbTab) = -1 Then
            Return sLine
        Else
            sData = sLine.Split(vbTab)
            If iQueryCol >= 0 AndAlso iQueryCol <= UBound(sData) Then
                sQuery = sData(iQueryCol)
            End If
            If iTitleCol >= 0 AndAlso UBound(sData) >= iTitleCol AndAlso sData(iTitleCol) <> "" Then 'use Title
                'Remove strange characters
                Call RemoveStrangeCharacters(sData(iTitleCol))
                If sData(iTitleCol).IndexOf(";") >= 0 Then sData(iTitleCol) = sData(iTitleCol).Replace(";", "")
                If sData(iTitleCol).IndexOf(",") >= 0 Then sData(iTitleCol) = sData(iTitleCol).Replace(",", "")
                If sData(iTitleCol).IndexOf("-") >= 0 Then sData(iTitleCol) = sData(iTitleCol).Replace("-", " ")
                Do While sData(iTitleCol).IndexOf("  ") >= 0
                    sData(iTitleCol) = sData(iTitleCol).Replace("  ", " ")
                Loop
                sData(iTitleCol) = sData(iTitleCol).Trim
                ' A trimmed, single-spaced title of n words has n - 1 spaces, so this rejects
                ' titles shorter than iMinTitleWordsToRunQuery. Example: "Deep ranking for search"
                ' has 3 spaces; with a minimum of 5, 3 < 4 and the line gets no query.
                If i_CountMatchingCharsInString(sData(iTitleCol), " ") < iMinTitleWordsToRunQuery - 1 Then Return ""
                ' A non-empty query cell is followed by the title after a single space with no
                ' AND; otherwise the query starts with the title.
                If sQuery <> "" Then
                    If bPutTitleInQuotes Then
                        sQuery = sQuery & " title:""" & sData(iTitleCol) & """"
                    Else
                        sQuery = sQuery & " title:" & sData(iTitleCol)
                    End If
                Else
                    sQuery = sQuery & " AND "
                    If bPutTitleInQuotes Then
                        sQuery = "title:""" & sData(iTitleCol) & """"
                    Else
                        sQuery = "title:" & sData(iTitleCol)
                    End If
                End If
            End If
            ' Authors are used only when iMaxAuthors is positive; the cell is split on "|" when it
            ' contains one, otherwise on ";", and the names used are joined by "+" after a single
            ' author: prefix.
            If iAuthorCol >= 0 AndAlso UBound(sData) >= iAuthorCol AndAlso sData(iAuthorCol) <> "" AndAlso iMaxAuthors > 0 Then 'use author
                Call RemoveStrangeCharacters(sData(iAuthorCol))
                If sData(iAuthorCol).IndexOf("|") >= 0 Then
                    sAuthors = sData(iAuthorCol).Split("|")
                Else
                    sAuthors = sData(iAuthorCol).Split(";")
                End If
                iMaxLastAuthor = UBound(sAuthors)
                ' UBound is the last index, so with 5 authors and iMaxAuthors 3 the loop covers
                ' indexes 0 to 2.
                If iMaxLastAuthor > iMaxAuthors - 1 Then iMaxLastAuthor = iMaxAuthors - 1
                If sQuery <> "" Then
                    sQuery = sQuery & " AND author:"
                Else
                    sQuery = "author:"
                End If
                For i = 0 To iMaxLastAuthor
                    ' Last name only: the text before the first comma ("Lastname, F" gives
                    ' Lastname), or with no comma the text after the last space ("F Lastname"
                    ' gives Lastname); a single word is kept as it is.
                    If bUseAuthorLastNameOnly Then
                        iCommaPos = sAuthors(i).IndexOf(",")
                        If iCommaPos > 0 Then
                            sAuthors(i) = sAuthors(i).Substring(0, iCommaPos)
                        Else
                            iCommaPos = sAuthors(i).LastIndexOf(" ")
                            If iCommaPos > 0 Then sAuthors(i) = sAuthors(i).Substring(iCommaPos + 1)
                        End If
                    End If
                    If i = 0 Then
                        sQuery = sQuery & sAuthors(i)
                    Else
                        sQuery = sQuery & "+" & sAuthors(i)
                    End If
                Next
            End If
            If iYearCol >= 0 AndAlso UBound(sData) >= iYearCol AndAlso sData(iYearCol) <> "" Then  'use year
                ' Only the part before the first hyphen is kept, so a range such as 2010-2012
                ' searches year:2010.
                iCommaPos = sData(iYearCol).IndexOf("-")
                If iCommaPos > 0 Then sData(iYearCol) = sData(iYearCol).Substring(0, iCommaPos)
                If sQuery <> "" Then
                    sQuery = sQuery & " AND year:" & sData(iYearCol)
                Else
                    sQuery = "year:" & sData(iYearCol)
                End If
            End If
            Return sQuery
        End If
    End Function

    ''' <summary>
    ''' Requests the details record for one paper and cuts eight fields out of the reply by key
    ''' name, returning them tab-prefixed in s_GetInfoHeader order; the first occurrence of each key
    ''' is used. When the download fails, sgDownloadedPage is empty, so every field is blank and
    ''' Readers is 0.
    ''' </summary>
    Private Function s_GetMendeleyInfoForPaper(ByRef sID As String, ByVal iIDType As Integer) As String
        'Possible ID types are:
        '0=Mendeley ID
        '1=DOI
        '2=PMID

        Dim iPos As Integer
        Dim iReaders As Integer
        Dim sDiscipline As String
        Dim sCountry As String
        Dim sStatus As String
        Dim sNihmsID As String
        Dim sPMID As String
        Dim sPMCID As String
        Dim sDOI As String
        Dim sGetDocInfoURL As String
        Select Case iIDType
            Case 0
                sGetDocInfoURL = sgRootGetDocInfoURL & sID & "/"
            Case 1
                ' For DOIs the resolver prefix is removed and each "/" becomes "%252F", which is
                ' the percent-encoding of the text %2F, itself an encoded slash; PMIDs get the
                ' same slash treatment.
                sGetDocInfoURL = sgRootGetDocInfoURL & sID.Replace("http://dx.doi.org/", "").Replace("/", "%252F") & "/?type=doi"
            Case 2
                sGetDocInfoURL = sgRootGetDocInfoURL & sID.Replace("/", "%252F") & "/?type=pmid"
        End Select
        ' iIDType is passed on so that DownloadMendeleyPage returns at once on a failed DOI or
        ' PMID lookup instead of retrying.
        Call DownloadMendeleyPage(sGetDocInfoURL, iIDType)
        System.Threading.Thread.Sleep(igMillisecsDelay)
        System.Windows.Forms.Application.DoEvents()

        iPos = sgDownloadedPage.IndexOf("""readers"":")
        ' Readers is rounded to a whole number; if the key is missing, iReaders stays 0.
        If iPos >= 0 Then iReaders = Math.Round(Val(s_TagValueAfterColonBeforeComma(sgDownloadedPage, iPos)))
        iPos = sgDownloadedPage.IndexOf("""discipline"":")
        If iPos >= 0 Then sDiscipline = s_TagValueAfterColonBeforeComma(sgDownloadedPage, iPos)
        iPos = sgDownloadedPage.IndexOf("""country"":")
        If iPos >= 0 Then sCountry = s_TagValueAfterColonBeforeComma(sgDownloadedPage, iPos)
        iPos = sgDownloadedPage.IndexOf("""status"":")
        If iPos >= 0 Then sStatus = s_TagValueAfterColonBeforeComma(sgDownloadedPage, iPos)

        iPos = sgDownloadedPage.IndexOf("""nihms_id"":")
        If iPos >= 0 Then sNihmsID = s_TagValueAfterColonBeforeComma(sgDownloadedPage, iPos)
        iPos = sgDownloadedPage.IndexOf("""pmid"":")
        If iPos >= 0 Then sPMID = s_TagValueAfterColonBeforeComma(sgDownloadedPage, iPos)
        iPos = sgDownloadedPage.IndexOf("""pmc_id"":")
        If iPos >= 0 Then sPMCID = s_TagValueAfterColonBeforeComma(sgDownloadedPage, iPos)
        iPos = sgDownloadedPage.IndexOf("""doi"":")
        If iPos >= 0 Then
            sDOI = s_TagValueAfterColonBeforeComma(sgDownloadedPage, iPos)
        End If
        ' The order must stay as in s_GetInfoHeader: ConvertStatusCountryDisciplineInfoToColumns
        ' finds its columns by these headings, and MendeleyConvertInfoToColumns takes Readers as
        ' the twelfth column of found-publication rows.
        Return vbTab & sStatus & vbTab & sCountry & vbTab & sDiscipline & vbTab & iReaders.ToString & vbTab & sNihmsID & vbTab & sPMID & vbTab & sPMCID & vbTab & sDOI
    End Function
    Private Function s_GetInfoHeader() As String
        Return vbTab & "Status" & vbTab & "Country" & vbTab & "Discipline" & vbTab & "Readers" & vbTab & "nihms_id" & vbTab & "pmid" & vbTab & "pmc_id" & vbTab & "doi"
    End Function
    ''' <summary>
    ''' Requests pages of 500 results for one query from page 0, appending each page's results to
    ''' the arrays. It stops when bgGetAllSearchMatches is False, total_pages is reached, a page
    ''' adds nothing, the arrays are nearly full, or the count before the page had reached
    ''' iMaxPagesToGetInformationAbout. Example: total_pages 3 gives pages 0, 1 and 2; a maximum of
    ''' 100 with full pages gives pages 0 and 1, since the check uses the count from before each
    ''' page.
    ''' </summary>
    Private Sub GetAllSearchMatches(ByRef sQuery As String, ByVal iMaxPagesToGetInformationAbout As Integer)
        Dim iCurrentPage As Integer
        Dim iItemsPerPage As Integer
        Dim iLastCount As Integer
        Dim bDone As Boolean
        iCurrentPage = 0
        iItemsPerPage = 500
        InitialiseSearchResultsArrays()
        ' The count restarts at 0 for each query, so ParseSearchResults writes from index 1 again.
        igSearchResultsCount = 0
        Do
            iLastCount = igSearchResultsCount
            ' Page numbers start at 0 and iItemsPerPage is the page size sent with each request.
            Call DownloadMendeleyPage(sgRootSearchURL & sQuery & "/" & "?items=" & iItemsPerPage.ToString & "&page=" & iCurrentPage.ToString, 0)
            System.Threading.Thread.Sleep(igMillisecsDelay)
            Call ParseSearchResults(sgDownloadedPage)
            iCurrentPage = iCurrentPage + 1
            ' igSearchResultsCount = iLastCount ends the loop when a page yields no uuid, as with
            ' an empty page or a failed download.
            bDone = (iLastCount >= iMaxPagesToGetInformationAbout OrElse Not bgGetAllSearchMatches OrElse iCurrentPage >= igTotalPages OrElse igSearchResultsCount >= igMaxSearchResults - iItemsPerPage OrElse igSearchResultsCount = iLastCount)
        Loop Until bDone
    End Sub
    ''' <summary>
    ''' Downloads one URL into sgDownloadedPage with the bearer token, honouring the hourly limit
    ''' reported in the X-RateLimit-Remaining header. A reply with requests left returns at once; a
    ''' reply showing none left waits and requests the same URL again. Errors are retried after
    ''' pauses, except that any error on a DOI or PMID lookup returns at once with an empty page.
    ''' </summary>
    Private Sub DownloadMendeleyPage(ByRef sURL As String, ByVal iIDType As Integer)
        Oauth2AuthoriseOrReauthoriseIfNecessary()

        ' Static, so the choice to hide the repeated-failure dialog lasts for the rest of the run;
        ' the value 2 means hidden.
        Static iShowRepeatedFailureDialog As Integer = 7
        Dim wcWebClient As System.Net.WebClient
        Dim iRetries As Integer = 0
        Dim bReported As Boolean = False

        wcWebClient = New System.Net.WebClient()

        ' On the first call the field still equals DateTime.MinValue, which this time-only literal
        ' denotes, so the hour window starts now.
        If dgEndOfRequestHour = #12:00:00 AM# Then dgEndOfRequestHour = Now().AddHours(1)
        ' Cleared so that a failed download leaves no earlier page for the caller to parse.
        sgDownloadedPage = "" 'flush page
        Do
            Try
                System.Threading.Thread.Sleep(10)
                System.Windows.Forms.Application.DoEvents()
                ' The header is set on every attempt because a reauthorisation during a rate-limit
                ' wait may have replaced access_token.
                wcWebClient.Headers("Authorization") = "Bearer " & access_token

                Dim osReply As System.IO.Stream = wcWebClient.OpenRead(sURL)

                ' The remaining-request count is read right after OpenRead, once the response
                ' headers are available.
                Dim sHTTPReply As String = wcWebClient.ResponseHeaders("X-RateLimit-Remaining")

                Dim stmReader As New IO.StreamReader(osReply)
                sgDownloadedPage = stmReader.ReadToEnd
                osReply.Close()
                ' Fewer than one request left makes the loop repeat the request after a wait. The
                ' first wait lasts until the window end plus one minute, so window end 14:30 at
                ' 14:10 gives 1,260,000 ms; later waits are one minute. Each wait starts a new
                ' one-hour window and checks the token again, as it may have expired meanwhile.
                If sHTTPReply <> "n/a" AndAlso Val(sHTTPReply) < 1 Then
                    If Not bReported Then
                        Dim iMillisecsPauseUntilEndOfWait As Integer = dgEndOfRequestHour.Subtract(Now).TotalMilliseconds + 60000
                        sgSearchForm.Text = sgSearchForm.Text & " Pausing - too many queries per hour. Restart at " & Format(dgEndOfRequestHour, "General date")
                        System.Windows.Forms.Application.DoEvents()
                        System.Threading.Thread.Sleep(iMillisecsPauseUntilEndOfWait)
                        dgEndOfRequestHour = Now.AddHours(1)
                        System.Windows.Forms.Application.DoEvents()
                        bReported = True
                        Oauth2AuthoriseOrReauthoriseIfNecessary()
                    Else
                        System.Threading.Thread.Sleep(60000)
                        dgEndOfRequestHour = Now.AddHours(1)
                        System.Windows.Forms.Application.DoEvents()
                        Oauth2AuthoriseOrReauthoriseIfNecessary()
                    End If
                Else
                    ' The status bar shows the remaining request count, then the sub returns with
                    ' sgDownloadedPage filled.
                    sgSearchForm.sbrStatusBar.Text = sHTTPReply & " queries left until " & Format(dgEndOfRequestHour, "General date")
                    System.Windows.Forms.Application.DoEvents()
                    Exit Sub
                End If
            Catch ex As Exception
                If bgVerbose Then MsgBox("Error downloading Mendeley results pages:" & vbCrLf & sURL & vbCrLf & ex.Message, MsgBoxStyle.OkOnly, "DownloadMendeleyPage")
                ' A 401 reply shows the URL and the Authorization header that was sent; the loop
                ' then carries on under the rules below.
                If ex.Message.IndexOf("401") >= 0 Then
                    MsgBox(sURL & vbCrLf & wcWebClient.Headers("Authorization") & vbCrLf & ex.Message, , "URL and bearer token in unauthorised request")
                End If
                ' A nonzero ID type means a lookup by DOI or PMID, where any error is taken as no
                ' match: a one-second pause, then return with an empty page and no retry.
                If iIDType <> 0 Then
                    sgSearchForm.sbrStatusBar.Text = "No matches"
                    System.Windows.Forms.Application.DoEvents()
                    System.Threading.Thread.Sleep(1000)
                    Exit Sub
                End If

                ' A 429 reply sleeps for one hour and retries without adding to iRetries, so the
                ' loop keeps waiting for as long as 429 replies recur.
                If ex.Message.IndexOf("(429)") > 0 Then 'too many queries error- pause for an hour and try again
                    sgSearchForm.Text = "429: Too many requests - restart at " & Format(Now().AddHours(1), "General date") & sgSearchForm.Text
                    System.Windows.Forms.Application.DoEvents()
                    System.Threading.Thread.Sleep(3600000)
                    System.Windows.Forms.Application.DoEvents()
                Else
                    ' For other errors the first two pause 30 seconds and the third asks whether
                    ' to give up, unless the dialog was hidden by Cancel earlier. iRetries then
                    ' reaches 3 and the loop ends, so at most three such attempts are made per
                    ' call.
                    If iRetries < 2 Then
                        System.Threading.Thread.Sleep(30000)
                        System.Windows.Forms.Application.DoEvents()
                    Else
                        If iShowRepeatedFailureDialog <> 2 Then
                            ' Yes runs End and closes the application; Cancel hides this dialog
                            ' for later calls; No lets the retry count finish.
                            Select Case MsgBox("Despite 2 x 30 sec pauses, failed to get results from URL" & vbCrLf & sURL & vbCrLf & ex.Message & vbCrLf & "Give up? Click cancel to avoid seeing this message again.", MsgBoxStyle.YesNoCancel)
                                Case MsgBoxResult.Yes : End
                                Case MsgBoxResult.Cancel : iShowRepeatedFailureDialog = 2
                            End Select
                        End If
                    End If
                    iRetries = iRetries + 1
                End If

            End Try
        Loop Until iRetries > 2
        ' Reached only when the retries run out; a successful download leaves through Exit Sub
        ' above.
        Debug.Print(sURL)
    End Sub

    ''' <summary>
    ''' Reads total_results and total_pages, then walks the reply from each "uuid" key, expecting
    ''' title, publication_outlet, year, mendeley_url, doi and authors to follow in that order. Each
    ''' result goes to index igSearchResultsCount + 1. If one of those keys is missing after a uuid,
    ''' parsing of the page stops there, with the count already including that partly filled result.
    ''' </summary>
    Private Sub ParseSearchResults(ByRef sResults As String)
        Dim iPos As Integer = sResults.IndexOf("""total_results"":")
        If iPos >= 0 Then igHitCount = Math.Round(Val(s_TagValueAfterColonBeforeComma(sResults, iPos)))
        iPos = sResults.IndexOf("""total_pages"":")
        If iPos >= 0 Then igTotalPages = Math.Round(Val(s_TagValueAfterColonBeforeComma(sResults, iPos)))
        iPos = 0
        Do Until iPos < 0
            ' The search starts at 0 and then from the authors key of the previous result, which
            ' moves on to the next record.
            iPos = sResults.IndexOf("""uuid"":", iPos)
            If iPos < 0 Then
                Exit Sub
            Else
                igSearchResultsCount = igSearchResultsCount + 1
                sgID(igSearchResultsCount) = s_TagValueAfterColonBeforeComma(sResults, iPos)
                iPos = sResults.IndexOf("""title"":", iPos)
                If iPos >= 0 Then sgTitle(igSearchResultsCount) = s_TagValueAfterColonBeforeComma(sResults, iPos) Else Exit Sub
                iPos = sResults.IndexOf("""publication_outlet"":", iPos)
                If iPos >= 0 Then sgPublicationOutlet(igSearchResultsCount) = s_TagValueAfterColonBeforeComma(sResults, iPos) Else Exit Sub
                iPos = sResults.IndexOf("""year"":", iPos)
                If iPos >= 0 Then sgYear(igSearchResultsCount) = s_TagValueAfterColonBeforeComma(sResults, iPos) Else Exit Sub
                iPos = sResults.IndexOf("""mendeley_url"":", iPos)
                ' JSON may write "/" as "\/", so that escape is undone in URLs and DOIs.
                If iPos >= 0 Then sgMendeleyURL(igSearchResultsCount) = s_TagValueAfterColonBeforeComma(sResults, iPos).Replace("\/", "/") Else Exit Sub
                iPos = sResults.IndexOf("""doi"":", iPos)
                If iPos >= 0 Then
                    sgDOI(igSearchResultsCount) = s_TagValueAfterColonBeforeComma(sResults, iPos).Replace("\/", "/")
                Else
                    Exit Sub
                End If
                iPos = sResults.IndexOf("""authors"":", iPos)
                If iPos >= 0 Then
                    ' authors is an array of {"forename":..,"surname":..} objects. For
                    ' [{"forename":"X","surname":"Y"},{"forename":"P","surname":"Q"}] the cut text
                    ' is the part inside the brackets, and the four replacements turn it into X Y;
                    ' P Q.
                    sgAuthors(igSearchResultsCount) = s_TagValueAfterColonBeforeComma(sResults, iPos).Replace("""},{""", """}; {""")
                    sgAuthors(igSearchResultsCount) = sgAuthors(igSearchResultsCount).Replace("{""forename"":""", "")
                    sgAuthors(igSearchResultsCount) = sgAuthors(igSearchResultsCount).Replace(""",""surname"":""", " ")
                    sgAuthors(igSearchResultsCount) = sgAuthors(igSearchResultsCount).Replace("""}", "")
                Else
                    Exit Sub
                End If
            End If
        Loop
    End Sub
    ''' <summary>
    ''' Returns the value after the first colon at or after iPosAtTagStart: for a quoted value the
    ''' text between the quotes, for an array the text between "[" and the first "]", and otherwise
    ''' everything up to the next comma. Examples: "title":"Abc", gives Abc; "year":2010, gives
    ''' 2010; "x":[1,2] gives 1,2. When the closing mark is not found the result is an empty string.
    ''' </summary>
    Private Function s_TagValueAfterColonBeforeComma(ByRef sText As String, ByVal iPosAtTagStart As Integer) As String
        Dim iPos As Integer
        Dim iPos2 As Integer
        Dim sNext As String
        iPos = sText.IndexOf(":", iPosAtTagStart)
        ' Looks at the single character right after the colon, so the reply must have no space
        ' between colon and value.
        sNext = sText.Substring(iPos + 1, 1)
        Select Case sNext
            Case """"
                iPos2 = sText.IndexOf("""", iPos + 2)
                If iPos2 < 0 Then Return ""
            Case "["
                iPos2 = sText.IndexOf("]", iPos + 2)
                If iPos2 < 0 Then Return ""
            Case Else
                iPos2 = sText.IndexOf(",", iPos + 1)
                If iPos2 < 0 Then Return ""
                Return sText.Substring(iPos + 1, iPos2 - iPos - 1)
        End Select
        ' iPos + 2 skips the colon and the opening quote or bracket, and the length stops just
        ' before the closing one.
        Return sText.Substring(iPos + 2, iPos2 - iPos - 2)
    End Function
    ''' <summary>
    ''' Allocates the result arrays only on the first search; later calls keep them and their old
    ''' contents.
    ''' </summary>
    Private Sub InitialiseSearchResultsArrays()
        If sgID Is Nothing Then
            ReDim sgID(igMaxSearchResults)
            ReDim sgTitle(igMaxSearchResults)
            ReDim sgPublicationOutlet(igMaxSearchResults)
            ReDim sgYear(igMaxSearchResults)
            ReDim sgMendeleyURL(igMaxSearchResults)
            ReDim sgDOI(igMaxSearchResults)
            ReDim sgAuthors(igMaxSearchResults)
        End If
    End Sub
    ''' <summary>
    ''' Reads the first column of each data row into the query lookup arrays, skipping the header
    ''' line. Before an insert, the arrays are doubled whenever the count has reached the current
    ''' bound, e.g. from 100 to 200, and iMaxQueries is ByRef so the caller sees the new size.
    ''' </summary>
    Private Sub LoadQueryList(ByRef sFilename As String, ByRef sQueryList() As String, ByRef iQueryLessPtr() As Integer, ByRef iQueryMorePtr() As Integer, ByRef iQueryCount As Integer, ByRef iMaxQueries As Integer)
        Dim sInputText As String
        Dim iPos As Integer
        Dim sQuery As String

        Dim srStreamReader As System.IO.StreamReader = New System.IO.StreamReader(sFilename)
        sInputText = srStreamReader.ReadLine
        If sInputText IsNot Nothing Then sInputText = srStreamReader.ReadLine

        Do While sInputText IsNot Nothing
            iPos = sInputText.IndexOf(vbTab)
            ' iPos > 0 skips rows with no tab and rows whose first column is empty.
            If iPos > 0 Then
                If iQueryCount = iMaxQueries Then
                    iMaxQueries = iMaxQueries * 2
                    ReDim Preserve sQueryList(iMaxQueries), iQueryLessPtr(iMaxQueries), iQueryMorePtr(iMaxQueries)
                End If
                sQuery = sInputText.Substring(0, iPos)
                i_GetTriePositionForString(sQuery, sQueryList, iQueryLessPtr, iQueryMorePtr, iQueryCount, False)
            End If
            sInputText = srStreamReader.ReadLine
        Loop
        srStreamReader.Close()
    End Sub
    ''' <summary>
    ''' Orders the matching files by last write time, then writes one file per query found in the
    ''' first file of that order, listing each article's readers in every file; with
    ''' bIncludesScopusCitations it writes a single combined file over all rows instead. Needs at
    ''' least two files; with fewer it returns False and writes nothing.
    ''' </summary>
    Public Function b_CompareMendeleyQueriesOverTime(ByRef sFolder As String, ByVal iQueryCol As Integer, ByVal iMendeleyIDCol As Integer, ByVal iTitleCol As Integer, ByVal iPublicationOutletCol As Integer, ByVal iYearCol As Integer, ByVal iVolCol As Integer, ByVal iPartCol As Integer, ByVal iSubTypeCol As Integer, ByVal iMendeleyURLCol As Integer, ByVal iReaderCol As Integer, ByVal bIncludesScopusCitations As Boolean, ByRef sFilePattern As String, ByRef sRootSaveFile As String, ByRef frmSearch As Search) As Boolean
        Dim sFiles() As String = IO.Directory.GetFiles(sFolder, sFilePattern)
        Dim iFileCount As Integer
        Dim dModifyTimes() As DateTime
        Dim fiFileInfo As IO.FileInfo
        Dim lFilePtrs() As Integer
        Dim sSortedFiles() As String
        Dim iMaxQueries As Integer
        Dim sQueries() As String
        Dim iQueriesLessPtr() As Integer
        Dim iQueriesMorePtr() As Integer
        Dim iQueryCount As Integer
        Dim iQuery As Integer

        ' UBound is -1 for no files and 0 for one, and both are rejected.
        If UBound(sFiles) < 1 Then
            Return False
        Else
            ' lFilePtrs starts as 0 to n and is reordered by QuickSortDateViaIndex along with the
            ' dates, so sSortedFiles(i) is the file at the i-th sorted position.
            ReDim lFilePtrs(UBound(sFiles) + 1), dModifyTimes(UBound(sFiles) + 1)
            For iFileCount = 0 To UBound(sFiles)
                fiFileInfo = New IO.FileInfo(sFiles(iFileCount))
                lFilePtrs(iFileCount) = iFileCount
                dModifyTimes(iFileCount) = fiFileInfo.LastWriteTime
            Next
            Call QuickSortDateViaIndex(dModifyTimes, lFilePtrs, 0, UBound(sFiles))
            ReDim sSortedFiles(UBound(sFiles))
            For iFileCount = 0 To UBound(sFiles)
                sSortedFiles(iFileCount) = sFiles(lFilePtrs(iFileCount))
            Next

            iMaxQueries = 100
            ReDim iQueriesLessPtr(iMaxQueries), iQueriesMorePtr(iMaxQueries)
            ReDim sQueries(iMaxQueries)

            'Open first file- get all queries
            If Not bIncludesScopusCitations Then LoadQueryList(sSortedFiles(0), sQueries, iQueriesLessPtr, iQueriesMorePtr, iQueryCount, iMaxQueries)

            'Open all other files
            If bIncludesScopusCitations Then
                'OK- compare each search to the Scopus columns
                Call CompareMendeleyQueryOverTime("", sSortedFiles, iQueryCol, iMendeleyIDCol, iTitleCol, iPublicationOutletCol, iYearCol, iVolCol, iPartCol, iSubTypeCol, iMendeleyURLCol, iReaderCol, bIncludesScopusCitations, s_ChopFileNameExtension(sRootSaveFile) & " all.txt")
            Else ' Search mode
                ' Each query gets its own output file named from sRootSaveFile plus the query
                ' text; CompareMendeleyQueryOverTime removes quote characters from that name.
                For iQuery = 1 To iQueryCount
                    frmSearch.Text = iQuery & "/" & iQueryCount & " " & sQueries(iQuery)
                    System.Windows.Forms.Application.DoEvents()
                    Call CompareMendeleyQueryOverTime(sQueries(iQuery), sSortedFiles, iQueryCol, iMendeleyIDCol, iTitleCol, iPublicationOutletCol, iYearCol, iVolCol, iPartCol, iSubTypeCol, iMendeleyURLCol, iReaderCol, bIncludesScopusCitations, s_ChopFileNameExtension(sRootSaveFile) & " " & sQueries(iQuery) & ".txt")
                Next iQuery
            End If
            Return True
        End If
    End Function
    ''' <summary>
    ''' Merges rows sharing an ID in 1-based column iUniqueIDCol into one. The first
    ''' iNumberOfInfoCols columns take the first non-empty value among the group's rows; later
    ''' columns are summed across the group, skipping iMissingValue, and stay iMissingValue only if
    ''' every row has it. Example with missing -1 and values -1, 3, 4: the sum starts at -1, 3
    ''' replaces it, then 4 is added to give 7. Single rows are copied unchanged, after the header.
    ''' </summary>
    Public Sub ConsolidateRecordsWithTheSameID(ByRef sMultipleRecordFile As String, ByVal iUniqueIDCol As Integer, ByVal iNumberOfInfoCols As Integer, ByVal iMissingValue As Integer, ByRef sMergedRecordFile As String)
        Dim iLineCount As Integer
        Dim sLine As String
        Dim sLines() As String
        Dim sIDs() As String
        Dim iIDsMorePtr() As Integer

        Dim sFields() As String
        Dim r As Integer
        Dim i As Integer
        Dim k As Integer
        Dim n As Integer
        Dim iFieldMax As Integer
        Dim sIDCount As Integer
        Dim iSums() As Integer
        Dim sConsolidatedRecord() As String
        Dim iStartRecord As Integer

        ' One more than the line count, so every data line has a slot with indexes starting at 1.
        iLineCount = i_CountLinesInFile(sMultipleRecordFile, False) + 1
        iUniqueIDCol = iUniqueIDCol - 1 'switch to zero index
        ReDim sIDs(iLineCount), sLines(iLineCount), iIDsMorePtr(iLineCount)

        Dim srMultiple As New IO.StreamReader(sMultipleRecordFile)
        Dim swMerged As New IO.StreamWriter(sMergedRecordFile)

        'Read headers
        sLine = srMultiple.ReadLine
        swMerged.WriteLine(sLine)
        ' The header's field count sets iFieldMax, so each data row must have at least that many
        ' fields.
        sFields = sLine.Split(vbTab)
        iFieldMax = UBound(sFields)

        sLine = srMultiple.ReadLine
        Do While sLine IsNot Nothing
            If sLine = "" Then
                'do nothing
            Else
                sFields = sLine.Split(vbTab)
                sIDCount = sIDCount + 1
                sIDs(sIDCount) = sFields(iUniqueIDCol)
                sLines(sIDCount) = sLine
            End If
            sLine = srMultiple.ReadLine
        Loop
        srMultiple.Close()
        For k = 1 To sIDCount : iIDsMorePtr(k) = k : Next

        ' Sorting the index instead of the lines brings equal IDs together; sIDs and sLines stay
        ' in file order and are reached through iIDsMorePtr.
        Call QuickSortStringsViaIndex(sIDs, iIDsMorePtr, 1, sIDCount)

        iStartRecord = 1
        'Find duplicates- lines with the same sort key
        ReDim iSums(iFieldMax), sConsolidatedRecord(iNumberOfInfoCols)
        For k = 1 To sIDCount
            ' A group ends at the last row or where the next sorted ID differs; OrElse avoids
            ' reading past the last row, and iStartRecord then marks where the next group begins.
            If k = sIDCount OrElse sIDs(iIDsMorePtr(k)) <> sIDs(iIDsMorePtr(k + 1)) Then
                If iStartRecord = k Then
                    swMerged.WriteLine(sLines(iIDsMorePtr(iStartRecord)))
                Else
                    sFields = (sLines(iIDsMorePtr(iStartRecord))).Split(vbTab)
                    For i = 0 To iNumberOfInfoCols - 1
                        sConsolidatedRecord(i) = sFields(i)
                    Next
                    For n = iNumberOfInfoCols To iFieldMax
                        ' Val results go into Integer sums, so decimal values are rounded.
                        iSums(n) = Val(sFields(n))
                    Next
                    For r = iStartRecord + 1 To k
                        sFields = (sLines(iIDsMorePtr(r))).Split(vbTab)
                        For i = 0 To iNumberOfInfoCols - 1
                            If sConsolidatedRecord(i) = "" Then sConsolidatedRecord(i) = sFields(i)
                        Next
                        For n = iNumberOfInfoCols To iFieldMax
                            If iSums(n) = iMissingValue Then
                                If Val(sFields(n)) <> iMissingValue Then iSums(n) = Val(sFields(n))
                            Else
                                If Val(sFields(n)) <> iMissingValue Then iSums(n) += Val(sFields(n))
                            End If
                        Next
                    Next
                    'Output
                    For i = 0 To iNumberOfInfoCols - 1
                        swMerged.Write(sConsolidatedRecord(i) & vbTab)
                    Next
                    For n = iNumberOfInfoCols To iFieldMax - 1
                        swMerged.Write(iSums(n) & vbTab)
                    Next
                    swMerged.WriteLine(iSums(iFieldMax))
                End If
                iStartRecord = k + 1
            End If
        Next

        swMerged.Close()
    End Sub
    ''' <summary>
    ''' For a file with two header lines, sorts rows by the 0-based Mendeley ID column and, for
    ''' adjacent rows with the same non-empty ID where one is typed "Article in Press", folds that
    ''' row's data into the other. From iFirstDataCol on, an empty or -1 value takes the other row's
    ''' value and two real values are added, so -1 and 5 give 5, and 3 and 5 give 8. The in-press
    ''' row is then left out of the output.
    ''' </summary>
    Public Sub ConsolidateInPressAndOtherPublications(ByRef sPartlyConsolidatedFile As String, ByVal iTitleCol As Integer, ByVal iMendeleyIDCol As Integer, ByVal iTypeCol As Integer, ByVal iFirstDataCol As Integer, ByRef sFullyConsolidatedFile As String)
        'Is there an Article in Press record that matches a later record- if so, merge
        Dim iLineCount As Integer
        iLineCount = i_CountLinesInFile(sPartlyConsolidatedFile, False)
        ' Two header lines plus at least two data rows are needed before any pair can exist.
        If iLineCount < 4 Then
            Exit Sub
        End If
        Dim sTitles() As String
        Dim sLines() As String
        Dim sTypes() As String
        Dim sSortkeys() As String
        Dim iIDPtr() As Integer
        Dim iLineTotal As Integer
        Dim sMatchFields() As String
        ReDim sTitles(iLineCount), sLines(iLineCount), sTypes(iLineCount), sSortkeys(iLineCount), iIDPtr(iLineCount)

        Dim srMultiple As New IO.StreamReader(sPartlyConsolidatedFile)
        Dim sVolLine1 As String = srMultiple.ReadLine
        Dim sVolLine2 As String = srMultiple.ReadLine
        Dim sLine As String = srMultiple.ReadLine
        Dim sFields() As String

        Do While sLine IsNot Nothing
            If sLine = "" Then
                'Do nothing
            Else
                iLineTotal += 1
                iIDPtr(iLineTotal) = iLineTotal
                sLines(iLineTotal) = sLine
                sFields = sLine.Split(vbTab)
                sTitles(iLineTotal) = sFields(iTitleCol)
                sSortkeys(iLineTotal) = sFields(iMendeleyIDCol)

                sTypes(iLineTotal) = sFields(iTypeCol)
            End If
            sLine = srMultiple.ReadLine
        Loop
        srMultiple.Close()
        ' Sorting the pointers by ID brings rows with the same ID next to each other while the
        ' rows themselves stay in file order.
        Call QuickSortStringsViaIndex(sSortkeys, iIDPtr, 1, iLineTotal)
        Dim i As Integer
        Dim k As Integer
        Dim n As Integer
        Dim iFirstPtr As Integer
        Dim iSecondPtr As Integer
        ' Each sorted row is compared only with the next one, so only adjacent equal IDs are
        ' merged.
        For i = 1 To iLineTotal - 1
            iFirstPtr = iIDPtr(i)
            iSecondPtr = iIDPtr(i + 1)
            If sSortkeys(iFirstPtr) = sSortkeys(iSecondPtr) AndAlso sSortkeys(iFirstPtr) <> "" Then
                ' If both rows are in press, this first test wins and the second row is folded
                ' into the first.
                If sTypes(iSecondPtr) = "Article in Press" Then
                    'Merge 1st line with 2nd
                    sFields = sLines(iFirstPtr).Split(vbTab)
                    sMatchFields = sLines(iSecondPtr).Split(vbTab)
                    For n = iFirstDataCol To UBound(sFields)
                        If sMatchFields(n) <> "" AndAlso sMatchFields(n) <> "-1" Then
                            If sFields(n) = "-1" OrElse sFields(n) = "" Then
                                sFields(n) = sMatchFields(n)
                            Else
                                sFields(n) = Val(sMatchFields(n)) + Val(sFields(n))
                            End If
                        End If
                    Next
                    ' s_ConvertArrayToList rebuilds the tab-separated line from the updated
                    ' fields.
                    sLines(iFirstPtr) = s_ConvertArrayToList(sFields, 0, UBound(sFields), vbTab)
                    ' An empty line marks a removed row, which the writer below skips.
                    sLines(iSecondPtr) = ""
                    sTitles(iSecondPtr) = ""
                ElseIf sTypes(iFirstPtr) = "Article in Press" Then
                    'Merge 2nd line with 1st
                    sFields = sLines(iSecondPtr).Split(vbTab)
                    sMatchFields = sLines(iFirstPtr).Split(vbTab)
                    For n = iFirstDataCol To UBound(sFields)
                        If sMatchFields(n) <> "" AndAlso sMatchFields(n) <> "-1" Then
                            If sFields(n) = "-1" OrElse sFields(n) = "" Then
                                sFields(n) = sMatchFields(n)
                            Else
                                sFields(n) = Val(sMatchFields(n)) + Val(sFields(n))
                            End If
                        End If
                    Next
                    sLines(iSecondPtr) = s_ConvertArrayToList(sFields, 0, UBound(sFields), vbTab)
                    sLines(iFirstPtr) = ""
                    sTitles(iFirstPtr) = ""
                End If
            End If
        Next

        ' Both header lines are written back first, then the remaining rows in their original file
        ' order.
        Dim swNoDup As New System.IO.StreamWriter(sFullyConsolidatedFile)
        swNoDup.WriteLine(sVolLine1)
        swNoDup.WriteLine(sVolLine2)
        For k = 1 To iLineTotal
            If sLines(k) <> "" Then swNoDup.WriteLine(sLines(k))
        Next
        swNoDup.Close()
    End Sub
    ''' <summary>
    ''' Averages per-period citation columns over the articles of one type in each journal, volume
    ''' and issue. The first pass counts articles per lower-cased key journal|volume|issue and keeps
    ''' the first-seen display values; the second sums each period column. Each output row gives the
    ''' arithmetic mean, or with bUseGeoMean exp(mean of ln(1 + c)) - 1. Example for two articles
    ''' with 3 and 0 citations: arithmetic 1.5, geometric exp((ln 4 + 0) / 2) - 1 = 1.000. Column
    ''' arguments are 0-based.
    ''' </summary>
    Public Sub AverageCitationsByPublicationVolumeAndIssue(ByRef sJournalCitationsOverTimeFile As String, ByVal iArticleTypeCol As Integer, ByRef sArticleType As String, ByVal iJournalCol As Integer, ByVal iVolCol As Integer, ByVal iIssueCol As Integer, ByVal iFirstDataCol As Integer, ByVal bUseGeoMean As Boolean, ByRef sOutPutFile As String)
        Dim sFields() As String
        Dim iLineCount As Integer
        iLineCount = i_CountLinesInFile(sJournalCitationsOverTimeFile, False)
        If iLineCount < 4 Then
            Exit Sub
        End If

        Dim sLines() As String
        Dim sTitles() As String
        Dim sTypes() As String
        Dim sSortkeys() As String
        Dim iIDPtr() As Integer
        Dim iIDsMorePtr() As Integer
        Dim iSums() As Integer
        ReDim sLines(iLineCount), sTitles(iLineCount), sTypes(iLineCount), sSortkeys(iLineCount), iIDPtr(iLineCount), iIDsMorePtr(iLineCount), iSums(iLineCount)

        Dim iLineTotal As Integer
        Dim iPos As Integer

        Dim srMultiple As New IO.StreamReader(sJournalCitationsOverTimeFile)
        Dim sVolLine1 As String = srMultiple.ReadLine
        Dim sVolLine2 As String = srMultiple.ReadLine
        Dim sLine As String = srMultiple.ReadLine
        Dim sKey As String

        Do While sLine IsNot Nothing
            If sLine = "" Then
                'Do nothing
            Else
                sFields = sLine.Split(vbTab)
                If sFields(iArticleTypeCol) = sArticleType Then
                    sKey = sFields(iJournalCol).ToLower & "|" & sFields(iVolCol).ToLower & "|" & sFields(iIssueCol).ToLower
                    ' sLines is reused as the key store for the lookup, with iIDPtr and
                    ' iIDsMorePtr as its link arrays; iPos is the key's slot and iLineTotal
                    ' becomes the number of distinct issues.
                    iPos = i_GetTriePositionForString(sKey, sLines, iIDPtr, iIDsMorePtr, iLineTotal, False)
                    iSums(iPos) += 1
                    ' Display values come from the first article seen for the key, keeping their
                    ' original case.
                    If iSums(iPos) = 1 Then
                        sTitles(iPos) = sFields(iJournalCol)
                        sTypes(iPos) = sFields(iVolCol)
                        sSortkeys(iPos) = sFields(iIssueCol)
                    End If
                End If
            End If
            sLine = srMultiple.ReadLine
        Loop
        srMultiple.Close() 'Line total is volumes
        System.Windows.Forms.Application.DoEvents()

        ' Upper bound of the period index, taken from the last data row split in pass one; every
        ' row is expected to have that many columns.
        Dim iColPeriodCount As Integer : iColPeriodCount = UBound(sFields) - iFirstDataCol

        Dim iSumCitations(,) As Double : ReDim iSumCitations(iLineTotal, iColPeriodCount)

        srMultiple = New IO.StreamReader(sJournalCitationsOverTimeFile)
        sVolLine1 = srMultiple.ReadLine
        sVolLine2 = srMultiple.ReadLine
        sLine = srMultiple.ReadLine

        Dim j As Integer
        Dim k As Integer
        Dim iCites As Integer
        Dim iLastCites As Integer
        Dim i As Integer
        Do While sLine IsNot Nothing
            If sLine = "" Then
                'Do nothing
            Else
                sFields = sLine.Split(vbTab)
                If sFields(iArticleTypeCol) = sArticleType Then
                    sKey = sFields(iJournalCol).ToLower & "|" & sFields(iVolCol).ToLower & "|" & sFields(iIssueCol).ToLower
                    iPos = i_GetTriePositionForString(sKey, sLines, iIDPtr, iIDsMorePtr, iLineTotal, False)

                    ' -1 marks a missing period and takes the previous period's value for the same
                    ' row, so a leading -1 counts as 0; 2, -1, 5 is read as 2, 2, 5.
                    iLastCites = 0
                    For i = iFirstDataCol To UBound(sFields)
                        iCites = Val(sFields(i))
                        If iCites = -1 Then
                            iCites = iLastCites
                        Else
                            iLastCites = iCites
                        End If
                        ' Zero citations add nothing in either mode but still count in the
                        ' divisor, since iSums counts articles.
                        If Not bUseGeoMean AndAlso iCites > 0 Then iSumCitations(iPos, i - iFirstDataCol) += iCites
                        If bUseGeoMean AndAlso iCites > 0 Then iSumCitations(iPos, i - iFirstDataCol) += Math.Log(1 + iCites)
                    Next
                End If
            End If
            sLine = srMultiple.ReadLine
        Loop
        srMultiple.Close()

        Dim swNoDup As New System.IO.StreamWriter(sOutPutFile)
        ' Period headings are the part of the second header line after "MendeleyURL" and its tab;
        ' 12 is that word's 11 characters plus the tab.
        i = sVolLine2.IndexOf("MendeleyURL" & vbTab)
        If i > 0 Then sVolLine2 = sVolLine2.Substring(i + 12)
        swNoDup.WriteLine("Journal" & vbTab & "Volume" & vbTab & "Issue" & vbTab & "Articles" & vbTab & sVolLine2)
        For j = 1 To iLineTotal
            swNoDup.Write(sTitles(j) & vbTab & sTypes(j) & vbTab & sSortkeys(j) & vbTab & iSums(j))
            For k = 0 To iColPeriodCount
                ' Each cell is the per-issue sum divided by the article count, formatted to three
                ' decimals.
                If Not bUseGeoMean Then swNoDup.Write(vbTab & Format(iSumCitations(j, k) / iSums(j), "0.000"))
                If bUseGeoMean Then swNoDup.Write(vbTab & Format(Math.Exp(iSumCitations(j, k) / iSums(j)) - 1, "0.000"))
            Next
            swNoDup.WriteLine()
        Next
        swNoDup.Close()
    End Sub
#Region "MendeleyCharts"
    ''' <summary>
    ''' Builds one row per Mendeley ID seen across the files, with the readers from each file in its
    ''' own column and -1 where the ID is absent. A row is taken when it has a readers column and,
    ''' unless bIncludesScopusCitations, its query cell equals sQuery. Title, outlet, year, volume,
    ''' part, subtype and URL come from the first row seen for each ID. Column arguments are
    ''' 0-based; a negative volume, part or subtype column leaves that field empty.
    ''' </summary>
    Public Sub CompareMendeleyQueryOverTime(ByRef sQuery As String, ByRef sFiles() As String, ByVal iQueryCol As Integer, ByVal iMendeleyIDCol As Integer, ByVal iTitleCol As Integer, ByVal iPublicationOutletCol As Integer, ByVal iYearCol As Integer, ByVal iVolCol As Integer, ByVal iPartCol As Integer, ByVal iSubTypeCol As Integer, ByVal iMendeleyURLCol As Integer, ByVal iReaderCol As Integer, ByVal bIncludesScopusCitations As Boolean, ByRef sSaveFile As String)
        'In:  files containing readers over time for Mendeley and WoS/Scopus outputs
        'Out: one line per article with readers for each file
        Dim sLine As String
        Dim sData() As String
        Dim sLastLine() As String
        Dim r As Integer
        Dim i As Integer
        Dim iPos As Integer
        Dim iMaxLines As Integer = 500000
        Dim sIDs(iMaxLines) As String
        Dim sQueries(iMaxLines) As String
        Dim sInfo(iMaxLines) As String
        Dim iIDsMorePtr(iMaxLines) As Integer
        Dim iIDsLessPtr(iMaxLines) As Integer
        ' One Integer per ID per file, allocated up front: 500,001 rows by 10 files is about 20
        ' MB.
        Dim iReaders(iMaxLines, UBound(sFiles)) As Integer
        Dim iIDCount As Integer
        Dim j As Integer
        Dim iFileCount As Integer
        Dim sVol As String : sVol = ""
        Dim sPart As String : sPart = ""
        Dim sSubType As String : sSubType = ""
        ' -1 marks an ID missing from a file, kept apart from a real count of 0.
        For r = 1 To iMaxLines
            For j = 0 To UBound(sFiles)
                iReaders(r, j) = -1
            Next
        Next
        Dim srStream As IO.StreamReader
        For iFileCount = 0 To UBound(sFiles)
            srStream = New IO.StreamReader(sFiles(iFileCount))
            sLine = srStream.ReadLine
            If sLine IsNot Nothing Then
                sLastLine = sLine.Split(vbTab)
                If iVolCol >= 0 Then sVol = sLastLine(iVolCol)
                If iPartCol >= 0 Then sPart = sLastLine(iPartCol)
                If iSubTypeCol >= 0 Then sSubType = sLastLine(iSubTypeCol)
                sInfo(0) = sLastLine(iTitleCol) & vbTab & sLastLine(iPublicationOutletCol) & vbTab & sLastLine(iYearCol) & vbTab & sVol & vbTab & sPart & vbTab & sSubType & vbTab & sLastLine(iMendeleyURLCol)
                sLine = srStream.ReadLine
            End If
            Do While sLine IsNot Nothing
                sData = sLine.Split(vbTab)
                If UBound(sData) >= iReaderCol AndAlso (bIncludesScopusCitations OrElse sQuery = sData(iQueryCol)) Then

                    If iVolCol >= 0 Then sVol = sData(iVolCol)
                    If iPartCol >= 0 Then sPart = sData(iPartCol)
                    If iSubTypeCol >= 0 Then sSubType = sData(iSubTypeCol)

                    ' i keeps the count from before the lookup; a larger count afterwards means
                    ' the ID is new, so its descriptive fields are stored only once.
                    i = iIDCount
                    ' Capacity doubles before the insert that would overflow; the two-dimensional
                    ' readers array uses GrowReadersArray because ReDim Preserve can only change
                    ' an array's last dimension.
                    If iIDCount = iMaxLines Then
                        iMaxLines = iMaxLines * 2
                        ReDim Preserve sIDs(iMaxLines), iIDsLessPtr(iMaxLines), iIDsMorePtr(iMaxLines), sInfo(iMaxLines), sQueries(iMaxLines)
                        iReaders = GrowReadersArray(iReaders, iMaxLines)
                    End If
                    iPos = i_GetTriePositionForString(sData(iMendeleyIDCol), sIDs, iIDsLessPtr, iIDsMorePtr, iIDCount, False)
                    If iIDCount <> i Then sInfo(iPos) = sData(iTitleCol) & vbTab & sData(iPublicationOutletCol) & vbTab & sData(iYearCol) & vbTab & sVol & vbTab & sPart & vbTab & sSubType & vbTab & sData(iMendeleyURLCol)

                    ' The first query seen for the ID is kept, which matters in Scopus mode where
                    ' rows from any query are accepted.
                    If sQueries(iPos) = "" Then sQueries(iPos) = sData(iQueryCol)
                    Try
                        ' Val returns a Double, and a value too large for an Integer throws on
                        ' assignment, in which case the Try leaves the cell as it was.
                        iReaders(iPos, iFileCount) = Val(sData(iReaderCol))
                    Catch ex As Exception
                    End Try
                End If
                sLine = srStream.ReadLine
            Loop
            srStream.Close()
            System.Windows.Forms.Application.DoEvents()
        Next
        'So now we have arrays of queries (would be one unless doing 'a compare all') and
        'articles.  Now to save them in order.
        Dim dDates(UBound(sFiles)) As DateTime
        ' iSortPtr is the identity order, so columns follow sFiles as passed in, already sorted by
        ' the caller.
        Dim iSortPtr(UBound(sFiles)) As Integer
        For i = 0 To UBound(sFiles) : iSortPtr(i) = i : Next
        ' Quote characters are removed because a query with a quoted title ends up in this name,
        ' and Windows file names cannot contain quotes.
        Dim swOut As New System.IO.StreamWriter(sSaveFile.Replace("""", ""))
        'Write first
        swOut.Write("QueryOrScopusID" & vbTab & "MendeleyID" & vbTab & sInfo(0))
        For i = 0 To UBound(sFiles)
            swOut.Write(vbTab & s_ChopFileNameExtension(s_FileNameOfFile(sFiles(iSortPtr(i)))))
        Next
        swOut.WriteLine()
        'Second header line
        swOut.Write("QueryOrScopusID" & vbTab & "MendeleyID" & vbTab & sInfo(0))
        For i = 0 To UBound(sFiles)
            ' The second header row repeats the file names lower-cased with a fixed set of name
            ' fragments cut out, giving shorter column labels.
            swOut.Write(vbTab & s_ChopFileNameExtension(s_FileNameOfFile(sFiles(iSortPtr(i)))).ToLower.Replace("36 research plus bonus ", "").Replace("_pubsFound_EstimatedNumbersInCols", "").Replace("full journal titles in quotes  10 years - Year col1 ", "").Replace("lis journals in press 2014 ", "").Replace(" scopusresults_pubsfound_total85", "").Replace("_scopusresults_pubsfound_total85", "").Replace("_pubsfound_total85", ""))
        Next
        swOut.WriteLine()

        ' Rows come out in the order IDs were first seen, with reader columns in file order.
        For r = 1 To iIDCount
            swOut.Write(sQueries(r) & vbTab & sIDs(r) & vbTab & sInfo(r))
            For i = 0 To UBound(sFiles)
                swOut.Write(vbTab & iReaders(r, iSortPtr(i)))
            Next
            swOut.WriteLine()
        Next
        swOut.Close()
    End Sub
    ''' <summary>
    ''' Returns a copy of the array with rows 0 to iNewMax: existing rows are copied and the added
    ''' rows are filled with -1, the marker for an absent ID.
    ''' </summary>
    Private Function GrowReadersArray(ByVal iOld(,) As Integer, ByVal iNewMax As Integer) As Integer(,)
        Dim iNew(iNewMax, UBound(iOld, 2)) As Integer
        Dim r As Integer
        Dim j As Integer
        For r = 0 To iNewMax
            For j = 0 To UBound(iOld, 2)
                If r <= UBound(iOld, 1) Then iNew(r, j) = iOld(r, j) Else iNew(r, j) = -1
            Next
        Next
        Return iNew
    End Function
    ''' <summary>
    ''' Collects every ID from the *_colsXpercent_SRmerged.txt files in a folder and builds a table
    ''' of readers per ID per file, ordered by file modification time; it needs at least two files.
    ''' Reader cells that no file sets stay 0.
    ''' </summary>
    Public Sub CompareMendeleyOverTime(ByRef sFolder As String, ByVal iReaderCol As Integer, ByVal iIDCol As Integer, ByRef sSaveFile As String)
        'In:  folder containing Mendeley lists and reader numbers for each
        'Out: matrix of articles and readers (blank if not in list) and counts
        Dim sFiles() As String = IO.Directory.GetFiles(sFolder, "*_colsXpercent_SRmerged.txt")
        If UBound(sFiles) < 1 Then
            Exit Sub
        End If
        'order by modification time
        Dim sModifyTimes() As Single : ReDim sModifyTimes(UBound(sFiles))
        Dim dDates() As Date : ReDim dDates(UBound(sFiles))
        Dim iDateIndex() As Integer : ReDim iDateIndex(UBound(sFiles))
        Dim iCount As Integer
        For iCount = 0 To UBound(sFiles)
            dDates(iCount) = IO.File.GetLastWriteTime(sFiles(iCount))
            ' Times are sorted as Single OA dates; a Single keeps about seven significant digits,
            ' so dates of tens of thousands of days compare only to within a few minutes.
            sModifyTimes(iCount) = dDates(iCount).ToOADate
            iDateIndex(iCount) = iCount
        Next
        ' iDateIndex is reordered along with the times, so iDateIndex(k) is the original index of
        ' the k-th file in time order.
        QuickSortSingleViaIndex(sModifyTimes, iDateIndex, 0, UBound(sModifyTimes))
        Dim iMaxIDs As Integer = 10000
        Dim sID(iMaxIDs) As String
        Dim iIDsLessPtr(iMaxIDs) As Integer
        Dim iIDsMorePtr(iMaxIDs) As Integer
        Dim iIDCount As Integer
        For iCount = 0 To UBound(sFiles)
            ' iIDCol goes ByRef and may be corrected by GetCorrectColumnHeading, so later files
            ' and the save step start from the corrected column.
            Call LoadIDsFromColumn(sFiles(iDateIndex(iCount)), iIDCol, True, sID, iIDsLessPtr, iIDsMorePtr, iIDCount, iMaxIDs)
        Next
        ' Sized once all IDs are known: rows are original file indexes and columns are ID
        ' positions.
        Dim iReaders(UBound(sFiles), iIDCount) As Integer
        For iCount = 0 To UBound(sFiles)
            ' Each file's readers go into the row of its original index, so later code reads rows
            ' through iDateIndex to get time order.
            Call LoadReadersFromColumn(sFiles(iDateIndex(iCount)), iIDCol, iReaderCol, True, sID, iIDsLessPtr, iIDsMorePtr, iIDCount, iDateIndex(iCount), iReaders)
        Next
        'Save results
        Call SaveTimeSeriesResults(sFiles, dDates, iDateIndex, sID, iIDCount, iReaders, sSaveFile)
        Call SaveTimeSeriesResultsExtra(sFiles, dDates, iDateIndex, iIDCol, sID, iIDsLessPtr, iIDsMorePtr, iIDCount, iReaders, sSaveFile)
    End Sub
    ''' <summary>
    ''' Writes a row of file names, then a row of dates that continues with the header of the newest
    ''' file, then every row of the newest file prefixed by its ID and its readers in time order,
    ''' and finally the IDs the newest file lacks, with their readers only.
    ''' </summary>
    Private Sub SaveTimeSeriesResultsExtra(ByRef sFilenames() As String, ByRef dDates() As DateTime, ByRef iDateIndex() As Integer, ByVal iIDCol As Integer, ByRef sID() As String, ByRef iIDsLessPtr() As Integer, ByRef iIDsMorePtr() As Integer, ByVal iIDCount As Integer, ByRef iReaders(,) As Integer, ByRef sSaveFile As String)

        ' The newest file is the last in time order, iDateIndex(UBound).
        Dim srInput As New System.IO.StreamReader(sFilenames(iDateIndex(UBound(sFilenames))))
        Dim sData() As String
        Dim sLine As String
        Dim i As Integer
        Dim r As Integer
        Dim iPos As Integer

        Dim swSave As New System.IO.StreamWriter(sSaveFile)
        swSave.Write("ID")
        For i = 0 To UBound(sFilenames)
            swSave.Write(vbTab & sFilenames(iDateIndex(i)))
        Next
        swSave.WriteLine()
        swSave.Write("ID")
        For i = 0 To UBound(sFilenames)
            swSave.Write(vbTab & Format(dDates(iDateIndex(i)), "General Date"))
        Next

        sLine = srInput.ReadLine
        Dim sHeading As String
        If sLine IsNot Nothing Then
            sData = sLine.Split(vbTab)
            sHeading = "ScopusId"
            ' Looks for the "ScopusId" heading so iIDCol matches this file's layout before rows
            ' are read.
            GetCorrectColumnHeading(sData, sHeading, iIDCol)
            swSave.WriteLine(vbTab & sLine)
            sLine = srInput.ReadLine
        End If

        ' Marks IDs already written from the newest file so the closing loop writes only the
        ' others.
        Dim bPresent() As Boolean : ReDim bPresent(iIDCount)
        Do While sLine IsNot Nothing
            If sLine <> "" Then
                sData = sLine.Split(vbTab)
                If UBound(sData) >= iIDCol Then
                    iPos = i_GetTriePositionForString(sData(iIDCol), sID, iIDsLessPtr, iIDsMorePtr, iIDCount, False)
                    swSave.Write(sID(iPos))
                    bPresent(iPos) = True
                    For i = 0 To UBound(sFilenames)
                        swSave.Write(vbTab & iReaders(iDateIndex(i), iPos))
                    Next
                    swSave.WriteLine(vbTab & sLine)
                End If
            End If
            sLine = srInput.ReadLine
        Loop
        For r = 1 To iIDCount
            If Not bPresent(r) Then
                swSave.Write(sID(r))
                For i = 0 To UBound(sFilenames)
                    swSave.Write(vbTab & iReaders(iDateIndex(i), r))
                Next
                swSave.WriteLine()
            End If
        Next
        swSave.Close()
        srInput.Close()
    End Sub
    ''' <summary>
    ''' Writes a plain matrix: a row of file names, a row of dates, then one row per ID with its
    ''' readers in time order.
    ''' </summary>
    Private Sub SaveTimeSeriesResults(ByRef sFilenames() As String, ByRef dDates() As DateTime, ByRef iDateIndex() As Integer, ByRef sID() As String, ByVal iIDCount As Integer, ByRef iReaders(,) As Integer, ByRef sSaveFile As String)
        Dim i As Integer
        Dim r As Integer
        Dim swSave As New System.IO.StreamWriter(sSaveFile)

        swSave.Write("ID")
        For i = 0 To UBound(sFilenames)
            swSave.Write(vbTab & sFilenames(iDateIndex(i)))
        Next
        swSave.WriteLine()
        swSave.Write("ID")
        For i = 0 To UBound(sFilenames)
            swSave.Write(vbTab & Format(dDates(iDateIndex(i)), "General Date"))
        Next
        swSave.WriteLine()
        For r = 1 To iIDCount
            swSave.Write(sID(r))
            For i = 0 To UBound(sFilenames)
                swSave.Write(vbTab & iReaders(iDateIndex(i), r))
            Next
            swSave.WriteLine()
        Next
        swSave.Close()
    End Sub
    ''' <summary>
    ''' Keeps iCorrectCol when that column already holds the heading; otherwise searches from the
    ''' right and takes the rightmost match. If no column matches, iCorrectCol stays unchanged.
    ''' </summary>
    Private Sub GetCorrectColumnHeading(ByRef sData() As String, ByRef sCorrectHeading As String, ByRef iCorrectCol As Integer)
        Dim iEnd As Integer
        Dim i As Integer
        If UBound(sData) >= iCorrectCol AndAlso sData(iCorrectCol) = sCorrectHeading Then
            'Do nothing
        Else
            iEnd = UBound(sData)
            For i = iEnd To 0 Step -1
                If sData(i) = sCorrectHeading Then
                    iCorrectCol = i
                    Exit For
                End If
            Next
        End If
    End Sub
    ''' <summary>
    ''' Stores each row's reader value at iReaders(iFileRow, position of the row's ID); a blank
    ''' reader cell leaves the existing value. The IDs are expected to have been loaded already by
    ''' LoadIDsFromColumn.
    ''' </summary>
    Private Sub LoadReadersFromColumn(ByRef sFilename As String, ByRef iIDCol As Integer, ByRef iReaderCol As Integer, ByVal bIgnore1stLine As Boolean, ByRef sID() As String, ByRef iIDsLessPtr() As Integer, ByRef iIDsMorePtr() As Integer, ByRef iIDCount As Integer, ByRef iFileRow As Integer, ByRef iReaders(,) As Integer)
        Dim sData() As String
        Dim sLine As String
        Dim srStream As New System.IO.StreamReader(sFilename)
        Dim sHeading As String
        sLine = srStream.ReadLine
        If sLine IsNot Nothing Then
            sData = sLine.Split(vbTab)
            sHeading = "ScopusId"
            GetCorrectColumnHeading(sData, sHeading, iIDCol)
            sLine = srStream.ReadLine
        End If
        Dim iPos As Integer
        Do While sLine IsNot Nothing
            If sLine <> "" Then
                sData = sLine.Split(vbTab)
                If UBound(sData) >= iIDCol And UBound(sData) >= iReaderCol Then
                    iPos = i_GetTriePositionForString(sData(iIDCol), sID, iIDsLessPtr, iIDsMorePtr, iIDCount, False)
                    If sData(iReaderCol) <> "" Then iReaders(iFileRow, iPos) = Val(sData(iReaderCol))
                End If
            End If
            sLine = srStream.ReadLine
        Loop
        srStream.Close()
    End Sub
    ''' <summary>
    ''' Adds each row's ID to the shared lookup arrays, doubling them before an insert when the
    ''' count reaches iIDsMax, which is ByRef so the caller sees the new bound.
    ''' </summary>
    Private Sub LoadIDsFromColumn(ByRef sFilename As String, ByRef iIDCol As Integer, ByVal bIgnore1stLine As Boolean, ByRef sID() As String, ByRef iIDsLessPtr() As Integer, ByRef iIDsMorePtr() As Integer, ByRef iIDCount As Integer, ByRef iIDsMax As Integer)
        Dim sData() As String
        Dim sLine As String
        Dim srStream As New System.IO.StreamReader(sFilename)
        Dim sHeading As String
        sLine = srStream.ReadLine
        If sLine IsNot Nothing Then
            sData = sLine.Split(vbTab)
            sHeading = "ScopusId"
            GetCorrectColumnHeading(sData, sHeading, iIDCol)
            sLine = srStream.ReadLine
        End If
        Do While sLine IsNot Nothing
            If sLine <> "" Then
                sData = sLine.Split(vbTab)
                If UBound(sData) >= iIDCol Then
                    If iIDCount = iIDsMax Then
                        iIDsMax = iIDsMax * 2
                        ReDim Preserve sID(iIDsMax), iIDsLessPtr(iIDsMax), iIDsMorePtr(iIDsMax)
                    End If
                    i_GetTriePositionForString(sData(iIDCol), sID, iIDsLessPtr, iIDsMorePtr, iIDCount, False)
                End If
            End If
            sLine = srStream.ReadLine
        Loop
        srStream.Close()
    End Sub
#End Region
    ''' <summary>
    ''' Computes citation-reader correlations for each file in a folder, one line per file in
    ''' sSaveFilename, then writes a _table file with four columns per file: citations and readers
    ''' with blank readers as zero, and with those rows left out. When no file matches the first
    ''' pattern, *_pubsFound_total85.txt is tried and then every .txt file.
    ''' </summary>
    Public Sub CompareScopusAndMendeleyFolder(ByRef sFolder As String, ByVal iYear As Integer, ByRef sYearColName As String, ByRef sReadersColName As String, ByRef sReadersToSubtractColName As String, ByRef sReadersToSubtract2ColName As String, ByRef sCitedByColName As String, ByRef sSaveFilename As String, ByRef frmSearch As Search)
        Dim sFiles() As String = IO.Directory.GetFiles(sFolder, "*_pubsFound_nodup_colsXpercent_SRmerged.txt")
        Dim iFile As Integer
        Dim iCount As Integer
        Dim iMaxCount As Integer : iMaxCount = 500000
        Dim bColsAreFull As Boolean
        Dim bEmpty As Boolean = False
        If UBound(sFiles) < 0 Then sFiles = IO.Directory.GetFiles(sFolder, "*_pubsFound_total85.txt") : bEmpty = True
        If UBound(sFiles) < 0 Then sFiles = IO.Directory.GetFiles(sFolder, "*.txt") : bEmpty = True
        ' Four arrays of files by 500,001 Integers allocated up front: 5 files take about 40 MB.
        Dim iCitationsAll(UBound(sFiles), iMaxCount) As Integer
        Dim iReadersAll(UBound(sFiles), iMaxCount) As Integer
        Dim iCitationsNoBlanks(UBound(sFiles), iMaxCount) As Integer
        Dim iReadersNoBlanks(UBound(sFiles), iMaxCount) As Integer
        Dim swNoBlankCorrelation As New System.IO.StreamWriter(sSaveFilename)
        swNoBlankCorrelation.WriteLine("Filename" & vbTab & "CorrelationAll" & vbTab & "RecordCountAll" & vbTab & "OmittedCountAll" & vbTab & "CorrelationNoBlanks" & vbTab & "RecordCountNoBlanks" & vbTab & "OmittedCountNoBlanks")
        For iFile = 0 To UBound(sFiles)
            Call CompareScopusAndMendeleyFile(sFiles(iFile), iYear, sYearColName, sReadersColName, sReadersToSubtractColName, sReadersToSubtract2ColName, sCitedByColName, swNoBlankCorrelation, iCitationsAll, iReadersAll, iCitationsNoBlanks, iReadersNoBlanks, iFile, iMaxCount)
            frmSearch.Text = iFile + 1 & "/" & UBound(sFiles) + 1 & " " & sFiles(iFile)
            System.Windows.Forms.Application.DoEvents()
        Next
        swNoBlankCorrelation.Close()

        Dim swCitationsAndReaders As New System.IO.StreamWriter(s_ChopFileNameExtension(sSaveFilename) & "_table.txt")
        frmSearch.Text = "Writing all data to file..."
        System.Windows.Forms.Application.DoEvents()
        For iFile = 0 To UBound(sFiles)
            ' Full paths are replaced by short names only here, after every file has been read,
            ' for the table headings.
            sFiles(iFile) = s_ChopFileNameExtension(s_FileNameOfFile(sFiles(iFile)))
            swCitationsAndReaders.Write(sFiles(iFile) & "_CitationsAll" & vbTab & sFiles(iFile) & "_ReadersAll" & vbTab & sFiles(iFile) & "_CitationsNoBlanks" & vbTab & sFiles(iFile) & "_ReadersNoBlanks" & vbTab)
        Next
        swCitationsAndReaders.WriteLine()

        ' Cells below 0 are written empty because -1 pads each file's series past its rows; the
        ' loop stops after writing the first row in which every cell is empty.
        For iCount = 1 To iMaxCount
            bColsAreFull = False
            For iFile = 0 To UBound(sFiles)
                If iCitationsAll(iFile, iCount) >= 0 Then
                    swCitationsAndReaders.Write(iCitationsAll(iFile, iCount) & vbTab)
                    bColsAreFull = True
                Else
                    swCitationsAndReaders.Write(vbTab)
                End If
                If iReadersAll(iFile, iCount) >= 0 Then
                    swCitationsAndReaders.Write(iReadersAll(iFile, iCount) & vbTab)
                    bColsAreFull = True
                Else
                    swCitationsAndReaders.Write(vbTab)
                End If
                If iCitationsNoBlanks(iFile, iCount) >= 0 Then
                    swCitationsAndReaders.Write(iCitationsNoBlanks(iFile, iCount) & vbTab)
                    bColsAreFull = True
                Else
                    swCitationsAndReaders.Write(vbTab)
                End If
                If iReadersNoBlanks(iFile, iCount) >= 0 Then
                    swCitationsAndReaders.Write(iReadersNoBlanks(iFile, iCount) & vbTab)
                    bColsAreFull = True
                Else
                    swCitationsAndReaders.Write(vbTab)
                End If
            Next
            swCitationsAndReaders.WriteLine()
            If Not bColsAreFull Then
                Exit For
            End If
        Next
        swCitationsAndReaders.Close()
    End Sub
    ''' <summary>
    ''' Reads one file twice, first turning blank reader cells into 0 and then leaving those rows
    ''' out, computes f_SpearmanCorrelation for each, copies both series into column iFile of the
    ''' shared arrays padded with -1, and writes one summary line. A correlation of -1 is written
    ''' when fewer than two rows are usable.
    ''' </summary>
    Public Sub CompareScopusAndMendeleyFile(ByRef sInputFile As String, ByVal iYear As Integer, ByRef sYearColName As String, ByRef sReadersColName As String, ByRef sReadersToSubtractColName As String, ByRef sReadersToSubtract2ColName As String, ByRef sCitedByColName As String, ByRef swOut As System.IO.StreamWriter, ByRef iCitationsAll(,) As Integer, ByRef iReadersAll(,) As Integer, ByRef iCitationsNoBlanks(,) As Integer, ByRef iReadersNoBlanks(,) As Integer, ByVal iFile As Integer, ByRef iMaxCount As Integer)
        Dim rBlankCorrelation As Double
        Dim rNoBlankCorrelation As Double
        ' iLines first sizes the local arrays from the file's line count; ReadCitationsAndReaders
        ' then overwrites it with the number of rows kept.
        Dim iLines As Integer = i_CountLinesInFile(sInputFile, False)
        Dim iOmittedCount As Integer
        Dim iCitations(iLines) As Integer
        Dim iReaders(iLines) As Integer
        Dim i As Integer
        Dim iOmittedCountNoBlanks As Integer
        Dim iCountNoBlanks As Integer
        'Get
        Call ReadCitationsAndReaders(sInputFile, iYear, sYearColName, sReadersColName, sReadersToSubtractColName, sReadersToSubtract2ColName, sCitedByColName, True, iCitations, iReaders, iOmittedCount, iLines)
        If iLines > 1 Then
            rBlankCorrelation = f_SpearmanCorrelation(iCitations, iReaders, iLines)
        Else
            rBlankCorrelation = -1 'No data
        End If
        'Save values to big arrays for 1st method: include blank readers as a 0
        For i = 1 To iLines
            iCitationsAll(iFile, i) = iCitations(i)
            iReadersAll(iFile, i) = iReaders(i)
        Next
        For i = iLines + 1 To iMaxCount
            iCitationsAll(iFile, i) = -1
            iReadersAll(iFile, i) = -1
        Next
        'Get
        Call ReadCitationsAndReaders(sInputFile, iYear, sYearColName, sReadersColName, sReadersToSubtractColName, sReadersToSubtract2ColName, sCitedByColName, False, iCitations, iReaders, iOmittedCountNoBlanks, iCountNoBlanks)
        If iCountNoBlanks > 1 Then
            rNoBlankCorrelation = f_SpearmanCorrelation(iCitations, iReaders, iCountNoBlanks)
        Else
            rNoBlankCorrelation = -1 'No data
        End If
        'Save values to big arrays for 2nd method: ignore blank readers
        For i = 1 To iCountNoBlanks
            iCitationsNoBlanks(iFile, i) = iCitations(i)
            iReadersNoBlanks(iFile, i) = iReaders(i)
        Next
        For i = iCountNoBlanks + 1 To iMaxCount
            iCitationsNoBlanks(iFile, i) = -1
            iReadersNoBlanks(iFile, i) = -1
        Next
        'Save the correlation data
        swOut.WriteLine(sInputFile & vbTab & Format(rBlankCorrelation, "0.0000") & vbTab & iLines & vbTab & iOmittedCount & vbTab & Format(rNoBlankCorrelation, "0.0000") & vbTab & iCountNoBlanks & vbTab & iOmittedCountNoBlanks)
    End Sub
    ''' <summary>
    ''' Finds the columns by exact heading text, then reads each row into iCitations and iReaders
    ''' from index 1, skipping rows that fail the year filter, lack citations or, unless
    ''' bConvertBlankReadersToZeros, lack readers. iCount rises for every row and falls back for a
    ''' skipped one, so kept rows fill 1 to iCount with no gaps. Readers are reduced by one or two
    ''' subtract columns when found, e.g. 10 - 2 - 3 = 5.
    ''' </summary>
    Public Sub ReadCitationsAndReaders(ByRef sInputFile As String, ByVal iYearToMatch As Integer, ByRef sYearColName As String, ByRef sReadersColName As String, ByRef sReadersToSubtractColName As String, ByRef sReadersToSubtract2ColName As String, ByRef sCitedByColName As String, ByVal bConvertBlankReadersToZeros As Boolean, ByRef iCitations() As Integer, ByRef iReaders() As Integer, ByRef iOmittedCount As Integer, ByRef iCount As Integer)
        'Find appropriate columns
        Dim iYearCol As Integer = -1 'Scopus only
        Dim iReadersCol As Integer = -1
        Dim iReadersToSubtractCol As Integer = -1
        Dim iReadersToSubtract2Col As Integer = -1
        Dim iCitationsCol As Integer = -1
        Dim i As Integer
        Dim iMaxCol As Integer
        Dim bOmitThisLine As Boolean
        Dim sYear As String = iYearToMatch.ToString
        iOmittedCount = 0
        iCount = 0
        Dim srStream As New System.IO.StreamReader(sInputFile)
        Dim sLine As String = srStream.ReadLine
        If sLine Is Nothing Then
            MsgBox("File " & sInputFile & " seems to be empty and will be ignored")
            srStream.Close()
            Exit Sub
        End If
        Dim sData() As String = sLine.Split(vbTab)
        For i = 0 To UBound(sData)
            If sData(i) = sYearColName Then iYearCol = i
            ' The <> "" test stops an empty subtract-column name from matching an empty heading
            ' cell.
            If sData(i) = sReadersToSubtractColName AndAlso sData(i) <> "" Then iReadersToSubtractCol = i
            If sData(i) = sReadersToSubtract2ColName AndAlso sData(i) <> "" Then iReadersToSubtract2Col = i

            If sData(i) = sReadersColName Then iReadersCol = i
            If sData(i) = sCitedByColName Then iCitationsCol = i 'this is for Scopus
            ' A "Cited by" heading is taken as the citations column whatever sCitedByColName is,
            ' because it is checked after that name.
            If sData(i) = "Cited by" Then iCitationsCol = i
            If sData(i) = "Cited by" Then iCitationsCol = i
        Next
        ' The year, readers and citations columns are required: a missing one shows a message and
        ' returns with iCount 0, while missing subtract columns only warn.
        If iYearCol < 0 AndAlso iYearToMatch > 0 Then
            MsgBox("Can't find year column " & sYearColName & " in file " & sInputFile & " in header line " & sLine)
            srStream.Close()
            Exit Sub
        End If
        If iReadersCol < 0 Then
            MsgBox("Can't find reader column " & sReadersColName & " in file " & sInputFile & " in header line " & sLine)
            srStream.Close()
            Exit Sub
        End If
        If iCitationsCol < 0 Then
            MsgBox("Can't find citations column " & sCitedByColName & " in file " & sInputFile & " in header line " & sLine)
            srStream.Close()
            Exit Sub
        End If
        If iReadersToSubtractCol < 0 AndAlso sReadersToSubtractColName <> "" Then
            MsgBox("Warning! Can't find readers to subtract column " & sReadersToSubtractColName & " in file " & sInputFile & " in header line " & sLine)
        End If
        If iReadersToSubtract2Col < 0 AndAlso sReadersToSubtract2ColName <> "" Then
            MsgBox("Warning! Can't find readers to subtract column 2 " & sReadersToSubtract2ColName & " in file " & sInputFile & " in header line " & sLine)
        End If
        'Read file, ignoring lines without year matches
        iMaxCol = Math.Max(Math.Max(Math.Max(Math.Max(iYearCol, iReadersCol), iCitationsCol), iReadersToSubtractCol), iReadersToSubtract2Col)
        sLine = srStream.ReadLine

        Do While sLine IsNot Nothing
            sData = sLine.Split(vbTab)
            bOmitThisLine = False
            iCount = iCount + 1
            If UBound(sData) >= iMaxCol Then
                If iYearToMatch > 0 Then
                    Try
                        ' The year test is a substring match, so with 2012 a cell such as 2012-05
                        ' also passes.
                        If sData(iYearCol).IndexOf(sYear) < 0 Then bOmitThisLine = True
                    Catch ex As Exception
                        bOmitThisLine = True

                    End Try
                End If
                Try
                    If sData(iCitationsCol) = "" Then bOmitThisLine = True Else iCitations(iCount) = Val(sData(iCitationsCol))
                Catch ex As Exception
                    bOmitThisLine = True
                End Try
                Try
                    If sData(iReadersCol) = "" Then
                        If bConvertBlankReadersToZeros Then iReaders(iCount) = 0 Else bOmitThisLine = True
                    Else
                        iReaders(iCount) = Val(sData(iReadersCol))
                        If iReadersToSubtractCol >= 0 Then iReaders(iCount) -= Val(sData(iReadersToSubtractCol))
                        If iReadersToSubtract2Col >= 0 Then iReaders(iCount) -= Val(sData(iReadersToSubtract2Col))
                    End If
                Catch ex As Exception
                    bOmitThisLine = True
                End Try
            Else
                bOmitThisLine = True
            End If
            If bOmitThisLine Then
                iOmittedCount = iOmittedCount + 1
                iCount = iCount - 1
            End If
            sLine = srStream.ReadLine
        Loop
        srStream.Close()
    End Sub
    ''' <summary>
    ''' Writes the text inside every &lt;loc&gt;...&lt;/loc&gt; pair in each .xml file of a folder,
    ''' one URL per line. Both tags must be on the same line; &lt;loc&gt;X&lt;/loc&gt; gives X, 5
    ''' being the length of "&lt;loc&gt;".
    ''' </summary>
    Public Sub ExtractURLsFromMendeleySitemaps(ByRef sFolder As String, ByRef sURLListFile As String, ByRef frmSearch As Search)
        'In:  folder containing xml sitemap files
        'Out: URL list file
        Dim srInput As System.IO.StreamReader
        Dim swURLList As New System.IO.StreamWriter(sURLListFile)
        Dim iCount As Integer
        Dim sLine As String
        Dim iStart As Integer
        Dim iEnd As Integer
        Dim sXMLFile As String
        For Each sXMLFile In System.IO.Directory.GetFiles(sFolder, "*.xml")
            frmSearch.Text = iCount & " profile URLs extracted so far. Starting to process " & sXMLFile
            System.Windows.Forms.Application.DoEvents()
            srInput = New System.IO.StreamReader(sXMLFile)
            sLine = srInput.ReadLine()
            Do While sLine IsNot Nothing
                'Extract
                iStart = 0 : iEnd = -1
                ' iEnd starts at -1 so the first search begins at 0; each later search starts
                ' after the previous closing tag, and a missing closing tag ends the scan of that
                ' line.
                Do While iStart >= 0
                    iStart = sLine.IndexOf("<loc>", iEnd + 1)
                    If iStart >= 0 Then
                        iEnd = sLine.IndexOf("</loc>", iStart + 1)
                        If iEnd > 0 Then
                            swURLList.WriteLine(sLine.Substring(iStart + 5, iEnd - iStart - 5))
                            iCount = iCount + 1
                        Else
                            iStart = -1
                        End If
                    End If
                Loop
                sLine = srInput.ReadLine()
            Loop
            srInput.Close()
        Next
        swURLList.Close()
        MsgBox(iCount & " profile URLs extracted")
    End Sub
    ''' <summary>
    ''' Handles the .htm files of a folder before recursing into its subfolders, depth first, all
    ''' writing to the one shared writer.
    ''' </summary>
    Public Sub ExtractMendeleySocSciBotCrawlUserInfoFromSocSciBotCrawl(ByRef sRootFolder As String, ByRef swOut As System.IO.StreamWriter, ByRef frmSearch As Search)
        For Each sHTMLPageFileName As String In System.IO.Directory.GetFiles(sRootFolder, "*.htm")
            ExtractMendeleySocSciBotCrawlAuthorInfoFromSocSciBotSavedPage1(sHTMLPageFileName, swOut, frmSearch)
        Next sHTMLPageFileName
        For Each sSubFolder As String In System.IO.Directory.GetDirectories(sRootFolder)
            ExtractMendeleySocSciBotCrawlUserInfoFromSocSciBotCrawl(sSubFolder, swOut, frmSearch)
        Next sSubFolder
    End Sub
    ''' <summary>
    ''' The same depth-first walk for publication pages, passing the identification text down
    ''' unchanged.
    ''' </summary>
    Public Sub ExtractMendeleySocSciBotCrawlPublicationInfo(ByRef sFolder As String, ByRef sPublicationIdentificationText As String, ByRef swOut As System.IO.StreamWriter, ByRef frmSearch As Search)
        For Each sHTMLPageFileName As String In System.IO.Directory.GetFiles(sFolder, "*.htm")
            ExtractMendeleySocSciBotCrawlPublicationInfoFromSocSciBotSavedPage(sHTMLPageFileName, sPublicationIdentificationText, swOut, frmSearch)
        Next sHTMLPageFileName
        For Each sSubFolder As String In System.IO.Directory.GetDirectories(sFolder)
            ExtractMendeleySocSciBotCrawlPublicationInfo(sSubFolder, sPublicationIdentificationText, swOut, frmSearch)
        Next sSubFolder
    End Sub
    ''' <summary>
    ''' The Static counters run across every folder of the walk and across later walks in the same
    ''' session; the caption is updated on every 100th page. Pages without the profile URL marker
    ''' are skipped.
    ''' </summary>
    Public Sub ExtractMendeleySocSciBotCrawlAuthorInfoFromSocSciBotSavedPage1(ByRef sHTMLFileName As String, ByRef swOut As System.IO.StreamWriter, ByRef frmSearch As Search)
        Static iProfilePageCount As Integer
        Static iMendeleyFileCount As Integer
        iProfilePageCount = iProfilePageCount + 1
        If iProfilePageCount Mod 100 = 0 Then
            frmSearch.Text = iMendeleyFileCount & "/" & iProfilePageCount & " Mendeley profiles/checked"
            System.Windows.Forms.Application.DoEvents()
        End If
        Dim sHTML As String
        Dim srStream As New IO.StreamReader(sHTMLFileName)
        sHTML = srStream.ReadToEnd
        srStream.Close()
        If sHTML.IndexOf(".mendeley.com/profiles/") < 0 Then Exit Sub
        iMendeleyFileCount = iMendeleyFileCount + 1
        Call ExtractMendeleySocSciBotCrawlAuthorInfoFromSocSciBotSavedPage2(sHTML, swOut)
    End Sub
    ''' <summary>
    ''' The same pattern for publication pages: only pages containing sPublicationIdentificationText
    ''' are parsed, by the two-argument overload.
    ''' </summary>
    Public Sub ExtractMendeleySocSciBotCrawlPublicationInfoFromSocSciBotSavedPage(ByRef sHTMLFileName As String, ByRef sPublicationIdentificationText As String, ByRef swOut As System.IO.StreamWriter, ByRef frmSearch As Search)
        Static iFileCount As Integer
        Static iMatchCount As Integer
        iFileCount = iFileCount + 1
        If iFileCount Mod 100 = 0 Then
            frmSearch.Text = iMatchCount & "/" & iFileCount & " Mendeley files matching/checked"
            System.Windows.Forms.Application.DoEvents()
        End If
        Dim sHTML As String
        Dim srStream As New IO.StreamReader(sHTMLFileName)
        sHTML = srStream.ReadToEnd
        srStream.Close()
        If sHTML.IndexOf(sPublicationIdentificationText) < 0 Then Exit Sub
        iMatchCount = iMatchCount + 1
        Call ExtractMendeleySocSciBotCrawlPublicationInfoFromSocSciBotSavedPage(sHTML, swOut)
    End Sub
    ''' <summary>
    ''' The header columns must stay in the order
    ''' ExtractMendeleySocSciBotCrawlAuthorInfoFromSocSciBotSavedPage2 writes its fields.
    ''' </summary>
    Public Sub ExtractMendeleySocSciBotCrawlAuthorInfoFromSocSciBotCrawl(ByVal sRootFolder As String, ByVal sSaveFileName As String, ByRef frmSearch As Search)
        Dim swOut As New System.IO.StreamWriter(sSaveFileName)
        swOut.WriteLine("Date" & vbTab & "Author" & vbTab & "Location" & vbTab & "Field" & vbTab & "Interests" & vbTab & "email" & vbTab & "URL")
        Call ExtractMendeleySocSciBotCrawlUserInfoFromSocSciBotCrawl(sRootFolder, swOut, frmSearch)
        swOut.Close()
    End Sub
    ''' <summary>
    ''' Cuts seven profile fields out of one page between fixed HTML markers and writes them as one
    ''' tab-separated row.
    ''' </summary>
    Public Sub ExtractMendeleySocSciBotCrawlAuthorInfoFromSocSciBotSavedPage2(ByRef sHTML As String, ByRef swOut As System.IO.StreamWriter)
        Dim sProfileURL As String
        Dim sAuthorName As String
        Dim sEmail As String
        Dim sLocation As String
        Dim sInterests As String
        Dim sResearchField As String
        Dim sDate As String

        'Get author info
        sAuthorName = modBasicFileOperations.s_StripLfCrTab(WoSandScopus.s_StripTagsFromHTML(WoSandScopus.s_ExtractTextAfterStarterTextBetweenTwoStrings(sHTML, "<div class=""profile_main_info_right"">", "<h1 class=""underlined"">", "</h1>"))).Trim
        sDate = modBasicFileOperations.s_StripLfCrTab(WoSandScopus.s_ExtractTextBetweenTwoStrings(sHTML, "<DOCHDR>", "Date: ")).Trim
        sProfileURL = modBasicFileOperations.s_StripLfCrTab(WoSandScopus.s_ExtractTextAfterStarterTextBetweenTwoStrings(sHTML, "<td class=""ci_title"">Webpage:</td>", " href='", "'>")).Trim
        sEmail = modBasicFileOperations.s_StripLfCrTab(WoSandScopus.s_ExtractTextAfterStarterTextBetweenTwoStrings(sHTML, "<td class=""ci_title"">E-mail:</td>", ".belink_red(", """&#")).Trim
        If sEmail.Length > 5 Then
            sEmail = sEmail.Substring(1, sEmail.Length - 3)
            Dim iPos As Integer = sEmail.IndexOf("""" & ", """)
            If iPos > 0 Then
                sEmail = sEmail.Substring(0, iPos) & "@" & sEmail.Substring(iPos + 4)
            End If
            sEmail = sEmail.Replace("""" & ", """, ".")
        End If
        sLocation = modBasicFileOperations.s_StripLfCrTab(WoSandScopus.s_ExtractTextBetweenTwoStrings(sHTML, "<span class=""location_name"">", "</span>")).Trim
        sInterests = modBasicFileOperations.s_StripLfCrTab(WoSandScopus.s_StripTagsFromHTML(WoSandScopus.s_ExtractTextAfterStarterTextBetweenTwoStrings(sHTML, "<a name=""research_interests""></a>", "<span class=""text-minor"">", "</span>"))).Trim
        If sInterests.IndexOf("No research interests") >= 0 Then
            sInterests = "None"
        End If
        sResearchField = modBasicFileOperations.s_StripLfCrTab(WoSandScopus.s_StripTagsFromHTML(WoSandScopus.s_ExtractTextAfterStarterTextBetweenTwoStrings(sHTML, "<span class=""bold"">", "Research field: ", "</span>"))).Trim
        ' A row is written when any field was found, except for pages whose author heading
        ' contains "'s Publications".
        If (sAuthorName <> "" OrElse sLocation <> "" OrElse sResearchField <> "" OrElse sInterests <> "" OrElse sEmail <> "" OrElse sProfileURL <> "") AndAlso sAuthorName.IndexOf("'s Publications") < 0 Then
            swOut.WriteLine(sDate & vbTab & sAuthorName & vbTab & sLocation & vbTab & sResearchField & vbTab & sInterests & vbTab & sEmail & vbTab & sProfileURL)
        End If
    End Sub
    ''' <summary>
    ''' The header order must match the row written by the two-argument
    ''' ExtractMendeleySocSciBotCrawlPublicationInfoFromSocSciBotSavedPage: seven descriptive
    ''' columns, then 26 discipline, 15 status and 6 country columns.
    ''' </summary>
    Public Sub ExtractMendeleySocSciBotCrawlPublicationInfo(ByVal sRootFolder As String, ByVal sPublicationIdentificationText As String, ByVal sSaveFileName As String, ByRef frmSearch As Search)
        Dim swOut As New System.IO.StreamWriter(sSaveFileName)
        swOut.WriteLine("Title" & vbTab & "Author" & vbTab & "Year" & vbTab & "Publisher" & vbTab & "ISBN" & vbTab & "Category" & vbTab & "Readers" & vbTab & _
"Philosophy" & vbTab & _
"Sports and Recreation" & vbTab & _
"Astronomy / Astrophysics / Space Science" & vbTab & _
"Arts and Literature" & vbTab & _
"Earth Sciences" & vbTab & _
"Design" & vbTab & _
"Chemistry" & vbTab & _
"Psychology" & vbTab & _
"Mathematics" & vbTab & _
"Physics" & vbTab & _
"Biological Sciences" & vbTab & _
"Management Science" & vbTab & _
"Education" & vbTab & _
"Medicine" & vbTab & _
"Linguistics" & vbTab & _
"Law" & vbTab & _
"Materials Science" & vbTab & _
"Business Administration" & vbTab & _
"Economics" & vbTab & _
"Environmental Sciences" & vbTab & _
"Humanities" & vbTab & _
"Social Sciences" & vbTab & _
"Computer and Information Science" & vbTab & _
"Engineering" & vbTab & _
"Electrical and Electronic Engineering" & vbTab & _
"Other disciplines" & vbTab & _
"PostDoc" & vbTab & _
"Doctoral Student" & vbTab & _
"Other Professional" & vbTab & _
"Researcher Nonacademic" & vbTab & _
"Student Postgrad" & vbTab & _
"Assistant Professor" & vbTab & _
"Lecturer" & vbTab & _
"Senior Lecturer" & vbTab & _
"Librarian" & vbTab & _
"Professor" & vbTab & _
"Researcher (at an Academic Institution)" & vbTab & _
"PhD Student" & vbTab & _
"Student (Batchelors)" & vbTab & _
"Student (Masters)" & vbTab & _
"Other statuses" & vbTab & _
"Germany" & vbTab & _
"Netherlands" & vbTab & _
"Canada" & vbTab & _
"United Kingdom" & vbTab & _
"United States" & vbTab & _
"Other Countries" _
)
        Call ExtractMendeleySocSciBotCrawlPublicationInfo(sRootFolder, sPublicationIdentificationText, swOut, frmSearch)
        swOut.Close()
    End Sub
    ''' <summary>
    ''' Reads title, authors, date, publisher, ISBN, category and reader count from one page, then
    ''' the discipline, status and country percentages. Any variable the extractors do not set stays
    ''' Nothing and is written as an empty cell, so every row keeps the full column count.
    ''' </summary>
    Public Sub ExtractMendeleySocSciBotCrawlPublicationInfoFromSocSciBotSavedPage(ByRef sHTML As String, ByRef swOut As System.IO.StreamWriter)
        'In:  HTML file downloaded by SocSciBot as a browsable archive of a crawl
        'Out: text lines containing readers column plus 3,4 or 5 data points
        Dim sTitle As String = WoSandScopus.s_ExtractMetaTagContentNoSlashEnd(sHTML, "dc.title")
        Dim sAuthors As String = WoSandScopus.s_ExtractMetaTagContentNoSlashEnd(sHTML, "citation_authors")
        Dim sDate As String = WoSandScopus.s_ExtractMetaTagContentNoSlashEnd(sHTML, "dc.date")
        Dim sPublisher As String = WoSandScopus.s_ExtractMetaTagContentNoSlashEnd(sHTML, "dc.publisher")

        Dim sISBN As String = WoSandScopus.s_ExtractMetaTagContentNoSlashEnd(sHTML, "citation_isbn")
        Dim sCategory As String = WoSandScopus.s_ExtractTextBetweenTwoStrings(sHTML, "itemprop=""genre"" content=""", """ />")
        Dim iReaders As String = WoSandScopus.s_ExtractTextBetweenTwoStrings(sHTML, "id=""total-reader-count""><b>", "</b>")
        Dim sPhilosophy As String
        Dim sSports As String
        Dim sAstronomy As String
        Dim sArtsLiterature As String
        Dim sEarthSciences As String
        Dim sDesign As String
        Dim sChemistry As String
        Dim sPsychology As String
        Dim sMathematics As String
        Dim sPhysics As String
        Dim sBiologicalSciences As String
        Dim sManagementScience As String
        Dim sEducation As String
        Dim sMedicine As String
        Dim sLinguistics As String
        Dim sLaw As String
        Dim sMaterialsScience As String
        Dim sBusinessAdministration As String
        Dim sEconomics As String
        Dim sEnvironmentalSciences As String
        Dim sHumanities As String
        Dim sSocialSciences As String
        Dim sComputerInfoScience As String
        Dim sEngineering As String
        Dim sElectrical As String
        Dim sOtherDisciplines As String
        Call ExtractMendeleyDisciplines(sHTML, sPhilosophy, sSports, sAstronomy, sArtsLiterature, sEarthSciences, sDesign, sChemistry, sPsychology, sMathematics, sPhysics, sBiologicalSciences, sManagementScience, sEducation, sMedicine, sLinguistics, sLaw, sMaterialsScience, sBusinessAdministration, sEconomics, sEnvironmentalSciences, sHumanities, sSocialSciences, sComputerInfoScience, sEngineering, sElectrical, sOtherDisciplines)
        Dim sPostDoc As String
        Dim sDoctoralStudent As String
        Dim sOtherProfessional As String
        Dim sResearcherNonAcademic As String
        Dim sStudentPostgrad As String
        Dim sAssistantProfessor As String
        Dim sLecturer As String
        Dim sSeniorLecturer As String
        Dim sLibrarian As String
        Dim sProfessor As String
        Dim sResearcherAcademic As String
        Dim sPhD As String
        Dim sBatchelor As String
        Dim sMasters As String
        Dim sOtherStatus As String
        Call ExtractMendeleyStatuses(sHTML, sPostDoc, sDoctoralStudent, sOtherProfessional, sResearcherNonAcademic, sStudentPostgrad, sAssistantProfessor, sLecturer, sSeniorLecturer, sLibrarian, sProfessor, sResearcherAcademic, sPhD, sBatchelor, sMasters, sOtherStatus)

        Dim sGermany As String
        Dim sNetherlands As String
        Dim sCanada As String
        Dim sUnitedKingdom As String
        Dim sUnitedStates As String
        Dim sOtherCountry As String
        Call ExtractMendeleyCountries(sHTML, sGermany, sNetherlands, sCanada, sUnitedKingdom, sUnitedStates, sOtherCountry)

        swOut.WriteLine(sTitle & vbTab & sAuthors & vbTab & sDate & vbTab & sPublisher & vbTab & sISBN & vbTab & sCategory & vbTab & iReaders & vbTab & sPhilosophy & vbTab & sSports & vbTab & sAstronomy & vbTab & sArtsLiterature & vbTab & sEarthSciences & vbTab & sDesign & vbTab & sChemistry & vbTab & sPsychology & vbTab & sMathematics & vbTab & sPhysics & vbTab & sBiologicalSciences & vbTab & sManagementScience & vbTab & sEducation & vbTab & sMedicine & vbTab & sLinguistics & vbTab & sLaw & vbTab & sMaterialsScience & vbTab & sBusinessAdministration & vbTab & sEconomics & vbTab & sEnvironmentalSciences & vbTab & sHumanities & vbTab & sSocialSciences & vbTab & sComputerInfoScience & vbTab & sEngineering & vbTab & sElectrical & vbTab & sOtherDisciplines & vbTab & sPostDoc & vbTab & sDoctoralStudent & vbTab & sOtherProfessional & vbTab & sResearcherNonAcademic & vbTab & sStudentPostgrad & vbTab & sAssistantProfessor & vbTab & sLecturer & vbTab & sSeniorLecturer & vbTab & sLibrarian & vbTab & sProfessor & vbTab & sResearcherAcademic & vbTab & sPhD & vbTab & sBatchelor & vbTab & sMasters & vbTab & sOtherStatus & vbTab & sGermany & vbTab & sNetherlands & vbTab & sCanada & vbTab & sUnitedKingdom & vbTab & sUnitedStates & vbTab & sOtherCountry)
    End Sub
    ''' <summary>
    ''' Scans the section between the "by Discipline" and "by Academic Status" headings. For each
    ''' reader-stats-figure div, the percentage is the text after the div's "&gt;" up to "%", and
    ''' the discipline is the link text after ]}"&gt; up to "&lt;/a&gt;"; a figure 12% labelled Law
    ''' sets sLaw to "12". Other names are appended to sOtherDisciplines as "name: value;". If a
    ''' marker is missing the sub stops, and outputs not yet set keep their values.
    ''' </summary>
    Public Sub ExtractMendeleyDisciplines(ByRef sHTML As String, ByRef sPhilosophy As String, ByRef sSports As String, ByRef sAstronomy As String, ByRef sArtsLiterature As String, ByRef sEarthSciences As String, ByRef sDesign As String, ByRef sChemistry As String, ByRef sPsychology As String, ByRef sMathematics As String, ByRef sPhysics As String, ByRef sBiologicalSciences As String, ByRef sManagementScience As String, ByRef sEducation As String, ByRef sMedicine As String, ByRef sLinguistics As String, ByRef sLaw As String, ByRef sMaterialsScience As String, ByRef sBusinessAdministration As String, ByRef sEconomics As String, ByRef sEnvironmentalSciences As String, ByRef sHumanities As String, ByRef sSocialSciences As String, ByRef sComputerInfoScience As String, ByRef sEngineering As String, ByRef sElectrical As String, ByRef sOtherDisciplines As String)
        'In:  html block including disciplines and readers
        'Out: disciplines as percentage strings
        Dim iPos As Integer
        Dim sPercent As String
        Dim iPosStart As Integer
        Dim iPosEnd As Integer
        Dim iPos2 As Integer
        Dim iPosItemEnd As Integer
        Dim sString As String
        iPos = sHTML.IndexOf("<div class=""text-minor reader-count-by"">by Discipline</div>")
        If iPos < 0 Then Exit Sub
        ' 59 is the length of the discipline heading marker, so the search continues just after
        ' it.
        iPos = iPos + 59
        iPos2 = sHTML.IndexOf("<div class=""text-minor reader-count-by"">by Academic Status</div>", iPos)
        If iPos2 < 0 Then Exit Sub
        iPos = sHTML.IndexOf("<div class=""reader-stats-figure"">", iPos)
        ' iPos must stay inside the section; the loop ends at the first figure past the next
        ' heading or when none is left.
        Do While iPos > 0 AndAlso iPos < iPos2 'found
            'Extract value containing "%
            iPos = sHTML.IndexOf(">", iPos + 1) + 1
            iPosEnd = sHTML.IndexOf("%", iPos)
            If iPosEnd < 0 Then Exit Sub
            iPosStart = sHTML.IndexOf("]}"">", iPosEnd)
            If iPosStart < 0 Then Exit Sub
            iPosStart = iPosStart + 4
            iPosItemEnd = sHTML.IndexOf("</a>", iPosStart)
            ' An item whose closing tag lies beyond the section end ends the list.
            If iPosItemEnd < 0 OrElse iPosItemEnd > iPos2 Then Exit Sub
            sString = sHTML.Substring(iPosStart, iPosItemEnd - iPosStart)
            sPercent = sHTML.Substring(iPos, iPosEnd - iPos)
            'Identify discipline
            Select Case sString
                Case "Sports and Recreation" : sSports = sPercent
                Case "Philosophy" : sPhilosophy = sPercent
                Case "Astronomy / Astrophysics / Space Science" : sAstronomy = sPercent
                Case "Arts and Literature" : sArtsLiterature = sPercent
                Case "Earth Sciences" : sEarthSciences = sPercent
                Case "Design" : sDesign = sPercent
                Case "Chemistry" : sChemistry = sPercent
                Case "Psychology" : sPsychology = sPercent
                Case "Mathematics" : sMathematics = sPercent
                Case "Physics" : sPhysics = sPercent
                Case "Biological Sciences" : sBiologicalSciences = sPercent
                Case "Management Science / Operations Research" : sManagementScience = sPercent
                Case "Education" : sEducation = sPercent
                Case "Medicine" : sMedicine = sPercent
                Case "Linguistics" : sLinguistics = sPercent
                Case "Law" : sLaw = sPercent
                Case "Materials Science" : sMaterialsScience = sPercent
                Case "Economics" : sEconomics = sPercent
                Case "Business Administration" : sBusinessAdministration = sPercent
                Case "Environmental Sciences" : sEnvironmentalSciences = sPercent
                Case "Humanities" : sHumanities = sPercent
                Case "Social Sciences" : sSocialSciences = sPercent
                Case "Computer and Information Science" : sComputerInfoScience = sPercent
                Case "Electrical and Electronic Engineering" : sElectrical = sPercent
                Case "Engineering" : sEngineering = sPercent
                Case Else : sOtherDisciplines = sOtherDisciplines & sString & ": " & sPercent & ";"
            End Select
            ' The next figure is searched after this item's "</a>", so no figure is read twice.
            iPos = sHTML.IndexOf("<div class=""reader-stats-figure"">", iPosItemEnd)
        Loop
    End Sub
    Public Sub ExtractMendeleyStatuses(ByRef sHTML As String, ByRef sPostDoc As String, ByRef sDoctoralStudent As String, ByRef sOtherProfessional As String, ByRef sResearcherNonAcademic As String, ByRef sStudentPostgrad As String, ByRef sAssistantProfessor As String, ByRef sLecturer As String, ByRef sSeniorLecturer As String, ByRef sLibrarian As String, ByRef sProfessor As String, ByRef sResearcherAcademic As String, ByRef sPhD As String, ByRef sBatchelor As String, ByRef sMasters As String, ByRef sOtherStatus As String)
        'In:  html block including status and readers
        'Out: statuses as percentage strings
        Dim iPos As Integer
        Dim sPercent As String
        Dim iPosStart As Integer
        Dim iPosEnd As Integer
        Dim sString As String
        Dim iPos2 As Integer
        Dim iPosItemEnd As Integer
        ' The same walk over the section between the "by Academic Status" and "by Country"
        ' headings, but each label runs from two characters after "%" up to "</div>". "Associate
        ' Professor" has no column of its own and is appended to sOtherStatus like any unknown
        ' label.
        iPos = sHTML.IndexOf("<div class=""text-minor reader-count-by"">by Academic Status</div>")
        If iPos < 0 Then Exit Sub
        iPos = iPos + 59
        iPos2 = sHTML.IndexOf("<div class=""text-minor reader-count-by"">by Country</div>", iPos)
        If iPos2 < 0 Then Exit Sub
        iPos = sHTML.IndexOf("<div class=""reader-stats-figure"">", iPos)
        Do While iPos > 0 AndAlso iPos < iPos2 'found
            'Extract value containing "%
            iPos = sHTML.IndexOf(">", iPos + 1) + 1
            iPosEnd = sHTML.IndexOf("%", iPos)
            If iPosEnd < 0 Then Exit Sub
            ' Plus 2 skips the "%" and the one character after it before the label starts.
            iPosStart = iPosEnd + 2
            iPosItemEnd = sHTML.IndexOf("</div>", iPosStart)
            If iPosItemEnd < 0 OrElse iPosItemEnd > iPos2 Then Exit Sub
            sString = sHTML.Substring(iPosStart, iPosItemEnd - iPosStart)
            sPercent = sHTML.Substring(iPos, iPosEnd - iPos)
            'Identify status
            Select Case sString
                Case "Post Doc" : sPostDoc = sPercent
                Case "Doctoral Student" : sDoctoralStudent = sPercent
                Case "Associate Professor" : sOtherStatus = sOtherStatus & sString & ": " & sPercent & ";"
                Case "Other Professional" : sOtherProfessional = sPercent
                Case "Researcher (at a non-Academic Institution)" : sResearcherNonAcademic = sPercent
                Case "Student (Postgraduate)" : sStudentPostgrad = sPercent
                Case "Assistant Professor" : sAssistantProfessor = sPercent
                Case "Lecturer" : sLecturer = sPercent
                Case "Senior Lecturer" : sSeniorLecturer = sPercent
                Case "Librarian" : sLibrarian = sPercent
                Case "Professor" : sProfessor = sPercent
                Case "Researcher (at an Academic Institution)" : sResearcherAcademic = sPercent
                Case "Ph.D. Student" : sPhD = sPercent
                Case "Student (Bachelor)" : sBatchelor = sPercent
                Case "Student (Master)" : sMasters = sPercent
                Case Else : sOtherStatus = sOtherStatus & sString & ": " & sPercent & ";"
            End Select
            iPos = sHTML.IndexOf("<div class=""reader-stats-figure"">", iPosItemEnd)
        Loop
    End Sub
    ''' <summary>
    ''' The same walk over the "by Country" section, which ends at the next "&lt;/article&gt;"; five
    ''' countries have their own columns and any other is appended to sOtherCountry as "name:
    ''' value;".
    ''' </summary>
    Public Sub ExtractMendeleyCountries(ByRef sHTML As String, ByRef sGermany As String, ByRef sNetherlands As String, ByRef sCanada As String, ByRef sUK As String, ByRef sUnitedStates As String, ByRef sOtherCountry As String)
        'In:  html block including countries and readers
        'Out: countries as percentage strings

        Dim iPos As Integer
        Dim sPercent As String
        Dim iPosStart As Integer
        Dim iPosEnd As Integer
        Dim sString As String
        Dim iPos2 As Integer
        Dim iPosItemEnd As Integer
        iPos = sHTML.IndexOf("<div class=""text-minor reader-count-by"">by Country</div>")
        If iPos < 0 Then Exit Sub
        iPos = iPos + 59
        iPos2 = sHTML.IndexOf("</article>", iPos)
        If iPos2 < 0 Then Exit Sub
        iPos = sHTML.IndexOf("<div class=""reader-stats-figure"">", iPos)
        Do While iPos > 0 AndAlso iPos < iPos2 'found
            'Extract value containing "%
            iPos = sHTML.IndexOf(">", iPos + 1) + 1
            iPosEnd = sHTML.IndexOf("%", iPos)
            If iPosEnd < 0 Then Exit Sub
            iPosStart = iPosEnd + 2
            iPosItemEnd = sHTML.IndexOf("</div>", iPosStart)
            If iPosItemEnd < 0 OrElse iPosItemEnd > iPos2 Then Exit Sub
            sString = sHTML.Substring(iPosStart, iPosItemEnd - iPosStart)
            sPercent = sHTML.Substring(iPos, iPosEnd - iPos)
            Select Case sString
                Case "Germany" : sGermany = sPercent
                Case "Netherlands" : sNetherlands = sPercent
                Case "Canada" : sCanada = sPercent
                Case "United Kingdom" : sUK = sPercent
                Case "United States" : sUnitedStates = sPercent
                Case Else : sOtherCountry = sOtherCountry & sString & ": " & sPercent & ";"
            End Select
            iPos = sHTML.IndexOf("<div class=""reader-stats-figure"">", iPosItemEnd)
        Loop
    End Sub

End Module
