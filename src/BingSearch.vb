''' <summary>
''' Queries the Bing Search API through the Windows Azure Data Market and builds query strings that
''' use Bing's link and site operators. b_RegisterBingAzureKey puts one key into
''' sgWindowsAzureAccountKey, and the web and news fetch routines send that key as both user name
''' and password with each request, so a key must be registered before fetching. Each fetch builds
''' its first URL from the module-level option fields and reads the Atom feed. It passes each result
''' URL to Trie.i_GetTriePositionForString so only unseen URLs are kept, and follows the feed's next
''' link until a page, search-count or error limit ends the loop. Results land in caller-supplied
''' parallel arrays, with titles and other fields at the same index as their URL, and
''' b_QuickTestBingAzure wraps one web fetch and formats its results as text lines.
''' </summary>
Module BingSearch
    '#######################################################################
    'Adapted to Windows Azure data service from http://msdn.microsoft.com/en-us/library/dd224153.aspx
    'Also see http://msdn.microsoft.com/en-us/library/dd224152.aspx
    'Also look at http://code.msdn.microsoft.com/windowsazure/Bing-Search-Data-Market-6953a7cd
    '#######################################################################

    ' Windows Azure account keys for the service.
    Public sgWindowsAzureAccountKeyMeltaviaFails As String = "YOUR_AZURE_ACCOUNT_KEY_A"
    ''' <summary>
    ''' Key sent with every request; it stays empty until b_RegisterBingAzureKey assigns it, and a
    ''' later call to that function replaces it, including mid-fetch after a 403 or 503 prompt.
    ''' </summary>
    Public sgWindowsAzureAccountKey As String = ""
    ''' <summary>
    ''' The named key fields are read only by b_RegisterBingAzureKey, which copies one of them into
    ''' sgWindowsAzureAccountKey when the trimmed input equals its fixed code word.
    ''' </summary>
    Public sgWindowsAzureAccountKeyDalrito As String = "YOUR_AZURE_ACCOUNT_KEY_B"

    'To acquire a copy of the XML schema for the response packet,type the following into your browser: 
    'http://schemas.microsoft.com/LiveSearch/2008/04/XML/element.xsd

    Public sgWindowsAzureAccountKeyAdamDalrito As String = "YOUR_AZURE_ACCOUNT_KEY_C"
    Public sgWindowsAzureAccountKeyMichael As String = "YOUR_AZURE_ACCOUNT_KEY_D"
    Public sgWindowsAzureAccountKeyMeltavia2Fails As String = "YOUR_AZURE_ACCOUNT_KEY_E"
    Public sgWindowsAzureAccountKeyShawnQualeLor As String = "YOUR_AZURE_ACCOUNT_KEY_F"
    Public sgWindowsAzureAccountKeyRaheemLantebex As String = "YOUR_AZURE_ACCOUNT_KEY_G"
    Public sgWindowsAzureAccountKeyRahimLantebex As String = "YOUR_AZURE_ACCOUNT_KEY_H"
    Public sgWindowsAzureAccountKeyMajorAccent As String = "YOUR_AZURE_ACCOUNT_KEY_I"
    Public sgWindowsAzureAccountKeyCorneliusCooper As String = "YOUR_AZURE_ACCOUNT_KEY_J"
    Public sgWindowsAzureAccountKeyNitPark As String = "YOUR_AZURE_ACCOUNT_KEY_K"
    Public sgWindowsAzureAccountKeyDougsWard As String = "YOUR_AZURE_ACCOUNT_KEY_L"
    Public sgWindowsAzureAccountKeyMakTomb As String = "YOUR_AZURE_ACCOUNT_KEY_M"
    Public sgWindowsAzureAccountKeySamDalrito As String = "YOUR_AZURE_ACCOUNT_KEY_N"

    ''' <summary>
    ''' Root of the web source; BuildInitialWebQueryURLWithOptions appends the encoded query wrapped
    ''' in %27, the encoded single quote that marks an OData string literal.
    ''' </summary>
    Private sgWindowsAzureServiceRootWeb As String = "https://api.datamarket.azure.com/Bing/SearchWeb/Web?Query="

    ''' <summary>
    ''' These market and location options are appended to the first-page URL only when non-empty;
    ''' later pages follow the feed's next link as given and are not rebuilt from them.
    ''' </summary>
    Public sgBingMarket As String = ""
    ''' <summary>
    ''' Being non-empty by default, this puts an Adult=%27Moderate%27 parameter on every query
    ''' unless it is cleared.
    ''' </summary>
    Public sgBingAdultLevel As String = "Moderate"
    Public sgBingLatitude As String = ""
    Public sgBingLongitude As String = ""
    Public sgBingRadius As String = ""
    ''' <summary>
    ''' Used only when the query itself carries no filetype: term, which takes precedence.
    ''' </summary>
    Public sgBingWebFileType As String = "" 'specify file extension, such as "pdf", without a .
    Public igBingMaxSearches As Integer = 500000 'obsolete
    'Options: Used to enable or disable specific Bing-supported behaviors.
    '         Multiple options can be specified as a comma-delimited list with no space between the option names, such as "DisableQueryAlterations,DisableLocationDetection". 
    'DisableLocationDetection={True/False} Disable Bing location detection. Specify this option if you do not want Bing to automatically detect
    '                                      location information based on the IP address of the client computer. 
    '                                      You can use the mkt parameter to add market context to your query instead.
    'DisableHostCollapsing={True/False} Disable Bing host collapsing. By default, Bing host collapsing restricts the results from each host.
    'DisableQueryAlterations              Disables Bing query alteration. If this option is enabled, Bing does not makes edits to the query.
    Public bgBingDisableHostCollapsing As Boolean = False
    ''' <summary>
    ''' True by default, so WebSearchOptions normally carries DisableQueryAlterations. Setting
    ''' bgBingDisableHostCollapsing, declared just above, both adds its option to the URL and makes
    ''' the paging loops stop after the first request.
    ''' </summary>
    Public bgBingDisableQueryAlterations As Boolean = True
    Public bgBingDisableLocationDetection As Boolean = False
    ''' <summary>
    ''' Page cap for the web loop: the page count starts at 1 and rises after each good page, so
    ''' with 20 the loop stops once 20 pages have loaded; attempts, failed ones included, are capped
    ''' at this value plus 3.
    ''' </summary>
    Public igBingMaxPagesPerWebQuery As Integer = 20

    ''' <summary>
    ''' News root; BuildInitialNewsQueryURLWithOptions adds the quoted query and a fixed count of 15
    ''' results per page.
    ''' </summary>
    Private sgWindowsAzureServiceRootNews As String = "https://api.datamarket.azure.com/Bing/Search/News?Query="
    'Ampersand in a filetype:doc & case is escaped as %26
    'Ampsersand within the query, as +, is also escaped as %26
    Public sgBingNewsLocationOverride As String = ""
    Public sgBingNewsCategory As String = ""
    Public sgBingNewsSortBy As String = "" '  Refers to http://msdn.microsoft.com/en-us/library/dd250924.aspx The News.SortBy parameter applies only to the News source
    ''' <summary>
    ''' Same role as igBingMaxPagesPerWebQuery, but for GetMatchesForAzureBingNewsQuery.
    ''' </summary>
    Public igBingMaxPagesPerNewsQuery As Integer = 20

    Public igBingpiMaxQueryLengthSpacesCountAs3 As Integer = 2048
    Public igBingApiMaxQueryTerms As Integer = 2048

    ''' <summary>
    ''' Maps a user number to a fixed key. Numbers 1 to 11 each have one; any other number leaves
    ''' the Select without a Return, so the function yields Nothing.
    ''' </summary>
    Public Function s_GetBingAzureKeyForUser(ByVal iUserNo As Integer) As String
        Select Case iUserNo
            Case 1
                Return "YOUR_AZURE_USER_KEY_1"
            Case 2
                Return "YOUR_AZURE_USER_KEY_2"
            Case 3
                Return "YOUR_AZURE_USER_KEY_3"
            Case 4
                Return "YOUR_AZURE_USER_KEY_4"
            Case 5
                Return "YOUR_AZURE_USER_KEY_5"
            Case 6
                Return "YOUR_AZURE_USER_KEY_6"
            Case 7
                Return "YOUR_AZURE_USER_KEY_7"
            Case 8
                Return "YOUR_AZURE_USER_KEY_8"
            Case 9
                Return "YOUR_AZURE_USER_KEY_9"
            Case 10
                Return "YOUR_AZURE_USER_KEY_10"
            Case 11
                Return "YOUR_AZURE_USER_KEY_11"
        End Select
    End Function

    ''' <summary>
    ''' Accepts, in this order, a fixed code word, a raw key of more than 40 characters with no
    ''' space, or "user" plus one or two characters. Nothing or an empty string returns False at
    ''' once without a message. The key is set and True returned only through those three routes;
    ''' any other input shows a prompt and returns False, leaving the current key alone.
    ''' </summary>
    Public Function b_RegisterBingAzureKey(ByRef sKeyOrCode As String) As Boolean
        If sKeyOrCode Is Nothing OrElse sKeyOrCode = "" Then
            Return False
        End If
        ' The argument is ByRef, so the caller's variable is trimmed too; the code word
        ' comparisons that follow are exact and case-sensitive.
        sKeyOrCode = sKeyOrCode.Trim
        If sKeyOrCode = "Dalrito" Then
            sgWindowsAzureAccountKey = sgWindowsAzureAccountKeyDalrito
            MsgBox("Windows Azure web key of Dalrito loaded")
        ElseIf sKeyOrCode = "AlexDalrito" Then
            sgWindowsAzureAccountKey = sgWindowsAzureAccountKeyAdamDalrito
            MsgBox("Windows Azure web key of AlexDalrito loaded")
        ElseIf sKeyOrCode = "TobyLark" Then
            sgWindowsAzureAccountKey = sgWindowsAzureAccountKeyRahimLantebex
            MsgBox("Windows Azure web key of TobyLark loaded")
        ElseIf sKeyOrCode = "TeddyLark" Then
            sgWindowsAzureAccountKey = sgWindowsAzureAccountKeyRaheemLantebex
            MsgBox("Windows Azure web key of TeddyLark loaded")
        ElseIf sKeyOrCode = "Quentin" Then
            sgWindowsAzureAccountKey = sgWindowsAzureAccountKeyMichael
            MsgBox("Windows Azure web key of Quentin loaded")
        ElseIf sKeyOrCode = "ColonelPepper" Then
            sgWindowsAzureAccountKey = sgWindowsAzureAccountKeyMajorAccent
            MsgBox("Windows Azure web key of Colonel Pepper loaded")
        ElseIf sKeyOrCode = "Barnaby" Then
            sgWindowsAzureAccountKey = sgWindowsAzureAccountKeyCorneliusCooper
            MsgBox("Windows Azure web key of Barnaby Finch loaded")
        ElseIf sKeyOrCode = "Ody" Then
            sgWindowsAzureAccountKey = sgWindowsAzureAccountKeyNitPark
            MsgBox("Windows Azure web key of Ody Vale loaded")
        ElseIf sKeyOrCode = "Fenn" Then
            sgWindowsAzureAccountKey = sgWindowsAzureAccountKeyDougsWard
            MsgBox("Windows Azure web key of Fenn Ross loaded")
        ElseIf sKeyOrCode = "Zed" Then
            sgWindowsAzureAccountKey = sgWindowsAzureAccountKeyMakTomb
            MsgBox("Windows Azure web key of Zed Holm loaded")
        ElseIf sKeyOrCode = "Kit" Then
            sgWindowsAzureAccountKey = sgWindowsAzureAccountKeySamDalrito
            MsgBox("Windows Azure web key of Kit Dalrito loaded")
        ElseIf sKeyOrCode.Length > 40 AndAlso sKeyOrCode.IndexOf(" ") < 0 Then
            sgWindowsAzureAccountKey = sKeyOrCode.Trim
            If bgRestrictedVersion Then
                MsgBox("Windows Azure web key " & sgWindowsAzureAccountKey & " loaded")
            End If
        Else
            ' Length 5 or 6 allows one or two characters after a case-insensitive "user" prefix.
            ' Example: "User7" gives sUserNo "7", Val gives 7, and the key for user 7 is loaded;
            ' "user12" gives 12, which has no Case, so the key becomes Nothing.
            If sKeyOrCode <> "" AndAlso sKeyOrCode.Length > 4 AndAlso sKeyOrCode.Length < 7 AndAlso sKeyOrCode.Substring(0, 4).ToLower = "user" Then
                Dim sUserNo As String = sKeyOrCode.Substring(4)
                Try
                    sgWindowsAzureAccountKey = s_GetBingAzureKeyForUser(CInt(Val(sUserNo)))
                    ' VB's string <> treats Nothing as equal to "", so an unknown user number
                    ' shows no message, yet the function still returns True with the key set to
                    ' Nothing.
                    If sgWindowsAzureAccountKey <> "" Then
                        MsgBox("Windows Azure web key of user " & sUserNo & " loaded")
                    End If
                Catch ex As Exception
                    Return False
                End Try
                Return True
            End If
            ' Reached for any non-empty input that matched no route, since empty input already
            ' returned at the top.
            If sKeyOrCode <> "" Then
                MsgBox("Please enter a genuine Windows Azure web key.")
                Return False
            End If
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Fetches pages for one web query and collects unique URLs with their titles and descriptions
    ''' at matching indexes from 1 up to iResultURLsTotal. iTotalSearchesMadeByPelneRel is
    ''' a running count across calls and is checked against iMaxWebSearchesForPelneRel.
    ''' </summary>
    Public Sub GetMatchesForAzureBingWebQuery( _
        ByVal sQuery As String, _
        ByVal iWebResultsPagesHitCounts() As Integer, _
        ByRef iWebResultsPagesCount As Integer, _
        ByVal iMaxWebSearchesForPelneRel As Integer, _
        ByRef sSearchID As String, _
        ByVal sResultsURLList() As String, _
        ByVal iResultsURLListLeftPtr() As Integer, _
        ByVal iResultsURLListRightPtr() As Integer, _
        ByRef iResultURLsTotal As Integer, _
        ByVal sResultsTitleList() As String, _
        ByVal sResultsDescriptionList() As String, _
        ByRef iTotalSearchesMadeByPelneRel As Integer _
        )
        Dim iMaxMasterRowsCount As Integer = 10
        Dim igBingpiMaxQueryLengthTerms As Integer = 50

        Dim iRetainOnlyWhatFits As Integer = igBingpiMaxQueryLengthTerms * (igBingMaxPagesPerWebQuery + 1)
        Dim bBadResultForAnyReason As Boolean = False

        Dim iPreviousResultCount As Integer
        Dim queryUri As String
        Dim sResultURLThisPage As String
        Dim sBingNextQueryURL As String = ""

        ' Both outputs are reset here, so each call starts a fresh result set in the caller's
        ' arrays rather than appending to a previous one.
        iResultURLsTotal = 0
        ' Page slots are 1-based: each good page writes its hit count at the current index and
        ' then increments, so after n good pages this holds n + 1 and slot 0 is never written.
        iWebResultsPagesCount = 1

        ' Without these arrays nothing can be stored, so the sub returns before any request and
        ' before the search counter moves.
        If iWebResultsPagesHitCounts Is Nothing Then
            MsgBox("Programming error! iResultsPagesHitCounts must be dimmed!")
            Return
        End If
        If sResultsURLList Is Nothing Then
            MsgBox("Programming error! sResultsURLList must be dimmed!")
            Return
        End If
        Dim bSearchLoopAtThisPage As Boolean
        Dim iPagesTried As Integer = 0
        Do
            bSearchLoopAtThisPage = False
            ' Both counters rise before the request, so failed attempts count against the attempt
            ' cap and the caller's search limit just as good pages do.
            iPagesTried += 1
            iTotalSearchesMadeByPelneRel += 1
            ' Keeps the BingCognitiveServices total in step with this running count.
            BingCognitiveServices.igBingCognitiveServicesTotalQueriesMade = iTotalSearchesMadeByPelneRel

            Try

                ' The initial URL is built only until a page succeeds; after that the feed's next
                ' link is used. A failure leaves sBingNextQueryURL unchanged, so a retry asks for
                ' the same page again.
                If sBingNextQueryURL = "" Then
                    BuildInitialWebQueryURLWithOptions(queryUri, sQuery)
                Else
                    queryUri = sBingNextQueryURL
                End If

                Dim response As New System.Xml.XmlDocument

                ' The account key goes in as both user name and password; the resolver attaches
                ' this credential when XmlReader.Create downloads the URL.
                Dim accountCredential As New System.Net.NetworkCredential(sgWindowsAzureAccountKey, sgWindowsAzureAccountKey)
                Dim resolver As New Xml.XmlUrlResolver
                resolver.Credentials = accountCredential
                response.XmlResolver = resolver

                Dim readerSettings As New System.Xml.XmlReaderSettings
                ' Prohibiting DTDs makes a response with a DOCTYPE throw an XmlException, which
                ' the SystemException handler below treats like any other failed page.
                readerSettings.DtdProcessing = System.Xml.DtdProcessing.Prohibit
                readerSettings.XmlResolver = resolver
                ' HTTP failures surface here as exceptions whose message carries the status code,
                ' which the handler below searches for "403" or "503".
                Using xmlReader As System.Xml.XmlReader = System.Xml.XmlReader.Create(queryUri, readerSettings)
                    response.Load(xmlReader)
                End Using
                ' Each downloaded page is followed by a 200 ms pause and a pass through the form's
                ' message queue, spacing the requests and letting the window repaint during long
                ' paging runs.
                System.Threading.Thread.Sleep(200)
                System.Windows.Forms.Application.DoEvents()
                ' The XPath below needs these prefixes; the feed is Atom with OData properties,
                ' and Url, Title and Description sit in the data-services namespace mapped to "d".
                Dim namespaceManger As System.Xml.XmlNamespaceManager = New System.Xml.XmlNamespaceManager(response.NameTable)
                namespaceManger.AddNamespace("atom", _
                                             "http://www.w3.org/2005/Atom")
                namespaceManger.AddNamespace("m", _
                                             "http://schemas.microsoft.com/ado/2007/08/dataservices/metadata")
                namespaceManger.AddNamespace("d", _
                                             "http://schemas.microsoft.com/ado/2007/08/dataservices")
                ' get the List of A Feed('s) from response 
                Dim entries As System.Xml.XmlNodeList = _
                           response.SelectNodes("/atom:feed/atom:entry/atom:content/m:properties", _
                                                  namespaceManger)
                Dim iResultRowsCounter As Integer
                iResultRowsCounter = 0
                For Each pProperties As System.Xml.XmlNode In entries
                    ' Trie.i_GetTriePositionForString raises iResultURLsTotal only for a URL not
                    ' already stored. Example: with 5 stored, a repeat leaves the total at 5, so
                    ' the entry is flagged and slot 5 keeps its title; a new URL makes it 6 and
                    ' its title and description go to slot 6.
                    iPreviousResultCount = iResultURLsTotal
                    ' If an entry lacks a Url element, SelectSingleNode returns Nothing and
                    ' reading InnerText throws, which the handler treats as the end of paging.
                    sResultURLThisPage = pProperties.SelectSingleNode(".//d:Url", namespaceManger).InnerText
                    Trie.i_GetTriePositionForString(sResultURLThisPage, sResultsURLList, iResultsURLListLeftPtr, iResultsURLListRightPtr, iResultURLsTotal, False)
                    If iPreviousResultCount = iResultURLsTotal Then
                        bBadResultForAnyReason = True
                    Else
                        bBadResultForAnyReason = False
                    End If

                    If Not bBadResultForAnyReason Then
                        sResultsTitleList(iResultURLsTotal) = pProperties.SelectSingleNode(".//d:Title", namespaceManger).InnerText
                        sResultsDescriptionList(iResultURLsTotal) = pProperties.SelectSingleNode(".//d:Description", namespaceManger).InnerText
                        iResultRowsCounter += 1
                    End If
                Next pProperties
                ' The feed holds no total, so each page's slot gets the number of results it returned.
                iWebResultsPagesHitCounts(iWebResultsPagesCount) = entries.Count
                iWebResultsPagesCount += 1
                ' When nothing has been collected yet, slot 0 receives the response's ToString
                ' text; b_QuickTestBingAzure returns slot 0 as its output when no URLs were found.
                If iResultURLsTotal = 0 Then
                    sResultsURLList(0) = response.ToString()
                End If

                'We are now looking for the next query and will try it in the calling loop
                sBingNextQueryURL = response.SelectSingleNode("/atom:feed/atom:link[@rel='next']/@href", namespaceManger).Value

            Catch ex As System.SystemException
                ' With bgVerbose set, every caught error is shown, including the expected one at
                ' the end of the feed.
                If bgVerbose Then
                    MsgBox("Error submitting query URL to Bing:" & vbCrLf & queryUri & vbCrLf & ex.Message, , "GetMatchesForAzureBingWebQuery")
                End If

                ' Marks this pass as failed; in the loop test below, a failed pass is what lets
                ' paging continue when bgGetAllSearchEngineMatches is off.
                bSearchLoopAtThisPage = True
                ' A 403 or 503 anywhere in the message is taken as an exhausted or rejected key
                ' and offers quit, new key or abort.
                If ex.Message.IndexOf("403") >= 0 OrElse ex.Message.IndexOf("503") >= 0 Then
                    Select Case MsgBox(ex.Message & " Query: " & sQuery & vbCrLf & _
                                       queryUri & vbCrLf & vbCrLf & _
                                       "You seem to have run out of queries this month with your key." & vbCrLf & vbCrLf & _
                                       "If this is the first time you have used your key, it does not seem to be working. You may need to create a new key with a different account and try again." & vbCrLf & vbCrLf & _
                                       "Quit?" & vbCrLf & _
                                       " *Cancel to abort query but continue searching" & vbCrLf & _
                                       " *No to try again with same query, possibly new key." _
                                       , MsgBoxStyle.YesNoCancel, "Error downloading search results")
                        ' End terminates the whole application at once.
                        Case MsgBoxResult.Yes
                            End
                        Case MsgBoxResult.No
                            ' Cancelling the input box gives "", which b_RegisterBingAzureKey
                            ' rejects, so the old key stays; either way the loop then retries the
                            ' same URL if the loop test allows.
                            Dim sValue As String = InputBox("Enter new Windows Azure Key or cancel to continue with the same one.", "", "")
                            b_RegisterBingAzureKey(sValue)
                        ' Returns with whatever results earlier pages already stored.
                        Case MsgBoxResult.Cancel
                            Return 'abort query
                    End Select

                ElseIf ex.Message.IndexOf("Object reference not set") >= 0 Then
                    ' On the last page the feed has no next link, so reading its href throws a
                    ' null reference; that page's results are already stored, and this exit is how
                    ' normal paging ends.
                    Exit Do
                Else
                    'Unanticipated other errors
                    Exit Do
                End If
            End Try
            ' Paging continues only when bgBingDisableHostCollapsing is off, the page count is
            ' within igBingMaxPagesPerWebQuery, the running count is below the caller's limit and
            ' attempts are within the cap plus 3. The middle term reduces to True when
            ' bgGetAllSearchEngineMatches is set and to the failure flag otherwise, so with it off
            ' a good page ends the loop and a failed page is retried, the last clause stopping
            ' that after the third attempt.
            bSearchLoopAtThisPage = Not ((sBingNextQueryURL IsNot Nothing) AndAlso _
                                   Not bgBingDisableHostCollapsing AndAlso _
                                   Not (Not bSearchLoopAtThisPage And Not GenericSearch.bgGetAllSearchEngineMatches) AndAlso _
                                   (iWebResultsPagesCount <= igBingMaxPagesPerWebQuery) AndAlso _
                                   (iTotalSearchesMadeByPelneRel < iMaxWebSearchesForPelneRel) AndAlso _
                                   (iPagesTried <= igBingMaxPagesPerWebQuery + 3)) _
                                   OrElse (Not GenericSearch.bgGetAllSearchEngineMatches And iPagesTried > 2)

        Loop Until bSearchLoopAtThisPage
    End Sub

    ''' <summary>
    ''' sQuery is taken ByVal, so removing its filetype: term and URL-encoding it here leave the
    ''' caller's query as it was, and a retried first page sends the same query again.
    ''' </summary>
    Private Sub BuildInitialWebQueryURLWithOptions(ByRef sQueryURL As String, ByVal sQuery As String)
        Dim sFileType As String
        ' Only the local copy loses its filetype: term; sFileType starts as Nothing and stays so
        ' when the query has none.
        SplitQueryIntoMainAndFiletype(sQuery, sFileType)
        sQuery = zPARSEURL.s_URLEncode(sQuery)
        ' Example: "solar power filetype:pdf" becomes "solar power" here and, with default
        ' options, yields Web?Query=%27 plus the encoded words plus %27, then
        ' &Adult=%27Moderate%27, &WebSearchOptions=%27DisableQueryAlterations%27 and
        ' &WebFileType=%27pdf%27.
        sQueryURL = sgWindowsAzureServiceRootWeb & "%27" & sQuery & "%27"

        If sgBingMarket <> "" Then
            sQueryURL += "&Market=%27" + sgBingMarket + "%27"
        End If
        If sgBingAdultLevel <> "" Then
            sQueryURL += "&Adult=%27" + sgBingAdultLevel + "%27"
        End If
        If sgBingLatitude <> "" Then
            ' Latitude, longitude and radius are numeric, so unlike the text options they are
            ' appended without quotes.
            sQueryURL += "&Latitude=" + sgBingLatitude
        End If
        If sgBingLongitude <> "" Then
            sQueryURL += "&Longitude=" + sgBingLongitude
        End If
        If sgBingRadius <> "" Then
            sQueryURL += "&Radius=" + sgBingRadius
        End If
        If bgBingDisableLocationDetection Then
            sQueryURL += "&Options=%27DisableLocationDetection%27"
        End If
        Dim sWebSearchOptions As String = ""
        ' Web options are joined with %2b, the encoded plus sign; with both flags set the value is
        ' DisableHostCollapsing%2bDisableQueryAlterations.
        If bgBingDisableHostCollapsing Then
            sWebSearchOptions = "DisableHostCollapsing"
        End If
        If bgBingDisableQueryAlterations Then
            If sWebSearchOptions = "" Then
                sWebSearchOptions = "DisableQueryAlterations"
            Else
                sWebSearchOptions += "%2bDisableQueryAlterations"
            End If
        End If
        If sWebSearchOptions <> "" Then
            sQueryURL += "&WebSearchOptions=%27" & sWebSearchOptions & "%27"
        End If
        ' VB's <> treats the Nothing left by SplitQueryIntoMainAndFiletype as "", so a query
        ' without a filetype: term falls back to sgBingWebFileType.
        If sFileType <> "" Then
            sQueryURL += "&WebFileType=%27" + sFileType + "%27" 'specify file extension, such as "pdf", without a .
        Else
            If sgBingWebFileType <> "" Then
                sQueryURL += "&WebFileType=%27" + sgBingWebFileType + "%27" 'specify file extension, such as "pdf", without a .
            End If
        End If
    End Sub
    ''' <summary>
    ''' Builds only the first news page URL; sQuery is encoded inline and not changed, and later
    ''' pages use the feed's next link instead.
    ''' </summary>
    Private Sub BuildInitialNewsQueryURLWithOptions(ByRef sQueryURL As String, ByRef sQuery As String)
        sQueryURL = sgWindowsAzureServiceRootNews & "%27" & zPARSEURL.s_URLEncode(sQuery) & "%27"
        sQueryURL += "&News.Count=15"

        If sgBingMarket <> "" Then
            sQueryURL += "&Market=%27" + sgBingMarket + "%27"
        End If

        If bgBingDisableLocationDetection Then
            sQueryURL += "&Options=%27DisableLocationDetection%27"
        End If

        If sgBingNewsLocationOverride <> "" Then
            sQueryURL += "&News.LocationOverride=%27" & sgBingNewsLocationOverride & "%27"
        End If

        If sgBingNewsCategory <> "" Then
            sQueryURL += "&News.Category=%27" + sgBingNewsCategory + "%27"
        End If

        If sgBingNewsSortBy <> "" Then
            sQueryURL += "&&News.SortBy=%27" + sgBingNewsSortBy + "%27"
        End If
    End Sub

    Private Function BuildNewsRequest_Fails(ByRef sQuery As String) As System.Net.HttpWebRequest
        Dim sQueryURL As String = "http://api.bing.net/xml.aspx?"
        sQueryURL += "AppId=" + sgWindowsAzureAccountKey + "&Query=" + sQuery + "&Sources=News"
        sQueryURL += "&News.Count=15"

        If sgBingMarket <> "" Then
            sQueryURL += "&Market=" + sgBingMarket
        End If

        If bgBingDisableLocationDetection Then
            sQueryURL += "&Options=%27DisableLocationDetection%27"
        End If

        If sgBingNewsLocationOverride <> "" Then
            sQueryURL += "&News.LocationOverride=%27" & sgBingNewsLocationOverride & "%27"
        End If

        If sgBingNewsCategory <> "" Then
            sQueryURL += "&News.Category=%27" + sgBingNewsCategory + "%27"
        End If

        If sgBingNewsSortBy <> "" Then
            sQueryURL += "&&News.SortBy=%27" + sgBingNewsSortBy + "%27"
        End If
    End Function


    ''' <summary>
    ''' Works like GetMatchesForAzureBingWebQuery but stores title, snippet, source and date for
    ''' each new URL at the same index. Unlike the web version it writes no per-page hit counts,
    ''' leaves the BingCognitiveServices total alone, and asks the user about every error other than
    ''' a null reference, with No leading to a retry of the same URL.
    ''' </summary>
    Public Sub GetMatchesForAzureBingNewsQuery( _
        ByVal sQuery As String, _
        ByVal iResultsPagesHitCounts() As Integer, _
        ByRef iResultsPagesCount As Integer, _
        ByVal iMaxSearchesForPelneRel As Integer, _
        ByRef sSearchID As String, _
        ByVal sResultsURLList() As String, _
        ByVal iResultsURLListLeftPtr() As Integer, _
        ByVal iResultsURLListRightPtr() As Integer, _
        ByRef iResultURLsTotal As Integer, _
        ByVal sResultsTitleList() As String, _
        ByVal sResultsSnippetList() As String, ByVal sResultsDateList() As String, ByVal sResultsSourceList() As String, _
        ByRef iTotalSearchesMadeByPelneRel As Integer _
        )
        Dim iMaxMasterRowsCount As Integer = 10
        Dim igBingpiMaxQueryLengthTerms As Integer = 50

        Dim iRetainOnlyWhatFits As Integer = igBingpiMaxQueryLengthTerms * (igBingMaxPagesPerNewsQuery + 1)
        Dim bBadResultForAnyReason As Boolean = False
        Dim iPreviousResultCount As Integer

        Dim queryUri As String
        Dim sResultURLThisPage As String
        Dim sBingNextQueryURL As String = ""

        iResultURLsTotal = 0
        ' Starts at 1 and rises per good page only so the loop test can compare it with
        ' igBingMaxPagesPerNewsQuery; the hit-count array is checked but not filled.
        iResultsPagesCount = 1

        If iResultsPagesHitCounts Is Nothing Then
            MsgBox("News Programming error! iResultsPagesHitCounts must be dimmed!")
            Return
        End If
        If sResultsURLList Is Nothing Then
            MsgBox("News Programming error! sResultsURLList must be dimmed!")
            Return
        End If
        Dim bSearchLoopAtThisPage As Boolean
        Dim iPagesTried As Integer = 0
        Do
            bSearchLoopAtThisPage = False
            iPagesTried += 1
            iTotalSearchesMadeByPelneRel += 1
            Try
                If sBingNextQueryURL = "" Then
                    BuildInitialNewsQueryURLWithOptions(queryUri, sQuery)
                Else
                    queryUri = sBingNextQueryURL
                End If

                Dim response As New System.Xml.XmlDocument

                Dim accountCredential As New System.Net.NetworkCredential(sgWindowsAzureAccountKey, sgWindowsAzureAccountKey)
                Dim resolver As New Xml.XmlUrlResolver
                resolver.Credentials = accountCredential
                response.XmlResolver = resolver

                Dim readerSettings As New System.Xml.XmlReaderSettings
                readerSettings.DtdProcessing = System.Xml.DtdProcessing.Prohibit
                readerSettings.XmlResolver = resolver
                Using xmlReader As System.Xml.XmlReader = System.Xml.XmlReader.Create(queryUri, readerSettings)
                    response.Load(xmlReader)
                End Using
                System.Threading.Thread.Sleep(200)
                System.Windows.Forms.Application.DoEvents()
                Dim namespaceManger As System.Xml.XmlNamespaceManager = New System.Xml.XmlNamespaceManager(response.NameTable)

                namespaceManger.AddNamespace("atom", _
                                             "http://www.w3.org/2005/Atom")
                namespaceManger.AddNamespace("m", _
                                             "http://schemas.microsoft.com/ado/2007/08/dataservices/metadata")
                namespaceManger.AddNamespace("d", _
                                             "http://schemas.microsoft.com/ado/2007/08/dataservices")
                ' Maps "news" to the same data-services namespace as "d", so the news: paths
                ' select the elements the d: prefix would.
                namespaceManger.AddNamespace("news", "http://schemas.microsoft.com/ado/2007/08/dataservices")


                ' get the List of A Feed('s) from response 
                Dim entries As System.Xml.XmlNodeList = _
                           response.SelectNodes("/atom:feed/atom:entry/atom:content/m:properties", _
                                                  namespaceManger)
                Dim iResultRowsCounter As Integer
                iResultRowsCounter = 0
                For Each properties As System.Xml.XmlNode In entries
                    iPreviousResultCount = iResultURLsTotal

                    ' "./" reads only direct children of m:properties, whereas the web routine
                    ' searches all descendants with ".//".
                    sResultURLThisPage = properties.SelectSingleNode("./news:Url", namespaceManger).InnerText
                    Trie.i_GetTriePositionForString(sResultURLThisPage, sResultsURLList, iResultsURLListLeftPtr, iResultsURLListRightPtr, iResultURLsTotal, False)
                    If iPreviousResultCount = iResultURLsTotal Then
                        bBadResultForAnyReason = True
                    Else
                        bBadResultForAnyReason = False
                    End If

                    If Not bBadResultForAnyReason Then
                        sResultsTitleList(iResultURLsTotal) = properties.SelectSingleNode("./news:Title", namespaceManger).InnerText
                        sResultsSnippetList(iResultURLsTotal) = properties.SelectSingleNode("./news:Snippet", namespaceManger).InnerText
                        sResultsSourceList(iResultURLsTotal) = properties.SelectSingleNode("./news:Source", namespaceManger).InnerText
                        sResultsDateList(iResultURLsTotal) = properties.SelectSingleNode("./news:Date", namespaceManger).InnerText
                        iResultRowsCounter += 1
                    End If


                Next
                iResultsPagesCount += 1
                If iResultURLsTotal = 0 Then
                    sResultsURLList(0) = response.ToString()
                End If

                'We are now looking for the next query and will try it in the calling loop
                sBingNextQueryURL = response.SelectSingleNode("/atom:feed/atom:link[@rel='next']/@href", namespaceManger).Value

            Catch ex As System.SystemException
                bSearchLoopAtThisPage = True
                ' Checked first, so the missing next link on the last page ends paging without any
                ' prompt.
                If ex.Message.IndexOf("Object reference not set to an instance of an object") >= 0 Then
                    Exit Do
                End If
                If ex.Message.IndexOf("403") >= 0 Then
                    Select Case MsgBox(ex.Message & " Query: " & sQuery & vbCrLf & _
                                       queryUri & vbCrLf & vbCrLf & _
                                       "You seem to have run out of queries this month with your key." & vbCrLf & vbCrLf & _
                                       "If this is the first time you have used your key, it does not seem to be working. You may need to create a new key with a different account and try again." & vbCrLf & vbCrLf & _
                                       "Quit?" & vbCrLf & _
                                       " *Cancel to abort query but continue searching" & vbCrLf & _
                                       " *No to try again with same query, possibly new key." _
                                       , MsgBoxStyle.YesNoCancel, "Error downloading search results")
                        Case MsgBoxResult.Yes
                            End
                        Case MsgBoxResult.No
                            Dim sValue As String = InputBox("Enter new Windows Azure Key or cancel to continue with the same one.", "", "")
                            b_RegisterBingAzureKey(sValue)
                        Case MsgBoxResult.Cancel
                            Return 'abort query
                    End Select
                Else
                    ' For other errors Yes quits the application, Cancel returns with what is
                    ' stored, and No falls through so the loop test decides whether the same URL
                    ' is tried again.
                    Select Case MsgBox(ex.Message & " Query: " & sQuery & vbCrLf & _
                                       queryUri & vbCrLf & vbCrLf & _
                                       "Possibly zero matches for search. Quit? Click cancel to abort query but continue searching." _
                                       , MsgBoxStyle.YesNoCancel, "Error downloading search results")
                        Case MsgBoxResult.Yes
                            End
                        Case MsgBoxResult.Cancel
                            Return 'abort query but keep searching subsequent searches
                    End Select
                End If

            End Try
            ' Same continuation test as the web routine, applied to the news page cap.
            bSearchLoopAtThisPage = Not ((sBingNextQueryURL IsNot Nothing) AndAlso _
                                   Not bgBingDisableHostCollapsing AndAlso _
                                   Not (Not bSearchLoopAtThisPage And Not GenericSearch.bgGetAllSearchEngineMatches) AndAlso _
                                   (iResultsPagesCount <= igBingMaxPagesPerNewsQuery) AndAlso _
                                   (iTotalSearchesMadeByPelneRel < iMaxSearchesForPelneRel) AndAlso _
                                   (iPagesTried <= igBingMaxPagesPerNewsQuery + 3)) _
                                   OrElse (Not GenericSearch.bgGetAllSearchEngineMatches And iPagesTried > 2)

        Loop Until bSearchLoopAtThisPage

    End Sub

    ''' <summary>
    ''' Runs one web query into local arrays and, when URLs were found, returns True with one
    ''' "url|title|description" line per result, in index order from 1 to the total. Otherwise
    ''' sOutput gets slot 0's text if set and the function returns False.
    ''' </summary>
    Public Function b_QuickTestBingAzure( _
        ByRef sQuery As String, _
        ByRef sOutput As String _
        ) As Boolean
        Dim iResultsPagesHitCounts(100) As Integer
        Dim iResultsPagesCount As Integer
        ' This limit and iTotalSearchesMade both start at 0. After the first request the search count is
        ' 1, which is not below 0, so the loop stops after one request.
        Dim iMaxSearchesForPelneRel As Integer
        Dim sSearchID As String
        ' 2001 slots per array, far more than the one page this test fetches can fill.
        Dim sResultsURLList(2000) As String
        Dim iResultsURLListLeftPtr(2000) As Integer
        Dim iResultsURLListRightPtr(2000) As Integer
        Dim iMasterListCount As Integer
        Dim sResultsTitleList(2000) As String
        Dim sResultsDescriptionList(2000) As String
        Dim iTotalSearchesMade As Integer
        ' The global flag is turned off for the call and put back afterwards, so the test fetch
        ' does not depend on the user's setting.
        Dim bTempFullGet As Boolean = GenericSearch.bgGetAllSearchEngineMatches
        GenericSearch.bgGetAllSearchEngineMatches = False
        GetMatchesForAzureBingWebQuery(sQuery, _
                                            iResultsPagesHitCounts, _
                                            iResultsPagesCount, _
                                            iMaxSearchesForPelneRel, _
                                            sSearchID, _
                                            sResultsURLList, _
                                            iResultsURLListLeftPtr, _
                                            iResultsURLListRightPtr, _
                                            iMasterListCount, _
                                            sResultsTitleList, _
                                            sResultsDescriptionList, _
                                            iTotalSearchesMade)
        GenericSearch.bgGetAllSearchEngineMatches = bTempFullGet
        If iMasterListCount > 0 Then
            Dim iTemp As Integer
            Dim builder As New System.Text.StringBuilder
            For iTemp = 1 To iMasterListCount
                builder.AppendLine(sResultsURLList(iTemp) & "|" & sResultsTitleList(iTemp) & "|" & sResultsDescriptionList(iTemp))
            Next
            sOutput = builder.ToString
            Return True
        Else
            ' Falls back to the response text saved in slot 0; if that was never set, sOutput
            ' keeps whatever the caller passed in.
            If sResultsURLList(0) <> "" Then
                sOutput = sResultsURLList(0)
            End If
            Return False
        End If
    End Function
    '#######################################################################

    Public Sub SplitQueryIntoMainAndFiletype(ByRef sQuery As String, ByRef sFileType As String)
        Dim iLeftPtr As Integer
        Dim iRightPtr As Integer
        Try
            ' Only the first, case-sensitive "filetype:" is handled; the extension runs to the
            ' next space or the end of the string, and 9 is the length of "filetype:". With none
            ' found both arguments are left as they were.
            iLeftPtr = sQuery.IndexOf("filetype:")
            If iLeftPtr < 0 Then
                Exit Sub
            End If

            iLeftPtr += 9
            iRightPtr = sQuery.IndexOf(" ", iLeftPtr)

            ' Term followed by a space: "solar filetype:pdf power" gives a start of 15 and a space
            ' at 18, so sFileType is "pdf" and the query becomes "solar " joined to "power", i.e.
            ' "solar power".
            If iRightPtr > 0 Then
                sFileType = sQuery.Substring(iLeftPtr, iRightPtr - iLeftPtr)
                iLeftPtr -= 9
                If iRightPtr < sQuery.Length Then
                    sQuery = sQuery.Substring(0, iLeftPtr) & sQuery.Substring(iRightPtr + 1)
                Else
                    sQuery = sQuery.Substring(0, iLeftPtr)
                End If
            Else
                ' Term at the end: "solar filetype:pdf" gives "pdf", and Substring(0, 5) drops the
                ' space before the term, leaving "solar"; "filetype:pdf" alone leaves an empty
                ' query.
                sFileType = sQuery.Substring(iLeftPtr)
                iLeftPtr -= 9
                If iLeftPtr > 0 Then
                    sQuery = sQuery.Substring(0, iLeftPtr - 1)
                Else
                    sQuery = ""
                End If
            End If
        Catch ex As Exception
            ' A Nothing query makes IndexOf throw, which ends here with an empty file type and the
            ' query untouched.
            sFileType = ""
        End Try
    End Sub

    Private Sub StoreResponse(ByVal response As net.bing.api.SearchResponse)
        Dim webItem As net.bing.api.WebResult
        Dim sbDetails As New System.Text.StringBuilder()
        With response
            Console.WriteLine("Bing API Version " + .Version)
            Console.WriteLine("Web results for " + .Query.SearchTerms)
            With .Web
                Console.WriteLine("Displaying {0} to {1} of {2} results", _
                    .Offset + 1, .Offset + .Results.Length, .Total)
            End With
            Console.WriteLine()
        End With

        For Each webItem In response.Web.Results
            With webItem
                sbDetails.Length = 0
                sbDetails.AppendLine(.Title)
                sbDetails.AppendLine(.Description)
                sbDetails.AppendLine(.Url)
                sbDetails.Append("Last Crawled: ")
                sbDetails.AppendLine(.DateTime)
                Console.WriteLine()
            End With
        Next
    End Sub

    Private Sub DisplayErrors(ByVal errorDetails As System.Xml.XmlNode)
        Dim namespaceManger As New System.Xml.XmlNamespaceManager(errorDetails.OwnerDocument.NameTable)
        namespaceManger.AddNamespace("api", _
            "http://schemas.microsoft.com/LiveSearch/2008/03/Search")
        Dim errors As System.Xml.XmlNodeList = _
            errorDetails.SelectNodes("./api:Errors/api:Error", namespaceManger)
        Dim sDisplay As String
        If Not (errors Is Nothing) Then
            Console.WriteLine("Errors:")
            Console.WriteLine()

            For Each errorItem As System.Xml.XmlNode In errors
                For Each error_property As System.Xml.XmlNode In errorItem.ChildNodes
                    sDisplay += error_property.Name + ": " & _
                          error_property.InnerText & vbCrLf
                Next
            Next
        End If
        If MsgBox(sDisplay & vbCrLf & "Quit?", MsgBoxStyle.YesNoCancel, "DisplayErrors") = MsgBoxResult.Yes Then
            End
        End If
    End Sub

    ''' <summary>
    ''' Builds "link:" plus the URL, excluding the site name that s_GetSiteNameFromDomainName
    ''' derives from the URL's domain.
    ''' </summary>
    Public Function s_MSNSiteHomePageInlinkSearch(ByRef sURL As String) As String
        'Doesn't work in Bing except for the home page url and you would
        'have to get that by starting with the query and then redoing with link:....
        Return "link:" & sURL & " -site:" & s_GetSiteNameFromDomainName(s_DomainNameOfURL(sURL, False, False), False)
    End Function

    Public Function s_MSNDomainInlinkSearch(ByRef sURL As String, ByVal bUseLinkIfNotDomain As Boolean) As String
        'linkdomain:jisc.ac.uk -site:jisc.ac.uk
        Dim sDomain As String = s_DomainNameOfURL(sURL, False, False)
        If bUseLinkIfNotDomain AndAlso b_URLorDomainContainsPath(sURL) Then
            Dim sURLWithHTTP As String
            ' A scheme is added only when "://" is absent, so link: always gets a full URL.
            If sURL.IndexOf("://") > 0 Then
                sURLWithHTTP = sURL
            Else
                sURLWithHTTP = "http://" & sURL
            End If
            Return "link:" & sURLWithHTTP & " -site:" & sDomain
        End If
        Return "linkdomain:" & sDomain & " -site:" & sDomain
    End Function

    ''' <summary>
    ''' True when a "/" follows the host and is not the last character, so a lone trailing slash
    ''' does not count as a path.
    ''' </summary>
    Public Function b_URLorDomainContainsPath(ByVal sURL As String) As Boolean
        If sURL = "" Then
            Return False
        End If
        Dim iHTTPStringLeftPosition As Integer = sURL.IndexOf("://")
        sURL = sURL.Trim
        Dim iDomainNameRightPosition As Integer
        Dim iAdjustedLastUseablePosition As Integer = sURL.Length - 1
        If iHTTPStringLeftPosition > 0 Then
            If iHTTPStringLeftPosition + 6 > iAdjustedLastUseablePosition Then
                Return False 'invalid to begin with, too short
            End If
            iDomainNameRightPosition = sURL.IndexOf("/", iHTTPStringLeftPosition + 6)
            If iDomainNameRightPosition > 0 AndAlso iDomainNameRightPosition < iAdjustedLastUseablePosition Then
                Return True
            End If
        Else
            ' Without a scheme the first slash decides: "a.com/x" has it at 5, before the last
            ' index 6, so True; "a.com/" has it at 5, the last index, so False.
            If sURL.IndexOf("/") > 0 AndAlso sURL.IndexOf("/") < iAdjustedLastUseablePosition Then
                Return True
            End If
        End If
        Return False
    End Function

    Public Function s_MSNDomainOutlinkSearch(ByRef sURL As String) As String
        'linkfromdomain:jisc.ac.uk -site:jisc.ac.uk
        Dim sDomain As String = s_DomainNameOfURL(sURL, False, False)
        ' Finds pages linked from the domain while excluding hits from the domain itself.
        Return "linkfromdomain:" & sDomain & " -site:" & sDomain
    End Function

    Public Function s_MSNSiteOutlinkSearch(ByRef sURL As String) As String
        'linkfromdomain:jisc.ac.uk -site:jisc.ac.uk
        Dim sDomain As String = s_DomainNameOfURL(sURL, False, False)
        ' Same as the domain version but excludes the site name derived from the domain rather
        ' than the domain.
        Return "linkfromdomain:" & sDomain & " -site:" & s_GetSiteNameFromDomainName(sDomain, False)
    End Function

    Public Function s_MSNSiteInlinkSearch(ByRef sURL As String, ByVal bUseLinkIfNotDomain As Boolean) As String
        Dim sDomain As String = s_DomainNameOfURL(sURL, False, False)
        ' Same choice between link: and linkdomain: as s_MSNDomainInlinkSearch, but the exclusion
        ' uses the site name derived from the domain.
        If bUseLinkIfNotDomain AndAlso b_URLorDomainContainsPath(sURL) Then
            Dim sURLWithHTTP As String
            If sURL.IndexOf("://") > 0 Then
                sURLWithHTTP = sURL
            Else
                sURLWithHTTP = "http://" & sURL
            End If
            Return "link:" & sURLWithHTTP & " -site:" & s_GetSiteNameFromDomainName(sDomain, False)
        End If
        Return "linkdomain:" & sDomain & " -site:" & s_GetSiteNameFromDomainName(sDomain, False)
    End Function
    Public Function s_MSNSiteCoinlinkSearch(ByRef sDomain1 As String, ByRef sSite1 As String, ByRef sDomain2 As String, ByRef sSite2 As String) As String
        ' Pages linking to both domains, with both sites excluded.
        Return "linkdomain:" & sDomain1 & " linkdomain:" & sDomain2 & " -site:" & sSite1 & " -site:" & sSite2
    End Function
    Public Function s_MSNSiteCoOutlinkSearch(ByRef sDomain1 As String, ByRef sSite1 As String, ByRef sDomain2 As String, ByRef sSite2 As String) As String
        ' Pages linking out to both domains; no exclusion is added.
        Return "linkfromdomain:" & sDomain1 & " linkfromdomain:" & sDomain2
    End Function

    Public Function s_MSNSiteInterlinkingSearch(ByRef sFromDomain As String, ByRef sToDomain As String) As String
        ' Pages on the from-domain that link into the to-domain; site: is positive here, not an
        ' exclusion.
        Return "linkdomain:" & sToDomain & " site:" & sFromDomain
    End Function

    Public Function s_MSNSiteSizeSearch(ByRef sDomain As String) As String
        'site:jisc.ac.uk
        'Deals with a domain only
        Return "site:" & sDomain
    End Function

    Public Function s_GenericLinkSearch(ByVal sFromURLorDomain As String, ByVal sToURLorDomain As String) As String
        'link:http://www.w3schools.com/html/html_entities.asp site:www.bbc.co.uk
        Dim sFromSite As String
        sFromURLorDomain = sFromURLorDomain.TrimEnd("/")
        sToURLorDomain = sToURLorDomain.TrimEnd("/")
        If sToURLorDomain.IndexOf("/") > 0 Then
            sFromSite = s_StripHTTPIfExists(sFromURLorDomain)
            Return "link:http://" & sToURLorDomain & " site:" & sFromSite
        End If
        sFromSite = s_StripHTTPIfExists(sFromURLorDomain)
        Return "linkdomain:" & sToURLorDomain & " site:" & sFromSite
    End Function

    Public Function s_GenericCoInlinkSearch(ByVal sURLorDomain1 As String, ByVal sURLorDomain2 As String) As String
        'link:host.com/subdirectory1 link:host.com/subdirectory2 -site:host.com
        'link:host.com/subdirectory1 linkdomain:host.com/subdirectory2 -site:host.com
        'linkdomain:host.com/subdirectory1 link:host.com/subdirectory2 -site:host.com
        'linkdomain:host.com/subdirectory1 linkdomain:host.com/subdirectory2 -site:host.com
        sURLorDomain1 = sURLorDomain1.TrimEnd("/")
        sURLorDomain2 = sURLorDomain2.TrimEnd("/")
        ' Both inputs are excluded in every one of the four forms chosen below.
        Dim sNegativeSiteSearches As String = " -site:" & s_StripHTTPIfExists(sURLorDomain1) & " -site:" & s_StripHTTPIfExists(sURLorDomain2)

        If sURLorDomain1.IndexOf("/") > 0 Then
            If sURLorDomain2.IndexOf("/") > 0 Then
                Return "link:http://" & sURLorDomain1 & " link:http://" & sURLorDomain2 & sNegativeSiteSearches
            Else
                Return "link:http://" & sURLorDomain1 & " linkdomain:" & sURLorDomain2 & sNegativeSiteSearches
            End If
        Else
            If sURLorDomain2.IndexOf("/") > 0 Then
                Return "linkdomain:" & sURLorDomain1 & " link:http://" & sURLorDomain2 & sNegativeSiteSearches
            Else
                Return "linkdomain:" & sURLorDomain1 & " linkdomain:" & sURLorDomain2 & sNegativeSiteSearches
            End If
        End If
    End Function
    Public Function s_GenericURLCoInlinkSearch(ByVal sURL1 As String, ByVal sURL2 As String, Optional ByVal bExcludeSiteInsteadOfDomain As Boolean = True) As String
        'link:host.com/subdirectory1 link:host.com/subdirectory2 -site:host.com
        sURL1 = sURL1.TrimEnd("/")
        sURL2 = sURL2.TrimEnd("/")
        Dim sNegativeSiteSearches As String
        'The site or domain of each URL is excluded with -site:
        Dim s1Excluded As String
        Dim s2Excluded As String
        ' Exclusions are taken before a scheme is added below; the optional flag chooses
        ' s_SiteofURL, the default, or the domain of each URL.
        If bExcludeSiteInsteadOfDomain Then
            s1Excluded = s_SiteofURL(sURL1)
            s2Excluded = s_SiteofURL(sURL2)
        Else
            s1Excluded = s_DomainNameOfURL(sURL1, False, False)
            s2Excluded = s_DomainNameOfURL(sURL2, False, False)
        End If
        ' The scheme is added only where missing, so link: gets a full URL either way.
        If sURL1.IndexOf("://") < 0 Then sURL1 = "http://" & sURL1
        If sURL2.IndexOf("://") < 0 Then sURL2 = "http://" & sURL2
        sNegativeSiteSearches = " -site:" & s1Excluded & " -site:" & s2Excluded

        Return "link:" & sURL1 & " link:" & sURL2 & sNegativeSiteSearches
    End Function

    ''' <summary>
    ''' Each input is reduced to its domain first, so full URLs and bare domains give the same
    ''' query.
    ''' </summary>
    Public Function s_GenericCoOutlinkSearch(ByRef sURLorDomain1 As String, ByRef sURLorDomain2 As String) As String
        'Worded like the s_MSNSiteCoinlinkSearch
        Return "linkfromdomain:" & s_DomainNameOfURL(sURLorDomain1, False, False) & " linkfromdomain:" & s_DomainNameOfURL(sURLorDomain2, False, False)
    End Function

End Module
