''' <summary>
''' Web searches through the Google Custom Search JSON API: the key that the wizard registers, and
''' one query's results, paged ten at a time, put into the same arrays as the Bing and Gigablast
''' searches fill (results numbered from 1, each URL once).
''' </summary>
Module GoogleCustomSearch
    ''' <summary>
    ''' Empty until a key is registered; the wizard and BingOptions test its length.
    ''' </summary>
    Public sgGoogleCustomSearchAPIKey As String = ""
    ''' <summary>
    ''' The search engine ID (cx) that the key searches with. Given after the key, or asked for
    ''' before the first query.
    ''' </summary>
    Public sgGoogleCustomSearchEngineID As String = ""
    Public sgGoogleCustomSearchRootWeb As String = "https://www.googleapis.com/customsearch/v1?key="
    ''' <summary>
    ''' The API gives at most 10 results a page and 100 a query: start runs 1, 11, ... 91.
    ''' </summary>
    Private Const igGoogleResultsPerPage As Integer = 10
    Private Const igGoogleMaxStart As Integer = 91

    ''' <summary>
    ''' Takes the key, optionally followed by a space and the search engine ID. Empty text or a key
    ''' with no letters or digits fails.
    ''' </summary>
    Function b_RegisterGoogleCustomSearchAPIKey(ByVal sKeyOrCode As String) As Boolean
        If sKeyOrCode Is Nothing Then Return False
        Dim sParts() As String = sKeyOrCode.Trim.Split(New Char() {" "c, vbTab}, StringSplitOptions.RemoveEmptyEntries)
        If sParts.Length = 0 OrElse sKeyOrCode.IndexOf("[") >= 0 Then Return False
        sgGoogleCustomSearchAPIKey = sParts(0)
        If sParts.Length > 1 Then sgGoogleCustomSearchEngineID = sParts(1)
        Return True
    End Function

    ''' <summary>
    ''' Fills the lists from index 1 and iWebResultsPagesHitCounts(n) with the total reported on
    ''' page n. Pages are fetched while all matches are wanted, the last page was full, the search
    ''' budget lasts and the API still serves them.
    ''' </summary>
    Public Sub GetMatchesForGoogleCustomSearchWebQuery(ByVal sQuery As String, ByVal iMaxWebSearchesForPelneRel As Integer, ByRef iWebResultsPagesHitCounts() As Integer,
                                            ByRef iWebResultsPagesCount As Integer, ByRef sResultsURLList() As String, ByRef iResultsURLListLeftPtr() As Integer,
                                            ByRef iResultsURLListRightPtr() As Integer, ByRef iResultURLsTotal As Integer, ByRef sResultsTitleList() As String,
                                            ByRef sResultsDescriptionList() As String, ByRef iTotalSearchesMadeByPelneRel As Integer, ByRef frmSearch As Search)
        Dim iStart As Integer = 1
        Dim iItemsThisPage As Integer
        Dim sJson As String
        Dim hsURLs As New HashSet(Of String)
        Dim serJson As New System.Web.Script.Serialization.JavaScriptSerializer()

        iResultURLsTotal = 0
        iWebResultsPagesCount = 0
        If sgGoogleCustomSearchEngineID = "" Then
            sgGoogleCustomSearchEngineID = InputBox("Enter the ID (cx) of your Google custom search engine", "Google Custom Search").Trim
        End If
        Do
            iItemsThisPage = 0
            iTotalSearchesMadeByPelneRel += 1
            Try
                Using Client As New System.Net.WebClient()
                    Client.Encoding = System.Text.Encoding.UTF8
                    sJson = Client.DownloadString(sgGoogleCustomSearchRootWeb & Uri.EscapeDataString(sgGoogleCustomSearchAPIKey) &
                                                  "&cx=" & Uri.EscapeDataString(sgGoogleCustomSearchEngineID) &
                                                  "&q=" & Uri.EscapeDataString(sQuery.Trim) & "&num=" & igGoogleResultsPerPage & "&start=" & iStart)
                End Using
            Catch ex As Exception
                If frmSearch IsNot Nothing Then frmSearch.sbrStatusBar.Text = "Google Custom Search error: " & ex.Message
                If ex.Message.IndexOf("429") >= 0 OrElse ex.Message.IndexOf("403") >= 0 Then
                    If MsgBox(ex.Message & vbNewLine & "Query: " & sQuery & vbNewLine & vbNewLine & "Your daily query quota seems to be used up. Quit?", MsgBoxStyle.YesNo, "GetMatchesForGoogleCustomSearchWebQuery") = MsgBoxResult.Yes Then End
                End If
                Exit Do
            End Try
            iWebResultsPagesCount += 1
            Dim dReply As Dictionary(Of String, Object) = serJson.DeserializeObject(sJson)
            If dReply.ContainsKey("searchInformation") Then
                ' The total comes as a string, e.g. "totalResults": "12300".
                iWebResultsPagesHitCounts(iWebResultsPagesCount) = CInt(Math.Min(Val(dReply("searchInformation")("totalResults")), Integer.MaxValue))
            End If
            If dReply.ContainsKey("items") Then
                For Each dItem As Dictionary(Of String, Object) In dReply("items")
                    iItemsThisPage += 1
                    If hsURLs.Add(CStr(dItem("link"))) Then
                        iResultURLsTotal += 1
                        sResultsURLList(iResultURLsTotal) = CStr(dItem("link"))
                        sResultsTitleList(iResultURLsTotal) = If(dItem.ContainsKey("title"), CStr(dItem("title")), "")
                        sResultsDescriptionList(iResultURLsTotal) = If(dItem.ContainsKey("snippet"), CStr(dItem("snippet")).Replace(vbLf, " "), "")
                    End If
                Next
            End If
            iStart += igGoogleResultsPerPage
        Loop While bgGetAllSearchEngineMatches AndAlso iItemsThisPage = igGoogleResultsPerPage AndAlso iStart <= igGoogleMaxStart _
            AndAlso iTotalSearchesMadeByPelneRel < iMaxWebSearchesForPelneRel AndAlso iWebResultsPagesCount < UBound(iWebResultsPagesHitCounts)
    End Sub

End Module
