' Talks to the Twitter REST API from a Windows form in three ways: an app-only bearer token, a
' three-step OAuth 1.0 PIN flow that yields a user access token, and HMAC-SHA1 signed search
' requests made with that token. Search responses are parsed by plain string search into the
' parallel tweet arrays below and written out as tab-separated rows, with the raw JSON going to a
' log file. The arrays and igTwitterEntries are shared by every search path: each caller sets the
' count to 0, the parser appends entries from index 1, and PrintTwitterResults writes entries 1 to
' the count. User searches need the request token, then the browser sign-in and PIN, then the
' access token, before any signed query. Paging steps backwards by setting max_id to one below the
' lowest tweet ID already seen.
Imports System.Net
Imports System.IO
Imports System.Text
Imports System.Security.Cryptography
Imports System.Threading

''' <summary>
''' Form whose buttons each run one demo step against the API; every network call runs on the UI
''' thread, so the form does not respond while a request or pause is in progress.
''' </summary>
Public Class OauthTwitterTest

    ''' <summary>
    ''' Matches the upper bound given to each tweet array below.
    ''' </summary>
    Private igMaxTwitterEntries As Integer = 2000
    ''' <summary>
    ''' Number of tweets held in the arrays, which use indices 1 to this count. The parser adds on
    ''' to it, so callers reset it to 0 before each parse, and it must stay at or below 2000, the
    ''' arrays' upper bound.
    ''' </summary>
    Public igTwitterEntries As Integer
    ''' <summary>
    ''' Parallel arrays: one index means the same tweet in every array. A bound of 2000 gives
    ''' indices 0 to 2000, and the parser never fills index 0. IDs are kept as unsigned 64-bit
    ''' numbers so paging can take the lowest one and subtract one.
    ''' </summary>
    Public iugTwitterEntryID(2000) As ULong
    ''' <summary>
    ''' The string fields hold value text as it appears between the quotes in the JSON, with escape
    ''' sequences left undecoded.
    ''' </summary>
    Public sgTwitterEntryPublished(2000) As String
    Public sgTwitterEntryTitle(2000) As String
    Public sgTwitterEntryContent(2000) As String
    Public sgTwitterEntryGeo(2000) As String
    Public sgTwitterEntrySource(2000) As String
    Public sgTwitterEntryAuthorName(2000) As String
    Public sgTwitterEntryAuthorURL(2000) As String
    Public sgTwitterEntryLanguage(2000) As String

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click

    End Sub

    ''' <summary>
    ''' Builds an OAuth 1.0 HMAC-SHA1 signed POST for a status update, printing the signing data,
    ''' header and body to debug output. The response object is fetched but its body is never read.
    ''' </summary>
    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        'OAuth 1.0 status update, kept for reference

        Dim myToken As String
        Dim myTokenSecret As String

        Dim myConsumerKey As String
        Dim myConsumerSecret As String

        myToken = "YOUR_ACCESS_TOKEN"
        myTokenSecret = "YOUR_ACCESS_TOKEN_SECRET"
        myConsumerKey = "YOUR_CONSUMER_KEY"
        myConsumerSecret = "YOUR_CONSUMER_SECRET"

        Const versionNumber As String = "1.0"
        Const signMethod As String = "HMAC-SHA1"

        Dim setNonce As String
        ' The nonce is the Base64 form of the local tick count's digits, so it changes every tick.
        ' For example, ticks "123" become bytes 49 50 51 and then "MTIz".
        setNonce = Convert.ToBase64String(New ASCIIEncoding().GetBytes(DateTime.Now.Ticks.ToString()))


        ' Elapsed time since the Unix epoch, taken in UTC so the local time zone has no effect on
        ' it.
        Dim timeSpan = DateTime.UtcNow - New DateTime(1970, 1, 1, 0, 0, 0, 0, DateTimeKind.Utc)

        ' Convert.ToInt64 rounds the fractional seconds to the nearest whole number, so 99.6
        ' becomes 100. The ToString result converts back to Long on assignment.
        Dim setTimeStamp As Long = Convert.ToInt64(timeSpan.TotalSeconds).ToString()

        Dim apiResource As String = "http://api.twitter.com/1/statuses/update.json"
        Dim status As String = "Updating status via REST API if this works"
        ' The parameters are written in alphabetical order by name, which the signature base
        ' string requires. Only the status text is escaped here; the other values go in as they
        ' are.
        Dim body As [String] = String.Format("oauth_consumer_key={0}&oauth_nonce={1}&oauth_signature_method={2}&oauth_timestamp={3}&oauth_token={4}&oauth_version={5}&status={6}", myConsumerKey, setNonce, signMethod, setTimeStamp, myToken, versionNumber, Uri.EscapeDataString(status))

        ' The whole parameter string is escaped once more, so each '&' becomes %26 and each '='
        ' becomes %3D. Only the two plain '&' characters then separate method, URL and parameters.
        body = "POST" & "&" & Uri.EscapeDataString(apiResource) & "&" & Uri.EscapeDataString(body)
        Debug.Print("Data for Signing to make signature for Oauth1 " & body)

        'The Token Secret needs signing too
        Dim Signingkey As String = Uri.EscapeDataString(myConsumerSecret) & "&" & Uri.EscapeDataString(myTokenSecret)
        Dim hasher = New HMACSHA1(ASCIIEncoding.ASCII.GetBytes(Signingkey))

        ' HMAC-SHA1 gives 20 bytes, so the Base64 signature is always 28 characters, ending in
        ' '='.
        Dim setSignature As String = Convert.ToBase64String(hasher.ComputeHash(ASCIIEncoding.ASCII.GetBytes(body)))

        'And the authLine is only for the OAuth part of the header
        Dim authLine As String = String.Format("OAuth oauth_nonce=""{0}"", oauth_signature_method=""{1}"", " + "oauth_timestamp=""{2}"", oauth_consumer_key=""{3}"", oauth_token=""{4}"", oauth_signature=""{5}"", oauth_version=""{6}""", Uri.EscapeDataString(setNonce), Uri.EscapeDataString(signMethod), Uri.EscapeDataString(CStr(setTimeStamp)), Uri.EscapeDataString(myConsumerKey), Uri.EscapeDataString(myToken), Uri.EscapeDataString(setSignature), Uri.EscapeDataString(versionNumber))
        Debug.Print("Auth Line for use in call to Oauth1 " & authLine)

        'and this is the real message to Twitter, HTTP POST with the body
        Dim PostString As String
        ' The body must carry the same escaped status that was signed above, or the signature no
        ' longer covers what is sent.
        PostString = "status=" & Uri.EscapeDataString(status)
        Debug.Print("Post body with actual text in it " & PostString)

        'Create the web request for Twitter
        Dim request As System.Net.HttpWebRequest
        ' This is a process-wide setting. It makes each POST send its body at once instead of
        ' first waiting for a 100-Continue reply.
        ServicePointManager.Expect100Continue = False

        request = CType(System.Net.WebRequest.Create(apiResource), HttpWebRequest)
        request.Headers.Add("Authorization", authLine)
        request.Method = "POST"

        request.ContentType = "application/x-www-form-urlencoded"

        ' Opening the request stream starts the request, so Method, ContentType and the
        ' Authorization header must all be set before this line.
        Dim stream2 As Stream = request.GetRequestStream()
        Dim content As Byte() = ASCIIEncoding.ASCII.GetBytes(PostString)
        stream2.Write(content, 0, content.Length)

        ' GetResponse raises a WebException for an error status. Nothing here catches it, so such
        ' a failure surfaces from the click handler.
        Dim response As System.Net.HttpWebResponse = CType(request.GetResponse, System.Net.HttpWebResponse)

    End Sub


    ''' <summary>
    ''' Asks for an app-only bearer token using the consumer key and secret, and shows the result.
    ''' </summary>
    Private Sub Button3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button3.Click
        ' Make a bearer token
        Dim myToken As String
        Dim myTokenSecret As String

        Dim myConsumerKey As String
        Dim myConsumerSecret As String

        Dim bearerToken As String

        myToken = "YOUR_ACCESS_TOKEN"
        myTokenSecret = "YOUR_ACCESS_TOKEN_SECRET"

        myConsumerKey = "YOUR_CONSUMER_KEY"
        myConsumerSecret = "YOUR_CONSUMER_SECRET"

        ' The result is either the token or a string starting "FAIL - " with the reason.
        bearerToken = s_GetBearerToken(myConsumerKey, myConsumerSecret)

        ' An InputBox is used rather than a message box because its default text can be selected
        ' and copied.
        InputBox("This is your bearer token from the consumer key and secret", "", bearerToken)

    End Sub


    ''' <summary>
    ''' Posts the client-credentials grant to the OAuth2 token endpoint with Basic authentication,
    ''' then pulls access_token out of the JSON reply by string search. Errors from the response
    ''' stage come back as a "FAIL - " string instead of an exception.
    ''' </summary>
    Private Function s_GetBearerToken(ByRef oauth_consumer_key As String, ByRef oauth_consumer_secret As String) As String

        Dim bearerToken_credentials As String
        Dim bearerTokenCredentialsBase64 As String
        Dim bearer_token_resource_url = "https://api.twitter.com/oauth2/token"

        ' Key and secret are joined by a colon, encoded as UTF-8, then as Base64. For example,
        ' "ab" and "cd" give "ab:cd" and then "YWI6Y2Q=".
        bearerToken_credentials = oauth_consumer_key & ":" & oauth_consumer_secret
        Dim bearerTokenCredentialsByte() As Byte = System.Text.Encoding.UTF8.GetBytes(bearerToken_credentials)
        bearerTokenCredentialsBase64 = Convert.ToBase64String(bearerTokenCredentialsByte)
        Dim bearerTokenCredentialsBase64_full = "Basic " & bearerTokenCredentialsBase64
        ' This is the only form field the token request sends.
        Dim parameter_string = "grant_type=client_credentials"

        ServicePointManager.Expect100Continue = False
        Dim request2 As HttpWebRequest = CType(System.Net.WebRequest.Create(bearer_token_resource_url), HttpWebRequest)
        request2.Headers.Add("Authorization", bearerTokenCredentialsBase64_full)
        request2.Method = "POST"
        request2.ContentType = "application/x-www-form-urlencoded"

        ' Opening and writing the request stream come before the Try below. An error at this stage
        ' therefore reaches the caller as an exception rather than as a FAIL string.
        Dim requestStream2 As Stream = request2.GetRequestStream()
        Dim content2 As Byte() = ASCIIEncoding.ASCII.GetBytes(parameter_string)
        requestStream2.Write(content2, 0, content2.Length)


        Dim bearerTokenWebResponse As WebResponse
        Dim responseStream As Stream ' for the bearer token
        Dim sFeedXML As String = ""
        Dim streamReader As StreamReader
        Dim encoding As System.Text.Encoding

        Try
            ' An error status from the token endpoint arrives here as an exception and is turned
            ' into the FAIL string in the Catch.
            bearerTokenWebResponse = request2.GetResponse
            responseStream = bearerTokenWebResponse.GetResponseStream()
            encoding = System.Text.Encoding.GetEncoding("utf-8")
            streamReader = New StreamReader(responseStream, encoding)

            sFeedXML = ""
            Dim sBearerToken As String = ""
            sFeedXML = streamReader.ReadToEnd()
            streamReader.Close()
            bearerTokenWebResponse.Close()

            Dim iIndex_BearerToken_Start As Integer
            Dim iIndex_BearerToken_End As Integer

            'the token starts after "access_token":" and ends at the next quote
            iIndex_BearerToken_Start = sFeedXML.IndexOf("access_token"":""")
            ' A match at position 0 is handled the same as no match.
            If iIndex_BearerToken_Start > 0 Then
                iIndex_BearerToken_Start = iIndex_BearerToken_Start + 15
                iIndex_BearerToken_End = sFeedXML.IndexOf("""", iIndex_BearerToken_Start + 1)
                If iIndex_BearerToken_End > 0 Then
                    ' The length is end minus start, which leaves out the closing quote.
                    sBearerToken = sFeedXML.Substring(iIndex_BearerToken_Start, iIndex_BearerToken_End - iIndex_BearerToken_Start)
                    Return sBearerToken
                End If

            End If
            ' The whole reply is added to the failure text so the server's own error can be read.
            Return "FAIL - No bearer token in JSON: " & sFeedXML


        Catch e As Exception
            Return "FAIL - Not able to download bearer token: " & e.Message
        End Try

    End Function

    ''' <summary>
    ''' Runs a single app-only search with a fixed bearer token string. It writes tab-separated rows
    ''' to one file and the raw JSON to a log, and both files are overwritten on each click.
    ''' </summary>
    Private Sub Button4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button4.Click


        Dim swOut As StreamWriter
        swOut = New StreamWriter("F:\twittersearchbearerdemo.txt")
        Dim swLog As StreamWriter
        swLog = New StreamWriter("F:\twittersearchbearerdemolog.txt")


        PrintTwitterResultsHeading(swOut)

        Dim ssearchURL As String
        Dim sBearerToken As String

        ssearchURL = "https://api.twitter.com/1.1/search/tweets.json?q=dalrito"
        sBearerToken = "YOUR_BEARER_TOKEN"


        ' Reset because the parser adds to the existing count.
        igTwitterEntries = 0
        WriteSearchResultsToFile(ssearchURL, sBearerToken, swOut, swLog)

        swOut.Close()
        swLog.Close()


        ' The count covers just the one page this search returned.
        MsgBox("Saved " + CStr(igTwitterEntries) + " records")

    End Sub

    ''' <summary>
    ''' Makes one bearer-token GET, parses the reply into the arrays, and writes the rows under the
    ''' label "Test". A FAIL string has no tweet marker, so it adds no rows, but it still goes to
    ''' the log.
    ''' </summary>
    Private Sub WriteSearchResultsToFile(ByRef sSearchURL As String, ByRef sBearerToken As String, ByRef swOut As StreamWriter, ByRef swLog As StreamWriter)

        Dim sJSON As String

        sJSON = s_RunTwitterApplicationOnlyQuery(sSearchURL, sBearerToken)

        b_ExtractTweetsFromTwitterSearchJSON(sJSON)

        Dim sLabel As String
        sLabel = "Test"
        PrintTwitterResults(sLabel, swOut)

        ' The raw response is logged after the rows, so the log can later be parsed again by
        ' Button9.
        If Not swLog Is Nothing Then swLog.WriteLine(sJSON)

    End Sub

    ''' <summary>
    ''' Fetches the first page for sSearchURL, then keeps asking for older pages with max_id set one
    ''' below the lowest ID seen. It stops when the last page had 90 tweets or fewer, no lowest ID
    ''' is known, or iMaxPagesToGet pages have been requested. Each page's rows are written by the
    ''' callee. iTotalResultsSaved adds up the page counts, and the form's title bar shows progress.
    ''' </summary>
    Private Sub WriteAllAvailableSearchResultsToFileWithUserAccessToken(ByRef sSearchURL As String, ByVal iMaxPagesToGet As Integer, ByRef oauth_consumer_key As String, ByRef oauth_consumer_secret As String, ByRef sAccess_oauth_token As String, ByRef sAccess_oauth_token_secret As String, ByRef swOut As StreamWriter, ByRef swLog As StreamWriter, ByRef iQueriesLeft As Integer, ByRef iRateLimitResetSecs As Integer, ByRef iMinID As ULong, ByRef iMaxID As ULong, ByRef iTotalResultsSaved As Integer, ByRef frmForm As Form)

        Dim iPagesSearched As Integer
        Dim sNextQueryURL As String

        iPagesSearched = 1
        igTwitterEntries = 0
        frmForm.Text = sSearchURL
        ' DoEvents lets the new title repaint, because the caller's thread stays busy until every
        ' page is done.
        System.Windows.Forms.Application.DoEvents()

        WriteSearchResultsToFileWithUserAccessToken(sSearchURL, oauth_consumer_key, oauth_consumer_secret, sAccess_oauth_token, sAccess_oauth_token_secret, swOut, swLog, iQueriesLeft, iRateLimitResetSecs, iMinID, iMaxID)
        iTotalResultsSaved = igTwitterEntries

        ' A page of 90 tweets or fewer is taken as the last one. For example, pages of 100, 100
        ' and 40 stop after the third, for 240 in total, provided iMaxPagesToGet is at least 3.
        Do While igTwitterEntries > 90 And CDec(iMinID) > 0 And iPagesSearched < iMaxPagesToGet

            ' have a rest if rate-limited
            If iQueriesLeft < 1 Then

                frmForm.Text = "No queries left rate limited: pausing 5 mins from " & Format(Now(), "General Date")
                System.Windows.Forms.Application.DoEvents()
                Thread.Sleep(300000)

            End If

            ' Cleared so the count holds only the next page, which both the running total and the
            ' loop test read.
            igTwitterEntries = 0
            ' The arithmetic is done through Decimal, and the loop guard keeps the result at zero
            ' or more. A lowest ID of 1000 gives max_id=999, so the tweet already saved with ID
            ' 1000 is not asked for again.
            iMinID = CULng(CDec(iMinID) - 1)
            iPagesSearched = iPagesSearched + 1
            frmForm.Text = CStr(iPagesSearched) & ": " & iMinID & " " & sSearchURL

            System.Windows.Forms.Application.DoEvents()

            ' Each URL is built from the original sSearchURL, so only one max_id parameter is ever
            ' present.
            sNextQueryURL = sSearchURL & "&max_id=" & CStr(iMinID)
            WriteSearchResultsToFileWithUserAccessToken(sNextQueryURL, oauth_consumer_key, oauth_consumer_secret, sAccess_oauth_token, sAccess_oauth_token_secret, swOut, swLog, iQueriesLeft, iRateLimitResetSecs, iMinID, iMaxID)
            iTotalResultsSaved = iTotalResultsSaved + igTwitterEntries
        Loop

    End Sub

    ''' <summary>
    ''' Runs the signed user-token query again every five minutes for as long as it reports a
    ''' rate-limit error. It then parses the reply, sets iMinID and iMaxID from the tweets just
    ''' added, and writes the rows and the raw JSON. When no tweets were parsed, iMinID and iMaxID
    ''' keep the values they came in with.
    ''' </summary>
    Private Sub WriteSearchResultsToFileWithUserAccessToken(ByRef sSearchURL As String, ByRef oauth_consumer_key As String, ByRef oauth_consumer_secret As String, ByRef sAccess_oauth_token As String, ByRef sAccess_oauth_token_secret As String, ByRef swOut As StreamWriter, ByRef swLog As StreamWriter, ByRef iQueriesLeft As Integer, ByRef iRateLimitResetSecs As Integer, ByRef iMinID As ULong, ByRef iMaxID As ULong)

        Dim sJSON As String
        Dim bRateLimitError As Boolean
        Dim iTweet As Integer

        bRateLimitError = False
        Do
            sJSON = s_RunTwitterQueryWithUserAccessToken(sSearchURL, sAccess_oauth_token, sAccess_oauth_token_secret, oauth_consumer_key, oauth_consumer_secret, iQueriesLeft, iRateLimitResetSecs, bRateLimitError)
            If bRateLimitError Then
                System.Windows.Forms.Application.DoEvents()
                Thread.Sleep(300000)
                System.Windows.Forms.Application.DoEvents()
            End If
        Loop While bRateLimitError ' no point carrying on and getting access error
        ' Other failures return "" with no rate-limit flag, so the parser finds nothing and adds
        ' no rows.
        b_ExtractTweetsFromTwitterSearchJSON(sJSON)

        If igTwitterEntries > 0 Then
            ' Starts from the first entry and compares the rest with it. IDs 50, 20 and 70 give a
            ' minimum of 20 and a maximum of 70.
            iMinID = iugTwitterEntryID(1)
            iMaxID = iMinID
            For iTweet = 2 To igTwitterEntries
                If iMinID > iugTwitterEntryID(iTweet) Then iMinID = iugTwitterEntryID(iTweet)
                If iMaxID < iugTwitterEntryID(iTweet) Then iMaxID = iugTwitterEntryID(iTweet)
            Next iTweet

        End If

        Dim sLabel As String
        sLabel = "Test"
        PrintTwitterResults(sLabel, swOut)


        If Not swLog Is Nothing Then swLog.WriteLine(sJSON)

    End Sub

    ''' <summary>
    ''' Column order here must match the field order in PrintTwitterResults.
    ''' </summary>
    Friend Sub PrintTwitterResultsHeading(ByRef swOut As StreamWriter)
        swOut.WriteLine("Label" & vbTab & "EntryID" & vbTab & "Published" & vbTab & "Title" & vbTab & "Content" & vbTab & "Geo" & vbTab & "Source" & vbTab & "AuthorName" & vbTab & "AuthorURL" & vbTab & "Language")
    End Sub

    ''' <summary>
    ''' Sends a signed GET for sFullURL using the user's access token and returns the body. On
    ''' success it also updates the rate-limit values. On failure it returns "", setting
    ''' bRateLimitError only when the error text contains 429. One nonce and one timestamp go into
    ''' both the signature and the header, which must agree.
    ''' </summary>
    Friend Function s_RunTwitterQueryWithUserAccessToken(ByRef sFullURL As String, ByRef oauth_token As String, ByRef oauth_token_secret As String, ByRef oauth_consumer_key As String, ByRef oauth_consumer_secret As String, ByRef iQueriesLeft As Integer, ByRef iRateLimitResetSecs As Integer, ByRef bRateLimitError As Boolean) As String

        Const versionNumber As String = "1.0"
        Const signMethod As String = "HMAC-SHA1"

        Dim setNonce As String
        setNonce = Convert.ToBase64String(New ASCIIEncoding().GetBytes(DateTime.Now.Ticks.ToString()))
        Dim timeSpan = DateTime.UtcNow - New DateTime(1970, 1, 1, 0, 0, 0, 0, DateTimeKind.Utc)
        Dim setTimeStamp As Long = Convert.ToInt64(timeSpan.TotalSeconds).ToString()
        Dim response As Stream
        Dim setSignature As String

        Dim sFullResponse As String
        Dim streamReader As StreamReader
        Dim encoding As System.Text.Encoding

        Dim authLine As String
        Dim req As HttpWebRequest


        Dim APIResource As String = "https://api.twitter.com/1.1/search/tweets.json"

        ' The query parameters of sFullURL become part of the signature. Any change to the URL
        ' after this line would make the signature no longer match.
        setSignature = s_MakeTwitterSearchSignature(sFullURL, oauth_consumer_secret, oauth_token_secret, oauth_consumer_key, setNonce, signMethod, setTimeStamp, oauth_token, versionNumber)

        ' And the authLine is only for the OAuth part of the header
        authLine = "OAuth oauth_consumer_key=""" & Uri.EscapeDataString(oauth_consumer_key) & """, " &
                "oauth_nonce=""" & Uri.EscapeDataString(setNonce) & """, " &
                "oauth_signature=""" & Uri.EscapeDataString(setSignature) & """, " &
                "oauth_signature_method=""" & Uri.EscapeDataString(signMethod) & """, " &
                "oauth_timestamp=""" & Uri.EscapeDataString(setTimeStamp) & """, " &
                "oauth_token=""" & Uri.EscapeDataString(oauth_token) & """, " &
                "oauth_version=""" & Uri.EscapeDataString(versionNumber) & """"

        ' Create the web request for the Twitter search
        ServicePointManager.Expect100Continue = False
        ' The request goes to the full URL, query included, which is the same query that was
        ' signed.
        req = CType(System.Net.WebRequest.Create(sFullURL), HttpWebRequest)

        req.Headers.Add("Authorization", authLine)
        req.Method = "GET"

        req.ContentType = "application/x-www-form-urlencoded"


        Try
            Dim res2 As WebResponse = req.GetResponse ' the header holds iQueriesLeft and iRateLimitResetSecs
            response = res2.GetResponseStream()

            encoding = System.Text.Encoding.GetEncoding("utf-8")

            streamReader = New StreamReader(response, encoding)
            sFullResponse = ""
            sFullResponse = streamReader.ReadToEnd()
            streamReader.Close()
            res2.Close()

            ' The rate-limit figures are read from this response's headers after its body has been
            ' read.
            GetRateLimitInfoFromHeader(res2, iQueriesLeft, iRateLimitResetSecs)
            bRateLimitError = False
            Return sFullResponse

        Catch e As Exception

            ' The status code appears in the exception's message text, so a rate-limit refusal is
            ' told apart by finding "429" there.
            If e.Message.IndexOf("429") >= 0 Then 'too many requests in 15 mins window
                bRateLimitError = True


            End If

            ' For any failure other than 429 the flag stays False, so the caller does not wait and
            ' retry.
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Copies the remaining-calls count and the reset value from the response headers. Val yields 0
    ''' for text without leading digits, and each header has its own Try, so one failing read does
    ''' not affect the other.
    ''' </summary>
    Private Sub GetRateLimitInfoFromHeader(ByVal response As WebResponse, ByRef iQueriesLeft As Integer, ByRef iRateLimitResetSecs As Integer)

        Try
            iQueriesLeft = Val(response.Headers("X-Rate-Limit-Remaining"))
        Catch e As Exception
            iQueriesLeft = 0
        End Try
        Try
            iRateLimitResetSecs = Val(response.Headers("X-Rate-Limit-Reset"))
        Catch e As Exception
            iRateLimitResetSecs = 0
        End Try

    End Sub

    ''' <summary>
    ''' Sends a GET with the Bearer header and returns the body. On any failure it returns "FAIL - "
    ''' with the URL and the error message instead.
    ''' </summary>
    Private Function s_RunTwitterApplicationOnlyQuery(ByRef resource_url As String, ByRef bearerTokenCredentialsBase64 As String) As String

        Dim bearerToken_Full = "Bearer " & bearerTokenCredentialsBase64

        System.Net.ServicePointManager.Expect100Continue = False
        Dim request3 As System.Net.HttpWebRequest = CType(System.Net.WebRequest.Create(resource_url), HttpWebRequest)
        request3.Headers.Add("Authorization", bearerToken_Full)
        request3.Method = "GET"
        request3.ContentType = "application/x-www-form-urlencoded" '  Not sure this is needed

        Try
            Dim response As WebResponse = request3.GetResponse()
            Dim responseStream As Stream = response.GetResponseStream()
            Dim encoding As System.Text.Encoding = System.Text.Encoding.GetEncoding("utf-8")
            Dim streamReader As StreamReader = New StreamReader(responseStream, encoding)
            Dim sfullresponse As String = ""
            sfullresponse = streamReader.ReadToEnd()
            streamReader.Close()
            response.Close()

            Return sfullresponse

        Catch e As Exception

            Return "FAIL - Not able to get url: " & resource_url & vbCrLf & e.Message

        End Try


    End Function

    ''' <summary>
    ''' Splits the search JSON into one span per tweet, marked by `{"metadata":`, and appends each
    ''' tweet to the arrays after the current count. The return value is always True.
    ''' </summary>
    Friend Function b_ExtractTweetsFromTwitterSearchJSON(ByRef sJson As String) As Boolean
        ' fills the global tweet arrays
        'get Posted = created_at
        'get EntryID = id_str
        'Title and Content = text
        'get Author name = name from user section
        'author url = screen_name

        Dim iIndex As Integer
        Dim iFullIndex As Integer

        ' If there is no marker, or the marker is at position 0, the loop never runs and the
        ' arrays are left unchanged.
        iIndex = sJson.IndexOf("{""metadata"":") ' start of the first tweet

        While iIndex > 0

            ' The search starts 11 characters on, the length of `{"metadata"`, so this tweet's own
            ' marker is skipped. The next tweet's marker begins with a comma.
            iFullIndex = sJson.IndexOf(",{""metadata"":", iIndex + 11) ' start of the next tweet
            If iFullIndex < 0 Then iFullIndex = sJson.Length - 2 ' last tweet ends before the closing }]

            ' The count is raised before clearing, so the new slot holds nothing left over from an
            ' earlier parse.
            igTwitterEntries = igTwitterEntries + 1
            ClearGlobalTweetInfo(igTwitterEntries)

            ' Each field is the first match for its key after the tweet's start, and it must end
            ' within this tweet's span.
            sgTwitterEntryGeo(igTwitterEntries) = s_GetJsonValue(sJson, "coordinates", iIndex, iFullIndex)

            ULong.TryParse(s_GetJsonValue(sJson, "id_str", iIndex, iFullIndex), iugTwitterEntryID(igTwitterEntries)) ' not Val: a Double keeps only about 16 of the 19 digits

            sgTwitterEntryPublished(igTwitterEntries) = s_GetJsonValue(sJson, "created_at", iIndex, iFullIndex)

            sgTwitterEntryTitle(igTwitterEntries) = s_GetJsonValue(sJson, "text", iIndex, iFullIndex)

            sgTwitterEntryContent(igTwitterEntries) = s_GetJsonValue(sJson, "text", iIndex, iFullIndex)
            sgTwitterEntrySource(igTwitterEntries) = s_GetJsonValue(sJson, "source", iIndex, iFullIndex)
            ' The search key includes its opening quote, `"name":`, so it cannot match inside
            ' `"screen_name":`.
            sgTwitterEntryAuthorName(igTwitterEntries) = s_GetJsonValue(sJson, "name", iIndex, iFullIndex)
            sgTwitterEntryAuthorURL(igTwitterEntries) = s_GetJsonValue(sJson, "screen_name", iIndex, iFullIndex)
            sgTwitterEntryLanguage(igTwitterEntries) = s_GetJsonValue(sJson, "iso_language_code", iIndex, iFullIndex)

            ' Searching from one character before the end finds the same comma again, which
            ' becomes the next tweet's start. After the last tweet the search starts at length
            ' minus 3, finds nothing and gets -1, so the loop ends.
            iIndex = sJson.IndexOf(",{""metadata"":", iFullIndex - 1)

        End While

        b_ExtractTweetsFromTwitterSearchJSON = True

    End Function

    ''' <summary>
    ''' Returns the raw text of a key's value. It returns "" when the key is not found in range,
    ''' when the value would end past iLastPossibleEnd, or when any exception occurs, such as
    ''' reading past the end of the string.
    ''' </summary>
    Private Function s_GetJsonValue(ByRef sJson As String, ByRef sName As String, ByVal iStart As Integer, ByVal iLastPossibleEnd As Integer) As String

        'finds "name": value in the twitter JSON output, if it comes after iStart and before the end of this entry

        Dim iIndex As Integer
        Dim iStartValue As Integer

        ' Searches for the key with its quotes and colon, for example `"text":`.
        iIndex = sJson.IndexOf("""" & sName & """:", iStart)
        If iIndex >= 0 Then
            ' The key has to start at least 4 characters before the end of the span.
            If iIndex <= iLastPossibleEnd - 4 Then
                ' Skips the opening quote, the name, the closing quote and the colon. With "text"
                ' found at 100, the value starts at 100 + 4 + 3 = 107.
                iStartValue = iIndex + sName.Length + 3
                Try
                    While sJson.Substring(iStartValue, 1) = " " ' skip spaces before the value
                        iStartValue = iStartValue + 1
                    End While

                    Dim html As String
                    html = sJson.Substring(iStartValue, 1)

                    If html <> """" Then
                        'no quotes, so a number, true or false, ended by the next comma
                        Dim iIndex_EndQuote As Int32
                        ' For example, `"coordinates":null,` gives "null". If there is no comma,
                        ' IndexOf returns -1, which passes the bound test, and Substring then
                        ' throws and the result is "".
                        iIndex_EndQuote = sJson.IndexOf(",", iStartValue)
                        If iIndex_EndQuote <= iLastPossibleEnd Then
                            s_GetJsonValue = sJson.Substring(iStartValue, iIndex_EndQuote - iStartValue)
                            Return s_GetJsonValue
                        End If
                    Else
                        'quoted value: skip the opening quote and stop at the closing quote
                        iStartValue = iStartValue + 1
                        Dim iIndex_EndQuote As Int32
                        ' A closing quote followed by a comma marks the end of an ordinary quoted
                        ' value.
                        iIndex_EndQuote = sJson.IndexOf(""",", iStartValue)
                        Dim iEndcomma As Integer = sJson.IndexOf("""},", iStartValue) ' Sometimes quotes haven't got a comma after
                        If iEndcomma > 0 AndAlso iEndcomma < iIndex_EndQuote Then ' so if next char is closing brace make that the end
                            iIndex_EndQuote = iEndcomma
                        End If

                        ' A value whose end lies beyond this tweet's span is not returned, so the
                        ' lookup does not run into the next tweet.
                        If iIndex_EndQuote <= iLastPossibleEnd Then
                            s_GetJsonValue = sJson.Substring(iStartValue, iIndex_EndQuote - iStartValue)
                            Return s_GetJsonValue
                        End If
                    End If

                Catch ex As Exception
                End Try
            End If
        End If
        ' Every path that finds no value ends here.
        Return ""
    End Function

    ''' <summary>
    ''' Setting the ULong to Nothing makes it 0.
    ''' </summary>
    Private Sub ClearGlobalTweetInfo(ByRef iTweet As Integer)
        iugTwitterEntryID(iTweet) = Nothing
        sgTwitterEntryPublished(iTweet) = ""
        sgTwitterEntryTitle(iTweet) = ""
        sgTwitterEntryContent(iTweet) = ""
        sgTwitterEntryGeo(iTweet) = ""
        sgTwitterEntrySource(iTweet) = ""
        sgTwitterEntryAuthorName(iTweet) = ""
        sgTwitterEntryAuthorURL(iTweet) = ""
        sgTwitterEntryLanguage(iTweet) = ""
    End Sub

    ''' <summary>
    ''' Writes one tab-separated row for each entry from 1 to the count, with the label first.
    ''' Nothing is written when the count is 0.
    ''' </summary>
    Private Sub PrintTwitterResults(ByRef sLabel As String, ByRef swOut As StreamWriter)

        Dim iTweet As Integer

        For iTweet = 1 To igTwitterEntries
            swOut.WriteLine(sLabel & vbTab & _
                    iugTwitterEntryID(iTweet).ToString & vbTab & _
                    sgTwitterEntryPublished(iTweet) & vbTab & _
                    sgTwitterEntryTitle(iTweet) & vbTab & _
                    sgTwitterEntryContent(iTweet) & vbTab & _
                    sgTwitterEntryGeo(iTweet) & vbTab & _
                    sgTwitterEntrySource(iTweet) & vbTab & _
                    sgTwitterEntryAuthorName(iTweet) & vbTab & _
                    sgTwitterEntryAuthorURL(iTweet) & vbTab & _
                    sgTwitterEntryLanguage(iTweet))

        Next iTweet

    End Sub

    ''' <summary>
    ''' The End statement stops the application at once, without raising the form's closing events.
    ''' </summary>
    Private Sub Button7_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button7.Click

        End
    End Sub

    ''' <summary>
    ''' Runs the PIN flow for Button5 and shows the access token, its secret, the user ID and the
    ''' screen name.
    ''' </summary>
    Private Sub cmdUserAuthentication_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button5.Click
        'get screen name, oauth token and secret and user id

        Dim sTackOauthConsumerKey = "YOUR_CONSUMER_KEY"
        Dim sTackOauthConsumerSecret = "YOUR_CONSUMER_SECRET"
        Dim sRequestToken As String = ""
        Dim sRequestTokenSecret As String = ""
        Dim bConfirmed As Boolean = False
        Dim sVerifierFromURL As String

        ' The request token is needed for both the sign-in URL and the access-token request that
        ' follows.
        GetRequestToken(sTackOauthConsumerKey, sTackOauthConsumerSecret, sRequestToken, sRequestTokenSecret, bConfirmed)

        ' Note that the request token is REQUIRED for the next stage

        ' Direct the user to Twitter so that they can authorise this application
        Dim sAuthURL As String
        sAuthURL = "https://api.twitter.com/oauth/authenticate?oauth_token=" & sRequestToken

        MsgBox("Please sign in to twitter and record the pin given to you by Twitter.")
        Try
            ' Process.Start with a URL opens it in the default browser. If that fails, the URL is
            ' put in an InputBox so it can be copied by hand.
            System.Diagnostics.Process.Start(sAuthURL)
        Catch ex As Exception
            InputBox("Unable to open link " & sAuthURL & vbNewLine & "Please copy and paste the URL below into your browser", , sAuthURL)
        End Try

        'Now get user to type in code given to them by twitter in the web page that we've directed them to
        sVerifierFromURL = InputBox("Please enter here the PIN given to you by Twitter in the web page that you have just been directed to. This should be a seven digit number").Trim


        Dim oauth_token As String = ""
        Dim oauth_token_secret As String = ""
        Dim user_id As String = ""
        Dim screen_name As String = ""


        ' On failure an error box appears. The token secret comes back as "", and the other
        ' outputs keep their incoming "" values.
        GetAccessToken(sTackOauthConsumerKey, sTackOauthConsumerSecret, sRequestToken, _
                       sVerifierFromURL, oauth_token, oauth_token_secret, user_id, screen_name)


        'View the results to see you have an OAuth access token that is valid to access Twitter on behalf of the owner of this token.
        MsgBox("oauth_token=" & oauth_token & vbCrLf & _
               "oauth_token_secret=" & oauth_token_secret & vbCrLf & _
               "user_id=" & user_id & vbCrLf & _
               "screen_name=" & screen_name)

    End Sub


    ''' <summary>
    ''' Exchanges the request token and PIN for an access token through a signed POST to
    ''' access_token. The form-encoded reply is parsed into the four ByRef strings. The verifier is
    ''' part of the signed data and is also the POST body.
    ''' </summary>
    Private Sub GetAccessToken(ByRef oauth_consumer_key As String, ByRef oauth_consumer_secret As String, ByRef Request_oauth_token As String, ByRef oauth_verifier As String, ByRef oauth_token As String, ByRef oauth_token_secret As String, ByRef user_id As String, ByRef screen_name As String)

        Const versionNumber As String = "1.0"
        Const signMethod As String = "HMAC-SHA1"

        Dim setNonce As String

        setNonce = Convert.ToBase64String(New ASCIIEncoding().GetBytes(DateTime.Now.Ticks.ToString()))

        Dim timeSpan = DateTime.UtcNow - New DateTime(1970, 1, 1, 0, 0, 0, 0, DateTimeKind.Utc)

        Dim setTimeStamp As Long = Convert.ToInt64(timeSpan.TotalSeconds).ToString()

        Dim setSignature As String

        Dim apiResource As String

        apiResource = "https://api.twitter.com/oauth/access_token"

        setSignature = s_MakeAccessTokenSignature(oauth_consumer_secret, Request_oauth_token, oauth_consumer_key, setNonce, signMethod, setTimeStamp, versionNumber, oauth_verifier)

        'And the authLine is only for the OAuth part of the header
        Dim authLine As String
        ' The request token goes in as oauth_token. The verifier is not in the header, although it
        ' was included when signing.
        authLine = "OAuth oauth_consumer_key=""" & Uri.EscapeDataString(oauth_consumer_key) & """, " & _
                "oauth_nonce=""" & Uri.EscapeDataString(setNonce) & """, " & _
                "oauth_signature=""" & Uri.EscapeDataString(setSignature) & """, " & _
                "oauth_signature_method=""" & Uri.EscapeDataString(signMethod) & """, " & _
                    "oauth_timestamp=""" & Uri.EscapeDataString(setTimeStamp) & """, " & _
                    "oauth_token=""" & Uri.EscapeDataString(Request_oauth_token) & """, " & _
                    "oauth_version=""" & Uri.EscapeDataString(versionNumber) & """"

        'and this is the real message to Twitter, HTTP POST with the body
        Dim PostString As String
        ' The PIN is sent without escaping, which works for the digits-only value the prompt asks
        ' for.
        PostString = "oauth_verifier=" & oauth_verifier

        'Create the web request for Twitter
        Dim request As HttpWebRequest

        ServicePointManager.Expect100Continue = False

        request = CType(WebRequest.Create(apiResource), HttpWebRequest)
        request.Headers.Add("Authorization", authLine)
        request.Method = "POST"

        request.ContentType = "application/x-www-form-urlencoded" '  Not sure this is needed

        Dim requestouttream As Stream = request.GetRequestStream()

        Dim content As Byte() = ASCIIEncoding.ASCII.GetBytes(PostString)
        requestouttream.Write(content, 0, content.Length)

        Dim sfullresponse As String

        ' Cleared before the Try so that a failed call leaves the secret empty.
        oauth_token_secret = ""


        oauth_token_secret = ""
        Try
            Dim response As WebResponse = request.GetResponse()

            Dim responseStream As Stream = response.GetResponseStream()

            Dim encoding As System.Text.Encoding = System.Text.Encoding.GetEncoding("utf-8")

            Dim streamReader As StreamReader = New StreamReader(responseStream, encoding)

            sfullresponse = ""
            sfullresponse = streamReader.ReadToEnd()
            streamReader.Close()
            response.Close()


            Dim iIndex_Start As Int32
            Dim iIndex_End As Int32

            ' Each offset is the length of its key: "oauth_token=" is 12, "oauth_token_secret="
            ' 19, "user_id=" 8 and "screen_name=" 12. For example,
            ' "oauth_token=T&oauth_token_secret=S&user_id=7&screen_name=N" gives T, S, 7 and N.
            ' "oauth_token=" cannot match inside "oauth_token_secret=".
            iIndex_Start = sfullresponse.IndexOf("oauth_token=")
            If iIndex_Start >= 0 Then
                iIndex_Start = iIndex_Start + 12
                iIndex_End = sfullresponse.IndexOf("&", iIndex_Start + 1)
                ' Only a value followed by '&' is taken here. screen_name alone also accepts a
                ' value that runs to the end.
                If iIndex_End > 0 Then
                    oauth_token = sfullresponse.Substring(iIndex_Start, iIndex_End - iIndex_Start)
                End If
            End If

            iIndex_Start = sfullresponse.IndexOf("oauth_token_secret=")

            If iIndex_Start >= 0 Then
                iIndex_Start = iIndex_Start + 19
                iIndex_End = sfullresponse.IndexOf("&", iIndex_Start + 1)
                If iIndex_End > 0 Then
                    oauth_token_secret = sfullresponse.Substring(iIndex_Start, iIndex_End - iIndex_Start)
                End If
            End If

            iIndex_Start = sfullresponse.IndexOf("user_id=")

            If iIndex_Start >= 0 Then
                iIndex_Start = iIndex_Start + 8
                iIndex_End = sfullresponse.IndexOf("&", iIndex_Start + 1)
                If iIndex_End > 0 Then
                    user_id = sfullresponse.Substring(iIndex_Start, iIndex_End - iIndex_Start)
                End If
            End If

            iIndex_Start = sfullresponse.IndexOf("screen_name=")
            If iIndex_Start >= 0 Then
                iIndex_Start = iIndex_Start + 12
                iIndex_End = sfullresponse.IndexOf("&", iIndex_Start + 1)
                If iIndex_End > 0 Then
                    screen_name = sfullresponse.Substring(iIndex_Start, iIndex_End - iIndex_Start)
                Else
                    ' With no '&' after it, the screen name runs to the end of the reply.
                    screen_name = sfullresponse.Substring(iIndex_Start)
                End If
            End If

        Catch e As Exception
            MsgBox("FAIL - Not able to GetAccessToken: " & e.Message)
        End Try


    End Sub


    ''' <summary>
    ''' Only the query part of sFullURL is used. The resource in the base string is always the fixed
    ''' search address, so this signs only search GETs.
    ''' </summary>
    Private Function s_MakeTwitterSearchSignature(ByRef sFullURL As String, ByRef consumer_secret As String, ByRef oath_token_secret As String, ByRef oauth_consumer_key As String, _
                                         ByRef oauth_nonce As String, ByRef oauth_signature_method As String, ByRef oauth_timestamp As String, _
                                          ByRef oauth_token As String, ByRef oauth_version As String) As String
        ' The signature base string is the method, the resource URL and all parameters (query and oauth) in alphabetical order,
        ' signed with HMAC-SHA1 using the composite key consumer secret & token secret

        Dim HTTPRequestMethod As String = "GET"
        Dim APIResource As String = "https://api.twitter.com/1.1/search/tweets.json"
        Dim SignatureBaseString As String

        Dim sQueryParameters() As String
        Dim iLastQueryParameter As Integer
        Dim iCurrentQueryParameter As Integer
        Dim sParameter As String = ""
        Dim sParameterQuote As String
        Dim sParametersAfterQuote As String = ""
        Dim keys As String
        Dim sSignature As String

        ' the parameters have to be in alphabetical order, so take them off the url and sort them

        GetQueryParametersAsAlphabeticalList(sFullURL, sQueryParameters, iLastQueryParameter)

        ' Query pairs that sort before "oauth_consumer" go before the oauth block and the rest go
        ' after it, which keeps the whole list in order.
        ' "?q=x&result_type=recent&lang=en&count=100" gives
        ' count=100&lang=en&oauth_…&oauth_version=1.0&q=x&result_type=recent.
        For iCurrentQueryParameter = 0 To iLastQueryParameter
            If sQueryParameters(iCurrentQueryParameter) < "oauth_consumer" Then
                If sParameter = "" Then
                    sParameter = sQueryParameters(iCurrentQueryParameter)
                Else
                    sParameter = sParameter & "&" & sQueryParameters(iCurrentQueryParameter)
                End If
            Else
                If sParametersAfterQuote = "" Then
                    sParametersAfterQuote = sQueryParameters(iCurrentQueryParameter)
                Else
                    sParametersAfterQuote = sParametersAfterQuote & "&" & sQueryParameters(iCurrentQueryParameter)
                End If
            End If

        Next iCurrentQueryParameter


        ' The joining '&' is added only on a side that has pairs, so no empty parameter appears in
        ' the string.
        If sParameter <> "" Then sParameter = sParameter & "&"
        If sParametersAfterQuote <> "" Then sParametersAfterQuote = "&" & sParametersAfterQuote

        ' Query values go in exactly as written in the URL, so they must already be
        ' percent-encoded in the same way they are sent.
        sParameterQuote = sParameter & "oauth_consumer_key=" & oauth_consumer_key & "&oauth_nonce=" & oauth_nonce & _
            "&oauth_signature_method=" & oauth_signature_method & _
            "&oauth_timestamp=" & oauth_timestamp & "&oauth_token=" & oauth_token & "&oauth_version=" & oauth_version & _
            sParametersAfterQuote

        SignatureBaseString = HTTPRequestMethod _
            & "&" & Uri.EscapeDataString(APIResource) _
            & "&" & Uri.EscapeDataString(sParameterQuote)


        ' Uses both secrets, unlike the request-token and access-token signatures, which have only
        ' the consumer secret.
        keys = Uri.EscapeDataString(consumer_secret) _
            & "&" & Uri.EscapeDataString(oath_token_secret)

        Dim hasher As HMACSHA1 = New HMACSHA1(System.Text.ASCIIEncoding.ASCII.GetBytes(keys))

        sSignature = Convert.ToBase64String(hasher.ComputeHash(System.Text.ASCIIEncoding.ASCII.GetBytes(SignatureBaseString)))

        s_MakeTwitterSearchSignature = sSignature

    End Function

    ''' <summary>
    ''' Splits the query part of the URL into "name=value" strings and sorts them. It reports the
    ''' last index, or -1 when there is no query, in which case the array is not set. The URL is
    ''' passed ByVal, so trimming it here does not change the caller's copy.
    ''' </summary>
    Private Sub GetQueryParametersAsAlphabeticalList(ByVal sFullURL As String, ByRef sQueryParametersAlphabetical As String(), ByRef iLastQueryParameter As Integer)

        Dim iIndex As Integer

        iIndex = sFullURL.IndexOf("?")
        ' A '?' at position 0 is treated as if there were no query.
        If iIndex > 0 Then
            sFullURL = sFullURL.Substring(iIndex + 1)
            iIndex = sFullURL.IndexOf("&")
            If iIndex >= 0 Then
                ' Whole "name=value" strings are compared, so pairs order by name first and then
                ' by value.
                sQueryParametersAlphabetical = sFullURL.Split("&"c)
                iLastQueryParameter = UBound(sQueryParametersAlphabetical) ' If only one parameter then ubound will be 0
                ' The split around the oauth block in s_MakeTwitterSearchSignature depends on this
                ' sort putting the pairs in ascending order.
                Sort.QuickSortStrings(sQueryParametersAlphabetical, 0, iLastQueryParameter, 0)
            Else
                ReDim sQueryParametersAlphabetical(0) ' zero based array
                sQueryParametersAlphabetical(0) = sFullURL
                iLastQueryParameter = 0 ' only one parameter

            End If
        Else
            iLastQueryParameter = -1 ' shows no parameters
        End If

    End Sub

    ''' <summary>
    ''' Signs the access-token POST. The seven oauth parameters, the verifier among them, are
    ''' written in alphabetical order.
    ''' </summary>
    Private Function s_MakeAccessTokenSignature(ByRef consumer_secret As String, ByRef oauth_token As String, ByRef oauth_consumer_key As String, _
                                         ByRef oauth_nonce As String, ByRef oauth_signature_method As String, ByRef oauth_timestamp As String, _
                                          ByRef oauth_version As String, ByRef oauth_verifier As String) As String

        'twitter authorization signature, different from the API one

        Dim HTTPRequestMethod As String = "POST"
        Dim APIResource As String = "https://api.twitter.com/oauth/access_token"

        Dim SignatureBaseString As String

        SignatureBaseString = "oauth_consumer_key=" & oauth_consumer_key _
                & "&oauth_nonce=" & oauth_nonce _
                & "&oauth_signature_method=" & oauth_signature_method _
                & "&oauth_timestamp=" & oauth_timestamp _
                & "&oauth_token=" & oauth_token _
                & "&oauth_verifier=" & oauth_verifier _
                & "&oauth_version=" & oauth_version

        SignatureBaseString = HTTPRequestMethod & "&" & Uri.EscapeDataString(APIResource) & "&" & Uri.EscapeDataString(SignatureBaseString)

        Dim keys As String
        ' Nothing follows the '&' because the request-token secret is not part of this key.
        keys = Uri.EscapeDataString(consumer_secret) & "&"

        Dim SigningKey As String
        SigningKey = keys
        Dim hasher As HMACSHA1 = New HMACSHA1(System.Text.ASCIIEncoding.ASCII.GetBytes(SigningKey))

        Return Convert.ToBase64String(hasher.ComputeHash(System.Text.ASCIIEncoding.ASCII.GetBytes(SignatureBaseString)))

    End Function





    ''' <summary>
    ''' First step of the PIN flow: a signed POST with oauth_callback=oob and an empty body, whose
    ''' reply gives the request token and its secret. The outputs start out as False and "", and
    ''' oauth_token changes only if the reply contains it.
    ''' </summary>
    Private Sub GetRequestToken(ByRef oauth_consumer_key As String, _
        ByRef oauth_consumer_secret As String, _
        ByRef oauth_token As String, _
        ByRef oauth_token_secret As String, _
        ByRef oauth_callback_confirmed As Boolean)

        Const versionNumber As String = "1.0"
        Const signMethod As String = "HMAC-SHA1"
        Const callback As String = "oob" ' out of band: the user is given a PIN



        Dim setNonce As String
        setNonce = Convert.ToBase64String(New ASCIIEncoding().GetBytes(DateTime.Now.Ticks.ToString()))

        Dim timeSpan = DateTime.UtcNow - New DateTime(1970, 1, 1, 0, 0, 0, 0, DateTimeKind.Utc)
        Dim setTimeStamp As Long = Convert.ToInt64(timeSpan.TotalSeconds).ToString()

        Dim apiResource As String

        apiResource = "https://api.twitter.com/oauth/request_token"

        Dim setSignature As String
        ' The same nonce and timestamp go into both the signature and the header.
        setSignature = s_MakeRequestTokenSignature(oauth_consumer_secret, callback, oauth_consumer_key, setNonce, signMethod, setTimeStamp, versionNumber)

        ' And the authLine is only for the OAuth part of the header
        Dim authLine As String
        ' oauth_callback comes first because it sorts first, the same order used in the signed
        ' base string.
        authLine = "OAuth oauth_callback=""" & Uri.EscapeDataString(callback) & """, " & _
                "oauth_consumer_key=""" & Uri.EscapeDataString(oauth_consumer_key) & """, " & _
                "oauth_nonce=""" & Uri.EscapeDataString(setNonce) & """, " & _
                "oauth_signature=""" & Uri.EscapeDataString(setSignature) & """, " & _
                "oauth_signature_method=""" & Uri.EscapeDataString(signMethod) & """, " & _
                    "oauth_timestamp=""" & Uri.EscapeDataString(setTimeStamp) & """, " & _
                    "oauth_version=""" & Uri.EscapeDataString(versionNumber) & """"


        ServicePointManager.Expect100Continue = False

        Dim request As HttpWebRequest
        request = CType(WebRequest.Create(apiResource), HttpWebRequest)
        request.Headers.Add("Authorization", authLine)
        request.Method = "POST"
        request.ContentType = "application/x-www-form-urlencoded" '  Not sure this is needed

        'No body

        Dim requestouttream As Stream = request.GetRequestStream()

        Dim sfullresponse As String

        ' Reset before the request so that a failure leaves the flag False.
        oauth_callback_confirmed = False

        oauth_token_secret = ""
        oauth_token_secret = ""
        Try
            Dim response As WebResponse = request.GetResponse()
            Dim responseStream As Stream = response.GetResponseStream()

            Dim encoding As System.Text.Encoding = System.Text.Encoding.GetEncoding("utf-8")

            Dim streamReader As StreamReader = New StreamReader(responseStream, encoding)

            sfullresponse = ""
            sfullresponse = streamReader.ReadToEnd()
            streamReader.Close()
            response.Close()

            'response is oauth_token=...&oauth_token_secret=...&oauth_callback_confirmed=true
            Dim iIndex_Start As Int32
            Dim iIndex_End As Int32

            ' Parsed the same way as in GetAccessToken: the start is moved past the key, and the
            ' value must be followed by '&'.
            iIndex_Start = sfullresponse.IndexOf("oauth_token=")
            If iIndex_Start >= 0 Then
                iIndex_Start = iIndex_Start + 12
                iIndex_End = sfullresponse.IndexOf("&", iIndex_Start + 1)
                If iIndex_End > 0 Then
                    oauth_token = sfullresponse.Substring(iIndex_Start, iIndex_End - iIndex_Start)
                End If
            End If

            iIndex_Start = sfullresponse.IndexOf("oauth_token_secret=")
            If iIndex_Start >= 0 Then
                iIndex_Start = iIndex_Start + 19
                iIndex_End = sfullresponse.IndexOf("&", iIndex_Start + 1)
                If iIndex_End > 0 Then
                    oauth_token_secret = sfullresponse.Substring(iIndex_Start, iIndex_End - iIndex_Start)
                End If
            End If
            ' The flag is set only when the reply contains this exact text.
            If sfullresponse.IndexOf("oauth_callback_confirmed=true") >= 0 Then oauth_callback_confirmed = True

        Catch e As Exception
            MsgBox("FAIL - Not able to GetRequestToken: " & e.Message)
        End Try

    End Sub
    ''' <summary>
    ''' Appends each request header's value, without its name, one per line to sOutFile.
    ''' </summary>
    Private Sub DebugPrintRequest(ByRef request As HttpWebRequest, ByRef sOutFile As String)
        Dim swOut As StreamWriter
        swOut = New StreamWriter(sOutFile, True)

        Dim iItem As Integer
        For iItem = 0 To request.Headers.Count - 1
            swOut.WriteLine(CType(request.Headers, System.Collections.Specialized.NameValueCollection)(iItem))
        Next iItem

        swOut.Close()

    End Sub

    ''' <summary>
    ''' The base string starts with oauth_callback, escaped, because it sorts first. The key is the
    ''' consumer secret followed by '&amp;', since no token secret exists yet.
    ''' </summary>
    Private Function s_MakeRequestTokenSignature(ByRef consumer_secret As String, ByRef oauth_callback As String, ByRef oauth_consumer_key As String, _
                                         ByRef oauth_nonce As String, ByRef oauth_signature_method As String, ByRef oauth_timestamp As String, _
                                          ByRef oauth_version As String) As String

        Dim HTTPRequestMethod As String = "POST"
        Dim APIResource As String = "https://api.twitter.com/oauth/request_token"

        Dim SignatureBaseString As String

        SignatureBaseString = "oauth_callback=" & Uri.EscapeDataString(oauth_callback) _
                            & "&oauth_consumer_key=" & oauth_consumer_key _
                            & "&oauth_nonce=" & oauth_nonce _
                             & "&oauth_signature_method=" & oauth_signature_method _
                             & "&oauth_timestamp=" & oauth_timestamp _
                             & "&oauth_version=" & oauth_version

        SignatureBaseString = HTTPRequestMethod _
            & "&" & Uri.EscapeDataString(APIResource) _
            & "&" & Uri.EscapeDataString(SignatureBaseString)

        Dim keys As String
        keys = Uri.EscapeDataString(consumer_secret) & "&"

        Dim SigningKey As String
        SigningKey = keys
        Dim hasher As HMACSHA1 = New HMACSHA1(System.Text.ASCIIEncoding.ASCII.GetBytes(SigningKey))

        Return Convert.ToBase64String(hasher.ComputeHash(System.Text.ASCIIEncoding.ASCII.GetBytes(SignatureBaseString)))

    End Function

    ''' <summary>
    ''' Runs the PIN flow, then one user-token search using a URL the user can edit. The rows and
    ''' raw JSON are written to the same files Button8 uses, and the message shows the rate-limit
    ''' figures.
    ''' </summary>
    Private Sub Button6_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button6.Click
        'get screen name, oauth token and secret and user id, then run one search with them

        Dim sTackOauthConsumerKey = "YOUR_CONSUMER_KEY"
        Dim sTackOauthConsumerSecret = "YOUR_CONSUMER_SECRET"
        Dim sRequestToken As String = ""
        Dim sRequestTokenSecret As String = ""
        Dim bConfirmed As Boolean = False
        Dim sVerifierFromURL As String

        GetRequestToken(sTackOauthConsumerKey, sTackOauthConsumerSecret, sRequestToken, sRequestTokenSecret, bConfirmed)

        ' Direct the user to Twitter so that they can authorise this application
        Dim sAuthURL As String
        sAuthURL = "https://api.twitter.com/oauth/authenticate?oauth_token=" & sRequestToken

        MsgBox("Please sign in to twitter and record the pin given to you by Twitter.")
        Try
            System.Diagnostics.Process.Start(sAuthURL)
        Catch ex As Exception
            InputBox("Unable to open link " & sAuthURL & vbNewLine & "Please copy and paste the URL below into your browser", , sAuthURL)
        End Try

        'Now get user to type in code given to them by twitter in the web page that we've directed them to
        sVerifierFromURL = InputBox("Please enter here the PIN given to you by Twitter in the web page that you have just been directed to. This should be a seven digit number").Trim


        Dim oauth_token As String = ""
        Dim oauth_token_secret As String = ""
        Dim user_id As String = ""
        Dim screen_name As String = ""


        GetAccessToken(sTackOauthConsumerKey, sTackOauthConsumerSecret, sRequestToken, _
                       sVerifierFromURL, oauth_token, oauth_token_secret, user_id, screen_name)


        MsgBox("oauth_token=" & oauth_token & vbCrLf & _
               "oauth_token_secret=" & oauth_token_secret & vbCrLf & _
               "user_id=" & user_id & vbCrLf & _
               "screen_name=" & screen_name)

        'NOW ENTER THE SEARCH

        Dim searchURL As String = "https://api.twitter.com/1.1/search/tweets.json?q=dalrito&result_type=recent&lang=en&count=100"

        ' The edited URL needs a '?' with its values already percent-encoded, because the
        ' signature takes the query exactly as written.
        searchURL = InputBox("Enter valid search URL to check", , searchURL)


        Dim swOut As StreamWriter
        ' Both files are overwritten. The log file is the one Button9 reads back.
        swOut = New StreamWriter("F:\twitterstreamingsearchbearerdemo.txt")
        Dim swLog As StreamWriter
        swLog = New StreamWriter("F:\twitterstreamingsearchbearerdemolog.txt")


        PrintTwitterResultsHeading(swOut)


        Dim iQueriesLeft As Integer
        Dim iRateLimitResetSecs As Integer
        Dim iMinID As ULong
        Dim iMaxID As ULong

        ' Reset because the parser adds to the existing count.
        igTwitterEntries = 0
        WriteSearchResultsToFileWithUserAccessToken(searchURL, sTackOauthConsumerKey, sTackOauthConsumerSecret, oauth_token, oauth_token_secret, swOut, swLog, iQueriesLeft, iRateLimitResetSecs, iMinID, iMaxID)

        swOut.Close()
        swLog.Close()


        MsgBox("Saved " + CStr(igTwitterEntries) + " records. " & CStr(iQueriesLeft) & " queries left. " & CStr(iRateLimitResetSecs) & " secs to reset.")

    End Sub

    Private Sub Button8_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button8.Click
        'Even if exactly the same hour after, you can reach the beginning of what used to be available as it rolls off the back


        Dim oauth_consumer_key As String = ""
        Dim oauth_consumer_secret As String = ""
        Dim oauth_token As String = ""
        Dim oauth_token_secret As String = ""
        Dim user_id As String = ""
        Dim screen_name As String = ""

        ' Fills the consumer credentials and the user's access token through the PIN flow.
        AuthorizeUser(oauth_consumer_key, oauth_consumer_secret, oauth_token, oauth_token_secret, user_id, screen_name)

        'NOW ENTER THE SEARCH

        Dim searchURL As String = "https://api.twitter.com/1.1/search/tweets.json?q=dalrito&result_type=recent&lang=en&count=100"


        searchURL = InputBox("Enter valid search URL to check", , searchURL)


        Dim swOut As StreamWriter
        swOut = New StreamWriter("F:\twitterstreamingsearchbearerdemo.txt")
        Dim swLog As StreamWriter
        swLog = New StreamWriter("F:\twitterstreamingsearchbearerdemolog.txt")


        PrintTwitterResultsHeading(swOut)


        Dim iQueriesLeft As Integer
        Dim iRateLimitResetSecs As Integer
        Dim iMinID As ULong
        Dim iMaxID As ULong
        Dim iTotalResultsSaved As Integer

        ' At most five requests are made: the first page and four older ones.
        Dim iMaxPagesToGet As Integer = 5
        ' The form itself is passed in so the paging loop can show progress in its title bar.
        WriteAllAvailableSearchResultsToFileWithUserAccessToken(searchURL, iMaxPagesToGet, oauth_consumer_key, oauth_consumer_secret, oauth_token, oauth_token_secret, swOut, swLog, iQueriesLeft, iRateLimitResetSecs, iMinID, iMaxID, iTotalResultsSaved, Me)

        swOut.Close()
        swLog.Close()


        MsgBox("Saved " + CStr(iTotalResultsSaved) + " records saved. " & CStr(iQueriesLeft) & " queries left. " & CStr(iRateLimitResetSecs) & " secs to reset.")

    End Sub

    ''' <summary>
    ''' Sets the consumer key and secret, then runs the request-token, browser sign-in, PIN and
    ''' access-token steps. The token outputs are filled in only where GetAccessToken finds them.
    ''' </summary>
    Friend Sub AuthorizeUser(ByRef oauth_consumer_key As String, ByRef oauth_consumer_secret As String, ByRef oauth_token As String, ByRef oauth_token_secret As String, ByRef user_id As String, ByRef screen_name As String)
        'takes blank strings and fills them in

        oauth_consumer_key = "YOUR_CONSUMER_KEY"
        oauth_consumer_secret = "YOUR_CONSUMER_SECRET"

        Dim bConfirmed As Boolean = False
        Dim sRequestToken As String = ""
        Dim sRequestTokenSecret As String = ""

        GetRequestToken(oauth_consumer_key, oauth_consumer_secret, sRequestToken, sRequestTokenSecret, bConfirmed)

        ' Note that the request token is REQUIRED for the next stage

        ' Direct the user to Twitter so that they can authorise this application
        Dim sAuthURL As String
        sAuthURL = "https://api.twitter.com/oauth/authenticate?oauth_token=" & sRequestToken

        MsgBox("Please sign in to twitter and record the pin given to you by Twitter.")
        Try
            System.Diagnostics.Process.Start(sAuthURL)
        Catch ex As Exception
            InputBox("Unable to open link " & sAuthURL & vbNewLine & "Please copy and paste the URL below into your browser", , sAuthURL)
        End Try

        'Now get user to type in code given to them by twitter in the web page that we've directed them to
        Dim sVerifierFromURL As String
        sVerifierFromURL = InputBox("Please enter here the PIN given to you by Twitter in the web page that you have just been directed to. This should be a seven digit number").Trim


        GetAccessToken(oauth_consumer_key, oauth_consumer_secret, sRequestToken, _
                       sVerifierFromURL, oauth_token, oauth_token_secret, user_id, screen_name)

    End Sub

    ''' <summary>
    ''' Parses the log written by Button6 or Button8 into the global arrays without writing anything
    ''' out. The log holds one JSON line per page, and the whole file is parsed as one string,
    ''' counting its tweets from 0 at each click.
    ''' </summary>
    Private Sub Button9_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button9.Click

        Dim sr2 As StreamReader
        Dim sJson As String

        ' The same log file that Button6 and Button8 write to.
        Dim sjsonfile As String = "F:\twitterstreamingsearchbearerdemolog.txt"

        sr2 = New StreamReader(sjsonfile)
        sJson = sr2.ReadToEnd

        sr2.Close()

        ' Reset so the count starts from this file alone.
        igTwitterEntries = 0
        ' The tweets stay in the arrays for later use, since nothing is printed here.
        b_ExtractTweetsFromTwitterSearchJSON(sJson)


    End Sub
End Class
