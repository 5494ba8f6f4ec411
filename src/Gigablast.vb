''' <summary>
''' Fetches Gigablast's JSON search results one page at a time through a visible browser window,
''' parses each page by plain text scanning, and merges only new URLs into arrays owned by the
''' caller. GetMatchesForGigablastWebQuery drives the paging loop. For each page it calls
''' GetOnePageOfResultsOrPauseIfRateLimitHit, then SaveJson, then ParseGigablastJson. The
''' module-level dates and counter carry the pacing state between calls: queries are kept at least
''' 2001 ms apart, and once 1024 have been counted since the window began, the next query waits
''' until that 24-hour window ends. The first fetch creates the browser window and starts the
''' 24-hour window.
''' </summary>
Module Gigablast
  Private dgGigablastLastQuerySubmitted As Date
  Private igGigablastQueriesSubmittedThis24Hours As Integer
  Private dgGigablastStartOf24Hours As Date

  ''' <summary>
  ''' Matches n=20 in the root URL, and also sizes the per-page buffers and the parser's cap.
  ''' </summary>
  Private igGigablastMaxURLsPerPage As Integer = 20

  Private igGigablastMaxPages As Integer = 11
  ''' <summary>
  ''' A page that adds fewer than this many new URLs stops the paging.
  ''' </summary>
  Private MIN_Gigablast_RESULTS_TO_SEARCH_AGAIN As Integer = 19
  Private sgGigablastRootURL As String = "https://www.gigablast.com/search?n=20&format=json&qe=0&autospell=0&q="

  Private bgGigablastQueriesStarted As Boolean = False
  Public frmgWebBrowser As WebBrowser
  Public sgGigablastJsonFolder As String
 
  Public Sub GetMatchesForGigablastWebQuery(ByVal sQuery As String, ByVal iMaxWebSearchesForPelneRel As Integer, ByRef iWebResultsPagesHitCounts() As Integer,
                                            ByRef iWebResultsPagesCount As Integer, ByRef sResultsURLList() As String, ByRef iResultsURLListLeftPtr() As Integer,
                                            ByRef iResultsURLListRightPtr() As Integer, ByRef iResultURLsTotal As Integer, ByRef sResultsTitleList() As String,
                                            ByRef sResultsDescriptionList() As String, ByRef iTotalSearchesMadeByPelneRel As Integer, ByRef frmSearch As Search)
    Dim i, j As Integer
    Dim iResultsFetchedThisPage As Integer
    Dim iCurResult As Integer
    Dim iMaxResults As Integer = igGigablastMaxPages * igGigablastMaxURLsPerPage
    ' The buffers are filled from index 1, so an upper bound of 20 holds results 1 to 20 and
    ' leaves index 0 unused.
    Dim sURLs(igGigablastMaxURLsPerPage) As String
    Dim sTitles(igGigablastMaxURLsPerPage) As String
    Dim sDescriptions(igGigablastMaxURLsPerPage) As String

    Dim iURLsThisPage, iResultsTotal As Integer
    Dim sJson As String = Nothing
    Dim bMoreResultsFollow As Boolean = False


    iResultURLsTotal = 0
    iWebResultsPagesCount = 1
    iCurResult = 1
    ' Starting at 0 gives a first offset of 0 * 20 = 0; the third fetch asks from offset 2 * 20 =
    ' 40.
    iWebResultsPagesCount = 0
    ' Paging continues only while all of these hold: the global flag asks for all matches, the
    ' page added at least 19 new URLs, the engine reported more results, fewer than 11 pages have
    ' been fetched, and the caller's search budget is not used up. For example, a 20-result page
    ' with 2 repeats adds 18 and ends the loop.
    Do
      GetOnePageOfResultsOrPauseIfRateLimitHit(sQuery, iWebResultsPagesCount * igGigablastMaxURLsPerPage, True, sJson, frmSearch)
      SaveJson(sJson)

      iResultsFetchedThisPage = 0
      iTotalSearchesMadeByPelneRel += 1
      iWebResultsPagesCount += 1
      ' Caps the page number used as the index into the hit-count array.
      If iWebResultsPagesCount > 100 Then iWebResultsPagesCount = 100
      ParseGigablastJson(sJson, sURLs, sTitles, sDescriptions, iURLsThisPage, iResultsTotal, bMoreResultsFollow)
      If iURLsThisPage > 0 Then
        ' Stores the engine's reported total hit count under the 1-based page number.
        iWebResultsPagesHitCounts(iWebResultsPagesCount) = iResultsTotal
        For i = 1 To iURLsThisPage
          j = iResultURLsTotal
          ' The trie call raises iResultURLsTotal only for a URL it has not seen before, so
          ' comparing against j decides whether the title and description go into the new slot.
          Trie.i_GetTriePositionForString(sURLs(i), sResultsURLList, iResultsURLListLeftPtr, iResultsURLListRightPtr,
                                                iResultURLsTotal, False)
          If iResultURLsTotal <> j Then
            sResultsTitleList(iResultURLsTotal) = sTitles(i)
            sResultsDescriptionList(iResultURLsTotal) = sDescriptions(i)
            iResultsFetchedThisPage += 1
          Else
            'duplicate result with different URL format? Or - usually a YT search - Channel A uploaded X vids
          End If
        Next i
      End If
    Loop While (bgGetAllSearchEngineMatches AndAlso iResultsFetchedThisPage >= MIN_Gigablast_RESULTS_TO_SEARCH_AGAIN AndAlso bMoreResultsFollow=True _
                AndAlso iWebResultsPagesCount < igGigablastMaxPages AndAlso iTotalSearchesMadeByPelneRel < iMaxWebSearchesForPelneRel)
  End Sub


  Private Sub SaveJson(ByRef sJson As String)
    ' A folder that is Nothing or shorter than 3 characters turns archiving off.
    If sgGigablastJsonFolder Is Nothing OrElse sgGigablastJsonFolder.Length < 3 Then Exit Sub
    If System.IO.Directory.Exists(sgGigablastJsonFolder) = False Then System.IO.Directory.CreateDirectory(sgGigablastJsonFolder)
    SaveTextToNextFreeNumberedFilename(sJson, sgGigablastJsonFolder & "\Gigablast.json.txt")
  End Sub

  Private Sub GetOnePageOfResultsOrPauseIfRateLimitHit(ByVal sQuery As String, ByRef iStart As Integer, ByVal bPause24HoursOnRateLimitError As Boolean,
                                         ByRef sJson As String, ByRef frmSearch As Search)

    ' Static, so a "No" answer to the 412 warning silences it for the rest of the run.
    Static bReportPreconditionFailedError As Boolean = True
    Static bGiveUpProgram As Boolean = False

    Dim x As MsgBoxResult
    Dim bSuccess As Boolean

    bSuccess = False
    ' The first call creates the window and starts the 24-hour window without waiting; later calls
    ' apply the pacing below.
    If bgGigablastQueriesStarted Then
      If frmgWebBrowser Is Nothing Then
        frmgWebBrowser = New WebBrowser
        frmgWebBrowser.Show()
      End If
      frmgWebBrowser.Show()
      If igGigablastQueriesSubmittedThis24Hours = 1024 Then
        Dim iWait As Integer
        ' Waits out the rest of the day plus one second. For example, 20 hours after the window
        ' began, it waits about 4 hours and 1 second, then starts a new window.
        iWait = CInt(Math.Max(0, 24 * 60 * 60 * 1000 - Now().Subtract(dgGigablastStartOf24Hours).TotalMilliseconds + 1000))
        If iWait > 0 Then ResponsiveSleep(iWait)
        igGigablastQueriesSubmittedThis24Hours = 0
        dgGigablastStartOf24Hours = Now()
      Else
        Dim iWait As Integer
        ' If 500 ms have passed since the last submission, this sleeps 1501 ms.
        iWait = CInt(Math.Max(0, 2001 - Now().Subtract(dgGigablastLastQuerySubmitted).TotalMilliseconds))
        If iWait > 0 Then Threading.Thread.Sleep(iWait)
      End If
    Else
      bgGigablastQueriesStarted = True
      dgGigablastStartOf24Hours = Now
      frmgWebBrowser = New WebBrowser
      frmgWebBrowser.Show()
      frmgWebBrowser.Text = "Leave this window open"
      Application.DoEvents()
    End If
    ' Time and count are recorded once per call, so a retry after a 403 or 429 pause is not
    ' counted again.
    dgGigablastLastQuerySubmitted = Now()
    igGigablastQueriesSubmittedThis24Hours += 1

    Do
      frmgWebBrowser.Text = "Leave this window open " & sQuery
      Dim sURL As String = sgGigablastRootURL & Uri.EscapeDataString(sQuery.Trim)
      ' The offset is sent only after the first page, for example "&s=40".
      If iStart > 0 Then sURL &= "&s=" & Format(iStart, "")

      Try
        sJson = ""
        ' The extra argument is randomised between 7500 and 8500.
        sJson = frmgWebBrowser.s_GetPage(sURL, CInt(7500 + Math.Round(Rnd() * 1000)))
        ' A page containing the robot-check text only prompts the user; it is still treated as a
        ' success.
        If sJson.IndexOf("not a robot") > 0 Then
          MsgBox("Please complete the Gigablast human test to continue")
        End If
        bSuccess = True
      Catch ex As Exception
        ' Marked as a success so that a 412 ends the loop after its warning. Cancel on that
        ' warning ends the program.
        bSuccess = True

        If ex.Message.IndexOf("412") >= 0 AndAlso bReportPreconditionFailedError = True Then
          x = MsgBox("Warning! This search was not authorised (precondition failed) - perhaps the query is not properly URL-encoded" & vbCrLf & vbCrLf &
                              "Report this warning again next time it happens? [click cancel to give up searching and quit]", MsgBoxStyle.YesNoCancel)
          If x = MsgBoxResult.No Then
            bReportPreconditionFailedError = False
          ElseIf x = MsgBoxResult.Cancel Then
            End
          End If
        ElseIf ex.Message.IndexOf("403") >= 0 OrElse ex.Message.IndexOf("429") >= 0 Then
          ' A 403 or 429 reply pauses for one minute before the retry. Other errors give up this
          ' page, leaving sJson empty.
          frmSearch.Text = "Pausing 1 min from " & Format(Now, "General date") & "..."
          ResponsiveSleep(60000)
          ' Loops back to request the same URL after the pause.
          bSuccess = False
        End If
      End Try
    Loop Until bSuccess = True

  End Sub


  ''' <summary>
  ''' Scans the text with IndexOf rather than a JSON parser, filling the arrays from index 1. Fields
  ''' are taken in the order title, sum, url within each result, and each search starts where the
  ''' previous one ended.
  ''' </summary>
  Public Sub ParseGigablastJson(ByRef sJson As String, ByRef sURL() As String, ByRef sTitle() As String, ByRef sSnippet() As String,
                            ByRef iURLsCount As Integer, ByRef iTotalResults As Integer, ByRef bMoreResultsFollow As Boolean)
    Static bReportedOneParsingError As Boolean = False

    Dim i, iRight As Integer

    iTotalResults = 0
    bMoreResultsFollow = False
    iURLsCount = 0
    i = sJson.IndexOf("""hits"":")
    If i < 0 Then Exit Sub
    i += 7
    iRight = sJson.IndexOf(",", i)
    If iRight < 0 Then Exit Sub
    ' For example, "hits":345, gives 345, read up to the next comma.
    iTotalResults = CInt(Val(sJson.Substring(i, iRight - i)))
    ' This flag is matched anywhere after the hits value.
    If sJson.IndexOf("""moreResultsFollow"":1", i) > 0 Then bMoreResultsFollow = True

    i = sJson.IndexOf("""results""", i)
    If i < 0 Then Exit Sub
    i += 7
    ' Each pass claims the next slot first. A missing piece undoes the claim, so iURLsCount counts
    ' only complete results, though the undone slot may already hold a title or snippet.
    Do
      iURLsCount += 1
      i = sJson.IndexOf("""title"":", i)
      If i < 0 Then
        iURLsCount -= 1
        Exit Do
      End If
      i += 8
      ' The value is the text between the next two quote marks after the key.
      i = sJson.IndexOf("""", i)
      If i < 0 Then
        iURLsCount -= 1
        Exit Do
      End If
      i += 1
      iRight = sJson.IndexOf("""", i)
      If iRight < 0 Then
        iURLsCount -= 1
        Exit Do
      End If
      sTitle(iURLsCount) = sJson.Substring(i, iRight - i)


      i = sJson.IndexOf("""sum"":", i)
      If i < 0 Then
        iURLsCount -= 1
        Exit Do
      End If
      i += 6
      i = sJson.IndexOf("""", i)
      If i < 0 Then
        iURLsCount -= 1
        Exit Do
      End If
      i += 1
      iRight = sJson.IndexOf("""", i)
      If iRight < 0 Then
        iURLsCount -= 1
        Exit Do
      End If
      sSnippet(iURLsCount) = sJson.Substring(i, iRight - i)

      i = sJson.IndexOf("""url"":", i)
      If i < 0 Then
        iURLsCount -= 1
        Exit Do
      End If
      i += 6
      i = sJson.IndexOf("""", i)
      If i < 0 Then
        iURLsCount -= 1
        Exit Do
      End If
      i += 1
      iRight = sJson.IndexOf("""", i)
      If iRight < 0 Then
        iURLsCount -= 1
        Exit Do
      End If
      sURL(iURLsCount) = sJson.Substring(i, iRight - i)

      ' Stops at 20 so writes stay inside arrays sized by the page size.
      If iURLsCount = igGigablastMaxURLsPerPage Then Exit Do
    Loop
  End Sub

End Module
