Imports System.Net
Imports System.IO
Imports System.Text

Partial Module YouTubeV3

  ''' <summary>
  ''' Writes every subscription of one channel, one line each, following nextPageToken pages of up
  ''' to 50 items until no further page is reported.
  ''' </summary>
  Private Sub GetYouTubeChannelSubscriptions(ByRef sChannelID As String, ByVal bSaveJson As Boolean, ByVal iPause As Integer, ByRef swOut As System.IO.StreamWriter, ByRef swLog As System.IO.StreamWriter, ByRef frmSearch As Search)

    'Subscriptions: list method
    'Lists subscriptions for a channel.
    'The YouTube.Subscriptions.list method retrieves a list of subscription resources. In a subscription resource, the snippet element contains detailed information about the subscription, including the channelId of the subscribed channel.

    'Request
    'HTTPS GET
    'https://www.googleapis.com/youtube/v3/subscriptions
    ' &part=contentDetails,id,snippet
    ' &channelId=[CHANNELID]
    ' &maxResults=[0-50, default 5]
    ' &pageToken=[token of the page to return]
    ' &key=[YourAPIKey]

    'Parameters
    'part	string
    ' This parameter specifies a comma-separated list of one or more subscription resource properties that the API response will include.
    'The part names that you can include in the parameter value are id, snippet, and contentDetails.
    'channelId	string
    'This value indicates that the API should only return the specified channel's subscriptions.

    Dim sURL As String = "https://www.googleapis.com/youtube/v3/subscriptions?part=contentDetails,id,snippet" & "&channelId=" & sChannelID & "&maxResults=50" & "&key=" & sgYouTubeV3BrowserKey
    ' bPause24IfFail is False, so a failing request returns the error body when one could be read,
    ' and "" after 24 failed tries; parsing then finds no "items" and writes nothing.
    Dim sJson As String = s_GetYouTubePageWaitAndTryAgainIfCantGet(sURL:=sURL, bPause24IfFail:=False, frmSearch:=frmSearch)

    twitterMonitor.ResponsiveSleep2(iPause) 'Pause between requests to avoid exceeding the quota

    If bSaveJson Then

      swLog.WriteLine(sURL)
      swLog.WriteLine(sJson)
      swLog.WriteLine()

    End If

    'Write out the first set of results
    Dim sNextPageToken As String  'This is returned from the json page and says the page token for the next page of results, if there are multiple pages of results.
    Dim iTotalResults As Integer  'This is returned from the json page

    ' sNextPageToken and iTotalResults are ByRef outputs that each call resets to "" and 0 before
    ' parsing.
    SaveYouTubeChannelSubscriptionsJsonToFile(sJson:=sJson, sChannelID:=sChannelID, swOut:=swOut, sNextPageToken:=sNextPageToken, iTotalResults:=iTotalResults)

    'Now, if there are more pages of result for this channel, process them too
    Dim iNextPageStartsAt As Integer

    ' iNextPageStartsAt stays 0, so paging ends when a page has no nextPageToken or its
    ' totalResults is 0 or unreadable.
    Do While sNextPageToken <> "" AndAlso iNextPageStartsAt < iTotalResults 'there are more results to get...

      ' Only pageToken is appended to the base URL, so every page keeps maxResults=50, the same
      ' part list and the same key.
      sJson = s_GetYouTubePageWaitAndTryAgainIfCantGet(sURL:=sURL & "&pageToken=" & sNextPageToken, bPause24IfFail:=False, frmSearch:=frmSearch)

      If bSaveJson Then

        swLog.WriteLine(sURL & "&pageToken=" & sNextPageToken)
        swLog.WriteLine(sJson)
        swLog.WriteLine()

        twitterMonitor.ResponsiveSleep2(iPause) 'Pause between requests to avoid exceeding the quota

      End If

      SaveYouTubeChannelSubscriptionsJsonToFile(sJson:=sJson, sChannelID:=sChannelID, swOut:=swOut, sNextPageToken:=sNextPageToken, iTotalResults:=iTotalResults)

    Loop

  End Sub


  ''' <summary>
  ''' Parses one subscriptions page by plain string search, not a JSON parser, and appends
  ''' tab-separated lines. The token and total are reset first, so a page without "items" stops the
  ''' caller's paging loop.
  ''' </summary>
  Public Sub SaveYouTubeChannelSubscriptionsJsonToFile(ByRef sJson As String, ByRef sChannelID As String, ByRef swOut As System.IO.StreamWriter, ByRef sNextPageToken As String, ByRef iTotalResults As Integer)

    'Output to file:  channel,  subscription, title, desc, date

    'Example result is:

    '{    "kind": "youtube#subscriptionListResponse",    "etag": "GYwX2sP5e8Bp5HWCmsce2KouMDM/YnW2ozt6qnBO43dHcT8Kn2Ns4x0",    "nextPageToken": "CDIQAA",    "pageInfo": {        "totalResults": 55,        "resultsPerPage": 50    },    "items": [
    '        {            "kind": "youtube#subscription",            "etag": "wAtJ7rCY_OHEGFRSvgVl7DOD4Qw/ehIxfh4rgVONXXJ29S8AfCaaGLU",            "id": "UCfTNKkrY_ZshEUqy9pC0chw",            "snippet": {                "publishedAt": "2015-11-08T23:09:23.000Z",                "title": "Nasa",                "description": "...",                "resourceId": {                    "kind": "youtube#channel",                    "channelId": "UCLA_DiR1FfKNvjuUpBHmylQ"                }            }        },

    'For an output file that's easy to work with, only parse the lines grouped between youtube#subscription,

    sNextPageToken = ""
    iTotalResults = 0

    Dim iIndex As Integer = sJson.IndexOf("""items""")

    ' Leaving here keeps the token "" and the total 0, which ends the caller's loop.
    If iIndex < 0 Then Exit Sub 'no subscriptions

    'Clean the token out of nextPageToken": "CDIQAA
    sNextPageToken = s_GetValueForQuotedNameQuotedValuePair(sJson, "nextPageToken", 1, -1)

    Dim sPublished As String
    Dim sSubscribedToID As String
    Dim sTitle As String
    Dim sDescription As String

    Dim iNextStartAt As Integer

    Try

      ' Val gives 0 for text that is not a number, e.g. Val("55") = 55 and Val("") = 0. Any
      ' exception from the lookup also leaves 0.
      iTotalResults = Val(s_GetValueForQuotedNameQuotedValuePair(sJson, "totalResults", 1, -1))

    Catch ex As Exception

      iTotalResults = 0

    End Try

    'Clean bad quote out of description which ends up escaped double quotes...		"description": "Belajar Islam dan Teknologi.\"		,
    If sJson.IndexOf("\""") >= 0 Then

      ' Escaped quotes inside text become single quotes so that a quote-delimited lookup does not
      ' stop early. For example, Teknologi.\" becomes Teknologi.'
      sJson = sJson.Replace("\""", "'")

    End If

    ' Searching after "items" skips the response-level kind "youtube#subscriptionListResponse",
    ' which comes before items in the example above.
    iIndex = sJson.IndexOf("youtube#subscription", iIndex + 9)

    ' IndexOf returns -1 when there are no more items, which fails the > 0 test and ends the loop.
    Do While iIndex > 0 AndAlso iIndex < sJson.Length

      ' Adding 19 moves past the current 20-character marker. The text from iIndex to iNextStartAt
      ' is then one item, and the last item runs to the end of the string.
      iNextStartAt = sJson.IndexOf("youtube#subscription", iIndex + 19)
      If iNextStartAt < 0 Then iNextStartAt = sJson.Length

      'Actually you want the first "resourceId": "kind": "youtube#channel", "channelId"
      sSubscribedToID = s_GetValueForQuotedNameQuotedValuePair(sJson, "channelId", iIndex, iNextStartAt)
      sPublished = s_GetValueForQuotedNameQuotedValuePair(sJson, "publishedAt", iIndex, iNextStartAt)
      ' Title and description are searched with no end bound (-1), unlike channelId and
      ' publishedAt above.
      sTitle = s_GetValueForQuotedNameQuotedValuePair(sJson, "title", iIndex, -1)
      sDescription = s_GetValueForQuotedNameQuotedValuePair(sJson, "description", iIndex, -1)

      ' The column order is channel, subscribed-to ID, title, description, published, which
      ' differs from the order of the lookups.
      swOut.WriteLine(sChannelID & vbTab & sSubscribedToID & vbTab & sTitle & vbTab & sDescription & vbTab & sPublished)

      iIndex = iNextStartAt

    Loop

  End Sub


  ''' <summary>
  ''' Reads one ID per line and fetches channel info for each. iIDColumn is 1-based on entry and
  ''' made 0-based below. The output is opened for append, so every run adds another header line.
  ''' </summary>
  Public Sub GetYouTubeChannelInfoForAllUsernamesInFile(ByVal sInputYouTubeChannelIdFile As String, ByVal iIDColumn As Integer, ByVal bIDsAreUsernames As Boolean, bSaveJson As Boolean, ByVal iPause As Integer, ByVal sChannelInfoToGetPartList As String, ByRef sOutputYouTubeUsernameChannelInfoFile As String, ByRef frmSearch As Search)

    'GetYouTubeChannelInfo:
    'Get channel/user stats including channel ID number for this username/channel

    'This returns in one row per youtube user/channel ID; this conflicts with collecting 50 at a time. '

    iIDColumn -= 1

    Dim iTotalLineCount As Integer = i_CountLinesInFile(sInputYouTubeChannelIdFile, False)
    Dim iLineCounter As Integer

    Dim sr As StreamReader

    Try

      sr = New System.IO.StreamReader(sInputYouTubeChannelIdFile)

    Catch ex As Exception

      MsgBox("Error, can't open file " & sInputYouTubeChannelIdFile & vbCrLf & ex.Message)
      Return

    End Try

    Dim swOut As System.IO.StreamWriter
    Dim swLogJson As StreamWriter

    Try

      swOut = New System.IO.StreamWriter(sOutputYouTubeUsernameChannelInfoFile, True)

      SaveSingleYouTubeChannelInfoJsonToFileHeaderLine(sChannelInfoToGetPartList, swOut)

      If bSaveJson Then

        swLogJson = New System.IO.StreamWriter(s_ChopFileNameExtension(sOutputYouTubeUsernameChannelInfoFile) & "_ChannelJson.txt", True)

      End If

    Catch ex As Exception

      MsgBox("Can't open results files!", , ex.Message)
      sr.Close()
      If swOut IsNot Nothing Then swOut.Close()
      Return

    End Try

    Dim sLine As String = sr.ReadLine

    Dim sValues() As String

    Do While Not sLine Is Nothing

      ' A column setting of 0 or less uses the whole line. A line with too few columns also
      ' keeps the whole line as the ID.
      If iIDColumn >= 0 Then

        'Expect tab-delimited file
        sValues = sLine.Split(vbTab)
        If sValues.Length > iIDColumn Then

          sLine = sValues(iIDColumn)

        End If

      End If

      ' Blank lines are skipped without counting.
      If Not sLine = "" Then

        sLine = sLine.Trim

        ' Channel IDs are expected to be 24 characters with no inner space. Shorter or spaced
        ' values are never requested as IDs, and such lines containing "channel" or "chanel" in any
        ' case, such as a header row, are skipped without a prompt. Answering No skips just that
        ' line. Usernames are requested as they stand.
        If Not bIDsAreUsernames AndAlso (sLine.IndexOf(" ") > 0 OrElse sLine.Length < 24) Then

          If sLine.ToLower.IndexOf("channel") < 0 AndAlso sLine.ToLower.IndexOf("chanel") < 0 AndAlso MsgBox("Warning! Expecting 24 character channel IDs, not usernames" & vbCrLf & sLine & vbCrLf & "Give up?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then

            Exit Do

          End If

        Else

          iLineCounter += 1
          ' The format "0.000%" multiplies by 100. For example, 3 of 200 lines gives 0.015, shown
          ' as "1.500%". iLineCounter counts only requested lines.
          frmSearch.Text = iLineCounter & "/" & iTotalLineCount & " " & Format(iLineCounter / iTotalLineCount, "0.000%") & " " & sLine

          ' Keeps the form repainting during the long loop.
          Application.DoEvents()

          'Get the next channel's data
          GetYouTubeChannelInfo(sChannelID:=sLine.Trim, bChannelIDsAreUsernames:=bIDsAreUsernames, sChannelInfoToGetPartList:=sChannelInfoToGetPartList, bSaveJson:=bSaveJson, swOut:=swOut, swLog:=swLogJson, frmSearch:=frmSearch)

        End If

      End If

      sLine = sr.ReadLine

    Loop

    ' Exit Do also lands here, so giving up still closes the files.
    sr.Close()

    swOut.Close()

    If bSaveJson Then

      swLogJson.Close()

    End If

  End Sub

  ''' <summary>
  ''' Returns the 11 characters after the first "v=", e.g. "watch?v=abcdefghijk&amp;t=5" gives
  ''' "abcdefghijk". If fewer than 11 characters follow, the tab rule applies: the text before the
  ''' first tab is returned. A tab at position 0, or no tab, returns the input unchanged.
  ''' </summary>
  Private Function s_YouTubeVideoID(ByRef sIDOrURLorLine As String) As String

    'If URL, chop from v=
    'The video ID is the 11 characters after v=

    Dim iStartIndex As Integer = sIDOrURLorLine.IndexOf("v=")

    If iStartIndex >= 0 Then

      iStartIndex += 2 ' it should be the point in front of the ID character

      If iStartIndex + 11 <= sIDOrURLorLine.Length Then

        Return sIDOrURLorLine.Substring(iStartIndex, 11)

      End If

    End If

    iStartIndex = sIDOrURLorLine.IndexOf(vbTab)

    If iStartIndex > 0 Then

      Return sIDOrURLorLine.Substring(0, iStartIndex) 'Keep the part before the first tab

    Else

      Return sIDOrURLorLine

    End If

  End Function

  ''' <summary>
  ''' Makes one request per value. The value is sent as forUsername when bChannelIDsAreUsernames is
  ''' set, otherwise as id. The part list is inserted without URL encoding.
  ''' </summary>
  Private Sub GetYouTubeChannelInfo(ByRef sChannelID As String, ByRef bChannelIDsAreUsernames As Boolean, ByRef sChannelInfoToGetPartList As String, ByVal bSaveJson As Boolean, ByRef swOut As StreamWriter, ByRef swLog As StreamWriter, ByRef frmSearch As Search)

    'GetYouTubeChannelInfo:
    'Get channel/user stats including channel ID number for this username/channel

    Dim sURL As String
    Dim sJson As String

    If bChannelIDsAreUsernames Then

      sURL = "https://www.googleapis.com/youtube/v3/channels?part=" & sChannelInfoToGetPartList & "&forUsername=" & s_URLEncode(sChannelID) & "&key=" & sgYouTubeV3BrowserKey

    Else

      sURL = "https://www.googleapis.com/youtube/v3/channels?part=" & sChannelInfoToGetPartList & "&id=" & s_URLEncode(sChannelID) & "&key=" & sgYouTubeV3BrowserKey

    End If

    sJson = s_GetYouTubePageWaitAndTryAgainIfCantGet(sURL:=sURL, bPause24IfFail:=False, frmSearch:=frmSearch)

    If bSaveJson Then

      swLog.WriteLine(sJson)
      swLog.WriteLine()

    End If

    ' The first output column is the input value as given, so the file maps each input to the
    ' channel ID that came back.
    SaveSingleYouTubeChannelInfoJsonToFile(sJson:=sJson, sPartList:=sChannelInfoToGetPartList, sUsername:=sChannelID, swOut:=swOut)

  End Sub

  ''' <summary>
  ''' One request per video ID. The log gets the ID, local time and URL on one line, then the body,
  ''' with no blank line between entries.
  ''' </summary>
  Private Sub GetYouTubeVideoInfo(ByRef sVideoID As String, ByRef sVideoInfoToGetPartList As String, ByVal bSaveJson As Boolean, ByVal bPause24IfFail As Boolean, ByRef swOut As StreamWriter, ByRef swJsonLog As StreamWriter, ByRef frmSearch As Search)

    Dim sURL As String = "https://www.googleapis.com/youtube/v3/videos?part=" & sVideoInfoToGetPartList & "&id=" & s_URLEncode(sVideoID) & "&key=" & sgYouTubeV3BrowserKey

    Dim sJson As String = s_GetYouTubePageWaitAndTryAgainIfCantGet(sURL:=sURL, bPause24IfFail:=bPause24IfFail, frmSearch:=frmSearch)

    'Does not return a next page token so just send the page url
    If bSaveJson Then

      swJsonLog.WriteLine(sVideoID & vbTab & Format(Now, "General Date") & vbTab & sURL)
      swJsonLog.WriteLine(sJson)

    End If

    SaveSingleYouTubeVideoInfoJsonToFile(sJson:=sJson, sPartList:=sVideoInfoToGetPartList, sVideoID:=sVideoID, swOut:=swOut)

  End Sub

  Private Sub GetYouTubeVideoClosedCaptions__NotWorking(ByRef sVideoID As String, ByVal bSaveJson As Boolean, ByRef swCCOut As StreamWriter, ByRef swLog As StreamWriter, ByRef frmSearch As Search)

    'Use the YouTube API to get a video transcript and save to file

    'Step 1:

    '- Request
    'HTTPS GET
    'https://www.googleapis.com/youtube/v3/captions
    '  &part=[snippet,id]
    '  &videoId=[VIDEO_ID]
    '  &id=[CAPTION_ID]

    'Step 2: Usage- Download caption track
    'Downloads a caption track. The caption track is returned in its original format unless the request uses the tfmt parameter to specify a different format .

    'HTTPS GET
    'https://www.googleapis.com/youtube/v3/captions/id
    '  &tfmt=[sbv,scc,srt,ttml,vtt]
    '  &tlang=[LANGUAGE_CODE]

    'Step 3: Parse file into words and include timestamp.

    'A browser key returns
    'Sorry, this IP address or referer is blocked. Please check your settings in the Google Cloud Platform Console.

    Dim sURL As String = "https://www.googleapis.com/youtube/v3/captions?videoId=" & s_URLEncode(sVideoID) & "&part=1"

    Dim sJson As String = s_GetYouTubePageWaitAndTryAgainIfCantGet(sURL:=sURL, bPause24IfFail:=False, frmSearch:=frmSearch)


    If bSaveJson Then

      swLog.WriteLine(sJson)
      swLog.WriteLine()

    End If

    Dim sEnglishReferenceID As String = s_GetEnglishClosedCaptionResourceID(sJson:=sJson)

    swLog.WriteLine(sVideoID & vbTab & sEnglishReferenceID)

  End Sub

  ''' <summary>
  ''' Each item spans from one "id" key to the next. Returns the id of the first item whose language
  ''' starts with "en" (e.g. "en" or "en-GB"). Returns "" for Nothing, for fewer than 10 characters,
  ''' or when no English track is found.
  ''' </summary>
  Private Function s_GetEnglishClosedCaptionResourceID(ByRef sJson As String) As String

    If sJson Is Nothing OrElse sJson.Length < 10 Then

      Return ""

    End If

    'Look for items like this:
    '{
    '  "kind": "youtube#caption",
    '  "etag": "L2WYyCfYAehN7P7r23fuYdW5v5I/GWm3yY6qPblwpt_4PJ4IpUfIL7E",
    '  "id": "AZzqL4chxOVC8Wn3I-pJ52uuZw8XkA7bcGOYLveCvNSu",
    '  "snippet": {
    '   "videoId": "CE1uQi0b80c",
    '   "lastUpdated": "2012-01-18T03:05:24.799Z",
    '   "trackKind": "standard",
    '   "language": "de",
    '   "name": "",
    '   "audioTrackType": "unknown",
    '   "isCC": true,
    '   "isLarge": false,
    '   "isEasyReader": false,
    '   "isDraft": false,
    '   "isAutoSynced": false,
    '   "status": "serving"
    '  }
    ' },

    Dim iItemIndex As Integer = sJson.IndexOf("""id""") 'the top ID element is maybe for the playlist caption results

    Dim iItemStartsAt As Integer

    Dim sTrackKind As String
    Dim sEnglishID As String

    ' A match at position 0 fails the > 0 test and ends the scan.
    Do While iItemIndex > 0 AndAlso iItemIndex < sJson.Length - 1

      ' Adding 3 moves inside the current 4-character "id" key, so the next key is the one found.
      iItemStartsAt = sJson.IndexOf("""id""", iItemIndex + 3)

      If iItemStartsAt < 0 Then iItemStartsAt = sJson.Length - 1

      sTrackKind = twitter.s_GetJsonValue(sJson, "language", iItemIndex, iItemStartsAt)

      ' IndexOf("en") = 0 makes this a prefix test on the language value.
      If Not sTrackKind Is Nothing AndAlso sTrackKind.Length >= 2 AndAlso sTrackKind.IndexOf("en") = 0 Then

        sEnglishID = twitter.s_GetJsonValue(sJson, "id", iItemIndex, iItemStartsAt)

        If Not sEnglishID = "" Then

          Return sEnglishID

        End If

      End If

      iItemIndex = iItemStartsAt

    Loop

    Return ""

  End Function

  ''' <summary>
  ''' Fetches English timed text as XML and writes one line per video.
  ''' </summary>
  Private Sub GetYouTubeVideoClosedCaptionsV1(ByRef sVideoID As String, ByVal bSaveJson As Boolean, ByRef swCCOut As StreamWriter, ByRef swLog As StreamWriter, ByRef frmSearch As Search)

    'GetYouTubeVideoClosedCaptions: get the English timed text for the video

    Dim sURL As String = "https://www.youtube.com/api/timedtext?v=" & s_URLEncode(sVideoID) & "&lang=en"

    Dim sJson As String = s_GetYouTubePageWaitAndTryAgainIfCantGet(sURL:=sURL, bPause24IfFail:=False, frmSearch:=frmSearch)

    If bSaveJson Then

      swLog.WriteLine(sJson)
      swLog.WriteLine()

    End If

    SaveSingleYouTubeVideoClosedCaptionsToFile(sXML:=sJson, sVideoID:=sVideoID, swOut:=swCCOut)

  End Sub

  ''' <summary>
  ''' These headings must follow the same part tests and column order as
  ''' SaveSingleYouTubeVideoInfoJsonToFile. Parts are matched as substrings of the part list.
  ''' </summary>
  Private Sub SaveSingleYouTubeVideoInfoJsonToFileHeadings(ByRef sPartList As String, ByRef swOut As StreamWriter)

    swOut.Write("VideoID")

    If Not sPartList.IndexOf("snippet") < 0 Then

      swOut.Write(vbTab & "PublishedAt" & vbTab & "ChannelId" & vbTab & "CategoryID" & vbTab & "Title" & vbTab & "Description" & vbTab & "ChannelTitle" & vbTab & "LiveBroadcastContent")

    End If

    If Not sPartList.IndexOf("contentDetails") < 0 Then

      swOut.Write(vbTab & "Duration" & vbTab & "Dimension" & vbTab & "Definition" & vbTab & "Caption" & vbTab & "LicensedContent")

    End If

    If Not sPartList.IndexOf("statistics") < 0 Then

      swOut.Write(vbTab & "ViewCount" & vbTab & "LikeCount" & vbTab & "DislikeCount" & vbTab & "FavoriteCount" & vbTab & "CommentCount")

    End If

    If Not sPartList.IndexOf("status") < 0 Then

      swOut.Write(vbTab & "PrivacyStatus" & vbTab & "License" & vbTab & "Embeddable" & vbTab & "PublicStatsViewable")

    End If

    If Not sPartList.IndexOf("topicDetails") < 0 Then

      swOut.Write(vbTab & "TopicIds" & vbTab & "RelevantTopicIds")

    End If

    swOut.WriteLine()

  End Sub

  ''' <summary>
  ''' Must match SaveSingleYouTubeChannelInfoJsonToFile: input value, channel ID, then the five
  ''' statistics columns in this order.
  ''' </summary>
  Private Sub SaveSingleYouTubeChannelInfoJsonToFileHeaderLine(ByRef sPartList As String, ByRef swOut As StreamWriter)

    swOut.Write("User/ChannelID" & vbTab & "ChannelID")

    If Not sPartList.IndexOf("statistics") < 0 Then

      swOut.Write(vbTab & "ViewCount" & vbTab & "CommentCount" & vbTab & "SubscriberCount" & vbTab & "HiddenSubscriberCount" & vbTab & "VideoCount")

    End If

    swOut.WriteLine()

  End Sub

  ''' <summary>
  ''' All lookups start after the first channel kind marker with no end bound, so each returns the
  ''' first matching name after it.
  ''' </summary>
  Private Sub SaveSingleYouTubeChannelInfoJsonToFile(ByRef sJson As String, ByRef sPartList As String, ByRef sUsername As String, ByRef swOut As StreamWriter)

    'Json is an answer as to one channel's info
    'The output lists the username and the channelID.

    Dim iIndex As Integer = sJson.IndexOf("""kind"": ""youtube#channel"",")
    ' If the marker is missing, -1 + 20 = 19, so the lookups start at character 19.
    iIndex += 20

    Dim sChannelID As String = s_GetValueForQuotedNameQuotedValuePair(sJson, "id", iIndex, -1)

    swOut.Write(sUsername & vbTab & sChannelID)

    'Clean bad quote out of any description>
    If sJson.IndexOf("\""") >= 0 Then

      sJson = sJson.Replace("\""", "'")

    End If

    If Not sPartList.IndexOf("statistics") < 0 Then
      '"viewCount": "140317",
      '  "commentCount": "0",
      '  "subscriberCount": "210",
      '  "hiddenSubscriberCount": false,
      '  "videoCount": "207"
      'Note hiddenSubscriberCount is not quoted so search may be thrown off.


      Dim sViewCount As String = s_GetValueForQuotedNameQuotedValuePair(sJson, "viewCount", iIndex, -1)
      Dim sCommentCount As String = s_GetValueForQuotedNameQuotedValuePair(sJson, "commentCount", iIndex, -1)
      Dim sSubscriberCount As String = s_GetValueForQuotedNameQuotedValuePair(sJson, "subscriberCount", iIndex, -1)
      ' This value is a JSON boolean with no quotes, so the unquoted lookup is used.
      Dim sHiddenSubscriberCount As String = s_GetValueForQuotedNameUnquotedValuePair(sJson, "hiddenSubscriberCount", iIndex)
      Dim sVideoCount As String = s_GetValueForQuotedNameQuotedValuePair(sJson, "videoCount", iIndex, -1)

      swOut.Write(vbTab & sViewCount & vbTab & sCommentCount & vbTab & sSubscriberCount & vbTab & sHiddenSubscriberCount & vbTab & sVideoCount)

    End If

    swOut.WriteLine()

  End Sub

  Private Sub SaveSingleYouTubeVideoClosedCaptionsToFile(ByRef sXML As String, ByRef sVideoID As String, ByRef swOut As StreamWriter)

    'One line per video: the video ID, then the caption text

    swOut.WriteLine(sVideoID & ControlChars.Tab & twitter.s_CleanTextFromTabCrLf(s_ConvertTranscriptXMLToText(sXML)))

  End Sub

  ''' <summary>
  ''' Joins the inner text of each &lt;text ...&gt;...&lt;/text&gt; element with spaces and drops
  ''' the start and dur attributes. Input under 20 characters gives "". A "&lt;text" at position 0
  ''' ends the loop at once.
  ''' </summary>
  Private Function s_ConvertTranscriptXMLToText(sText As String) As String

    'Each caption line is contained in a pair of text element tags. The start and duration of the caption line are the start and dur attribute values of the text element.

    '<transcript>
    '  <text start="0.0" dur="6.2">And now, it's time to say goodbye. </text>
    '  <text start="6.2" dur="4.9">We'll come back with 'See you soon'.</text>
    '  <text start="11.1" dur="6.4">Maybe, that won't have to be &amp;quot;goodbye&amp;quot; or [Interruption] weird song ending</text>
    '</transcript>

    'Seems to need the xml format - https://developers.google.com/youtube/v3/docs/captions/list?apix=true

    If sText.Length < 20 Then Return ""

    Dim sCleaned As New StringBuilder(sText.Length)

    Dim iStart As Integer = sText.IndexOf("<text")
    Dim iEnd As Integer
    Dim iAngle As Integer

    Do While iStart > 0

      iAngle = sText.IndexOf(">", iStart + 4)

      If iAngle < 0 Then Exit Do

      iEnd = sText.IndexOf("</text>", iAngle)
      If iEnd < 0 Then Exit Do

      ' For example, <text start="0.0" dur="6.2">And now</text> appends "And now ".
      sCleaned.Append(sText.Substring(iAngle + 1, iEnd - iAngle - 1) & " ")

      ' iEnd + 6 is the closing ">" of "</text>", so the next search starts after this element.
      iStart = sText.IndexOf("<text", iEnd + 6)

    Loop

    'Clean the quote
    sCleaned.Replace("&amp;#39;", "'")
    'Clean any other html characters found
    sCleaned.Replace("&amp;quot;", "'")

    'Clean bad text out of the openener and closer: <transcript>&lt;P&gt; and transcript>
    sCleaned.Replace("&amp;lt;P&amp;gt;", " ")

    ' The entities arrive double-encoded (&amp;quot;), which is why the replacements above match
    ' "&amp;" forms.
    Return sCleaned.ToString.Trim

  End Function

  ''' <summary>
  ''' Uses the same string-search approach as the channel parser. The blocks must stay in the same
  ''' order and use the same part tests as SaveSingleYouTubeVideoInfoJsonToFileHeadings, or columns
  ''' shift under the headings.
  ''' </summary>
  Private Sub SaveSingleYouTubeVideoInfoJsonToFile(ByRef sJson As String, ByRef sPartList As String, ByRef sVideoID As String, ByRef swOut As StreamWriter)

    'Search sJson for the specified data chunk being available, then get it

    'Note that VideoID is returned in the Response twice: at the kind of object we want to know about, so we will search there for the beginning of the metadata for this individual video ID, and also in the snippet/thumbnail/default/url value pair, but we don't need to bother getting it again at that location. 

    'Get main start on all values
    Dim iIndex As Integer = sJson.IndexOf("""kind"": ""youtube#video"",")
    ' If the marker is missing, -1 + 20 = 19, so the lookups start at character 19.
    iIndex += 20

    swOut.Write(sVideoID)

    'Clean bad quote out of any description>
    If sJson.IndexOf("\""") >= 0 Then

      sJson = sJson.Replace("\""", "'")

    End If

    If Not sPartList.IndexOf("snippet") < 0 Then

      Dim sPublished As String = s_GetValueForQuotedNameQuotedValuePair(sJson, "publishedAt", iIndex, -1)
      Dim sChannelId As String = s_GetValueForQuotedNameQuotedValuePair(sJson, "channelId", iIndex, -1)
      Dim sTitle As String = s_GetValueForQuotedNameQuotedValuePair(sJson, "title", iIndex, -1)
      Dim sDescription As String = s_GetValueForQuotedNameQuotedValuePair(sJson, "description", iIndex, -1)
      Dim sChannelName As String = s_GetValueForQuotedNameQuotedValuePair(sJson, "channelTitle", iIndex, -1)
      Dim sCategoryID As String = s_GetValueForQuotedNameQuotedValuePair(sJson, "categoryId", iIndex, -1)
      Dim sLiveBroadcast As String = s_GetValueForQuotedNameQuotedValuePair(sJson, "liveBroadcastContent", iIndex, -1)

      ' The free-text fields go through s_StripLfCrTab so that one video stays on one
      ' tab-separated row.
      swOut.Write(vbTab & sPublished & vbTab & sChannelId & vbTab & sCategoryID & vbTab & s_StripLfCrTab(sTitle) & vbTab & s_StripLfCrTab(sDescription) & vbTab & s_StripLfCrTab(sChannelName) & vbTab & sLiveBroadcast)

    End If

    If Not sPartList.IndexOf("contentDetails") < 0 Then


      Dim sDuration As String = s_GetValueForQuotedNameQuotedValuePair(sJson, "duration", iIndex, -1)
      Dim sDimension As String = s_GetValueForQuotedNameQuotedValuePair(sJson, "dimension", iIndex, -1)
      Dim sDefinition As String = s_GetValueForQuotedNameQuotedValuePair(sJson, "definition", iIndex, -1)
      Dim sCaption As String = s_GetValueForQuotedNameQuotedValuePair(sJson, "caption", iIndex, -1)
      ' licensedContent is an unquoted boolean.
      Dim sLicensedContent As String = s_GetValueForQuotedNameUnquotedValuePair(sJson, "licensedContent", iIndex).Trim

      swOut.Write(vbTab & sDuration & vbTab & sDimension & vbTab & sDefinition & vbTab & sCaption & vbTab & sLicensedContent)

    End If

    ' No columns are written for player or recordingDetails, and the headings add none, so the two
    ' stay in step.
    If Not sPartList.IndexOf("player") < 0 Then

      'skip, not saved

    End If

    If Not sPartList.IndexOf("recordingDetails") < 0 Then

      'It is relatively rare for a video to have recordingDetails, so these are not saved. 

    End If

    If Not sPartList.IndexOf("statistics") < 0 Then

      Dim sViewCount As String = s_GetValueForQuotedNameQuotedValuePair(sJson, "viewCount", iIndex, -1)
      Dim sLikeCount As String = s_GetValueForQuotedNameQuotedValuePair(sJson, "likeCount", iIndex, -1)
      Dim sDislikeCount As String = s_GetValueForQuotedNameQuotedValuePair(sJson, "dislikeCount", iIndex, -1)
      Dim sFavoriteCount As String = s_GetValueForQuotedNameQuotedValuePair(sJson, "favoriteCount", iIndex, -1)
      Dim sCommentCount As String = s_GetValueForQuotedNameQuotedValuePair(sJson, "commentCount", iIndex, -1)

      swOut.Write(vbTab & sViewCount & vbTab & sLikeCount & vbTab & sDislikeCount & vbTab & sFavoriteCount & vbTab & sCommentCount)

    End If

    If Not sPartList.IndexOf("status") < 0 Then
      'Note embeddable and publicStatsViewable are not quoted.

      Dim sPrivacyStatus As String = s_GetValueForQuotedNameQuotedValuePair(sJson, "privacyStatus", iIndex, -1)
      Dim sLicense As String = s_GetValueForQuotedNameQuotedValuePair(sJson, "license", iIndex, -1)
      ' embeddable and publicStatsViewable are unquoted booleans.
      Dim sEmbeddable As String = s_GetValueForQuotedNameUnquotedValuePair(sJson, "embeddable", iIndex).Trim
      Dim sPublicStatsViewable As String = s_GetValueForQuotedNameUnquotedValuePair(sJson, "publicStatsViewable", iIndex).Trim

      swOut.Write(vbTab & sPrivacyStatus & vbTab & sLicense & vbTab & sEmbeddable & vbTab & sPublicStatsViewable)

    End If

    If Not sPartList.IndexOf("topicDetails") < 0 Then
      '"topicDetails": {
      '  "topicIds": [
      '   "/m/02jjt",
      '   "/m/04rlf",   
      '  ],
      '  

      Dim sTopicIds As String = s_StripLfCrTab(s_GetValueForQuotedNameSquareBracketValuePair(sJson, "topicIds", iIndex).Replace(ControlChars.Quote, "").Replace(" ", ""))
      ' Names are substituted only when more than 4 characters remain after removing quotes and
      ' spaces.
      If sTopicIds.Length > 4 Then

        YouTubeReplaceTopicIDsWithNames(sTopicIds)

      End If

      Dim sRelevantTopicIds As String = s_StripLfCrTab(s_GetValueForQuotedNameSquareBracketValuePair(sJson, "relevantTopicIds", iIndex).Replace(ControlChars.Quote, "").Replace(" ", ""))
      If sRelevantTopicIds.Length > 4 Then

        YouTubeReplaceTopicIDsWithNames(sRelevantTopicIds)

      End If

      swOut.Write(vbTab & sTopicIds & vbTab & sRelevantTopicIds)

    End If

    swOut.WriteLine()

  End Sub

  ''' <summary>
  ''' Fetches a URL with up to 24 tries. The Static counters and the last-success time are shared by
  ''' every call for the whole run. Returns the body on success. On 400, 403, 404 or 414 it returns
  ''' at once with the error body when one could be read. After 24 failed tries it returns "".
  ''' </summary>
  Private Function s_GetYouTubePageWaitAndTryAgainIfCantGet(ByVal sURL As String, ByVal bPause24IfFail As Boolean, ByRef frmSearch As Search) As String

    'Get page, pause if 403 message is returned about quota exceeded, then try again. 

    Static iRequestCount As Integer 'This overall count records how many requests have been made
    Static iURLCount As Integer 'This overall count records how many URLs have been requested
    Static dQueryInitialiationTime As Date
    Static bInitiationTimeHasBeenSet As Boolean = False
    Static bReportDisabledProjectMessageEveryOccurance As Boolean = True

    Dim request As WebRequest
    Dim response As WebResponse
    Dim reader As StreamReader
    Dim sReturned As String

    Dim iLocalTryCounter As Integer
    Const iMaxLocalTriesPerPage As Integer = 24
    Dim sDateStarted As String

    iURLCount += 1
    For iLocalTryCounter = 1 To iMaxLocalTriesPerPage

      iRequestCount += 1

      Try

        'get the page
        request = WebRequest.Create(sURL)

        response = request.GetResponse()

        reader = New StreamReader(response.GetResponseStream())

        sReturned = reader.ReadToEnd()

        reader.Close()

        ' Records the time of the last successful fetch, shown in the status text on later errors.
        dQueryInitialiationTime = Now
        bInitiationTimeHasBeenSet = True

        Return sReturned

      Catch exWeb As System.Net.WebException

        'See: https://developers.google.com/youtube/v3/docs/captions/download#response

        If bInitiationTimeHasBeenSet = True Then

          sDateStarted = " " & Format(dQueryInitialiationTime, "General Date")

        Else

          sDateStarted = " no records downloaded yet"

        End If

        Dim sMessage As String = ""

        Try
          response = exWeb.Response
          reader = New StreamReader(response.GetResponseStream())
          sMessage = reader.ReadToEnd
          reader.Close()

          'Return this since it may contain valuable error codes not in the exception response. 
          sReturned = sMessage

          sMessage = exWeb.Message & sMessage

        Catch ex As Exception

        End Try

        If sMessage = "" Then

          sMessage = exWeb.Message

        End If
        'Code is 400 bars URL too long - or any other error. 

        If iRequestCount = 1 Then

          ' Runs only when the first request of the run fails. It opens the request in the browser
          ' along with a help page, and answering Yes ends the program.
          System.Diagnostics.Process.Start(sURL)

          System.Diagnostics.Process.Start("https://stackoverflow.com/questions/40355794/access-not-configured-youtube-data-api-has-not-been-used-in-project-60894180825")

          If MsgBox("Please see the new web pages for help fixing this problem. You may need to create a new project, add the YouTube API v3 to it, create credentials and then use the new credentials. Quit now?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then

            End

          End If

        End If

        If bgVerbose AndAlso bReportDisabledProjectMessageEveryOccurance AndAlso MsgBox("Error getting URL from YouTube:" & vbCrLf & sURL & vbCrLf & exWeb.Message() & vbCrLf & "Show error message again next time it occurs?", MsgBoxStyle.YesNo, "s_GetYouTubePageWaitAndTryAgainIfCantGet") = MsgBoxResult.No Then

          ' Being Static, this choice lasts for the rest of the run.
          bReportDisabledProjectMessageEveryOccurance = False

        End If

        'message is "The remote server returned an error: (403) Forbidden."

        If sMessage.IndexOf("403") >= 0 AndAlso Not sMessage.ToLower.IndexOf("exceeded") < 0 Then

          If Not frmSearch Is Nothing Then

            frmSearch.Text = iRequestCount.ToString & " requests, " & iLocalTryCounter.ToString & " tries for this URL. YouTube v3 API quota exceeded! Pausing 6h (x4) to reset it from " & Format(Now, "General Date")

          End If

          ' 21,600,000 ms is 6 hours. The same URL is then retried, so one URL can wait up to 24 ×
          ' 6 h.
          ResponsiveSleep(21600000)

        ElseIf sMessage.IndexOf("403") >= 0 AndAlso Not sMessage.ToLower.IndexOf("disabled") < 0 Then

          ' Any 403 without "exceeded" returns immediately with no retry.
          GoTo Get_Outta_Here

        ElseIf sMessage.IndexOf("403") >= 0 Then

          GoTo Get_Outta_Here

        ElseIf sMessage.IndexOf("403") >= 0 AndAlso bPause24IfFail Then 'v3: "The remote server returned an error: (403) Forbidden." is probably the quota error for v3.

          If Not frmSearch Is Nothing Then

            frmSearch.Text = iRequestCount.ToString & " requests for " & iURLCount.ToString & " URLs, " & iLocalTryCounter.ToString & " for this URL. YouTube V3 API 403 (quota issue?) - pausing 1h from " & Format(Now, "General Date") & sDateStarted & " " & exWeb.Message

          End If

          ResponsiveSleep(3600000)

        ElseIf sMessage.IndexOf("404") >= 0 OrElse
               sMessage.IndexOf("414") >= 0 OrElse
               sMessage.IndexOf("400") >= 0 OrElse
               sMessage.IndexOf("403") >= 0 Then

          ' These codes are treated as permanent, so there is no retry.
          GoTo Get_Outta_Here

        Else

          If Not frmSearch Is Nothing Then

            frmSearch.Text = iRequestCount.ToString & " requests. s_GetYouTubePageWaitAndTryAgainIfCantGet " & iLocalTryCounter.ToString & "@" & sURL & " " & exWeb.Message

          End If

          ' Waits 10 s × the try number: 10 s, 20 s, up to 240 s. Over 24 tries that adds up to 10
          ' × 300 = 3,000 s, about 50 minutes. The sleep blocks the UI thread.
          System.Threading.Thread.Sleep(1000 * iLocalTryCounter * 10)

        End If

        Application.DoEvents()

      End Try

    Next iLocalTryCounter

    Return ""

Get_Outta_Here:

    Return sReturned

  End Function

End Module
