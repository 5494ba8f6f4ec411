Option Strict Off
Option Explicit On

Imports System.IO

Partial Module twitter

    '========================================================================
    ' Twitter API searches, timelines and samples, through the Twitter window's sign-in,
    ' signed requests and tweet arrays
    '========================================================================

    ''' <summary>The start of a Twitter API search URL; a query, escaped, follows it.</summary>
    Public sgTwitterSearchRootURL As String = "https://api.twitter.com/1.1/search/tweets.json?q="
    ''' <summary>The start of a Twitter API user timeline URL; a screen name, escaped, follows it.</summary>
    Public sgTwitterTimelineRootURL As String = "https://api.twitter.com/1.1/statuses/user_timeline.json?screen_name="
    ''' <summary>The end of a search URL for English tweets (the monitor swaps the language code).</summary>
    Public sgTwitterURLStandardEnglishEnd As String = "&lang=en&count=100&result_type=recent"
    ''' <summary>What went wrong with the last search or timeline page, if anything.</summary>
    Public sgTwitterWarning As String = ""
    ''' <summary>Set while monitoring, so that the fetches report in the monitor's window.</summary>
    Public bgTwitterSilentMode As Boolean

    ''' <summary>The number of tweets that the last search or timeline put in the Twitter window's arrays.</summary>
    Public ReadOnly Property igTwitterEntries As Integer
        Get
            Return OauthTwitterTest.igTwitterEntries
        End Get
    End Property

    ''' <summary>Signs the user in through the Twitter window's PIN flow.</summary>
    Public Sub AuthorizeUser(ByRef oauth_consumer_key As String, ByRef oauth_consumer_secret As String, ByRef oauth_token As String, ByRef oauth_token_secret As String, ByRef user_id As String, ByRef screen_name As String)
        OauthTwitterTest.AuthorizeUser(oauth_consumer_key, oauth_consumer_secret, oauth_token, oauth_token_secret, user_id, screen_name)
    End Sub

    ''' <summary>Writes the header of a tweets file, as the Twitter window does.</summary>
    Public Sub PrintTwitterResultsHeading(ByRef swOut As StreamWriter)
        OauthTwitterTest.PrintTwitterResultsHeading(swOut)
    End Sub

    ''' <summary>
    ''' Writes the tweets of the last search or timeline as the Twitter window does, each labelled with
    ''' sLabel followed by sLabelEnd; with bGeocodedOnly, only the tweets that have coordinates.
    ''' </summary>
    Public Sub PrintTwitterResults(ByVal sLabel As String, ByVal sLabelEnd As String, ByRef swOut As StreamWriter, ByVal bGeocodedOnly As Boolean)
        With OauthTwitterTest
            For iTweet As Integer = 1 To .igTwitterEntries
                If bGeocodedOnly AndAlso (.sgTwitterEntryGeo(iTweet) = "" OrElse .sgTwitterEntryGeo(iTweet) = "null") Then Continue For
                swOut.WriteLine(sLabel & sLabelEnd & vbTab & .iugTwitterEntryID(iTweet).ToString & vbTab & .sgTwitterEntryPublished(iTweet) & vbTab &
                    .sgTwitterEntryTitle(iTweet) & vbTab & .sgTwitterEntryContent(iTweet) & vbTab & .sgTwitterEntryGeo(iTweet) & vbTab &
                    .sgTwitterEntrySource(iTweet) & vbTab & .sgTwitterEntryAuthorName(iTweet) & vbTab & .sgTwitterEntryAuthorURL(iTweet) & vbTab & .sgTwitterEntryLanguage(iTweet))
            Next iTweet
        End With
    End Sub

    ''' <summary>The largest tweet ID among the tweets of the last search or timeline (0 if none).</summary>
    Public Function iu_GetLargestIDInResults() As ULong
        Dim iuLargest As ULong = 0
        For iTweet As Integer = 1 To OauthTwitterTest.igTwitterEntries
            If OauthTwitterTest.iugTwitterEntryID(iTweet) > iuLargest Then iuLargest = OauthTwitterTest.iugTwitterEntryID(iTweet)
        Next iTweet
        Return iuLargest
    End Function

    ''' <summary>
    ''' Runs one Twitter API query signed for the user and puts its tweets in the Twitter window's
    ''' arrays after those already there; returns the page's JSON ("" when it failed, with the reason in
    ''' sgTwitterWarning).
    ''' </summary>
    Private Function s_GetTwitterPage(ByVal sURL As String, ByRef oauth_consumer_key As String, ByRef oauth_consumer_secret As String, ByRef oauth_token As String, ByRef oauth_token_secret As String) As String
        Dim iQueriesLeft As Integer, iRateLimitResetSecs As Integer, bRateLimitError As Boolean
        Dim sJson As String = OauthTwitterTest.s_RunTwitterQueryWithUserAccessToken(sURL, oauth_token, oauth_token_secret, oauth_consumer_key, oauth_consumer_secret, iQueriesLeft, iRateLimitResetSecs, bRateLimitError)
        If sJson Is Nothing Then sJson = ""
        sgTwitterWarning = If(bRateLimitError, "Rate limited: " & iRateLimitResetSecs & " secs to reset", If(sJson = "", "No answer for " & sURL, ""))
        If sJson <> "" Then OauthTwitterTest.b_ExtractTweetsFromTwitterSearchJSON(sJson)
        Return sJson
    End Function

    ''' <summary>
    ''' Gets the tweets of a search URL newer than iuLastID (all of them when it is 0): the first page,
    ''' and with bGetAllPagesAvailable the older pages too (max_id paging), up to iMaxPagesToGet pages or
    ''' the room of the Twitter window's arrays.
    ''' </summary>
    Public Sub GetTwitterSearchResults(ByVal sSearchURL As String, ByVal bGetAllPagesAvailable As Boolean, ByVal iuLastID As ULong, ByVal iMaxPagesToGet As Integer, ByRef oauth_consumer_key As String, ByRef oauth_consumer_secret As String, ByRef oauth_token As String, ByRef oauth_token_secret As String, ByRef frmForm As Form)
        Dim sNewerThan As String = If(iuLastID > 0, "&since_id=" & iuLastID, "")
        Dim sURL As String = sSearchURL & sNewerThan
        Dim iPages As Integer = 0
        OauthTwitterTest.igTwitterEntries = 0
        Do
            Dim iBefore As Integer = igTwitterEntries
            If s_GetTwitterPage(sURL, oauth_consumer_key, oauth_consumer_secret, oauth_token, oauth_token_secret) = "" Then Exit Do
            iPages += 1
            If igTwitterEntries = iBefore OrElse Not bGetAllPagesAvailable OrElse iPages >= iMaxPagesToGet OrElse igTwitterEntries > UBound(OauthTwitterTest.iugTwitterEntryID) - 100 Then Exit Do
            Dim iuMinID As ULong = OauthTwitterTest.iugTwitterEntryID(iBefore + 1)
            For iTweet As Integer = iBefore + 1 To igTwitterEntries
                If OauthTwitterTest.iugTwitterEntryID(iTweet) < iuMinID Then iuMinID = OauthTwitterTest.iugTwitterEntryID(iTweet)
            Next iTweet
            If iuMinID <= 1UL Then Exit Do
            sURL = sSearchURL & sNewerThan & "&max_id=" & (iuMinID - 1UL)
            frmForm.Text = iPages & " pages, " & igTwitterEntries & " tweets"
            Application.DoEvents()
        Loop
    End Sub

    ''' <summary>
    ''' Gets the tweets of a user timeline URL, keeping those posted on or after dDateFrom.
    ''' </summary>
    Public Sub GetTwitterTimeline(ByVal sTimelineURL As String, ByVal dDateFrom As Date, ByRef oauth_consumer_key As String, ByRef oauth_consumer_secret As String, ByRef oauth_token As String, ByRef oauth_token_secret As String, ByRef frmForm As Form)
        OauthTwitterTest.igTwitterEntries = 0
        s_GetTwitterPage(sTimelineURL, oauth_consumer_key, oauth_consumer_secret, oauth_token, oauth_token_secret)
        Dim iKept As Integer = 0
        With OauthTwitterTest
            For iTweet As Integer = 1 To .igTwitterEntries
                Dim dPosted As Date
                If Date.TryParseExact(.sgTwitterEntryPublished(iTweet), "ddd MMM dd HH:mm:ss zzz yyyy", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, dPosted) AndAlso dPosted < dDateFrom Then Continue For
                iKept += 1
                .iugTwitterEntryID(iKept) = .iugTwitterEntryID(iTweet) : .sgTwitterEntryPublished(iKept) = .sgTwitterEntryPublished(iTweet)
                .sgTwitterEntryTitle(iKept) = .sgTwitterEntryTitle(iTweet) : .sgTwitterEntryContent(iKept) = .sgTwitterEntryContent(iTweet)
                .sgTwitterEntryGeo(iKept) = .sgTwitterEntryGeo(iTweet) : .sgTwitterEntrySource(iKept) = .sgTwitterEntrySource(iTweet)
                .sgTwitterEntryAuthorName(iKept) = .sgTwitterEntryAuthorName(iTweet) : .sgTwitterEntryAuthorURL(iKept) = .sgTwitterEntryAuthorURL(iTweet)
                .sgTwitterEntryLanguage(iKept) = .sgTwitterEntryLanguage(iTweet)
            Next iTweet
            .igTwitterEntries = iKept
        End With
        frmForm.Text = iKept & " tweets from " & sTimelineURL
    End Sub

    ''' <summary>
    ''' Saves a sample of recent tweets in one language (a search with the language as its only
    ''' filter) to srSaveFile, labelled with the language, and closes it; returns what it did.
    ''' </summary>
    Public Function s_DownloadRandomTweets(ByRef oauth_token As String, ByRef oauth_token_secret As String, ByRef oauth_consumer_key As String, ByRef oauth_consumer_secret As String, ByVal sLanguageCode As String, ByRef srSaveFile As StreamWriter, ByRef frmForm As Form) As String
        GetTwitterSearchResults(sgTwitterSearchRootURL & "&lang=" & sLanguageCode & "&count=100&result_type=recent", False, 0, 1, oauth_consumer_key, oauth_consumer_secret, oauth_token, oauth_token_secret, frmForm)
        PrintTwitterResults(sLanguageCode, "", srSaveFile, False)
        srSaveFile.Close()
        Return igTwitterEntries & " tweets saved. " & sgTwitterWarning
    End Function

    ''' <summary>
    ''' Runs one Twitter API v2 query signed for the user: sJson gets the answer ("" if none) and
    ''' iResultCount grows by the tweets in it.
    ''' </summary>
    Public Sub RunTwitter2UrlQueryForOnePage(ByRef oauth_consumer_key As String, ByRef oauth_consumer_secret As String, ByRef oauth_token As String, ByRef oauth_token_secret As String, ByRef iResultCount As Integer, ByVal sURL As String, ByRef sJson As String)
        Dim iQueriesLeft As Integer, iRateLimitResetSecs As Integer, bRateLimitError As Boolean
        sJson = OauthTwitterTest.s_RunTwitterQueryWithUserAccessToken(sURL, oauth_token, oauth_token_secret, oauth_consumer_key, oauth_consumer_secret, iQueriesLeft, iRateLimitResetSecs, bRateLimitError)
        If sJson Is Nothing Then sJson = ""
        iResultCount += System.Text.RegularExpressions.Regex.Matches(sJson, """text"":").Count
    End Sub

End Module
