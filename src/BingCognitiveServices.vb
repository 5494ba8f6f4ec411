Imports System.IO
''' <summary>
''' Holds Bing Web Search v7 and Microsoft Academic settings, the journal-name table and the article
''' ID list shared by the query routines. All state is module-wide and kept for the whole run.
''' </summary>
Module BingCognitiveServices
    Public igBingCognitiveServicesTotalQueriesMade As Integer

    Public sgWindowsCognitiveServicesServiceRootWeb As String = "https://api.cognitive.microsoft.com/bing/v7.0/search?q="
    Public bgBingUseCustomSearch As Boolean = False
    Public sgWindowsCognitiveServicesCustomApiRootWeb As String = "https://api.cognitive.microsoft.com/bingcustomsearch/v7.0/search?q="
    Public sgWindowsCognitiveServicesServiceAccountKey As String = ""
    Public sgWindowsCognitiveServicesXMSEdgeClientID As String = ""   'This is a unique code that the server returns when you send the first request. In later requests send this code. It ensures that each time you use the same code, it always goes to the same server.
    ''' <summary>
    ''' Each Bing request first sleeps 1000 divided by this many milliseconds.
    ''' </summary>
    Public igBingCognitiveServicesMaxQueriesPerSecond As Integer = 3
    ''' <summary>
    ''' Dim at module level makes this Private. It is set by i_MicrosoftAcademicQueries and
    ''' b_RegisterAzureMicrosoftAcademicKey.
    ''' </summary>
    Dim sgAzureMicrosoftAcademicKey As String = ""      'Get this from the web or via file Access dialogue
    Public sgBingKeyDescription As String = "Bing Search APIs v7 key"

    ''' <summary>
    ''' Pairs of full name|normalised name, read once on the first normalising call.
    ''' </summary>
    Public sgJournalNameNormalisedNameList As String = "Journal of the Association for Information Science|jasis|Journal of the American Society for Information Science|j amer soc inform sci|Information Processing & Management|ipm|Information Processing and Management|ipm|Journal of Documentation|j doc|Library & Information Science Research|libr inform sci res|Library and Information Science Research|libr inform sci res"

    ''' <summary>
    ''' Trie of Microsoft Academic article IDs already written: parallel arrays indexed by trie
    ''' position, plus the count used and the capacity.
    ''' </summary>
    Private sgMicrosoftAcademicID() As String
    Private igMicrosoftAcademicIDLessPtr() As Integer
    Private igMicrosoftAcademicIDMOrePtr() As Integer
    Private igMicrosoftAcademicIDsCount As Integer
    Private igMicrosoftAcademicIDsMax As Integer

    ''' <summary>
    ''' Maps a journal name to its short form from sgJournalNameNormalisedNameList, matching the
    ''' whole name case-insensitively. Unlisted names are returned with &amp; turned into and,
    ''' doubled spaces collapsed, non-alphanumerics stripped, then trimmed and lower-cased. The
    ''' argument is ByRef, so that tidying also changes the caller's variable.
    ''' </summary>
    Function s_NormalisedMicrosoftAcademicJournalName(
                    ByRef sJournalDisplayName As String) As String
        'Try to load into array
        Static bsListIsloaded As Boolean
        ' These are Static, so the list is read into the trie on the first call only. Later
        ' changes to sgJournalNameNormalisedNameList have no effect.
        Static saJName() As String
        Static saNormalisedJName() As String
        Static iaJNameLessPtr() As Integer
        Static iaJNameMorePtr() As Integer
        Static iJNameCount As Integer
        Static iJNameMax As Integer
        Dim iRow As Integer
        Dim sJName As String
        Dim bLookUpOnly As Boolean
        Dim iPosition As Integer

        If Not bsListIsloaded Then
            Dim sList() As String = sgJournalNameNormalisedNameList.Split("|"c)
            ' The seven listed pairs give 14 items, so UBound is 13, and 13 / 2 + 1 = 7.5, which
            ' CInt rounds to 8. The arrays therefore run 0 to 8.
            iJNameMax = CInt(UBound(sList) / 2 + 1)
            ReDim saJName(iJNameMax)
            ReDim saNormalisedJName(iJNameMax)
            ReDim iaJNameLessPtr(iJNameMax)
            ReDim iaJNameMorePtr(iJNameMax)
            'Read in the journal name list
            For iRow = 0 To UBound(sList) - 1 Step 2
                sJName = sList(iRow).ToLower
                bLookUpOnly = False
                iPosition = Trie.i_GetTriePositionForString(sJName, saJName, iaJNameLessPtr, iaJNameMorePtr, iJNameCount, bLookUpOnly)
                saNormalisedJName(iPosition) = sList(iRow + 1)
            Next iRow
            bsListIsloaded = True
        End If

        sJName = sJournalDisplayName.ToLower
        bLookUpOnly = True
        iPosition = Trie.i_GetTriePositionForString(sJName, saJName, iaJNameLessPtr, iaJNameMorePtr, iJNameCount, bLookUpOnly)

        ' Position 0 is treated as no match.
        If iPosition > 0 Then
            Return saNormalisedJName(iPosition)
        End If
        'No match, try to tidy, shorten what is returned
        'Replace & and remove double spaces
        If Not sJournalDisplayName.IndexOf("&") < 0 Then
            sJournalDisplayName = sJournalDisplayName.Replace("&", "and")
        End If
        ' Each Replace pass roughly halves a run of spaces, so three passes collapse runs of up to
        ' 8 spaces: 8, 4, 2, 1.
        If Not sJournalDisplayName.IndexOf("  ") < 0 Then
            sJournalDisplayName = sJournalDisplayName.Replace("  ", " ")
            If Not sJournalDisplayName.IndexOf("  ") < 0 Then
                sJournalDisplayName = sJournalDisplayName.Replace("  ", " ")
            End If
            If Not sJournalDisplayName.IndexOf("  ") < 0 Then
                sJournalDisplayName = sJournalDisplayName.Replace("  ", " ")
            End If
        End If

        Return s_StripNonAlphaNumeric(sJournalDisplayName).Trim.ToLower
    End Function    'NormalisedMicrosoftAcademicJournalName

    ''' <summary>
    ''' Accepts only exactly 32 characters with no inner space after trimming, and writes the
    ''' trimmed key back to the caller's variable. Success also turns on bgUsePageCounts. Nothing
    ''' and empty input fail without a message.
    ''' </summary>
    Function b_RegisterCognitiveServicesKey(ByRef sKeyOrCode As String) As Boolean
        'Check format: 32 digit string
        If sKeyOrCode Is Nothing Then
            Return False
        End If
        If sKeyOrCode = "" Then
            Return False
        End If
        sKeyOrCode = sKeyOrCode.Trim
        If (sKeyOrCode.Length <> 32) OrElse (sKeyOrCode.IndexOf(" ") >= 0) Then
            MsgBox("Error! Expecting a 32 character " & sgBingKeyDescription & " but you entered: " & vbNewLine & sKeyOrCode & vbNewLine &
                   "Which has " & sKeyOrCode.Length & " characters.")
            Return False
        End If
        sgWindowsCognitiveServicesServiceAccountKey = sKeyOrCode
        bgUsePageCounts = True
        Return True
    End Function

    Function b_QuickTestBingV7(ByRef sQuery As String,
                       ByRef sOutput As String) As Boolean
        'Make a quick web query and return results in sOutput
        Const MaxWebSearches As Integer = 100
        Dim iWebResultsPagesHitCounts(MaxWebSearches) As Integer
        Dim iWebResultsPagesCount As Integer
        Dim iMaxWebSearchesForPelneRel As Integer
        Dim sSearchID As String
        Const igMaxWebResults As Integer = 2000
        Dim sResultsURLList(igMaxWebResults) As String
        Dim iResultsURLListLeftPtr(igMaxWebResults) As Integer
        Dim iResultsURLListRightPtr(igMaxWebResults) As Integer
        Dim iResultURLsTotal As Integer
        Dim sResultsTitleList(igMaxWebResults) As String
        Dim sResultsDescriptionList(igMaxWebResults) As String
        Dim iTotalSearchesMadeByPelneRel As Integer
        ' Fetch only the first page. Clearing this flag makes a successful page end the loop, and
        ' the flag is restored afterwards. The search budget passed is 0, so the budget test also
        ' ends the loop after the first request, even when an error prompt is answered No.
        Dim bTemp As Boolean = bgGetAllSearchEngineMatches
        bgGetAllSearchEngineMatches = False
        GetMatchesForBingCognitiveServicesWebQuery(sQuery, iWebResultsPagesHitCounts, iWebResultsPagesCount,
                                             iMaxWebSearchesForPelneRel, sSearchID,
                                             sResultsURLList, iResultsURLListLeftPtr, iResultsURLListRightPtr, iResultURLsTotal,
                                             sResultsTitleList, sResultsDescriptionList, iTotalSearchesMadeByPelneRel)
        bgGetAllSearchEngineMatches = bTemp
        If iResultURLsTotal > 0 Then
            Dim sBuilder As New System.Text.StringBuilder()
            ' Each line is "url|title|snippet"; pipes inside a title or snippet are left as they
            ' are.
            For i = 1 To iResultURLsTotal
                sBuilder.AppendLine(sResultsURLList(i) & "|" & sResultsTitleList(i) & "|" & sResultsDescriptionList(i))
            Next
            sOutput = sBuilder.ToString
            Return True
        End If
        ' On failure, sOutput holds the raw response when the server answered without results, and
        ' is left unchanged otherwise.
        If Not sResultsURLList(0) = "" Then
            sOutput = sResultsURLList(0)
        End If
        Return False
    End Function
    ''' <summary>
    ''' Fills the caller's arrays in place, since ByVal array parameters still share their contents.
    ''' Results are numbered from 1, with URL, title and snippet at the same index, and duplicates
    ''' across pages are dropped through the URL trie. iWebResultsPagesHitCounts(n) gets the
    ''' estimated total reported on page n.
    ''' </summary>
    Sub GetMatchesForBingCognitiveServicesWebQuery(ByVal sQuery As String,
                                              ByVal iWebResultsPagesHitCounts() As Integer,
                                              ByRef iWebResultsPagesCount As Integer,
                                              ByVal iMaxWebSearchesForPelneRel As Integer,
                                              ByRef sSearchID As String,
                                              ByVal sResultsURLList() As String,
                                              ByVal iResultsURLListLeftPtr() As Integer,
                                              ByVal iResultsURLListRightPtr() As Integer,
                                              ByRef iResultURLsTotal As Integer,
                                              ByVal sResultsTitleList() As String,
                                              ByVal sResultsDescriptionList() As String,
                                              ByRef iTotalSearchesMadeByPelneRel As Integer)
        'Jump through the defined pages to get the search results
        'Also beware that new results seem to be being added all the time, because people add files to the web and these are indexed. This may mean that there are more search results than previously, then later, despite having gone past the earlier number
        'Debug stuff
        Dim sNewKey As String
        Dim bTestRun As Boolean = False
        Dim bRemoveEscapeSlashesFromJson As Boolean = True

        'Run query
        Dim iMinNewURLsPerPage As Integer = 20
        Dim iMinRowsPerPage As Integer = 40
        Dim iResultsPerPage As Integer = 50
        Dim bDuplicatesOnly As Boolean
        Dim bNoMoresult As Boolean
        Dim iTempTotalCount As Integer
        Dim iIncomingReducedToPhraseMaxLength As Integer = iResultsPerPage * (igBingMaxPagesPerWebQuery + 1)
        Dim iPreviousTotal As Integer
        Dim iQueryRounds As Integer
        Dim iStartJSONPtr As Integer
        Dim iNextStartJSONPtr As Integer
        Dim iEndJSONPtr As Integer
        Dim iDuplicatesThisPage As Integer
        Dim iDuplicatesTotal As Integer
        Dim sQueryFull As String
        Dim sValue As String
        Dim sJson As String
        ' The first request carries no offset parameter; each later page adds 50.
        Dim iOffset As Integer = 0                          'Bing counts from 1, Google from 0

        'Initialise
        iResultURLsTotal = 0
        iWebResultsPagesCount = 0
        If iWebResultsPagesHitCounts Is Nothing Then
            MsgBox("Programming error! iResultsPagesHitCounts must be dimmed!")
            Exit Sub
        End If
        If sResultsURLList Is Nothing Then
            MsgBox("Programming error! sResultsURLList must be dimmed!")
            Exit Sub
        End If
        ' The loop ends when any of these holds: one successful page when not collecting all
        ' matches; a successful page adding fewer than 20 new URLs; a successful page with fewer
        ' than 40 rows (new plus repeated) of the 50 asked; more than igBingMaxPagesPerWebQuery
        ' pages; URLs held reaching the page's totalEstimatedMatches; the
        ' iMaxWebSearchesForPelneRel budget used; more than igBingMaxPagesPerWebQuery + 3
        ' rounds; or, when not collecting all, more than two rounds, which allows up to three
        ' attempts after errors.
        Do
            bNoMoresult = False
            iQueryRounds += 1
            ' Counts every request, including failed ones. It is ByRef, so the budget check covers
            ' all calls that share the same counter.
            iTotalSearchesMadeByPelneRel += 1
            Try
                sQueryFull = s_BuildInitialWebQueryURLWithOptions(sQuery, iResultsPerPage, iOffset)
                iDuplicatesThisPage = 0
                If bTestRun Then
                    'Take from file
                    sJson = s_ContentsOfFile("E:\CognitiveServicesJson\SaveSearch26 page2.json")
                Else
                    'Main job
                    ResponsiveSleep(CInt(1000 / igBingCognitiveServicesMaxQueriesPerSecond))
                    Using Client As New System.Net.WebClient()
                        'headers{Ocp-Apim-Subscription-Key:<subkey>}
                        Client.Headers("Ocp-Apim-Subscription-Key") = sgWindowsCognitiveServicesServiceAccountKey
                        ' The client ID is sent only once one has been learned from a response.
                        If Not sgWindowsCognitiveServicesXMSEdgeClientID = "" Then Client.Headers("X-MSEdge-ClientID") = sgWindowsCognitiveServicesXMSEdgeClientID
                        sJson = Client.DownloadString(sQueryFull)
                        ' The first response's X-MSEdge-ClientID is kept in the module and sent
                        ' with all later requests. A missing header is ignored.
                        If sgWindowsCognitiveServicesXMSEdgeClientID = "" Then
                            Try
                                sgWindowsCognitiveServicesXMSEdgeClientID = Client.ResponseHeaders("X-MSEdge-ClientID")
                            Catch ex As Exception

                            End Try
                        End If
                    End Using
                End If
                ' Page numbers start at 1, so hit counts use slots from 1 and slot 0 stays unused.
                iWebResultsPagesCount += 1
                iTempTotalCount = 0
                'Find webPages property, extract the total and then the urls etc.
                iStartJSONPtr = sJson.IndexOf("""webPages"":")
                Try
                    ' If the total cannot be read, the slot keeps its earlier value (0 for a fresh
                    ' array), which disables the reached-total stop.
                    If iStartJSONPtr > 0 Then iWebResultsPagesHitCounts(iWebResultsPagesCount) = CInt(s_GetJsonValue(sJson, "totalEstimatedMatches", iStartJSONPtr, sJson.Length))
                Catch ex As Exception
                    'ignore
                End Try
                If iStartJSONPtr > 0 Then iStartJSONPtr = sJson.IndexOf("""id"":", iStartJSONPtr)
                'cycle through the rows, extract the url, title and snippet
                Do While iStartJSONPtr > 0
                    'sjson = ..."resultscount":100,"value":[...{"id":"https://api.bing.microsoft.com/api/v7/#WebPages.0",...}]}

                    ' Get info for this row
                    iEndJSONPtr = sJson.Length
                    ' Each result row runs from its "id": key to the next one, or to the end of
                    ' the text, so url, name and snippet are read only within that row. Starting 4
                    ' characters past the current key skips it.
                    iNextStartJSONPtr = sJson.IndexOf("""id"":", iStartJSONPtr + 4)
                    If iNextStartJSONPtr > iStartJSONPtr Then iEndJSONPtr = iNextStartJSONPtr

                    ' Get URL
                    sValue = s_GetJsonValue(sJson, "url", iStartJSONPtr, iEndJSONPtr)
                    sValue = s_GetURLFromBingCodedURL(sValue)
                    If bRemoveEscapeSlashesFromJson Then RemoveEscapeSlashesFromJson(sValue)
                    If Not sValue = "" Then

                        ' The trie count rises only when the URL was not yet held. An unchanged
                        ' count marks a repeat from an earlier page, which is counted but gets no
                        ' title or snippet.
                        iPreviousTotal = iResultURLsTotal
                        i_GetTriePositionForString(sValue, sResultsURLList, iResultsURLListLeftPtr, iResultsURLListRightPtr, iResultURLsTotal, False)
                        If iPreviousTotal = iResultURLsTotal Then
                            bDuplicatesOnly = True
                        Else
                            bDuplicatesOnly = False
                        End If    'iPreviousTotal=iResultURLsTotal

                        If Not bDuplicatesOnly Then
                            ' Title and snippet go into the slot numbered by the new total, so the
                            ' URL, title and description lists stay parallel by index.
                            sResultsTitleList(iResultURLsTotal) = s_GetJsonValue(sJson, "name", iStartJSONPtr, iEndJSONPtr)
                            sResultsDescriptionList(iResultURLsTotal) = s_GetJsonValue(sJson, "snippet", iStartJSONPtr, iEndJSONPtr)
                            If bRemoveEscapeSlashesFromJson Then RemoveEscapeSlashesFromJson(sResultsTitleList(iResultURLsTotal))
                            If bRemoveEscapeSlashesFromJson Then RemoveEscapeSlashesFromJson(sResultsDescriptionList(iResultURLsTotal))
                            iTempTotalCount += 1
                        Else
                            iDuplicatesThisPage += 1
                        End If           'Not bDuplicatesOnly
                    End If
                    iStartJSONPtr = sJson.IndexOf("""id"":", iStartJSONPtr + 4)
                Loop

                ' Slot 0 is otherwise unused. When no URL at all is found, the raw response is
                ' kept there so callers can show what came back.
                If iResultURLsTotal = 0 Then
                    sResultsURLList(0) = sJson
                End If

                ' The offset moves on only after a page has been parsed, so answering No in an
                ' error prompt requests the same page again.
                iOffset = iOffset + iResultsPerPage
                iDuplicatesTotal = iDuplicatesTotal + iDuplicatesThisPage

            Catch ex As SystemException
                If bgVerbose Then
                    MsgBox("Error submitting query URL to Bing:" & vbNewLine & sQueryFull & vbNewLine & ex.Message, , "GetMatchesForBingCognitiveServicesWebQuery")
                End If
                ' Marking the round as failed keeps the three success-based exit tests from ending
                ' the loop, so a retry can follow.
                bNoMoresult = True
                Dim sWindowsCognitiveServicesNewKeyPrompt = "Enter new Windows Cognitive Services Search API v7 key or cancel to continue with the same one."
                ' Status codes are found by searching the exception text for the number.
                If ex.Message.IndexOf("403") >= 0 OrElse ex.Message.IndexOf("503") >= 0 Then  'Quota (monthly or daily) Hit if message contains either 403 or 503 error.
                    Select Case MsgBox(ex.Message & " Query: " & sQuery & vbNewLine & sQueryFull & vbNewLine & vbNewLine &
                    "You seem to have run out of call volume quota this month with your key." & vbNewLine & vbNewLine &
                    "If this is the first time you have used your key, it does not seem to be working. You may need to create a new key with a different account and try again." & vbNewLine & vbNewLine &
                    "Quit?" & vbNewLine &
                    " *Cancel to abort query but continue searching" & vbNewLine &
                    " *No to try again with same query, possibly new key.", MsgBoxStyle.YesNoCancel, "Error downloading search results")
                        ' End terminates the whole application at once.
                        Case MsgBoxResult.Yes
                            End
                        Case MsgBoxResult.No
                            sNewKey = InputBox(sWindowsCognitiveServicesNewKeyPrompt)
                            b_RegisterBingSearchV7Key(sNewKey)
                        Case MsgBoxResult.Cancel
                            ' Cancel returns with the URLs gathered so far.
                            Exit Sub
                    End Select
                ElseIf ex.Message.IndexOf("401") >= 0 Then
                    Select Case MsgBox(ex.Message & " Query: " & sQuery & vbNewLine & sQueryFull & vbNewLine & vbNewLine & "Subscription key invalid." & vbNewLine & vbNewLine &
                    "If this is the first time you have used your key, it does not seem to be working. You may need to create a new key with a different account and try again." & vbNewLine & vbNewLine &
                    "Quit?" & vbNewLine &
                    " *Cancel to abort query but continue searching" & vbNewLine &
                    " *No to try again with same query, possibly new key.", MsgBoxStyle.YesNoCancel, "Error downloading search results")
                        Case MsgBoxResult.Yes
                            End
                        Case MsgBoxResult.No
                            sNewKey = InputBox(sWindowsCognitiveServicesNewKeyPrompt)
                            b_RegisterBingSearchV7Key(sNewKey)
                        Case MsgBoxResult.Cancel
                            Exit Sub
                    End Select
                ElseIf ex.Message.IndexOf("429") >= 0 Then
                    Select Case MsgBox(ex.Message & " Query: " & sQuery & vbNewLine & sQueryFull & vbNewLine & vbNewLine & "Rate limit exceeded." & vbNewLine & vbNewLine &
                    "If this is the first time you have used your key, it does not seem to be working. You may need to create a new key with a different account and try again." & vbNewLine & vbNewLine &
                    "Quit?" & vbNewLine &
                    " *Cancel to abort query but continue searching" & vbNewLine &
                    " *No to try again with same query, possibly new key.", MsgBoxStyle.YesNoCancel, "Error downloading search results")
                        Case MsgBoxResult.Yes
                            End
                        Case MsgBoxResult.No
                            sNewKey = InputBox(sWindowsCognitiveServicesNewKeyPrompt)
                            b_RegisterBingSearchV7Key(sNewKey)
                        Case MsgBoxResult.Cancel
                            Exit Sub
                    End Select
                ElseIf ex.Message.IndexOf("400") >= 0 Then   'Error 400: bad request, usually a bug in the program
                    MsgBox("Programming error" & vbNewLine & ex.Message)
                    End
                ElseIf ex.Message.IndexOf("Object reference not set") >= 0 Then       'Web error of unknown solution
                    ' Any other error ends paging quietly and keeps the results so far.
                    Exit Do
                Else
                    Exit Do
                End If
            End Try
        Loop Until (Not bNoMoresult And Not bgGetAllSearchEngineMatches) _
            OrElse (Not bNoMoresult And iTempTotalCount < iMinNewURLsPerPage) _
            OrElse (Not bNoMoresult And iTempTotalCount + iDuplicatesThisPage < iMinRowsPerPage) _
            OrElse iWebResultsPagesCount > igBingMaxPagesPerWebQuery _
            OrElse (iResultURLsTotal >= iWebResultsPagesHitCounts(iWebResultsPagesCount) And iWebResultsPagesHitCounts(iWebResultsPagesCount) > 0) _
            OrElse iTotalSearchesMadeByPelneRel >= iMaxWebSearchesForPelneRel _
            OrElse iQueryRounds > igBingMaxPagesPerWebQuery + 3 _
            OrElse (Not bgGetAllSearchEngineMatches And iQueryRounds > 2) _
            OrElse bTestRun
    End Sub     'GetMatchesForBingCognitiveServicesWebQuery

    ''' <summary>
    ''' The value after "&amp;r=" runs to the next "&amp;" or to the end and is percent-decoded, so
    ''' "a%2fb" becomes "a/b". URLs without "&amp;r=" are returned as given. If decoding fails, the
    ''' cut but still-encoded value is returned.
    ''' </summary>
    Private Function s_GetURLFromBingCodedURL(ByVal sResultURL As String) As String
        'Bing codes its search result URLs to deliver some information to the host website
        '    This causes problems of lack of consistency, so reverse coding may be needed
        '    The real URL follows &r= and is URL-encoded

        Dim k As Integer = sResultURL.IndexOf("&r=")
        If k < 0 Then
            Return sResultURL
        End If
        Dim j As Integer = sResultURL.IndexOf("&", k + 1)
        Try
            If j < 0 Then
                sResultURL = sResultURL.Substring(k + 3)
            Else
                sResultURL = sResultURL.Substring(k + 3, j - k - 3)
            End If

            Return Uri.UnescapeDataString(sResultURL)
        Catch ex As Exception
            Return sResultURL
        End Try
    End Function    'GetURLFromBingCodedURL

    Public Function b_RegisterBingSearchV7Key(ByRef sKeyOrCode As String) As Boolean
        'Check format: 32 digit string
        Const sWindowsCognitiveSearchServiceKeyDescription = "Windows Cognitive Services Bing Search API v7 key"
        ' The literal text Dalrito clears the stored key instead of being stored.
        If sKeyOrCode = "Dalrito" Then
            sgWindowsCognitiveServicesServiceAccountKey = ""
            MsgBox(sWindowsCognitiveSearchServiceKeyDescription & " of Dalrito not available")
        ElseIf sKeyOrCode.Length > 31 Then
            sgWindowsCognitiveServicesServiceAccountKey = sKeyOrCode.Trim
            If bgRestrictedVersion Then
                MsgBox(sWindowsCognitiveSearchServiceKeyDescription & " " & sgWindowsAzureAccountKey & " loaded.")
            End If
        Else
            ' An empty entry, which is what InputBox returns on Cancel, keeps the current key and
            ' still reports success.
            If sKeyOrCode <> "" Then
                MsgBox("Please specify a valid " & sWindowsCognitiveSearchServiceKeyDescription & ".")
                Return False            'Probably re-call with a valid key
            End If
        End If
        Return True
    End Function

    Private Function s_BuildInitialWebQueryURLWithOptions(ByVal sQuery As String,
                                                 ByVal iResultsPerPage As Integer,
                                                 ByVal iOffset As Integer) As String
        'Simple function to convert a query into a Bing Search API URL.
        'Can find Bing syntax at https://dev.cognitive.microsoft.com/docs/services/5819c76f40a6350ce09de1ac/operations/5819c77140a63516d81aee78/console
        'Code a query. Need to encode spaces, at least
        sQuery = s_URLEncode(sQuery)                    'Code Reserved characters so retain exact query
        ' This function only defines the first query number. This can then be incremented in the calling routine.
        Dim sURL = ""
        If bgBingUseCustomSearch Then
            sURL = sgWindowsCognitiveServicesCustomApiRootWeb & sQuery & "&responseFilter=Webpages"
        Else
            ' responseFilter=Webpages limits the reply to web results, the only section the parser
            ' reads.
            sURL = sgWindowsCognitiveServicesServiceRootWeb & sQuery & "&responseFilter=Webpages"
        End If
        If iOffset > 0 Then
            sURL = sURL & "&offset=" & Format(iOffset, "0")
        End If
        If sgBingMarket <> "" Then
            sURL = sURL & "&mkt=" & sgBingMarket
        End If
        If sgBingAdultLevel <> "" Then
            sURL = sURL & "&safesearch=" & sgBingAdultLevel
        End If
        sURL = sURL & "&count=" & Format(iResultsPerPage, "0")
        'Note that the originally defined number of results per page is actually a _maximum_.
        Return sURL
    End Function    'BuildInitialWebQueryURLWithOptions

    ''' <summary>
    ''' Reads the output of i_MicrosoftAcademicQueries and writes one row per source record: the
    ''' best-scoring candidate with a MatchProb column, or the source columns alone when no
    ''' candidate reaches fMinProbToKeep. A summary line goes to swLog.
    ''' </summary>
    Sub MicrosoftAcademicQueriesCheck(ByRef sSourceFile As String,
                           ByVal iTitleCol As Integer, ByVal iAuthorCol As Integer, ByVal iYearCol As Integer, ByVal iSourceJCol As Integer, ByVal iDoiCol As Integer,
                           ByVal bHeaderLine As Boolean,
                           ByVal iAuthorListType As Integer, ByVal iMAStartCol As Integer,
                           ByVal fMinProbToKeep As Double,
                           ByRef sTargetFile As String, ByRef swLog As StreamWriter)
        'Presume that sSourceFile includes original title, authors, source journal and year, and the matches found by Microsoft Academic separated by a Tab
        'Create a score for each possible match and find the best one, indicating the probability of being the correct matching record, with 1 representing "a match was certainly found".
        Dim iMAAuthorColPtr As Integer
        Dim iMATitleColPtr As Integer
        Dim iMAJournalColPtr As Integer
        Dim iMAYearColPtr As Integer
        Dim iMADOIColPtr As Integer
        Dim sQueryAuthors As String             'Current line
        Dim sQueryTitle As String               'Current line
        Dim sQueryYear As String                'Current line
        Dim sQuerySource As String              'Current line
        Dim sQueryDOI As String                 'Current line
        Dim swOut As StreamWriter
        Dim srIn As StreamReader
        Dim sLinePrev As String
        Dim sLine As String
        Dim asSource() As String
        Dim sA As String        'MA author list
        Dim sD As String        'MA DOI
        Dim sL As String        'MA journal
        Dim sT As String        'MA title
        Dim sY As String        'MA year
        Dim fProbThisIsDuplicate As Double
        Dim fProbSamePrev As Double
        'Find best match
        Dim sAPrev As String
        Dim sDPrev As String
        Dim sLPrev As String
        Dim sTPrev As String
        Dim sYPrev As String

        Dim iSearchesTotal As Integer
        Dim iReadLines As Integer
        Dim iUnsearched As Integer
        Dim iMatches As Integer
        Dim iKeptMatches As Integer
        Dim iArticlesReadded As Integer

        Dim iColsMax = Math.Max(Math.Max(Math.Max(iTitleCol, iAuthorCol), iYearCol), iSourceJCol)

        'Calculate the column locations of authors, title, etc. in MA, counting from the article ID column
        iMAAuthorColPtr = iMAStartCol + 1
        iMATitleColPtr = iMAStartCol + 5
        iMAJournalColPtr = iMAStartCol + 12
        iMAYearColPtr = iMAStartCol + 6
        iMADOIColPtr = iMAStartCol + 11

        srIn = New StreamReader(sSourceFile)
        swOut = New StreamWriter(sTargetFile)
        'Copy the header line with an extra column
        sLine = srIn.ReadLine
        ' The header gains MatchProb as its last column.
        If bHeaderLine Then
            If sLine IsNot Nothing Then
                swOut.WriteLine(sLine & vbTab & "MatchProb")
                sLine = srIn.ReadLine
            End If
        End If

        Do While sLine IsNot Nothing
            asSource = sLine.Split(vbTab)
            If UBound(asSource) >= iColsMax Then
                If Not iAuthorCol < 0 Then sQueryAuthors = asSource(iAuthorCol)
                If Not iTitleCol < 0 Then sQueryTitle = asSource(iTitleCol)
                If Not iSourceJCol < 0 Then sQuerySource = asSource(iSourceJCol)
                If Not iYearCol < 0 Then sQueryYear = s_GetYearOrScopusYear(asSource(iYearCol))
                If Not iDoiCol < 0 Then sQueryDOI = asSource(iDoiCol)

                ' A row that received no Microsoft Academic record carries only the query after
                ' the original columns. It fails this test and is counted as unsearched with
                ' probability 0.
                If iMADOIColPtr <= UBound(asSource) Then
                    iMatches += 1               'This line from MicrosoftAcademic is matched, whether or not it is as good as the other matches
                    sA = asSource(iMAAuthorColPtr)
                    sT = asSource(iMATitleColPtr)
                    sL = asSource(iMAJournalColPtr)
                    sY = asSource(iMAYearColPtr)
                    sD = asSource(iMADOIColPtr)

                    fProbThisIsDuplicate = f_ProbTwoDocumentsAreTheSame(sQueryAuthors, sQueryTitle, sQuerySource, sQueryYear, sQueryDOI,
                                                                        sA, sT, sL, sY, sD)
                Else
                    iUnsearched += 1
                    sA = ""
                    sT = ""
                    sL = ""
                    sY = ""
                    sD = ""
                    fProbThisIsDuplicate = 0
                End If          'iMADOIColPtr <= UBound(asSource)
                ' Candidate matches for one source record arrive as consecutive rows, one per
                ' returned article, each repeating the same source fields. Within such a run, a
                ' row replaces the held row only if it scores higher and also beats
                ' fMinProbToKeep. The first row of a run is held whatever its score.
                If sAPrev = sQueryAuthors AndAlso sTPrev = sQueryTitle AndAlso sLPrev = sQuerySource AndAlso sYPrev = sQueryYear AndAlso sDPrev = sQueryDOI Then    'This could be a poor duplicate of previous, so only keep if in MA
                    If fProbThisIsDuplicate > fProbSamePrev AndAlso fProbThisIsDuplicate > fMinProbToKeep Then
                        sLinePrev = sLine
                        fProbSamePrev = fProbThisIsDuplicate
                        sAPrev = sQueryAuthors
                        sTPrev = sQueryTitle
                        sLPrev = sQuerySource
                        sYPrev = sQueryYear
                        sDPrev = sQueryDOI
                    End If
                Else
                    ' A change of source fields ends the previous run, so its held row is written
                    ' now. sLinePrev starts as Nothing, which compares equal to "" here, so
                    ' nothing is written before the first run.
                    If sLinePrev <> "" Then
                        If b_PrintAppropriateLinePart(sLinePrev, fProbSamePrev, fMinProbToKeep, iMAStartCol, swOut) Then iArticlesReadded += 1
                        iSearchesTotal += 1
                    End If
                    sLinePrev = sLine
                    fProbSamePrev = fProbThisIsDuplicate
                    sAPrev = sQueryAuthors
                    sTPrev = sQueryTitle
                    sLPrev = sQuerySource
                    sYPrev = sQueryYear
                    sDPrev = sQueryDOI
                End If
            End If      'UBound(asSource)>=iColsMax
            sLine = srIn.ReadLine
            iReadLines += 1
        Loop
        ' Flush the last run, since no following row can close it.
        If sLinePrev <> "" Then
            If b_PrintAppropriateLinePart(sLinePrev, fProbSamePrev, fMinProbToKeep, iMAStartCol, swOut) Then iArticlesReadded += 1
            iSearchesTotal += 1
        End If
        srIn.Close()
        swOut.Close()
        ' Example: 120 runs written and 15 rows without Microsoft Academic columns give 105 kept
        ' matches.
        iKeptMatches = iSearchesTotal - iUnsearched
        ' Log columns: source file name without extension, lines processed after any header, runs
        ' written, rows with Microsoft Academic data, kept matches, and runs written with a
        ' probability.
        swLog.WriteLine(s_ChopFileNameExtension(s_FileNameOfFile(sSourceFile)) & vbTab & iReadLines & vbTab & iSearchesTotal & vbTab & iMatches & vbTab & iKeptMatches & vbTab & iArticlesReadded)
    End Sub

    Private Function b_PrintAppropriateLinePart(ByRef sLinePrev As String, ByVal fProbSamePrev As Double, ByVal fMinProbToKeep As Double, ByVal iMAStartCol As Integer, ByRef swOut As StreamWriter) As Boolean
        'If the match is good enough, print the whole line with its probability.
        'Otherwise print only the part of the line before the Microsoft Academic columns.
        Dim iLastTabPtr As Integer = -1
        Dim iTabLoop As Integer
        ' Rows at or above the threshold keep every column plus a MatchProb to three decimals, so
        ' 0.4 becomes 0.400. Rows below it are cut back to their first iMAStartCol columns with no
        ' MatchProb, so output rows can differ in column count. Only this branch returns True; the
        ' other leaves the Boolean default False.
        If fProbSamePrev >= fMinProbToKeep Then                   'We have had a good match
            swOut.WriteLine(sLinePrev & vbTab & Format(fProbSamePrev, "0.000"))
            b_PrintAppropriateLinePart = True
        Else
            ' Finds the iMAStartCol-th tab. With iMAStartCol = 3, "a<tab>b<tab>c<tab>ID..." is cut
            ' to "a<tab>b<tab>c". If the line has fewer tabs, or iMAStartCol is 0, the whole line
            ' is written.
            For iTabLoop = 1 To iMAStartCol                           'Cut the string after this number of tabs
                iLastTabPtr = sLinePrev.IndexOf(vbTab, iLastTabPtr + 1)
                If iLastTabPtr < 0 Then Exit For
            Next
            If iLastTabPtr > 0 Then
                swOut.WriteLine(sLinePrev.Substring(0, iLastTabPtr))
            Else
                swOut.WriteLine(sLinePrev)
            End If
        End If
    End Function

    Function f_ProbTwoDocumentsAreTheSame(ByRef sQueryAuthors As String, ByRef sQueryTitle As String, ByRef sQuerySource As String, ByRef sQueryYear As String, ByRef sQueryDOI As String,
                                 ByRef sResultAuthors As String, ByRef sResultTitle As String, ByRef sResultSource As String, ByRef sResultYear As String, ByRef sResultDOI As String) As Double
        'Returns a probability score that two scientific documents are the same document.
        'Title and date are most important, but given titles without scripts or multiple titles, we also need information on the source, authors and DOI.
        Dim iQueryYear As Integer
        Dim iResultYear As Integer
        Dim fProb As Double
        Dim e As Exception
        Dim iYearDiff As Integer
        Dim FirstAuthor() As String
        Dim sQueryFirstSurname As String
        Dim sQueryFirstInitial As String
        Dim sResultAuthors2 As String
        ' When both records carry a DOI, the DOI alone decides: 1 or 0, ignoring year, author,
        ' title and source. The second comparison ignores case and surrounding dots and spaces.
        If Not sQueryDOI = "" AndAlso Not sResultDOI = "" Then  'Both have a DOI so these decide
            If sQueryDOI = sResultDOI Then Return 1
            If sQueryDOI.ToLower.Trim("."c).Trim = sResultDOI.ToLower.Trim("."c).Trim Then Return 1
            Return 0
        End If
        ' The score starts at 1, and every test can only multiply it down. Example: years two
        ' apart (0.98), first surname absent (0.5), title similarity 0.8 and source similarity 0.9
        ' give 0.98 × 0.5 × 0.8 × 0.9 = 0.3528.
        fProb = 1
        'Check for the same year: this appears the most reliable matching element of the three because it is always present in a Scopus export
        'But can also be a problem because some match pairs have very different dates but are the same
        Try
            ' Val reads leading digits, so "2015a" gives 2015 and text without digits gives 0. A
            ' zero year on either side skips the year test.
            iQueryYear = CInt(Val(sQueryYear))
            iResultYear = CInt(Val(sResultYear))
        Catch e
            'Just ignore the years
        End Try
        If iQueryYear > 0 AndAlso iResultYear > 0 Then
            iYearDiff = Math.Abs(iQueryYear - iResultYear)
            If iYearDiff = 1 Then
                fProb *= 0.99
            ElseIf iYearDiff = 2 Then
                fProb *= 0.98
            ElseIf iYearDiff = 3 Then
                fProb *= 0.95
            ElseIf iYearDiff > 3 Then
                fProb *= 0.9            'Unlikely to by real differences
            End If
        End If

        'Check for the same first author name
        If Not sQueryAuthors = "" AndAlso Not sResultAuthors = "" Then
            FirstAuthor = sQueryAuthors.Split("|"c)
            GetScopusAuthorNameWithoutPrefixAndInitial(FirstAuthor(0), sQueryFirstSurname, sQueryFirstInitial)
            If Not sQueryFirstSurname = "" Then
                sResultAuthors2 = s_StripAccentMarks(sResultAuthors.Replace("-", "").Replace(" ", "").ToLower)
                sQueryFirstSurname = s_StripAccentMarks(sQueryFirstSurname.Replace("-", ""))
                If sResultAuthors2.IndexOf(sQueryFirstSurname) < 0 Then
                    fProb *= 0.5
                End If
            End If
        End If

        'In Scopus, Titles include any corrections to the original article. These matter and so this should be dealt with 
        If sResultTitle.IndexOf("rratum") > 0 AndAlso sQueryTitle.IndexOf("rratum") < 0 Then
            fProb *= 0.1
        End If
        'Check for the same title
        If Not sQueryTitle = "" Then
            ' sQueryTitle is ByRef, so these two calls also rewrite the caller's copy.
            ReplaceMathsTags(sQueryTitle)
            ReplaceAFewEscapedCharacters(sQueryTitle)
            'Deal with titles that have two parts separated by " | ": take the best matching of the whole and the two parts.
            If sQueryTitle.IndexOf(" | ") > 0 Then
                Dim asSplitQueryTitle() As String = sQueryTitle.Split("|"c)
                fProb *= Math.Max(Math.Max(f_TwoSentencesSimilarity(s_StripNonAlphaNumeric(sQueryTitle), sResultTitle),
                                           f_TwoSentencesSimilarity(s_StripNonAlphaNumeric(asSplitQueryTitle(0)).Trim, sResultTitle)),
                                  f_TwoSentencesSimilarity(s_StripNonAlphaNumeric(asSplitQueryTitle(1)).Trim, sResultTitle))
            Else
                fProb *= f_TwoSentencesSimilarity(s_StripNonAlphaNumeric(sQueryTitle), sResultTitle)
            End If
        End If
        'Check for the same source
        If Not sQuerySource = "" Then
            Dim fProbSource As Double
            'Source often includes alternative names and acronyms and can be tricky to compare for similarity, so extract and compare the first title if title is hyphenated
            If sQuerySource.IndexOf("-") <= 0 AndAlso sResultSource.IndexOf("-") <= 0 AndAlso
                sQuerySource.IndexOf("(") <= 0 AndAlso sResultSource.IndexOf("(") <= 0 AndAlso
                sQuerySource.IndexOf("&") <= 0 AndAlso sResultSource.IndexOf("&") <= 0 Then
                fProbSource = f_TwoSentencesSimilarity(sQuerySource, sResultSource)
            Else
                Dim sFirstQueryJournal As String
                Dim sFirstResultJournal As String
                Dim j As Integer
                j = sQuerySource.IndexOf("-")
                If j > 0 Then
                    ' Cuts one character before the hyphen to drop the space of " - ".
                    ' "Scientometrics - An International Journal" has its hyphen at 15 and gives
                    ' "Scientometrics".
                    sFirstQueryJournal = sQuerySource.Substring(0, j - 1)
                Else
                    sFirstQueryJournal = sQuerySource
                End If
                j = sResultSource.IndexOf("-")
                If j > 0 Then
                    sFirstResultJournal = sResultSource.Substring(0, j - 1)
                Else
                    sFirstResultJournal = sResultSource
                End If
                'Get just the first part of the title before a bracket, since typically the main title written consistently for the journal comes first.
                j = sFirstQueryJournal.IndexOf("(")
                If j > 0 Then sFirstQueryJournal = sFirstQueryJournal.Substring(0, j - 1)
                j = sFirstResultJournal.IndexOf("(")
                If j > 0 Then sFirstResultJournal = sFirstResultJournal.Substring(0, j - 1)
                j = sFirstQueryJournal.IndexOf("&")
                If j > 0 Then sFirstQueryJournal = sFirstQueryJournal.Replace("&", "and")
                j = sFirstResultJournal.IndexOf("&")
                If j > 0 Then sFirstResultJournal = sFirstResultJournal.Replace("&", "and")
                fProbSource = Math.Max(f_TwoSentencesSimilarity(sQuerySource, sResultSource), f_TwoSentencesSimilarity(sFirstQueryJournal, sFirstResultJournal))
            End If
            ' The source can cost at most 15%, since its similarity is floored at 0.85.
            If fProbSource < 0.85 Then fProbSource = 0.85           'Minimum value, assuming the year matches
            fProb *= fProbSource
        End If

        Return fProb
    End Function

    ''' <summary>
    ''' Writes a single line in which every input row with enough columns becomes one lower-case
    ''' clause, such as TI("..."), joined by OR or AND. An iSearchType outside 1 to 4 leaves the
    ''' prefix Nothing, which concatenates as empty.
    ''' </summary>
    Sub ScopusQueryMake(ByRef sSourceFile As String,
                           ByVal iColToUse As Integer,
                           ByVal bHeaderLine As Boolean,
                           ByVal iSearchType As Integer,
                           ByVal bCombineSearchesWithOR As Boolean, ByVal bCleanInput As Boolean,
                           ByRef sTargetFile As String)
        'Reads a column of data from a tab-delimited text file and outputs a Scopus query combining one search per line
        Dim swOut As StreamWriter
        Dim srIn As StreamReader
        Dim sLine As String
        Dim asSource() As String
        Dim sQueryPrefix As String      'Possibilities:  1='REF(" 2='REFTITLE(" 3='REFSRCTITLE(" 4='TI("
        Dim iLineCount As Integer

        'Get termination for use in query
        Select Case iSearchType
            Case 1
                sQueryPrefix = "REF("""
            Case 2
                sQueryPrefix = "REFTITLE("""
            Case 3
                sQueryPrefix = "REFSRCTITLE("""
            Case 4
                sQueryPrefix = "TI("""
        End Select

        srIn = New StreamReader(sSourceFile)
        swOut = New StreamWriter(sTargetFile)
        'Do not print titles if bHeaders is true
        sLine = srIn.ReadLine
        If bHeaderLine Then
            If sLine IsNot Nothing Then
                sLine = srIn.ReadLine
            End If
        End If

        Do While sLine IsNot Nothing
            asSource = sLine.Split(vbTab)
            If UBound(asSource) >= iColToUse Then
                If bCombineSearchesWithOR Then
                    ' iLineCount counts only rows written, so no operator precedes the first
                    ' clause even when earlier rows were skipped.
                    If iLineCount > 0 Then
                        swOut.Write(" OR ")
                    End If
                Else
                    If iLineCount > 0 Then
                        swOut.Write(" AND ")
                    End If
                End If
                If bCleanInput Then
                    swOut.Write(sQueryPrefix & s_CleanStringForScopusQuery(asSource(iColToUse)).ToLower() & """)")
                Else
                    swOut.Write(sQueryPrefix & asSource(iColToUse).ToLower() & """)")
                End If
                iLineCount += 1                                   'Counts the number of entries in the list for this query
            End If      'UBound(asSource)>=iColToUse
            sLine = srIn.ReadLine
        Loop
        srIn.Close()
        swOut.Close()
    End Sub

    ''' <summary>
    ''' Each output row is the query, a tab, then the original row, so the query sits in column 0
    ''' for i_MicrosoftAcademicQueries. Rows with too few columns are dropped, and a field whose
    ''' column index is below 0 stays Nothing.
    ''' </summary>
    Sub MicrosoftAcademicQueriesMake(ByRef sSourceFile As String,
                           ByVal iTitleCol As Integer, ByVal iAuthorCol As Integer, ByVal iYearCol As Integer, ByVal iSourceJCol As Integer,
                           ByVal bHeaderLine As Boolean,
                           ByVal iAuthorListType As Integer, ByVal iMaxAuthors As Integer, ByVal bMakeScopusQueries As Boolean,
                           ByRef sTargetFile As String)
        'This function takes as input a file with at least four columns: source (Scopus) journal, date, first author and title
        'And creates a query file suitable for use with MassCitationQueries
        Dim iColsMax As Integer
        Dim swOut As StreamWriter
        Dim srIn As StreamReader
        Dim sLine As String
        Dim asSource() As String
        Dim sScopusAuthorList As String
        Dim sTitle As String
        Dim sJournalName As String
        Dim sDate As String

        iColsMax = Math.Max(Math.Max(Math.Max(iTitleCol, iAuthorCol), iYearCol), iSourceJCol)
        srIn = New StreamReader(sSourceFile)
        swOut = New StreamWriter(sTargetFile)
        'Copy the header line with an extra query column
        sLine = srIn.ReadLine
        If bHeaderLine Then
            If sLine IsNot Nothing Then
                swOut.WriteLine("Query" & vbTab & sLine)
                sLine = srIn.ReadLine
            End If
        End If

        Do While sLine IsNot Nothing
            asSource = sLine.Split(vbTab)
            If UBound(asSource) >= iColsMax Then
                If iAuthorCol >= 0 Then sScopusAuthorList = asSource(iAuthorCol)
                If iTitleCol >= 0 Then sTitle = asSource(iTitleCol)
                If iSourceJCol >= 0 Then sJournalName = asSource(iSourceJCol)
                If iYearCol >= 0 Then sDate = asSource(iYearCol)
                If bMakeScopusQueries Then
                    ' Choosing Scopus queries ends the application here.
                    MsgBox("MakeScopusQueries Not done yet, sorry")
                    End
                Else
                    swOut.WriteLine(s_MakeMicrosoftAcademicQuery(sScopusAuthorList, sTitle, sJournalName, sDate, iAuthorListType, iMaxAuthors) & vbTab & sLine)
                End If
            End If      'UBound(asSource)>=iColsMax
            sLine = srIn.ReadLine
        Loop
        srIn.Close()
        swOut.Close()
    End Sub

    ''' <summary>
    ''' Returns the number of article rows written across all queries, or 0 if no column is given.
    ''' Each page fetched for a non-empty row writes at least one output row.
    ''' </summary>
    Function i_MicrosoftAcademicQueries(ByRef sQueryFile As String, ByVal sAzureKey As String,
                                   ByVal bHeaderLine As Boolean,
                                   ByVal bSaveMatchEvenIfFoundInPreviousQuery As Boolean, ByVal bGetAllPagesOfQueryResults As Boolean, ByVal bSaveJson As Boolean,
                                   ByVal iMaxResultsPerPage As Integer, ByVal iMaxPagesPerQuery As Integer,
                                   ByVal iQueryCol As Integer,
                                   ByVal iAuthorCol As Integer, ByVal iJournalCol As Integer, ByVal iTitleCol As Integer, ByVal iDateCol As Integer,
                                   ByRef sSaveFile As String,
                                   ByRef frmSearch As Search) As Integer        'Return this as an integer
        'This function takes as input a file with queries or with columns such as source (Scopus) journal, date, first author and title
        'It runs the queries on Microsoft Academic to try to obtain matching records and saves them, one per line, after the input line.
        Dim iColsMax As Integer
        Dim iTotalQueries As Integer
        Dim sJsonDirectory As String

        sgAzureMicrosoftAcademicKey = sAzureKey
        ' Without bSaveMatchEvenIfFoundInPreviousQuery, the ID list is cleared once for the whole
        ' file, so an article written for an earlier row is not written again. With it, the list
        ' is cleared before each query, so repeats are dropped only within one query's pages.
        If Not bSaveMatchEvenIfFoundInPreviousQuery Then ResetMicrosoftAcademicArticleIDs(100000)   'Default to 100,000 - no need to type hundreds of thousands of 0s.
        ' Page size is held between 1 and 1000, so 0 or 5000 become 1000.
        If iMaxResultsPerPage > 1000 OrElse iMaxResultsPerPage < 1 Then iMaxResultsPerPage = 1000
        iColsMax = Math.Max(iQueryCol, Math.Max(iAuthorCol, Math.Max(iJournalCol, Math.Max(iTitleCol, iDateCol))))
        If iColsMax < 0 Then
            MsgBox("At least one column must be specified")
            Exit Function
        End If

        Dim sLine As String
        Dim sQuery As String
        Dim sQueryURL As String
        Dim sJson As String
        Dim iPages As Integer
        Dim iMAArticles As Integer
        Dim iTotalArticles As Integer
        Dim iCumulativeArticles As Integer
        Dim iLines As Integer

        ' Used only for the progress text; the header line is excluded.
        iLines = i_CountLinesInFile(sQueryFile, False)
        Application.DoEvents()
        If bHeaderLine Then iLines -= 1

        If bSaveJson Then
            Try
                ' Raw replies are saved in a json folder beside the save file. If the folder
                ' cannot be made, saving is turned off rather than failing the run.
                sJsonDirectory = s_PathOfFile(sSaveFile) & "\json"
                Directory.CreateDirectory(sJsonDirectory)
                sJsonDirectory &= "\query.json"
            Catch ex As Exception
                bSaveJson = False
            End Try
        End If

        'Main code
        Dim sMAQueryBaseURL As String = "https://api.labs.cognitive.microsoft.com/academic/v1.0/evaluate?expr="
        'It seems that the best place to get attributes for this is at https://dev.projectoxford.ai/docs/services/56332331778daf02acc0a50b/operations/565d753be597ed16ac3ffc03/console
        Dim srIn As New StreamReader(sQueryFile)
        Dim swOut As New StreamWriter(sSaveFile)
        ' The _pages file gets one line per query: the query, then the running article count after
        ' each page, tab-separated.
        Dim swArticlesProcessed As New StreamWriter(s_ChopFileNameExtension(sSaveFile) & "_pages.txt")
        ' Output is written through at once, so rows already written survive a quit from a prompt.
        swOut.AutoFlush = True
        swArticlesProcessed.AutoFlush = True
        Try

        'Copy the header line with the extra column names
        sLine = srIn.ReadLine
        If sLine IsNot Nothing AndAlso bHeaderLine Then
            swOut.WriteLine(sLine & vbTab & "ArticleID" & vbTab & "Authors" & vbTab & "AuthorIDs" & vbTab & "AuthorAffiliations" & vbTab & "AuthorAffiliationIDs" & vbTab & "Title" & vbTab & "Year" & vbTab & "JournalOrConfIfStartsWithPipe" & vbTab & "JournalOrConferenceID" & vbTab & "Fields" & vbTab & "FieldIDs" & vbTab & "Doi" & vbTab & "JournalFullName" & vbTab & "FullTitle" & vbTab & "FullAuthorNames" & vbTab & "Citations" & vbTab & "LogProb")
            sLine = srIn.ReadLine
        End If

        Do While sLine IsNot Nothing
            If Not sLine = "" Then
                'Make query
                sQuery = s_MakeMaQueryFromLine(sLine, iQueryCol, iAuthorCol, iJournalCol, iTitleCol, iDateCol, iColsMax)
                If sQuery <> "" Then
                    'Make query URL
                    If bSaveMatchEvenIfFoundInPreviousQuery Then ResetMicrosoftAcademicArticleIDs(1000)   'Default to 1000 - what is appropriate? If this is large, just try setting to zero if entire program is slow.
                    iMAArticles = 0
                    iPages = 0
                    iTotalQueries += 1
                    frmSearch.sbrStatusBar.Text = iTotalQueries & "/" & iLines & ": " & Format(iTotalQueries / iLines, "0.0%")
                    Application.DoEvents()
                    ' E requests the extended metadata that supplies the full journal name, full
                    ' title, author first and last names, and DOI.
                    sQueryURL = sMAQueryBaseURL & sQuery & "&attributes=Id,Ti,L,Y,CC,ECC,AA.AuN,AA.AuId,AA.AfN,AA.AfId,F.FN,F.FId,J.JN,J.DJN,J.JId,C.CN,C.DCN,C.CId,E&count=" & iMaxResultsPerPage
                    swArticlesProcessed.Write(sQuery)
                    ' After each page, paging stops in three cases: the page added fewer than 20%
                    ' of the page size in new articles (under 200 for 1000); it added under 80%
                    ' (800) when repeats are saved; or iMaxPagesPerQuery pages have been fetched.
                    ' iTotalArticles counts only IDs not seen before, so a page of repeats counts
                    ' low.
                    Do
                        If iPages = 0 Then
                            frmSearch.Text = sQuery & " " & sQueryURL
                            Application.DoEvents()
                            sJson = s_DownloadJsonFromMa(sQueryURL)
                            iPages = 1
                        Else
                            frmSearch.Text = iMAArticles & ": " & sQuery & " " & sQueryURL
                            Application.DoEvents()
                            ' With 1000 per page, the second request uses offset=1000 and the
                            ' third offset=2000.
                            sJson = s_DownloadJsonFromMa(sQueryURL & "&offset=" & iPages * iMaxResultsPerPage)
                            iPages += 1
                        End If
                        ' An empty reply, returned when an error prompt is cancelled, writes
                        ' nothing for that page.
                        iTotalArticles = 0
                        If sJson.Length > 1 Then
                            iTotalArticles = i_ParseAndSaveMAJson(sJson, sQuery, sLine, swOut)
                            iMAArticles += iTotalArticles
                        End If

                        If bSaveJson Then SaveTextToNextFreeNumberedFilename(sJson, sJsonDirectory)

                        'Loop until number of new articles found is small
                        swArticlesProcessed.Write(vbTab & iMAArticles)
                        If Not bGetAllPagesOfQueryResults Then Exit Do
                    Loop Until iTotalArticles < iMaxResultsPerPage * 0.2 _
                            OrElse (bSaveMatchEvenIfFoundInPreviousQuery AndAlso iTotalArticles < iMaxResultsPerPage * 0.8) _
                            OrElse iPages = iMaxPagesPerQuery
                    swArticlesProcessed.WriteLine()
                    iCumulativeArticles += iMAArticles
                End If      'Not sQuery = ""
            End If      'Not sLine = ""
            sLine = srIn.ReadLine
        Loop

        Finally
            srIn.Close()
            swOut.Close()
            swArticlesProcessed.Close()
        End Try
        i_MicrosoftAcademicQueries = iCumulativeArticles
    End Function

    ''' <summary>
    ''' Returns the number of new articles written, each as one row of sLine followed by the 17
    ''' fields.
    ''' </summary>
    Function i_ParseAndSaveMAJson(ByRef sJson As String, ByRef sQuery As String,
                                  ByRef sLine As String, ByRef swOut As StreamWriter) As Integer
        'On input:
        ' sJson contains all the information for the articles
        ' sQuery contains the query immediately previously done
        ' sLine is the line of the input file which contains results of previous queries and the Scopus line used to produce this query
        ' swOut is the stream to write the output. 
        'Lists such as authors, author IDs and affiliations are each saved in a single column.

        Dim sArticleID As String
        Dim sAuthors As String
        Dim sAuthorIDs As String
        Dim sAuthAffiliations As String
        Dim sAuthAffiliationIDs As String
        Dim sFullAuthorNames As String
        Dim sFirstName As String
        Dim sLastName As String
        Dim sTitle As String
        Dim sFullTitle As String
        Dim sDate As String
        Dim sJournal As String
        Dim sFullJournalName As String
        Dim sJournalID As String
        Dim sFieldList As String
        Dim sFieldIDList As String
        Dim sPartJson As String
        Dim sCited As String
        Dim sDOI As String
        Dim sLogProb As String

        Dim iMAArt As Integer
        ' Each entity is taken to begin at its "logprob" key, and the text up to the next such key
        ' is that entity's span. Reads start 2 characters before the key so the key itself falls
        ' inside the range; the last span runs to the end of the text.
        Dim iNextMAArt As Integer = sJson.IndexOf("""logprob"":")
        Dim k As Integer
        Dim j As Integer
        Dim iArticles As Integer                'To count the number of articles found

        'sJson contains many rows, each corresponding to a single article. This needs to be broken up into single rows
        Do While iNextMAArt > 0 AndAlso iNextMAArt < sJson.Length
            iMAArt = iNextMAArt
            iNextMAArt = sJson.IndexOf("""logprob"":", iMAArt + 1)
            If iNextMAArt < 0 Then iNextMAArt = sJson.Length
            sLogProb = s_GetJsonValue(sJson, "logprob", iMAArt - 2, iNextMAArt)
            sArticleID = s_GetJsonValue(sJson, "Id", iMAArt - 2, iNextMAArt)
            sTitle = s_GetJsonValue(sJson, "Ti", iMAArt - 2, iNextMAArt)
            sDate = s_GetJsonValue(sJson, "Y", iMAArt - 2, iNextMAArt)
            'The extended metadata is a string of Json with escaped quotes
            sFullJournalName = s_TextInMiddle(sJson, "\""VFN\"":\""", "\""", iMAArt - 2, iNextMAArt)
            sFullTitle = s_TextInMiddle(sJson, "\""DN\"":\""", "\""", iMAArt - 2, iNextMAArt)
            ' The ANF array, up to its "],", holds one {...} object per author.
            sPartJson = s_TextInMiddle(sJson, "\""ANF\""", "],", iMAArt - 2, iNextMAArt)
            If sPartJson.Length > 2 Then
                sFullAuthorNames = ""
                k = sPartJson.IndexOf("{")
                'Deal with multiple authors one by one
                While k > 0
                    j = sPartJson.IndexOf("}", k)
                    If j < 0 Then Exit While
                    sFirstName = s_TextInMiddle(sPartJson, "\""FN\"":\""", "\""", k, j)
                    sLastName = s_TextInMiddle(sPartJson, "\""LN\"":\""", "\""", k, j)
                    ' Authors lacking either part are left out; the rest build "Last1, First1;
                    ' Last2, First2;".
                    If Not sLastName = "" AndAlso Not sFirstName = "" Then
                        If sFullAuthorNames = "" Then
                            sFullAuthorNames = sLastName & ", " & sFirstName & ";"
                        Else
                            sFullAuthorNames = sFullAuthorNames & " " & sLastName & ", " & sFirstName & ";"
                        End If
                    End If
                    k = sPartJson.IndexOf("{", j)
                End While
            Else
                sFullAuthorNames = ""
            End If
            'Get the journal, or else the conference, starting with a pipe
            sPartJson = s_GetJsonValue(sJson, "J", iMAArt - 2, iNextMAArt)
            If sPartJson.Length > 2 Then
                sJournal = s_GetJsonValue(sPartJson, "DJN", 0, sPartJson.Length)
                If sJournal = "" Then
                    sJournal = s_GetJsonValue(sPartJson, "JN", 0, sPartJson.Length)
                End If
                sJournalID = s_GetJsonValue(sPartJson, "JId", 0, sPartJson.Length)
            Else
                sPartJson = s_GetJsonValue(sJson, "C", iMAArt - 2, iNextMAArt)
                If sPartJson.Length > 2 Then
                    sJournal = s_GetJsonValue(sPartJson, "DCN", 0, sPartJson.Length)
                    If sJournal = "" Then
                        sJournal = s_GetJsonValue(sPartJson, "CN", 0, sPartJson.Length)
                    End If
                    If Not sJournal = "" Then sJournal = "|" & sJournal
                    sJournalID = s_GetJsonValue(sPartJson, "CId", 0, sPartJson.Length)
                Else
                    sJournal = ""
                    sJournalID = ""
                End If
            End If
            'Get fields of study
            sPartJson = s_GetJsonValue(sJson, "F", iMAArt - 2, iNextMAArt)
            If sPartJson.Length > 2 Then
                sFieldList = s_GetJsonValueAll(sPartJson, "FN", 0, sPartJson.Length)
                sFieldIDList = s_GetJsonValueAll(sPartJson, "FId", 0, sPartJson.Length)
            Else
                sFieldList = ""
                sFieldIDList = ""
            End If
            sCited = s_GetJsonValue(sJson, "CC", iMAArt - 2, iNextMAArt)
            ' The DOI is read from the escaped extended metadata.
            sDOI = s_GetJsonValueWithEscapedQuotes(sJson, "DOI", iMAArt - 2, iNextMAArt)

            sPartJson = s_GetJsonValue(sJson, "AA", iMAArt - 2, iNextMAArt)
            If sPartJson.Length > 2 Then
                sAuthors = s_GetJsonValueAll(sPartJson, "AuN", 0, sPartJson.Length)
                sAuthorIDs = s_GetJsonValueAll(sPartJson, "AuId", 0, sPartJson.Length)
                sAuthAffiliations = s_GetJsonValueAll(sPartJson, "AfN", 0, sPartJson.Length)
                sAuthAffiliationIDs = s_GetJsonValueAll(sPartJson, "AfId", 0, sPartJson.Length)
            Else
                sAuthors = ""
                sAuthorIDs = ""
                sAuthAffiliations = ""
                sAuthAffiliationIDs = ""
            End If

            'Sometimes occurs more than once for multiple instances of the same article
            If b_AddMaIDToListAndReportIfNew(sArticleID) Then
                ' The 17 fields follow the header order written in i_MicrosoftAcademicQueries,
                ' starting with ArticleID. MicrosoftAcademicQueriesCheck reads them by offset from
                ' ArticleID, so any reorder here must be mirrored there.
                swOut.WriteLine(sLine & vbTab & sArticleID & vbTab & sAuthors & vbTab & sAuthorIDs & vbTab & sAuthAffiliations & vbTab & sAuthAffiliationIDs & vbTab & sTitle & vbTab & sDate & vbTab & sJournal & vbTab & sJournalID & vbTab & sFieldList & vbTab & sFieldIDList & vbTab & sDOI & vbTab & sFullJournalName & vbTab & sFullTitle & vbTab & sFullAuthorNames & vbTab & sCited & vbTab & sLogProb)
                iArticles += 1
            End If
        Loop

        ' This runs once per page, so a later page with no new IDs also writes a query-only row.
        ' Such rows have a single extra column, and MicrosoftAcademicQueriesCheck counts them as
        ' unsearched.
        If iArticles = 0 Then swOut.WriteLine(sLine & vbTab & sQuery)               'If no IDs then still need to write the query for this caller
        Return iArticles
    End Function

    ''' <summary>
    ''' Builds one Microsoft Academic expression from up to four fields. Example with author, title
    ''' and year: And(Composite(AA.AuN='i surname'),Ti='title', Y=2015). sTitle and sJournalName are
    ''' ByRef and are altered by the cleaning calls.
    ''' </summary>
    Private Function s_MakeMicrosoftAcademicQuery(ByRef sScopusAuthorList As String,
                                     ByRef sTitle As String,
                                     ByRef sJournalName As String,
                                     ByRef sDate As String,
                                     ByVal iAuthorListType As Integer, ByVal iMaxAuthors As Integer) As String
        Dim sFirstInitial As String
        Dim sFirstSurname As String
        Dim sQuery As String = ""
        Dim asScopusSource() As String
        Dim iReadCount As Integer
        Dim iTagPtr As Integer
        Dim iAuthorsAdded As Integer
        Dim iClauseCount As Integer

        If sScopusAuthorList = "" OrElse iMaxAuthors <= 0 Then GoTo FinishedAuthorList
        Select Case iAuthorListType
            Case 1
                'Pipe delimited author names. Repeated names are skipped.
                asScopusSource = sScopusAuthorList.Split("|"c)
                For iReadCount = 0 To UBound(asScopusSource)
                    ' Only a name equal to the one just before it is skipped; repeats further
                    ' apart are kept.
                    If iReadCount = 0 OrElse Not asScopusSource(iReadCount - 1) = asScopusSource(iReadCount) Then
                        GetScopusAuthorNameWithoutPrefixAndInitial(asScopusSource(iReadCount), sFirstSurname, sFirstInitial)
                        ' One-letter surnames are left out and do not count toward iMaxAuthors.
                        If sFirstSurname.Length > 1 Then            'One letter is just too inaccurate
                            sQuery = sQuery & "Composite(AA.AuN='" & sFirstInitial & " " & sFirstSurname & "')" & ","
                            iClauseCount += 1
                            iAuthorsAdded += 1
                            If iAuthorsAdded = iMaxAuthors Then
                                Exit For
                            End If
                        End If
                    End If
                Next
            Case 2
                'Full author names delimited by semicolon and comma
                asScopusSource = sScopusAuthorList.Split(";"c)
                ' Case 2 has no iMaxAuthors limit. Entries without a comma after their first
                ' character are skipped.
                For iReadCount = 0 To UBound(asScopusSource)
                    iTagPtr = asScopusSource(iReadCount).IndexOf(",")
                    If iTagPtr > 0 Then
                        Try
                            sFirstInitial = s_StripNonAlphaNumeric(asScopusSource(iReadCount).Substring(iTagPtr + 1)).Trim.ToLower
                            sFirstSurname = s_StripNonAlphaNumeric(asScopusSource(iReadCount).Substring(0, iTagPtr)).Trim.ToLower
                            sQuery = sQuery & "Composite(AA.AuN='" & sFirstInitial & " " & sFirstSurname & "')" & ","
                            iClauseCount += 1
                        Catch ex As Exception
                            'Ignore error
                        End Try
                    End If
                Next
        End Select
FinishedAuthorList:

        If Not sJournalName = "" Then
            sQuery = sQuery & "Composite(J.JN='" & s_NormalisedMicrosoftAcademicJournalName(sJournalName) & "'), "
            iClauseCount += 1
        End If
        If Not sTitle = "" Then
            ReplaceMathsTags(sTitle)
            ReplaceAFewEscapedCharacters(sTitle)
            sQuery = sQuery & "Ti='" & s_StripNonAlphaNumeric(sTitle).ToLower & "', "
            iClauseCount += 1
        End If
        If Not sDate = "" Then
            sQuery = sQuery & "Y=" & s_GetYearOrScopusYear(sDate)
            iClauseCount += 1
        End If
        ' Accents and Greek letters are replaced across the whole composed expression.
        UnAccent(sQuery)
        ReplaceGreekLettersWithWords(sQuery)
        ' Every clause except the year ends with a comma, so the trailing comma is trimmed only
        ' when there is no date. iClauseCount counts clauses, and a single clause is returned without
        ' And().
        If iClauseCount = 1 Then
            If sDate = "" Then
                Return sQuery.Trim.Trim(","c)
            Else
                Return sQuery
            End If
        Else
            If sDate = "" Then
                sQuery = "And(" & sQuery.Trim.Trim(","c) & ")"
            Else
                sQuery = "And(" & sQuery & ")"
            End If
            Return sQuery
        End If
    End Function    'MakeScopusMicrosoftAcademicQuery

    ''' <summary>
    ''' This works on a copy, so the caller's field is left as it is.
    ''' </summary>
    Function s_CleanStringForScopusQuery(ByRef sInputField As String) As String
        'Some characters could possibly cause problems in queries. Try to remove or replace them with a more general character here.
        Dim sOutput As String = sInputField

        ReplaceMathsTags(sOutput)
        ReplaceAFewEscapedCharacters(sOutput)
        sOutput = s_StripNonAlphaNumericExceptApostrophes(sOutput)

        Return sOutput
    End Function

    ''' <summary>
    ''' Returns the reply text, or "" when the user cancels an error prompt or bad requests are
    ''' being skipped. Answering No to a prompt takes a new key and retries the same URL; Yes ends
    ''' the application. The Statics keep the last call time and the two prompt choices for the
    ''' whole run.
    ''' </summary>
    Private Function s_DownloadJsonFromMa(ByRef sQueryURL As String) As String
        'Return downloaded page. Must start at offset=0. If the count is equal to 1000 then there could be more.
        'For default, returns name, id-year, id-commonname, joinID (looks helpful), score, whilst for attributes='Y,Ti,L,COIN,AA.AuN,J.JN')",
        'returns responses with year, title, language, conference instance, AuthorList(AuthorName), JournalName

        Dim sJson As String
        Static bsPermissionToTimeout As Boolean = True
        Static bsPermissionToReportMicrosoftAcademicInputErrorWithNoMessage As Boolean = True
        Static sLastCall As Date
        Dim i As Integer
        Dim iMillisecondsInterval As Integer = 1000     'Change to 4 minutes = 240,000 if internet connection by 3G or 1000 if by WFi
        Dim iMilliSecondsResting As Integer
        Dim tsTimeSinceLastCall As TimeSpan

TryDownload:
        Try
            'Sleep until one second has passed since the last download
            tsTimeSinceLastCall = Now.Subtract(sLastCall)
            iMilliSecondsResting = iMillisecondsInterval - tsTimeSinceLastCall.Milliseconds
            If iMilliSecondsResting > 0 Then System.Threading.Thread.Sleep(iMilliSecondsResting)
            ' The time is stamped before the request, and again on failure, so retries are spaced
            ' too.
            sLastCall = Now
            Using Client As New System.Net.WebClient()
                'The key is sent as the Ocp-Apim-Subscription-Key header
                Client.Headers("Ocp-Apim-Subscription-Key") = sgAzureMicrosoftAcademicKey
                sJson = Client.DownloadString(sQueryURL)
            End Using

            Return sJson            'No error

        Catch ex As SystemException
            sLastCall = Now
            If bgVerbose Then
                MsgBox("Error submitting query URL to Microsoft Academic:" & vbNewLine & sQueryURL & vbNewLine & ex.Message, , "s_DownloadJsonFromMa")
            End If
            'Special case of run out of quota when will never work again, at least for a few days
            Dim sWindowsAzureNewAcademicMicrosoftPrompt = "Enter new Azure key for Microsoft Academic or cancel to continue with the same one."
            If ex.Message.IndexOf("403") >= 0 OrElse ex.Message.IndexOf("503") >= 0 Then  'Quota (monthly or daily) Hit if message contains either 403 or 503 error.
                Select Case MsgBox(ex.Message & " Query: " & sQueryURL & vbNewLine & sQueryURL & vbNewLine & vbNewLine &
                    "You seem to have run out of call volume quota this month with your key." & vbNewLine & sgAzureMicrosoftAcademicKey & vbNewLine & vbNewLine &
                    "If this is the first time you have used your key, it does not seem to be working. You may need to create a new key with a different account and try again." & vbNewLine & vbNewLine &
                    "Quit?" & vbNewLine &
                    " *Cancel to abort query but continue searching" & vbNewLine &
                    " *No to try again with same query, possibly new key.", MsgBoxStyle.YesNoCancel, "Error downloading search results")
                    Case MsgBoxResult.Yes
                        End
                    Case MsgBoxResult.No
                        Dim sNewKey As String = InputBox(sWindowsAzureNewAcademicMicrosoftPrompt)
                        b_RegisterAzureMicrosoftAcademicKey(sNewKey)
                    Case MsgBoxResult.Cancel
                        Return ""
                End Select
            ElseIf ex.Message.IndexOf("401") >= 0 Then
                Select Case MsgBox(ex.Message & vbNewLine & vbNewLine &
                    " Query: " & sQueryURL & vbNewLine & sQueryURL & vbNewLine & vbNewLine &
                    "Subscription key invalid." & vbNewLine & sgAzureMicrosoftAcademicKey & vbNewLine & vbNewLine &
                    "If this is the first time you have used your key, it does not seem to be working. You may need to create a new key with a different account and try again." & vbNewLine & vbNewLine &
                    "Quit?" & vbNewLine &
                    " *Cancel to abort query but continue searching" & vbNewLine &
                    " *No to try again with same query, possibly new key.", MsgBoxStyle.YesNoCancel, "Error downloading search results")
                    Case MsgBoxResult.Yes
                        End
                    Case MsgBoxResult.No
                        Dim sNewKey As String = InputBox(sWindowsAzureNewAcademicMicrosoftPrompt)
                        b_RegisterAzureMicrosoftAcademicKey(sNewKey)
                    Case MsgBoxResult.Cancel
                        Return ""           'Continue with next query
                End Select
            ElseIf ex.Message.IndexOf("429") >= 0 Then
                'Throttled - blocked calls per second quota.
                i += 1
                If i < 10 Then
                    ResponsiveSleep(1000)      'Sleep for one second to see if this is a normal but large hit
                Else
                    Select Case MsgBox(ex.Message & vbNewLine & " Query: " & sQueryURL & vbNewLine & sQueryURL & vbNewLine & vbNewLine & "Rate limit exceeded." & vbNewLine & vbNewLine &
                    "If this is the first time you have used your key, it does not seem to be working. You may need to create a new key with a different account and try again." & vbNewLine & vbNewLine &
                    "Quit?" & vbNewLine &
                    " *Cancel to abort query but continue searching" & vbNewLine &
                    " *No to try again with same query, possibly new key.", MsgBoxStyle.YesNoCancel, "Error downloading search results")
                        Case MsgBoxResult.Yes
                            End
                        Case MsgBoxResult.No
                            Dim sNewKey As String = InputBox(sWindowsAzureNewAcademicMicrosoftPrompt)
                            b_RegisterAzureMicrosoftAcademicKey(sNewKey)
                        Case MsgBoxResult.Cancel
                            Return ""
                    End Select
                End If
            ElseIf ex.Message.IndexOf("400") >= 0 Then
                'Bad request, for example from an invalid expression
                If Not bsPermissionToReportMicrosoftAcademicInputErrorWithNoMessage Then Return ""

                Dim sQueryOnly As String = s_TextInMiddle(sQueryURL, "expr=", "&attributes").Replace("%20", " ")
                Select Case MsgBox(ex.Message & vbNewLine & " Query: " & sQueryOnly & vbNewLine & sQueryURL & vbNewLine & vbNewLine & "Bad request - probably an invalid query." & vbNewLine & vbNewLine &
                    "Quit?" & vbNewLine &
                    " *No: continue to the next query and don't show this message again." & vbNewLine &
                    " Cancel: continue to the next query.", MsgBoxStyle.YesNoCancel, "Error in query")
                    Case MsgBoxResult.Yes
                        End
                    Case MsgBoxResult.No
                        ' After No here, later bad requests return "" without asking.
                        bsPermissionToReportMicrosoftAcademicInputErrorWithNoMessage = False
                        Return ""
                    Case MsgBoxResult.Cancel
                        Return ""
                End Select
            ElseIf ex.Message.IndexOf("408") >= 0 OrElse ex.Message.IndexOf("has timed out") >= 0 Then
                If bsPermissionToTimeout Then
                    Select Case MsgBox(ex.Message & vbNewLine & " Query: " & sQueryURL & vbNewLine & sQueryURL & vbNewLine & vbNewLine &
                    "Query timeout - perhaps the query has no results." & vbNewLine & vbNewLine &
                    "If this is the first time you have used your key, it does not seem to be working. You may need to create a new key with a different account and try again." & vbNewLine & vbNewLine &
                    "Quit?" & vbNewLine &
                    " *Cancel to abort query but continue searching" & vbNewLine &
                    " *No to try again with same query, possibly new key.", MsgBoxStyle.YesNoCancel, "Error downloading search results")
                        Case MsgBoxResult.Yes
                            End
                        Case MsgBoxResult.No
                            Dim sNewKey As String = InputBox(sWindowsAzureNewAcademicMicrosoftPrompt)       'Not generally needed for a timeout
                            b_RegisterAzureMicrosoftAcademicKey(sNewKey)
                        Case MsgBoxResult.Cancel
                            If MsgBox("Ignore the timeout error message next time?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                                ' Once this is set, later timeouts return "" without asking.
                                bsPermissionToTimeout = False           'Only ask whether to ignore next time
                            End If
                            Return ""
                    End Select
                Else
                    Return ""           'Not given permission to notify half timeout query
                End If
            ElseIf ex.Message.IndexOf("Object reference not set") >= 0 Then
                Select Case MsgBox(ex.Message & vbNewLine & " Query: " & sQueryURL & vbNewLine & sQueryURL & vbNewLine & vbNewLine &
                    "Gave system error - possibly." & vbNewLine & vbNewLine &
                    "If this is the first time you have used your key, it does not seem to be working. You may need to create a new key with a different account and try again." & vbNewLine & vbNewLine &
                    "Quit?" & vbNewLine &
                    " *Cancel to abort query but continue searching" & vbNewLine &
                    " *No to try again with same query, possibly new key.", MsgBoxStyle.YesNoCancel, "Error downloading search results")
                    Case MsgBoxResult.Yes
                        End
                    Case MsgBoxResult.No
                        Dim sNewKey As String = InputBox(sWindowsAzureNewAcademicMicrosoftPrompt)
                        b_RegisterAzureMicrosoftAcademicKey(sNewKey)
                        GoTo TryDownload
                    Case MsgBoxResult.Cancel
                        Return ""
                End Select
                Return ""
            Else
                'Out of queries or no more search results
                Select Case MsgBox(ex.Message & vbNewLine & " Query: " & sQueryURL & vbNewLine & sQueryURL & vbNewLine & vbNewLine &
                    "You seem to have run out of queries this month with your key or there are no more results for this query." & vbNewLine & vbNewLine &
                    "If this is the first time you have used your key, it does not seem to be working. You may need to create a new key with a different account and try again." & vbNewLine & vbNewLine &
                    "Quit?" & vbNewLine &
                    " *Cancel to abort query but continue searching" & vbNewLine &
                    " *No to try again with same query, possibly new key.", MsgBoxStyle.YesNoCancel, "Error downloading search results")
                    Case MsgBoxResult.Yes
                        End
                    Case MsgBoxResult.No
                        Dim sNewKey As String = InputBox(sWindowsAzureNewAcademicMicrosoftPrompt)
                        b_RegisterAzureMicrosoftAcademicKey(sNewKey)
                    Case MsgBoxResult.Cancel
                        Return ""
                End Select
            End If          'Bad input message box
        End Try             'Try block
        GoTo TryDownload        'Try the download again
    End Function

    ''' <summary>
    ''' With iQueryCol set, that column is taken as a ready expression and only escaped. Otherwise
    ''' the fields are combined through s_MakeMicrosoftAcademicQuery with pipe-separated authors, at
    ''' most three of them. A line without tabs can fill only one field: the first of author, title,
    ''' date or journal whose column is 0.
    ''' </summary>
    Private Function s_MakeMaQueryFromLine(ByRef sLine As String,
                                     ByVal iQueryCol As Integer, ByVal iAuthorCol As Integer, ByVal iJournalCol As Integer, ByVal iTitleCol As Integer, ByVal iDateCol As Integer, ByVal iMaxCol As Integer) As String
        'Given a line from the source text file containing the things to search for, return the query to be used.
        'If an error is found then return "".
        Dim iTabPtr As Integer
        Dim asContainingLine() As String
        Dim sAuthor As String
        Dim sTitle As String
        Dim sDate As String
        Dim sJournal As String

        iTabPtr = sLine.IndexOf(vbTab)
        If iQueryCol >= 0 Then
            'If present, the query should be the only thing in this column.
            If iTabPtr >= 0 Then
                asContainingLine = sLine.Split(vbTab)
                If UBound(asContainingLine) < iQueryCol Then Return ""
                Return Uri.EscapeUriString(asContainingLine(iQueryCol).Trim)
            Else
                Return Uri.EscapeUriString(sLine.Trim)          'No tab, so the expression covers the whole line
            End If

        Else        'Process a Scopus file
            If iTabPtr >= 0 Then
                asContainingLine = sLine.Split(vbTab)
                If UBound(asContainingLine) < iMaxCol Then Return ""

                If Not iAuthorCol < 0 Then sAuthor = asContainingLine(iAuthorCol).Trim
                If Not iJournalCol < 0 Then sJournal = asContainingLine(iJournalCol).Trim
                If Not iTitleCol < 0 Then sTitle = asContainingLine(iTitleCol).Trim
                If Not iDateCol < 0 Then
                    sDate = s_GetYearOrScopusYear(asContainingLine(iDateCol))
                    ' A year that is not 4 characters long is dropped rather than sent.
                    If Not sDate.Length = 4 Then sDate = ""
                End If

                Return Uri.EscapeUriString(s_MakeMicrosoftAcademicQuery(sAuthor, sTitle, sJournal, sDate, 1, 3))

            Else
                'Line has only one column
                If iMaxCol > 0 Then Return ""
                'iAuthorCol=0 so easy way of checking if there is only one column is this if there are no tabs.
                If iAuthorCol = 0 Then
                    Dim sFirstAuthor As String = s_GetFirstAuthorFromAuthorString(sLine).Replace(".", "")
                    If sFirstAuthor.Length > 0 Then
                        UnAccent(sFirstAuthor)          'Takes care of accents although is not directly associated with Unicode
                        Return Uri.EscapeUriString("Composite(AA.AuN='" & sFirstAuthor & "')")
                    Else
                        Return ""
                    End If
                ElseIf iTitleCol = 0 Then
                    sLine = sLine.Trim
                    UnAccent(sLine)
                    If sLine.Length > 0 Then
                        CleanUnwantedCharactersFromTitle(sLine)
                        Return Uri.EscapeUriString("Ti='" & sLine.Trim & "'")
                    Else
                        Return ""
                    End If
                ElseIf iDateCol = 0 Then
                    Dim sFourDigitYear As String = s_GetYearOrScopusYear(sLine)
                    If sFourDigitYear.Length = 4 Then
                        Return Uri.EscapeUriString("Y=" & sFourDigitYear)
                    Else
                        Return ""
                    End If
                ElseIf iJournalCol = 0 Then
                    sLine = sLine.Trim
                    If sLine.Length > 0 Then
                        CleanUnwantedCharactersFromTitle(sLine)
                        Return Uri.EscapeUriString("Composite(J.DJN='" & sLine & "')")
                    Else
                        Return ""
                    End If
                Else
                    Return ""
                End If
            End If      'iTabPtr >= 0
        End If      'iQueryCol >= 0
    End Function
    Private Function s_MakeMaQueryFromLine_OLD(ByRef sLine As String,
                                     ByVal iQueryCol As Integer, ByVal iAuthorCol As Integer, ByVal iJournalCol As Integer, ByVal iTitleCol As Integer, ByVal iDateCol As Integer,
                                               ByVal iMaxCol As Integer) As String
        'Given a line from the source text file containing the things to search for, return the query to be used.
        'If an error is found then return "".
        Dim iTabPtr As Integer
        Dim asContainingLine() As String
        Dim sFirstAuthor As String
        Dim sTitle As String
        Dim sDate As String
        Dim sJournal As String

        iTabPtr = sLine.IndexOf(vbTab)
        If iQueryCol >= 0 Then
            'If present, the query should be the only thing in this column.
            If iTabPtr >= 0 Then
                asContainingLine = sLine.Split(vbTab)
                If UBound(asContainingLine) < iQueryCol Then Return ""
                Return Uri.EscapeUriString(asContainingLine(iQueryCol).Trim)
            Else
                Return Uri.EscapeUriString(sLine.Trim)          'No tab, so the expression covers the whole line
            End If

        Else        'Process a Scopus file
            If iTabPtr >= 0 Then
                asContainingLine = sLine.Split(vbTab)
                If UBound(asContainingLine) < iMaxCol Then Return ""

                If Not iAuthorCol < 0 Then
                    sFirstAuthor = s_GetFirstAuthorFromAuthorString(asContainingLine(iAuthorCol)).Replace(".", "")
                    If sFirstAuthor.Length > 0 Then
                        sFirstAuthor = "Composite(AA.AuN='" & sFirstAuthor.ToLower & "')"
                    End If
                End If
                If Not iJournalCol < 0 Then
                    sJournal = s_GetFirstAuthorFromAuthorString(asContainingLine(iAuthorCol))
                    If sJournal.Length > 0 Then
                        CleanUnwantedCharactersFromTitle(sJournal)
                        sJournal = "Composite(J.DJN='" & sJournal.ToLower & "')"
                    End If
                End If
                If Not iTitleCol < 0 Then
                    sTitle = asContainingLine(iTitleCol).Trim
                    If sTitle.Length > 0 Then
                        CleanUnwantedCharactersFromTitle(sTitle)
                        sTitle = "Ti='" & sTitle.ToLower & "'"
                    End If
                End If
                If Not iDateCol < 0 Then
                    sDate = s_GetYearOrScopusYear(asContainingLine(iDateCol))
                    If sDate.Length = 4 Then
                        sDate = "Y=" & sDate
                    Else
                        sDate = ""
                    End If
                End If

                Return Uri.EscapeUriString(s_MakeMaQueryFrom4SpecifiedFields(sFirstAuthor, sTitle, sDate, sJournal))

            Else
                'Line has only one column
                If iMaxCol > 0 Then Return ""
                'iAuthorCol=0 so easy way of checking if there is only one column is this if there are no tabs.
                If iAuthorCol = 0 Then
                    sFirstAuthor = s_GetFirstAuthorFromAuthorString(sLine).Replace(".", "")
                    If sFirstAuthor.Length > 0 Then
                        Return Uri.EscapeUriString("Composite(AA.AuN='" & sFirstAuthor & "')")
                    Else
                        Return ""
                    End If
                ElseIf iTitleCol = 0 Then
                    sLine = sLine.Trim
                    If sLine.Length > 0 Then
                        CleanUnwantedCharactersFromTitle(sLine)
                        Return Uri.EscapeUriString("Ti='" & sLine.Trim & "'")
                    Else
                        Return ""
                    End If
                ElseIf iDateCol = 0 Then
                    Dim sFourDigitYear As String = s_GetYearOrScopusYear(sLine)
                    If sFourDigitYear.Length = 4 Then
                        Return Uri.EscapeUriString("Y=" & sFourDigitYear)
                    Else
                        Return ""
                    End If
                ElseIf iJournalCol = 0 Then
                    sLine = sLine.Trim
                    If sLine.Length > 0 Then
                        CleanUnwantedCharactersFromTitle(sLine)
                        Return Uri.EscapeUriString("Composite(J.DJN='" & sLine & "')")
                    Else
                        Return ""
                    End If
                Else
                    Return ""
                End If
            End If
        End If      'iQueryCol >= 0
    End Function

    ''' <summary>
    ''' Removes ? : , . ; ! / and &amp;, which can leave doubled spaces: "a &amp; b" becomes "a  b".
    ''' Up to four collapse passes follow, enough for runs of 16 spaces (16, 8, 4, 2, 1); a pass
    ''' finding no doubled space ends early.
    ''' </summary>
    Sub CleanUnwantedCharactersFromTitle(ByRef sTitle As String)
        If Not sTitle.IndexOf("?") < 0 Then
            sTitle = sTitle.Replace("?", "")
        End If
        If Not sTitle.IndexOf(":") < 0 Then
            sTitle = sTitle.Replace(":", "")
        End If
        If Not sTitle.IndexOf(",") < 0 Then
            sTitle = sTitle.Replace(",", "")
        End If
        If Not sTitle.IndexOf(".") < 0 Then
            sTitle = sTitle.Replace(".", "")
        End If
        If Not sTitle.IndexOf(";") < 0 Then
            sTitle = sTitle.Replace(";", "")
        End If
        If Not sTitle.IndexOf("!") < 0 Then
            sTitle = sTitle.Replace("!", "")
        End If
        If Not sTitle.IndexOf("/") < 0 Then
            sTitle = sTitle.Replace("/", "")
        End If
        If Not sTitle.IndexOf("&") < 0 Then
            sTitle = sTitle.Replace("&", "")
        End If
        If Not sTitle.IndexOf("  ") < 0 Then
            sTitle = sTitle.Replace("  ", " ")
        Else
            Exit Sub
        End If
        If Not sTitle.IndexOf("  ") < 0 Then
            sTitle = sTitle.Replace("  ", " ")
        Else
            Exit Sub
        End If
        If Not sTitle.IndexOf("  ") < 0 Then
            sTitle = sTitle.Replace("  ", " ")
        Else
            Exit Sub
        End If
        If Not sTitle.IndexOf("  ") < 0 Then
            sTitle = sTitle.Replace("  ", " ")
        Else
            Exit Sub
        End If
    End Sub

    ''' <summary>
    ''' Empty parts are skipped, and all empty gives "". A journal clause alone is returned
    ''' unwrapped.
    ''' </summary>
    Public Function s_MakeMaQueryFrom4SpecifiedFields(ByRef sFirstAuthor As String, ByRef sTitle As String, ByRef sYear As String, ByRef sJournal As String) As String
        If sJournal = "" Then Return s_MakeMaQueryFrom3SpecifiedFields(sFirstAuthor, sTitle, sYear)
        Dim s3Fields As String = s_MakeMaQueryFrom3SpecifiedFields(sFirstAuthor, sTitle, sYear)
        If s3Fields = "" Then
            Return sJournal
        Else
            Return "And(" & s3Fields & "," & sJournal & ")"
        End If
    End Function

    ''' <summary>
    ''' Empty fields drop out. Two fields go into one And(...); three are nested as
    ''' And(And(author,title),year).
    ''' </summary>
    Public Function s_MakeMaQueryFrom3SpecifiedFields(ByRef sFirstAuthor As String, ByRef sTitle As String, ByRef sYear As String) As String
        If Not sFirstAuthor = "" Then
            If Not sTitle = "" Then
                If Not sYear = "" Then
                    Return "And(And(" & sFirstAuthor & "," & sTitle & ")," & sYear & ")"
                Else
                    Return "And(" & sFirstAuthor & "," & sTitle & ")"
                End If
            Else
                If Not sYear = "" Then
                    Return "And(" & sFirstAuthor & "," & sYear & ")"
                Else
                    Return sFirstAuthor
                End If
            End If
        Else
            If Not sTitle = "" Then
                If Not sYear = "" Then
                    Return "And(" & sTitle & "," & sYear & ")"
                Else
                    Return sTitle
                End If
            Else
                If Not sYear = "" Then
                    Return sYear
                Else
                    Return ""
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' A pipe anywhere after the first character wins over semicolons, so "A|B;C" gives "A". A
    ''' leading semicolon gives "". With no separator, the whole trimmed string is the one author.
    ''' </summary>
    Public Function s_GetFirstAuthorFromAuthorString(ByRef sAuthorList As String) As String
        If sAuthorList Is Nothing OrElse sAuthorList = "" Then
            Return ""
        End If

        'Initially try | to separate authors
        Dim i As Integer = sAuthorList.IndexOf("|")
        If i > 0 Then Return sAuthorList.Substring(0, i).Trim
        'Alternatively it may be semicolon delimited
        i = sAuthorList.IndexOf(";")
        If i > 0 Then
            Return sAuthorList.Substring(0, i).Trim
        ElseIf i = 0 Then
            Return ""
        End If

        'If there is only one author then there is no separator and we can take the whole expression (but first must trim it)
        Return sAuthorList.Trim
    End Function

    ''' <summary>
    ''' Keeps asking until the entry has at least 32 characters, counted before trimming. A blank
    ''' entry ends the application. The prompt repeats the rejected text before the message.
    ''' </summary>
    Public Function b_RegisterAzureMicrosoftAcademicKey(ByRef sKeyOrCode As String) As Boolean
        'Check format: at least 32 characters
        Const sWindowsAzureAcademicMicrosoftKeyDescription = "Windows Azure Microsoft Academic API key"
        Do
            If sKeyOrCode.Length > 31 Then
                sgAzureMicrosoftAcademicKey = sKeyOrCode.Trim         'No need to save this because we can re-enter the key if it crashes
                If bgRestrictedVersion Then MsgBox(sWindowsAzureAcademicMicrosoftKeyDescription & " " & sgWindowsAzureAccountKey & " loaded.")
                Return True
            End If
            sKeyOrCode = InputBox(sKeyOrCode & "Not valid. Please specify a valid " & sWindowsAzureAcademicMicrosoftKeyDescription & ". or blank to quit ")
            If sKeyOrCode = "" Then
                End
            End If
        Loop
    End Function

    ''' <summary>
    ''' Clears the article ID list and sizes it for iInitialMaxArticles entries plus slot 0.
    ''' </summary>
    Sub ResetMicrosoftAcademicArticleIDs(ByVal iInitialMaxArticles As Integer)
        igMicrosoftAcademicIDsMax = iInitialMaxArticles
        igMicrosoftAcademicIDsCount = 0
        ReDim sgMicrosoftAcademicID(igMicrosoftAcademicIDsMax)
        ReDim igMicrosoftAcademicIDLessPtr(igMicrosoftAcademicIDsMax)
        ReDim igMicrosoftAcademicIDMOrePtr(igMicrosoftAcademicIDsMax)
    End Sub

    Private Function b_AddMaIDToListAndReportIfNew_old(ByRef sMicrosoftAcademicArticleID As String) As Boolean
        If sMicrosoftAcademicArticleID = "" Then Return False
        Dim i As Integer
        Try
            i = CInt(Val(sMicrosoftAcademicArticleID))
        Catch ex As Exception
            Return False
        End Try
        Return b_AddMaIDToListAndReportIfNew(i)
    End Function

    ''' <summary>
    ''' Without a prior reset, the list starts with room for 1,000,000 IDs. Growth happens before
    ''' the insert, so a slot is always free: a full list of 1000 becomes 2000 and keeps its earlier
    ''' entries.
    ''' </summary>
    Private Function b_AddMaIDToListAndReportIfNew(ByRef sMicrosoftAcademicArticleID As String) As Boolean
        Dim iPreviousCount As Integer
        If igMicrosoftAcademicIDsMax = 0 Then
            igMicrosoftAcademicIDsMax = 1000000
            ReDim sgMicrosoftAcademicID(igMicrosoftAcademicIDsMax)
            ReDim igMicrosoftAcademicIDLessPtr(igMicrosoftAcademicIDsMax)
            ReDim igMicrosoftAcademicIDMOrePtr(igMicrosoftAcademicIDsMax)
        End If
        If igMicrosoftAcademicIDsMax = igMicrosoftAcademicIDsCount Then
            igMicrosoftAcademicIDsMax *= 2
            ReDim Preserve sgMicrosoftAcademicID(igMicrosoftAcademicIDsMax)
            ReDim Preserve igMicrosoftAcademicIDLessPtr(igMicrosoftAcademicIDsMax)
            ReDim Preserve igMicrosoftAcademicIDMOrePtr(igMicrosoftAcademicIDsMax)
        End If

        iPreviousCount = igMicrosoftAcademicIDsCount
        i_GetTriePositionForString(sMicrosoftAcademicArticleID, sgMicrosoftAcademicID, igMicrosoftAcademicIDLessPtr, igMicrosoftAcademicIDMOrePtr, igMicrosoftAcademicIDsCount, False)
        If iPreviousCount = igMicrosoftAcademicIDsCount Then Return False         'No increase in the number of articles means there was only a duplicate
        Return True
    End Function

    ''' <summary>
    ''' Copies the input file to a name carrying the active Bing options, such as " M dhc" for
    ''' market M with host collapsing disabled, and switches the caller's file name to the copy.
    ''' With no options set, the name is unchanged.
    ''' </summary>
    Sub CopyInputFileToReflectBingSearchOptions(ByRef sBaseInputFileName As String)
        'To provide extra information this text file is added with options to reflect potential query changes, tweaks etc.
        Dim sSearchInputFileName As String
        Dim sExtraInfo As String

        'Add extra information about Bing major search options.
        If Not sgBingMarket = "" Then sExtraInfo = " " & sgBingMarket
        If Not sgBingAdultLevel = "" Then sExtraInfo &= " " & sgBingAdultLevel
        If Not sgBingWebFileType = "" Then sExtraInfo &= " " & sgBingWebFileType
        If Not sgBingLatitude = "" Then sExtraInfo &= " Lat" & sgBingLatitude
        If Not sgBingLongitude = "" Then sExtraInfo &= " Lon" & sgBingLongitude
        If Not sgBingRadius = "" Then sExtraInfo &= " Rad" & sgBingRadius
        If bgBingDisableHostCollapsing Then sExtraInfo &= " dhc"
        If bgBingDisableQueryAlterations Then sExtraInfo &= " dqa"
        If bgBingDisableLocationDetection Then sExtraInfo &= " dld"
        If Not sExtraInfo = "" Then
            sSearchInputFileName = s_ChopFileNameExtension(sBaseInputFileName) & sExtraInfo & ".txt"
            ' File.Copy without overwrite throws if the target file already exists.
            File.Copy(sBaseInputFileName, sSearchInputFileName)
            sBaseInputFileName = sSearchInputFileName
        End If

        'If changes are made here then need to be reflected when the title is extracted back
    End Sub

End Module
