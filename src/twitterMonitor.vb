Module twitterMonitor
    'MONITORING
    '-----------
    Public igTwitterMinMonitoringSecs As Integer = 5
    ''' <summary>
    ''' Starting wait, in seconds, for every entry that is not read from a saved row carrying its
    ''' own wait.
    ''' </summary>
    Public igTwitterDefaultMonitoringSecs As Integer = 30
    ''' <summary>
    ''' Upper and lower clamps for the doubling and halving of each entry's wait in
    ''' b_SelectNextTwitterUrlAndMonitorIt.
    ''' </summary>
    Public igTwitterMaxMonitoringSecs As Integer = 3600
    ''' <summary>
    ''' Remembered by LoadURLsToMonitor so that SaveMonitoringURLs can build its default output name
    ''' from the list file.
    ''' </summary>
    Private sgTwitterURLListFile As String
    ''' <summary>
    ''' Number of loaded entries. The arrays below are used from index 1 to this count, and index 0
    ''' is never filled. LoadURLsToMonitor adds to this count and never resets it, so a second load
    ''' appends to the first.
    ''' </summary>
    Private igTwitterURLCount As Integer
    ''' <summary>
    ''' The next five arrays are parallel: position i in each one describes the same monitored
    ''' query, so every resize must be applied to all five together.
    ''' </summary>
    Private sgTwitterURL() As String
    Private sgTwitterURLLabel() As String
    ''' <summary>
    ''' Highest tweet ID seen so far for each entry. It only ever increases, and it is passed to the
    ''' search fetch on the next poll.
    ''' </summary>
    Private iugTwitterURLLastID() As ULong
    Private dgTwitterURLLastFetch() As Date
    ''' <summary>
    ''' Adaptive poll interval in seconds, doubled after a thin result and halved after a rich one.
    ''' </summary>
    Private igTwitterURLLastWaitTimeSecs() As Integer
    ''' <summary>
    ''' Loop flag for the monitoring loops. It is set just before they start and checked between
    ''' one-second sleeps, so clearing it elsewhere stops monitoring promptly.
    ''' </summary>
    Public bgTwitterKeepMonitoring As Boolean

    ''' <summary>
    ''' Reads a query list file and appends one entry per query, choosing the row type by its tabs
    ''' and prefix: saved five-column rows, bare terms, URL-plus-label rows, and
    ''' label-followed-by-terms rows. With bUserNameSearchesOnly each term is a username and becomes
    ''' a timeline URL.
    ''' </summary>
    Private Sub LoadURLsToMonitor(ByRef sFilename As String, Optional ByVal bUserNameSearchesOnly As Boolean = False)
        Dim iCount As Integer
        Dim sLine As String
        Dim sData() As String
        Dim iCounter As Integer
        Dim bTimelineSearchesOnly As Boolean = False
        Dim srFileToRead As System.IO.StreamReader
        ' On a first load the arrays get an upper bound equal to the file's line count. Since
        ' entries start at index 1, that is one slot per line, and the doubling below covers rows
        ' that expand into several terms.
        If igTwitterURLCount = 0 Then
            iCount = i_CountLinesInFile(sFilename, False)
            ReDim sgTwitterURL(iCount)
            ReDim iugTwitterURLLastID(iCount)
            ReDim sgTwitterURLLabel(iCount)
            ReDim dgTwitterURLLastFetch(iCount)
            ReDim igTwitterURLLastWaitTimeSecs(iCount)
        Else
            ' When appending to entries already loaded, room is made for the existing count plus
            ' every new line plus one spare slot, while Preserve keeps the earlier entries.
            iCount = igTwitterURLCount + i_CountLinesInFile(sFilename, False) + 1
            ReDim Preserve sgTwitterURL(iCount)
            ReDim Preserve iugTwitterURLLastID(iCount)
            ReDim Preserve sgTwitterURLLabel(iCount)
            ReDim Preserve dgTwitterURLLastFetch(iCount)
            ReDim Preserve igTwitterURLLastWaitTimeSecs(iCount)
        End If
        srFileToRead = New System.IO.StreamReader(sFilename)
        sLine = srFileToRead.ReadLine()
        If bUserNameSearchesOnly Then
            ' In username mode, a first line containing a tab-delimited "Published" field is taken
            ' as the header of a saved tweet results file. It is skipped, and the flag routes
            ' every later row to the term branch, where the username is taken from the ninth
            ' column.
            If sLine.IndexOf(vbTab) > 0 AndAlso sLine.IndexOf(vbTab & "Published" & vbTab) >= 0 Then
                bTimelineSearchesOnly = True
                sLine = srFileToRead.ReadLine()
            End If
        End If
        Do While sLine IsNot Nothing
            If sLine <> "" Then
                ' sData is refreshed only for lines that contain a tab. Every branch that reads
                ' sData first checks for a tab, so a stale split from an earlier line is never
                ' used.
                If sLine.IndexOf(vbTab) >= 0 Then
                    sData = sLine.Split(vbTab)
                End If
                ' Saved state row as written by SaveMonitoringURLs: search URL, label, last ID,
                ' last fetch date and wait. It needs at least five fields and must begin with the
                ' search root URL.
                If sLine.IndexOf(vbTab) > 0 AndAlso sLine.IndexOf(sgTwitterSearchRootURL) = 0 AndAlso UBound(sData) >= 4 AndAlso bTimelineSearchesOnly = False Then
                    'This is a row with a complete URL, label, ID last received and date last received
                    igTwitterURLCount += 1
                    ' When a row expands past the current capacity, the capacity doubles and all
                    ' five arrays grow together. For example, 10 slots become 20 when an eleventh
                    ' entry arrives.
                    If igTwitterURLCount > iCount Then
                        iCount *= 2
                        ReDim Preserve sgTwitterURL(iCount)
                        ReDim Preserve iugTwitterURLLastID(iCount)
                        ReDim Preserve sgTwitterURLLabel(iCount)
                        ReDim Preserve dgTwitterURLLastFetch(iCount)
                        ReDim Preserve igTwitterURLLastWaitTimeSecs(iCount)
                    End If
                    sgTwitterURL(igTwitterURLCount) = sData(0)
                    sgTwitterURLLabel(igTwitterURLCount) = sData(1)
                    ' A non-numeric ID raises an exception here, and the date text is parsed with
                    ' the current culture's rules.
                    iugTwitterURLLastID(igTwitterURLCount) = Convert.ToUInt64(sData(2))
                    dgTwitterURLLastFetch(igTwitterURLCount) = Date.Parse(sData(3))
                    ' Val reads the leading number and gives 0 for text with none, so a damaged
                    ' wait column loads as a zero-second wait.
                    igTwitterURLLastWaitTimeSecs(igTwitterURLCount) = Val(sData(4))
                ElseIf sLine.IndexOf(vbTab) < 0 OrElse bTimelineSearchesOnly Then
                    'for each row that does not contain a tab - i.e. basic list of search terms
                    igTwitterURLCount += 1
                    If igTwitterURLCount > iCount Then
                        iCount *= 2
                        ReDim Preserve sgTwitterURL(iCount)
                        ReDim Preserve iugTwitterURLLastID(iCount)
                        ReDim Preserve sgTwitterURLLabel(iCount)
                        ReDim Preserve dgTwitterURLLastFetch(iCount)
                        ReDim Preserve igTwitterURLLastWaitTimeSecs(iCount)
                    End If
                    ' The term is turned into a search or timeline URL. An empty result means the
                    ' row should not count, which is handled just below.
                    sgTwitterURL(igTwitterURLCount) = s_MakeTwitterQueryURL(sLine, bUserNameSearchesOnly)
                    If bUserNameSearchesOnly Then
                        ' For a timeline URL the label is whatever follows the first "=" with the
                        ' fixed suffix removed. For example, a URL ending
                        ' "=someuser&include_rts=1&count=200" gets the label "someuser".
                        sgTwitterURLLabel(igTwitterURLCount) = sgTwitterURL(igTwitterURLCount).Substring(sgTwitterURL(igTwitterURLCount).IndexOf("=") + 1).Replace("&include_rts=1&count=200", "")
                    Else
                        ' For a search URL the label is the text after "?q=" with "&count=100"
                        ' removed, which leaves the escaped query together with any language
                        ' suffix that s_MakeTwitterQueryURL appended.
                        sgTwitterURLLabel(igTwitterURLCount) = sgTwitterURL(igTwitterURLCount).Substring(sgTwitterURL(igTwitterURLCount).IndexOf("?q=") + 3).Replace("&count=100", "")
                    End If
                    igTwitterURLLastWaitTimeSecs(igTwitterURLCount) = igTwitterDefaultMonitoringSecs
                    ' An empty URL comes from a blank term, a header row or a username already
                    ' loaded. Undoing the increment lets the next entry overwrite this slot.
                    If sgTwitterURL(igTwitterURLCount) = "" Then
                        igTwitterURLCount -= 1
                    End If
                ElseIf sLine.IndexOf(vbTab) > 0 AndAlso sData(0).IndexOf(sgTwitterSearchRootURL) = 0 Then
                    'this row contains a complete search URL and label but no last ID or fetch date
                    igTwitterURLCount += 1
                    If igTwitterURLCount > iCount Then
                        iCount *= 2
                        ReDim Preserve sgTwitterURL(iCount)
                        ReDim Preserve iugTwitterURLLastID(iCount)
                        ReDim Preserve sgTwitterURLLabel(iCount)
                        ReDim Preserve dgTwitterURLLastFetch(iCount)
                        ReDim Preserve igTwitterURLLastWaitTimeSecs(iCount)
                    End If
                    sgTwitterURL(igTwitterURLCount) = sData(0)
                    sgTwitterURLLabel(igTwitterURLCount) = sData(1)
                    igTwitterURLLastWaitTimeSecs(igTwitterURLCount) = igTwitterDefaultMonitoringSecs
                Else
                    'This row contains a label followed by a list of terms
                    For iCounter = 1 To UBound(sData)
                        igTwitterURLCount += 1
                        If igTwitterURLCount > iCount Then
                            iCount *= 2
                            ReDim Preserve sgTwitterURL(iCount)
                            ReDim Preserve iugTwitterURLLastID(iCount)
                            ReDim Preserve sgTwitterURLLabel(iCount)
                            ReDim Preserve dgTwitterURLLastFetch(iCount)
                            ReDim Preserve igTwitterURLLastWaitTimeSecs(iCount)
                        End If
                        sgTwitterURL(igTwitterURLCount) = s_MakeTwitterQueryURL(sData(iCounter), bUserNameSearchesOnly)
                        sgTwitterURLLabel(igTwitterURLCount) = sData(0)
                        igTwitterURLLastWaitTimeSecs(igTwitterURLCount) = igTwitterDefaultMonitoringSecs
                        If sgTwitterURL(igTwitterURLCount) = "" Then
                            igTwitterURLCount -= 1
                        End If
                    Next iCounter
                End If
            End If
            sLine = srFileToRead.ReadLine()
        Loop
        srFileToRead.Close()
        ' The name is stored only after the whole file has been read, so a load that throws
        ' partway does not change the default save target.
        sgTwitterURLListFile = sFilename
    End Sub

    ''' <summary>
    ''' Builds a query URL from one line or field. Empty text and text that already starts with the
    ''' search root URL are returned unchanged. The Static variables keep their values for the whole
    ''' program run, so the language is asked for at most once and duplicate usernames are rejected
    ''' across every call.
    ''' </summary>
    Private Function s_MakeTwitterQueryURL(ByRef sQueryOrURL As String, ByVal bUserNameSearchesOnly As Boolean) As String
        Static igTriePosition() As Integer
        Static iaTrieEnd() As Integer
        Static igTwitterNamesFromUserFileCount As Integer
        Static igTwitterNamesFromUserFileCountMax As Integer
        Static igTwitterNewName As Integer
        Static sgTwitterNameFromUserFile() As String
        Dim sTwitterQueryURL As String
        ' Returning empty or complete URLs untouched lets already-built URLs pass through the same
        ' call as bare terms.
        If sQueryOrURL = "" OrElse sQueryOrURL.IndexOf(sgTwitterSearchRootURL) = 0 Then
            s_MakeTwitterQueryURL = sQueryOrURL
            Exit Function
        End If
        ' Static initialisers run only on the first call, so after the question has been answered
        ' the chosen language suffix is reused by every later search term.
        Static bTimelineLanguageQuestionSettled As Boolean = False
        Static sTimelineLanguageEnd As String = sgTwitterURLStandardEnglishEnd
        ' The question is asked only for search terms, never in username mode. Answering "fr"
        ' swaps "=en" for "=fr" in the standard suffix, and a blank answer removes "&lang=en" so
        ' that results are not limited by language.
        If bTimelineLanguageQuestionSettled = False And bUserNameSearchesOnly = False Then
            sTimelineLanguageEnd = InputBox("At least one line doesn't start with the basic root search URL (" & sgTwitterSearchRootURL & "). Which language shall I search in (e.g., en for English, zh for Chinese, fr for French, es for Spanish, de for German, blank for all languages", , "en")
            If sTimelineLanguageEnd = "" Then
                sTimelineLanguageEnd = sgTwitterURLStandardEnglishEnd.Replace("&lang=en", "")
            Else
                sTimelineLanguageEnd = sgTwitterURLStandardEnglishEnd.Replace("=en", "=" & sTimelineLanguageEnd)
            End If
            bTimelineLanguageQuestionSettled = True
        End If

        If bUserNameSearchesOnly Then
            ' A tab in username mode means the line is a row of a saved results file rather than a
            ' bare username.
            If sQueryOrURL.IndexOf(vbTab) >= 0 Then
                Dim sData() As String = sQueryOrURL.Split(vbTab)
                If UBound(sData) >= 8 Then
                    ' A ninth column reading "authorurl" in any case marks a header row, and the
                    ' empty result tells the caller to drop it.
                    If sData(8).ToLower = "authorurl" Then
                        s_MakeTwitterQueryURL = ""
                        Exit Function
                    End If
                    ' The username trie arrays are allocated on first use with room for 100000
                    ' names and doubled whenever full. They are Static, so they outlive this call.
                    If igTwitterNamesFromUserFileCountMax = 0 Then
                        igTwitterNamesFromUserFileCountMax = 100000
                        ReDim igTriePosition(igTwitterNamesFromUserFileCountMax)
                        ReDim iaTrieEnd(igTwitterNamesFromUserFileCountMax)
                        ReDim sgTwitterNameFromUserFile(igTwitterNamesFromUserFileCountMax)
                    End If
                    If igTwitterNamesFromUserFileCount = igTwitterNamesFromUserFileCountMax Then
                        igTwitterNamesFromUserFileCountMax *= 2
                        ReDim Preserve igTriePosition(igTwitterNamesFromUserFileCountMax)
                        ReDim Preserve iaTrieEnd(igTwitterNamesFromUserFileCountMax)
                        ReDim Preserve sgTwitterNameFromUserFile(igTwitterNamesFromUserFileCountMax)
                    End If
                    ' The name count is saved before the trie call. If the count has not grown
                    ' afterwards, the code treats the name as already present and returns an empty
                    ' string so that the caller discards the row.
                    igTwitterNewName = igTwitterNamesFromUserFileCount
                    i_GetTriePositionForString(sData(8), sgTwitterNameFromUserFile, igTriePosition, iaTrieEnd, igTwitterNamesFromUserFileCount, False)
                    If igTwitterNewName = igTwitterNamesFromUserFileCount Then
                        'this username is already in the list
                        Return ""
                    End If
                    ' The username is escaped with Uri.EscapeDataString so that characters
                    ' reserved in URLs cannot break the query string.
                    sTwitterQueryURL = sgTwitterTimelineRootURL & Uri.EscapeDataString(sData(8)) & "&include_rts=1&count=200"
                Else
                    ' Fewer than nine columns stops the whole application via End after the
                    ' message, not just this load.
                    MsgBox("Fatal Error in file at line:" & vbCrLf & sQueryOrURL & "Usernames must be in the 9th column for a timeline search")
                    End
                End If
            Else
                ' A bare username line has every "@" removed and is trimmed. For example, "
                ' @someone " becomes "someone" before escaping.
                sTwitterQueryURL = sgTwitterTimelineRootURL & Uri.EscapeDataString(sQueryOrURL.Replace("@", "").Trim) & "&include_rts=1&count=200"
            End If
        Else
            ' "@@" is expanded to the "from:" search operator before escaping. For example, "@@abc
            ' news" becomes "from:abc news", is escaped as "from%3Aabc%20news", and is then
            ' followed by the language suffix.
            sTwitterQueryURL = sgTwitterSearchRootURL & Uri.EscapeDataString(sQueryOrURL.Replace("@@", "from:")) & sTimelineLanguageEnd
        End If
        Return sTwitterQueryURL
    End Function

    ''' <summary>
    ''' Writes every entry as URL, label, last ID, last fetch date and wait, separated by tabs,
    ''' which is the exact row shape that LoadURLsToMonitor's first branch reads back. Without a
    ''' file name, the output name is the list file name with "_MonitoredURLs.txt" appended, for
    ''' example "terms.txt_MonitoredURLs.txt".
    ''' </summary>
    Private Sub SaveMonitoringURLs(Optional ByVal sFilename As String = "")
        Dim i As Integer
        Dim srOutputWriter As System.IO.StreamWriter
        If sFilename = "" Then
            sFilename = sgTwitterURLListFile & "_MonitoredURLs.txt"
        End If
        ' Any earlier copy is deleted and the writer also opens with append set to False, so the
        ' file holds only the current entries.
        If System.IO.File.Exists(sFilename) Then
            System.IO.File.Delete(sFilename)
        End If
        srOutputWriter = New System.IO.StreamWriter(sFilename, False, System.Text.Encoding.UTF8)
        For i = 1 To igTwitterURLCount
            ' The date is converted to text with the current culture's default format, which the
            ' loader later reads back with Date.Parse under the same rules.
            srOutputWriter.WriteLine(sgTwitterURL(i) & vbTab & sgTwitterURLLabel(i) & vbTab & iugTwitterURLLastID(i).ToString & vbTab & dgTwitterURLLastFetch(i) & vbTab & igTwitterURLLastWaitTimeSecs(i))
        Next i
        srOutputWriter.Close()
    End Sub

    ''' <summary>
    ''' Runs continuous monitoring in this order: authorise, open the results and log writers in
    ''' append mode, load the list, stagger the first fetches, loop the scheduler until it returns
    ''' False or the flag is cleared, close the writers, and save the entries' state.
    ''' </summary>
    Public Sub MonitorURLsUTF8(ByVal sURLListFile As String, ByVal sSaveResultsFile As String, ByVal bSearchOnce As Boolean, ByVal iMaxPagesToGetForFirstSearch As Integer, ByVal bReportToRenvevik As Boolean, ByRef frmForm As Form)
        Dim i As Integer
        Dim wcDownloader As New System.Net.WebClient
        Dim bWriteNewFile As Boolean
        Dim bReadTweetsFromNow As Boolean = True
        Dim oauth_consumer_key As String = ""
        Dim oauth_consumer_secret As String = ""
        Dim oauth_token As String = ""
        Dim oauth_token_secret As String = ""
        Dim user_id As String = ""
        Dim screen_name As String = ""
        ' Existence is tested before the StreamWriter below creates the file, because afterwards
        ' the file would always exist and the heading would never be written.
        bWriteNewFile = Not System.IO.File.Exists(sSaveResultsFile)
        ' The credential strings are filled through ByRef parameters and then handed to every
        ' fetch in the loop.
        AuthorizeUser(oauth_consumer_key, oauth_consumer_secret, oauth_token, oauth_token_secret, user_id, screen_name)
        Dim srOutputWriter As New System.IO.StreamWriter(sSaveResultsFile, True, System.Text.Encoding.UTF8)
        ' The log sits beside the list file, named with "_log.txt" appended, and grows by one line
        ' per fetch across runs.
        Dim srLogWriter As New System.IO.StreamWriter(sURLListFile & "_log.txt", True, System.Text.Encoding.UTF8)
        If bWriteNewFile Then
            PrintTwitterResultsHeading(srOutputWriter)
        End If
        LoadURLsToMonitor(sURLListFile)
        bgTwitterKeepMonitoring = True
        bgTwitterSilentMode = True
        ' With no entries, both writers are closed and the sub returns before SaveMonitoringURLs,
        ' so no state file is written.
        If igTwitterURLCount = 0 Then
            MsgBox("No URLs in Twitter query file! Lines in file must contain complete query URLs, not just queries. See ""E.g."" links above button for examples" & vbCrLf & sURLListFile)
            srOutputWriter.Close()
            srLogWriter.Close()
            Exit Sub
        End If
        ' The schedule is local to this run and has the same indexing as the module arrays: slots
        ' 1 to igTwitterURLCount, with slot 0 unused.
        Dim dgTwitterURLScheduledForNextFetch(igTwitterURLCount) As Date
        Dim bGeocode As Boolean
        For i = 1 To igTwitterURLCount
            ' First fetches are spread three seconds apart. Entry 1 is due now, entry 2 three
            ' seconds later, and entry 5 twelve seconds later.
            dgTwitterURLScheduledForNextFetch(i) = Now.AddSeconds(3 * (i - 1))
        Next i
        bGeocode = False
        If sgTwitterURL(1).IndexOf("geocode=") > 0 Then
            bGeocode = True
        End If
        Do While bgTwitterKeepMonitoring
            ' Every poll is a full-page search with the first-search page cap. The time-only
            ' literal is the earliest Date value, which is passed as the date-from for timeline
            ' entries.
            If b_SelectNextTwitterUrlAndMonitorIt(oauth_consumer_key, oauth_consumer_secret, oauth_token, oauth_token_secret, user_id, screen_name, dgTwitterURLScheduledForNextFetch, True, #12:00:00 AM#, iMaxPagesToGetForFirstSearch, bSearchOnce, bReportToRenvevik, srLogWriter, srOutputWriter, sSaveResultsFile, sURLListFile, frmForm) = False Then Exit Do
        Loop
        srOutputWriter.Close()
        srLogWriter.Close()

        ' State is saved only after both writers are closed, under the default name derived from
        ' the list file.
        SaveMonitoringURLs()
    End Sub

    ''' <summary>
    ''' Performs one scheduling step. It scans for the entry with the earliest due time, waits for
    ''' it in one-second slices, fetches it, logs and prints the results, raises the stored last ID,
    ''' adjusts and reschedules the wait, and reopens the results writer every 100 queries. It
    ''' returns False only when the stop flag is seen during the wait.
    ''' </summary>
    Private Function b_SelectNextTwitterUrlAndMonitorIt(ByRef oauth_consumer_key As String, ByRef oauth_consumer_secret As String, ByRef oauth_token As String, ByRef oauth_token_secret As String, ByRef user_id As String, ByRef screen_name As String, ByRef dNextMonitorTime() As Date, ByVal bGetAllPagesAvailable As Boolean, ByVal dDateFrom As Date, ByVal iMaxPagesToGetForFirstSearch As Integer, ByVal bSearchOnce As Boolean, ByVal bReportToRenvevik As Boolean, ByRef swLog As IO.StreamWriter, ByRef swResultsSummary As IO.StreamWriter, ByRef sSaveResultsFile As String, ByRef sURLListFile As String, ByRef frmForm As Form) As Boolean
        ' The query total is Static, so it keeps counting across calls and across separate
        ' monitoring runs in the same program session.
        Static igTwitterTotalQueries As Integer
        Dim i As Integer

        'find the search URL that is scheduled to be fetched soonest
        Dim nextMonitorTime As Date = dNextMonitorTime(1)
        Dim nextMonitorIndex As Integer = 1
        Dim lngLastID As ULong
        ' A linear scan with a strict less-than keeps the lowest index among equal times. This tie
        ' rule makes the equal start times in DownloadTimelinesUTF8 run in list order.
        For i = 2 To igTwitterURLCount
            If dNextMonitorTime(i) < nextMonitorTime Then
                nextMonitorTime = dNextMonitorTime(i)
                nextMonitorIndex = i
            End If
        Next
        Dim waitMiliSecs As Integer
        ' If the chosen entry is already due, there is no wait and waitMiliSecs stays 0. That
        ' value is also passed to the report call further down.
        If nextMonitorTime > Now Then
            ' TotalMilliseconds is a Double and is rounded on assignment to the Integer.
            waitMiliSecs = nextMonitorTime.Subtract(Now).TotalMilliseconds
            System.Windows.Forms.Application.DoEvents()
            ' The title shows the running total, the next label, and igTwitterEntries and
            ' sgTwitterWarning as they were left by the previous fetch.
            frmForm.Text = igTwitterTotalQueries & " searches. Next=" & sgTwitterURLLabel(nextMonitorIndex) & ". Last got:" & igTwitterEntries & " " & sgTwitterWarning

            System.Windows.Forms.Application.DoEvents()
            ' The limit waitMiliSecs / 1000 is rounded to an Integer. For example, 2600 ms gives
            ' three one-second sleeps, while anything up to 500 ms gives none, so short waits are
            ' skipped entirely.
            For i = 1 To waitMiliSecs / 1000

                'don't sleep in tight for-loop
                ResponsiveSleep(1000)

                If bgTwitterKeepMonitoring = False Then
                    Return False
                End If
            Next i
        End If

        'store the time we do the fetch in the array
        dgTwitterURLLastFetch(nextMonitorIndex) = Now

        'the root URL shows whether this is a search or a timeline for a username
        If sgTwitterURL(nextMonitorIndex).IndexOf(sgTwitterSearchRootURL) = 0 Then
            ' Search entries are fetched with their stored last ID and the page cap for a first
            ' search.
            GetTwitterSearchResults(sgTwitterURL(nextMonitorIndex), bGetAllPagesAvailable, iugTwitterURLLastID(nextMonitorIndex), iMaxPagesToGetForFirstSearch, oauth_consumer_key, oauth_consumer_secret, oauth_token, oauth_token_secret, frmForm)
        ElseIf sgTwitterURL(nextMonitorIndex).IndexOf(sgTwitterTimelineRootURL) = 0 Then
            ' Timeline entries use the caller's date-from instead of a last ID.
            GetTwitterTimeline(sgTwitterURL(nextMonitorIndex), dDateFrom, oauth_consumer_key, oauth_consumer_secret, oauth_token, oauth_token_secret, frmForm)
        Else
            ' An entry with neither root URL is not removed. It is still logged, printed and
            ' rescheduled like any other, so the message appears each time it comes due.
            MsgBox("Unrecognised URL will be ignored!" & vbCrLf & sgTwitterURL(nextMonitorIndex))
        End If

        ' Each log line holds the URL, the time, igTwitterEntries and sgTwitterWarning, separated
        ' by tabs.
        swLog.WriteLine(sgTwitterURL(nextMonitorIndex) & vbTab & Now() & vbTab & igTwitterEntries & vbTab & sgTwitterWarning)

        'write to results file
        PrintTwitterResults(sgTwitterURLLabel(nextMonitorIndex), "", swResultsSummary, False)

        'get lastID
        lngLastID = iu_GetLargestIDInResults()

        ' CompareTo on the unsigned IDs only lets the stored ID rise, so a fetch that returns
        ' older or no results never moves it back.
        If lngLastID.CompareTo(iugTwitterURLLastID(nextMonitorIndex)) > 0 Then
            iugTwitterURLLastID(nextMonitorIndex) = lngLastID
        End If

        ' Fewer than 40 results doubles the wait, more than 80 halves it, and 40 to 80 leaves it
        ' unchanged. Starting from 30, repeated thin results give 60, 120 and so on up to 1920,
        ' after which 3840 is clamped to 3600.
        If igTwitterEntries < 40 Then
            'double the waiting time
            igTwitterURLLastWaitTimeSecs(nextMonitorIndex) *= 2
            If igTwitterURLLastWaitTimeSecs(nextMonitorIndex) > igTwitterMaxMonitoringSecs Then
                igTwitterURLLastWaitTimeSecs(nextMonitorIndex) = igTwitterMaxMonitoringSecs
            End If
        ElseIf igTwitterEntries > 80 Then
            'halve the waiting time
            igTwitterURLLastWaitTimeSecs(nextMonitorIndex) /= 2
            If igTwitterURLLastWaitTimeSecs(nextMonitorIndex) < igTwitterMinMonitoringSecs Then
                igTwitterURLLastWaitTimeSecs(nextMonitorIndex) = igTwitterMinMonitoringSecs
            End If
        End If

        If bSearchOnce Then
            ' In run-once mode the entry is pushed only 1 + index seconds ahead. That is enough to
            ' move it behind entries still waiting on their start times, so the scan moves on to
            ' the next index.
            dNextMonitorTime(nextMonitorIndex) = Now.AddSeconds(1 + nextMonitorIndex)
        Else
            dNextMonitorTime(nextMonitorIndex) = Now.AddSeconds(igTwitterURLLastWaitTimeSecs(nextMonitorIndex))
        End If
        igTwitterTotalQueries += 1

        ' Every 100th query the results writer is closed, so that buffered rows reach the disk,
        ' and then reopened for appending. Because the parameter is ByRef, the caller's variable
        ' receives the new writer and closes it at the end.
        If igTwitterTotalQueries Mod 100 = 0 Then
            'reopen the results file every 100 queries
            swResultsSummary.Close()
            System.Windows.Forms.Application.DoEvents()
            swResultsSummary = New System.IO.StreamWriter(sSaveResultsFile, True, System.Text.Encoding.UTF8)
            If bReportToRenvevik Then
                ' The optional report receives the last wait, which is 0 when the entry was
                ' already due.
                ReportToRenvevik(sURLListFile, waitMiliSecs, igTwitterTotalQueries, frmForm)
            End If
        End If

        ' Run-once mode ends after the last index has been fetched. True is still returned, and
        ' the caller's loop stops on the cleared flag.
        If bSearchOnce = True AndAlso nextMonitorIndex = igTwitterURLCount Then
            bgTwitterKeepMonitoring = False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Sends a GET request carrying the URL-encoded list file name, the current time and the query
    ''' count, then reads the reply and ignores it. Any failure is caught, marked in the window
    ''' title with a beep, and followed by a sleep as long as the last scheduler wait.
    ''' </summary>
    Private Sub ReportToRenvevik(ByRef sURLListFile As String, ByVal iDelayMiliseconds As Integer, ByVal iCount As Integer, ByRef frmForm As Form)
        Dim sWeblink As String
        Dim wcRenvevik As System.Net.WebClient
        sWeblink = "http://jobs.example/jobrecorder.php?feed=" & s_URLEncode(sURLListFile) & "&date=" & s_URLEncode(Format(Now, "General Date")) & "&info=monitored%20" & iCount.ToString
        wcRenvevik = New System.Net.WebClient
        Try
            Dim strReturnedFromServer As IO.Stream
            Dim srReturnedFromServer As IO.StreamReader
            Dim sResult As String
            ' The request is made with WebClient.OpenRead, and the response body is read to the
            ' end only to complete the request.
            strReturnedFromServer = wcRenvevik.OpenRead(sWeblink)
            srReturnedFromServer = New IO.StreamReader(strReturnedFromServer)
            sResult = srReturnedFromServer.ReadToEnd()
            strReturnedFromServer.Close()
        Catch ex As Exception
            frmForm.Text = "Can't log results!"
            Beep()
            ' On failure the sleep uses the delay that the scheduler last waited, and that delay
            ' is 0 when no wait took place.
            ResponsiveSleep(iDelayMiliseconds)
        End Try
    End Sub

    ''' <summary>
    ''' Sleeps in 500 ms slices and calls DoEvents after each one so the window keeps responding.
    ''' The slice count is iMilliSeconds / 500 rounded: 1300 gives 3 slices (1500 ms), 1250 gives 2
    ''' (1000 ms), and under 250 gives none. The ByRef argument is not changed.
    ''' </summary>
    Public Sub ResponsiveSleep2(ByRef iMilliSeconds As Integer)
        Dim i As Integer
        Dim iWaitMiliSecondSmallChunks As Integer
        iWaitMiliSecondSmallChunks = iMilliSeconds / 500
        If iWaitMiliSecondSmallChunks > 0 Then
            For i = 1 To iWaitMiliSecondSmallChunks
                System.Threading.Thread.Sleep(500)
                System.Windows.Forms.Application.DoEvents()
            Next i
        End If
    End Sub

    ''' <summary>
    ''' Adds one to an unsigned value by working on its decimal text, as a string-based increment.
    ''' For example, 1299 becomes 1300 and 999 becomes 1000. At the largest ULong value, the final
    ''' conversion raises an OverflowException.
    ''' </summary>
    Public Function iu_AddOne(ByRef iuUnsigned As ULong) As ULong
        'finds last character and carries the numbers round from 9 to 0 until a character is reached that's not a 9, and adds 1 to that character
        Dim s As String
        Dim i As Integer
        Dim bUnitsPlaceAddComplete As Boolean

        s = Convert.ToString(iuUnsigned)
        bUnitsPlaceAddComplete = False
        ' Digits are walked from the units place leftwards, and each 9 turns into 0 as the carry
        ' moves on.
        For i = s.Length - 1 To 0 Step -1
            Select Case s.Substring(i, 1)
                Case "9"
                    s = s.Substring(0, i) & "0" & s.Substring(i + 1)
                Case Else
                    'replace the digit with the next digit up
                    s = s.Substring(0, i) & (Val(s.Substring(i, 1)) + 1).ToString & s.Substring(i + 1)
                    ' The function returns as soon as a non-9 digit absorbs the carry, so the
                    ' leading-1 path runs only when every digit was 9.
                    Return Convert.ToUInt64(s)
            End Select
        Next i
        'every digit was a 9, so put a 1 in front of the zeros
        Return Convert.ToUInt64("1" & s)
    End Function

    ''' <summary>
    ''' Converts every file in a folder that matches the pattern, in sorted name order, into dated
    ''' time-series files and an appended index of sources. Each row can be filtered by label, by
    ''' the value in the URL column, by year and by label-equals-URL, and files can first be
    ''' replaced by de-duplicated copies. Item IDs and the source trie continue across all the
    ''' files.
    ''' </summary>
    Public Sub ConvertTwitterOrTumblrOrYouTubeFilesToMozdehFormatUTF8(ByVal sTwitterFolder As String, ByRef sFileNameEndingPattern As String, ByVal sLabelsToExtract As String, ByVal sTweetersToExtract As String, ByVal iURLCol As Integer, ByVal iLabelCol As Integer, ByVal iAuthorCol As Integer, ByVal iTextCol As Integer, ByVal iDateCol As Integer, ByVal iRetweetCountCol As Integer, ByVal iExtraInfoCol1 As Integer, ByVal iExtraInfoCol2 As Integer, ByVal sTargetFolder As String, ByVal bRemoveDuplicateTweetsWithSameTweeter As Boolean, ByVal bRemoveAllDuplicateTweets As Boolean, ByVal bTruncateLabelAtFirstAmpersand As Boolean, ByVal bRemoveHashtagsBeforeDuplicateCheck As Boolean, ByVal bRemoveAtsBeforeDuplicateCheck As Boolean, ByVal bRemoveLinksBeforeDuplicateCheck As Boolean, ByVal bIgnoreTweetsWithDifferentLabel As Boolean, ByVal iFirstYear As Integer, ByVal iLastYear As Integer, ByVal bFilterOutHTMLFromText As Boolean, ByRef frmform As Form)
        Dim iItemCount As Integer
        Dim iURLCount As Integer
        Dim iURLpos As Integer
        Dim iItemCounter As Integer
        Dim iLoadedURLCount As Integer
        Dim iLineCount As Integer
        Dim iLineNumber As Integer
        Dim dDate As DateTime
        Dim iExtractHeight As Integer
        Dim iErrCount As Integer = 0
        Dim sErrTarget As String
        Dim iYear As Integer = -1
        Dim bKeepYearStatus As Boolean = True
        Dim iCitations As Integer
        Dim sInfo1 As String
        Dim sInfo2 As String

        ' Lists are lowercased and wrapped in pipes for whole-name matching. For example,
        ' "Cats|Dogs" becomes "|cats|dogs|", so searching for "|dogs|" matches but "|dog|" does
        ' not.
        If sLabelsToExtract <> "" Then sLabelsToExtract = "|" & sLabelsToExtract.ToLower & "|"
        If sTweetersToExtract <> "" Then sTweetersToExtract = "|" & sTweetersToExtract.ToLower & "|"

        Dim sURL() As String
        Dim sAuthor() As String
        Dim sTitle() As String
        Dim iURLPositionInTrie() As Integer
        Dim iURLTrieEnd() As Integer

        Dim sLine As String
        Dim sData() As String
        Dim srRawDataFile As System.IO.StreamReader
        Dim sTimeSeriesFileFileName As String
        Dim srTimeSeriesFile As System.IO.StreamWriter

        'creates a sub-folders called "raw data" and "time series" in target folder
        Dim sTimeSeriesFolder As String = sTargetFolder & "\time series"
        Dim sRawDataFolder As String = sTargetFolder & "\raw data"
        Dim sTimeSeriesFileNameNew As String
        If Not System.IO.Directory.Exists(sTimeSeriesFolder) Then System.IO.Directory.CreateDirectory(sTimeSeriesFolder)
        If Not System.IO.Directory.Exists(sRawDataFolder) Then System.IO.Directory.CreateDirectory(sRawDataFolder)

        Dim sTwitterFiles() As String
        sTwitterFiles = System.IO.Directory.GetFiles(sTwitterFolder, sFileNameEndingPattern)
        ' Sorting the names fixes the processing order, and with it the order of item IDs and
        ' source positions.
        QuickSortStrings(sTwitterFiles, 0, UBound(sTwitterFiles), 0)

        For iItemCounter = 0 To UBound(sTwitterFiles)

            If bRemoveDuplicateTweetsWithSameTweeter Or bRemoveAllDuplicateTweets Then
                ' The filter receives the file name by reference as an array element, so
                ' sTwitterFiles(iItemCounter) is replaced by the filtered copy's name. Both the
                ' read below and the raw-data copy therefore use the filtered file. The returned
                ' unique-row count also sets iLineCount.
                iLineCount = i_MakeFilteredVersionOfTwitterOrTumblrDataFile(sTwitterFiles(iItemCounter), iTextCol, sLabelsToExtract, iLabelCol, iAuthorCol, bRemoveDuplicateTweetsWithSameTweeter, bRemoveAllDuplicateTweets, bRemoveHashtagsBeforeDuplicateCheck, bRemoveAtsBeforeDuplicateCheck, bRemoveLinksBeforeDuplicateCheck, frmform)
            End If
            iLineNumber = 0

            ' The source arrays are sized once, from the first file's line count, and afterwards
            ' only grow by doubling.
            If iURLCount = 0 Then
                'first sheet in collection of sheets
                If iLineCount < 1 Then iLineCount = i_CountLinesInFile(sTwitterFiles(iItemCounter), False)
                iURLCount = iLineCount
                ReDim sURL(iURLCount)
                ReDim sAuthor(iURLCount)
                ReDim sTitle(iURLCount)
                ReDim iURLPositionInTrie(iURLCount)
                ReDim iURLTrieEnd(iURLCount)
            End If

            ' This is the highest column index each row must reach. The two extra-info columns are
            ' left out because they are bounds-checked on their own further down.
            iExtractHeight = Math.Max(Math.Max(Math.Max(Math.Max(Math.Max(iURLCol, iLabelCol), iAuthorCol), iTextCol), iDateCol), iRetweetCountCol) 'added this to deal with some reduced files having only several columns

            'open file
            'for each line
            srRawDataFile = New System.IO.StreamReader(sTwitterFiles(iItemCounter))

            frmform.Text = "Adding to index: " & sTwitterFiles(iItemCounter)
            System.Windows.Forms.Application.DoEvents()
            sLine = srRawDataFile.ReadLine
            ' The first line is a header and is skipped. An empty file leaves sLine as Nothing, so
            ' the loop does not run.
            If Not sLine Is Nothing Then sLine = srRawDataFile.ReadLine
            Do While sLine IsNot Nothing
                If sLine <> "" Then

                    'split line into fields
                    sData = sLine.Split(vbTab)
                    iLineNumber += 1
                    If iLineNumber Mod 100000 = 0 Then
                        ' Progress is shown every 100000 rows as a share of iLineCount.
                        frmform.Text = "Copying to Mozdeh format... " & Format(iLineNumber / iLineCount, "0.0%")
                        System.Windows.Forms.Application.DoEvents()
                    End If

                    ' Short rows are skipped. With bIgnoreTweetsWithDifferentLabel, only rows
                    ' whose label equals the URL column, ignoring case, are kept.
                    If UBound(sData) >= iExtractHeight AndAlso (bIgnoreTweetsWithDifferentLabel = False OrElse sData(iLabelCol).ToLower = sData(iURLCol).ToLower) Then
                        bKeepYearStatus = True
                        ' A year bound of zero or less is ignored. The year is the number after
                        ' the last space, so "Tue Feb 08 18:19:04 +0000 2011" gives 2011, while a
                        ' date with no space gives 0 and fails any positive first year.
                        If iFirstYear > 0 OrElse iLastYear > 0 Then
                            iYear = i_GetYearFromDate(sData(iDateCol))
                            If iFirstYear > 0 AndAlso iYear < iFirstYear Then bKeepYearStatus = False
                            If iLastYear > 0 AndAlso iYear > iLastYear Then bKeepYearStatus = False
                        End If
                        If bKeepYearStatus Then
                            ' The tweeter list is matched against the URL column, lowercased and
                            ' wrapped in pipes.
                            If sTweetersToExtract = "" OrElse sTweetersToExtract.IndexOf("|" & sData(iURLCol).ToLower & "|") >= 0 Then
                                If sLabelsToExtract = "" OrElse sLabelsToExtract.IndexOf("|" & sData(iLabelCol).ToLower & "|") >= 0 Then
                                    ' Capacity doubles once the loaded count reaches it, so the
                                    ' trie call below always has a free slot for a new source.
                                    If iLoadedURLCount = iURLCount Then
                                        iURLCount *= 2
                                        ReDim Preserve sURL(iURLCount)
                                        ReDim Preserve sTitle(iURLCount)
                                        ReDim Preserve iURLPositionInTrie(iURLCount)
                                        ReDim Preserve iURLTrieEnd(iURLCount)
                                        ReDim Preserve sAuthor(iURLCount)
                                    End If

                                    'find URL in trie. It will be added if it does not exist already.
                                    iURLpos = i_GetTriePositionForString(sData(iURLCol), sURL, iURLPositionInTrie, iURLTrieEnd, iLoadedURLCount, False)
                                    ' A position equal to the count just updated means this row
                                    ' added the source. Its label and author are taken from this
                                    ' first row and never overwritten.
                                    If iURLpos = iLoadedURLCount AndAlso sTitle(iURLpos) = "" Then
                                        sTitle(iURLpos) = sData(iLabelCol)
                                        sAuthor(iURLpos) = sData(iAuthorCol)
                                    End If

                                    ' If HTML stripping throws, the text is blanked, and the
                                    ' emptiness test below then skips the row.
                                    Try
                                        If bFilterOutHTMLFromText Then sData(iTextCol) = WebDownload.s_HTMLWithoutTags(sData(iTextCol)).Trim
                                    Catch exp As Exception
                                        sData(iTextCol) = ""
                                    End Try

                                    ' Only rows with text receive an item ID, and the counter runs
                                    ' on across files.
                                    If sData(iTextCol) <> "" Then
                                        iItemCount += 1

                                        'Convert date first before making the filename to save it in
                                        Try
                                            ' An unparseable date does not fail here. The helper
                                            ' returns the current time, so such items are filed
                                            ' under today's date.
                                            dDate = d_GetTwitterYouTubeOrScopusDate(sData(iDateCol))
                                            ' Day files are named year.month.day without padding,
                                            ' so 8 February 2011 becomes "2011.2.8.xml". Files are
                                            ' opened for appending, so a date that comes back
                                            ' later adds to its file.
                                            sTimeSeriesFileNameNew = Format(Year(dDate)) & "." & Format(Month(dDate)) & "." & Format(dDate.Day) & ".xml"
                                            ' Only one day file is kept open. It is switched when
                                            ' the date changes, so input ordered by date reopens
                                            ' each file only once.
                                            If sTimeSeriesFileFileName <> sTimeSeriesFileNameNew Then
                                                'it's different from the previous time series file name, so:
                                                ' if it's not new, close the previous time series file
                                                If sTimeSeriesFileFileName <> "" Then
                                                    srTimeSeriesFile.Close()
                                                    System.Windows.Forms.Application.DoEvents()
                                                End If
                                                ' open a new time series file
                                                srTimeSeriesFile = New System.IO.StreamWriter(sTimeSeriesFolder & "\" & sTimeSeriesFileNameNew, True, System.Text.Encoding.UTF8)
                                                sTimeSeriesFileFileName = sTimeSeriesFileNameNew
                                            End If

                                            ' A value of -1 means no count, and the heading then
                                            ' leaves out the citation tag.
                                            iCitations = -1
                                            If iRetweetCountCol >= 0 Then
                                                If UBound(sData) >= iRetweetCountCol Then
                                                    Try
                                                        ' Val gives 0 for non-numeric text, and the empty
                                                        ' Catch absorbs a number too large for an Integer,
                                                        ' which leaves -1.
                                                        iCitations = Val(sData(iRetweetCountCol))
                                                    Catch
                                                    End Try
                                                End If
                                            End If
                                            ' When a column argument is negative, its info string
                                            ' is never assigned. It stays Nothing, which VB
                                            ' compares as equal to "", so the heading leaves out
                                            ' the info tag.
                                            If iExtraInfoCol1 >= 0 Then
                                                If UBound(sData) >= iExtraInfoCol1 Then
                                                    sInfo1 = sData(iExtraInfoCol1)
                                                Else
                                                    sInfo1 = ""
                                                End If
                                            End If
                                            If iExtraInfoCol2 >= 0 Then
                                                If UBound(sData) >= iExtraInfoCol2 Then
                                                    sInfo2 = sData(iExtraInfoCol2)
                                                Else
                                                    sInfo2 = ""
                                                End If
                                            End If

                                            ' Each item is a heading line followed by the text on
                                            ' a line of its own.
                                            WriteDataToFeedItemHeading(srTimeSeriesFile, dDate, iItemCount, iURLpos, iCitations, sInfo1, sInfo2)
                                            srTimeSeriesFile.WriteLine(sData(iTextCol))
                                        Catch ex As Exception
                                            iErrCount += 1
                                            If sErrTarget = "" Then
                                                sErrTarget = ex.Message & vbCrLf & "At line:" & vbCrLf & sLine
                                            End If
                                        End Try
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
                sLine = srRawDataFile.ReadLine
            Loop

            'close file
            srRawDataFile.Close()

            System.Windows.Forms.Application.DoEvents()

            'copy file to raw data
            System.IO.File.Copy(sTwitterFiles(iItemCounter), sRawDataFolder & "\" & s_FileNameOfFile(sTwitterFiles(iItemCounter)))

        Next iItemCounter

        ' The last day file is still open after the loop and is closed here.
        If sTimeSeriesFileFileName <> "" Then
            srTimeSeriesFile.Close()
            System.Windows.Forms.Application.DoEvents()
        End If

        ' The index lists every source the trie collected, in position order.
        MakeRssIndex(sURL, sTitle, sAuthor, iLoadedURLCount, bTruncateLabelAtFirstAmpersand, sTargetFolder)

        If iErrCount > 0 Then
            MsgBox(CStr(iErrCount) & " errors processing file - the first error was" & vbCrLf & sErrTarget, , "ConvertTwitterFilesToMozdehFormat")
        End If

    End Sub

    ''' <summary>
    ''' Parses three date shapes: a bare four-character year, a compact form without spaces such as
    ''' "2010-09-07T11:53:27Z", and a spaced form such as "Tue Feb 08 18:19:04 +0000 2011". Every
    ''' failure returns the current time instead of throwing.
    ''' </summary>
    Public Function d_GetTwitterYouTubeOrScopusDate(ByVal sDate As String) As DateTime
        Dim dDate As DateTime
        Dim iYear As Integer
        Dim iMonth As Integer
        Dim iDay As Integer
        Dim iHour As Integer
        Dim iMinute As Integer
        Dim iSec As Integer

        If sDate Is Nothing OrElse sDate.Length < 4 Then
            Return Now()
        End If
        If sDate.Length = 4 Then
            'year only
            If sDate.IndexOf("1") <> 0 AndAlso sDate.IndexOf("2") <> 0 Then
                'not a valid year
                Return Now()
            End If
            Try
                iYear = Val(sDate)
                ' A four-character year outside 1970 to 2100 is rejected as not being a date.
                ' Inside that range it becomes 1 January of that year.
                If iYear < 1970 OrElse iYear > 2100 Then
                    Return Now()
                Else
                    dDate = New DateTime(iYear, 1, 1)
                    Return dDate
                End If
            Catch exp As Exception
                Return Now()
            End Try
        End If
        'Normal dates
        If sDate.IndexOf(" ") < 0 Then
            '2010-09-07T11:53:27Z
            Try
                ' Fixed positions are read. "2010-09-07" gives 2010, 9 and 7 with a midnight time
                ' because it is shorter than 17 characters. Lengths of 17 or 18 make the seconds
                ' Substring throw, which returns the current time.
                iYear = Val(sDate.Substring(0, 4))
                iMonth = Val(sDate.Substring(5, 2))
                iDay = Val(sDate.Substring(8, 2))
                If sDate.Length >= 17 Then
                    iHour = Val(sDate.Substring(11, 2))
                    iMinute = Val(sDate.Substring(14, 2))
                    iSec = Val(sDate.Substring(17, 2))
                End If
            Catch exp As Exception
                Return Now()
            End Try
        Else
            'Tue Feb 08 18:19:04 +0000 2011
            Try
                ' The month name must match exactly. An unknown name gives 0, which makes the
                ' DateTime constructor below throw, so the current time is returned.
                iMonth = i_ConvertMonthNameToNumber(sDate.Substring(4, 3))
                iDay = Val(sDate.Substring(8, 2))
                iHour = Val(sDate.Substring(11, 2))
                iMinute = Val(sDate.Substring(14, 2))
                iSec = Val(sDate.Substring(17, 2))
                ' The year is taken as the last four characters, after the time zone field.
                iYear = Val(sDate.Substring(sDate.Length - 4, 4))

            Catch exp As Exception
                Return Now()
            End Try
        End If

        Try
            ' Out-of-range parts such as 30 February make the constructor throw, which is caught
            ' and answered with the current time.
            dDate = New DateTime(iYear, iMonth, iDay, iHour, iMinute, iSec)
            Return dDate
        Catch exp As Exception
            Return Now()
        End Try

    End Function

    ''' <summary>
    ''' Matching is case-sensitive and exact, so "jan" or "January" returns 0, which callers must
    ''' treat as no month.
    ''' </summary>
    Public Function i_ConvertMonthNameToNumber(ByRef sMonthName As String) As Integer
        'Converts a three-letter month name to its number
        Select Case sMonthName
            Case "Jan"
                Return 1
            Case "Feb"
                Return 2
            Case "Mar"
                Return 3
            Case "Apr"
                Return 4
            Case "May"
                Return 5
            Case "Jun"
                Return 6
            Case "Jul"
                Return 7
            Case "Aug"
                Return 8
            Case "Sep"
                Return 9
            Case "Oct"
                Return 10
            Case "Nov"
                Return 11
            Case "Dec"
                Return 12
        End Select
        Return 0
    End Function

    ''' <summary>
    ''' Returns the number after the last space, using Val, so "Tue Feb 08 18:19:04 +0000 2011"
    ''' gives 2011 and "2011x" gives 2011. A string with no space, or whose only space is its first
    ''' character, gives 0.
    ''' </summary>
    Public Function i_GetYearFromDate(ByRef sDateString As String) As Integer
        Dim iSpacePos As Integer
        iSpacePos = sDateString.LastIndexOf(" ")
        If iSpacePos > 0 Then
            Try
                Return Val(sDateString.Substring(iSpacePos + 1))
            Catch exp As Exception
            End Try
        End If
        Return 0

    End Function

    ''' <summary>
    ''' Appends one index line per source, holding its position, URL, the constant "60", its label
    ''' and its author, separated by tabs. Because it appends, repeated runs into the same folder
    ''' add further lines.
    ''' </summary>
    Private Sub MakeRssIndex(ByRef sSourceURL() As String, ByRef sSourceURLLabel() As String, ByRef sAuthorName() As String, ByVal iURLCount As Integer, ByVal bTruncateLabelAtFirstAmpersand As Boolean, ByRef sTargetFolder As String)
        Dim i As Integer
        Dim iPos As Integer
        Dim srOutputWriter As New System.IO.StreamWriter(sTargetFolder & "\rssindex.txt", True, System.Text.Encoding.UTF8)

        ' An ampersand at position 0 is kept. Otherwise the label is cut before the first one, so
        ' "news&sport" becomes "news".
        If bTruncateLabelAtFirstAmpersand Then
            For i = 1 To iURLCount
                ' truncating site label at first occurence of & where appropriate
                iPos = sSourceURLLabel(i).IndexOf("&")
                If iPos > 0 Then
                    sSourceURLLabel(i) = sSourceURLLabel(i).Substring(0, iPos)
                End If
            Next i
        End If

        For i = 1 To iURLCount
            srOutputWriter.WriteLine(i & vbTab & sSourceURL(i) & vbTab & "60" & vbTab & sSourceURLLabel(i) & vbTab & sAuthorName(i))
        Next i

        srOutputWriter.Close()
    End Sub

    ''' <summary>
    ''' Converts one tweet file into day files and an appended source index, using fixed starting
    ''' capacities of one million that double when full. Rows need at least ten fields. The label
    ''' must match exactly when one is given, and dates are rewritten by s_StandardiseTwitterDate
    ''' before DateTime.Parse.
    ''' </summary>
    Public Sub ConvertTwitterFileToMozdehFormatUTF8_unused22(ByVal sTwitterFile As String, ByVal sLabel As String, ByVal iURLCol As Integer, ByVal iLabelCol As Integer, ByVal iAuthorCol As Integer, ByVal iTextCol As Integer, ByVal iDateCol As Integer, ByVal sTargetFolder As String, ByVal bRemoveDuplicateTweetsWithSameTweeter As Boolean, ByVal bRemoveAllDuplicateTweets As Boolean, ByVal bTruncateLabelAtFirstAmpersand As Boolean, ByVal bFilterOutHTMLFromText As Boolean, ByVal bRemoveHashtagsBeforeDuplicateCheck As Boolean, ByVal bRemoveAtsBeforeDuplicateCheck As Boolean, ByVal bRemoveLinksBeforeDuplicateCheck As Boolean, ByRef frmform As Form) 'makes a time series folder in the target folder
        Dim iURLCount As Integer                            'frmform is to provide the reference for showing progress
        Dim iURLPos As Integer                              'to remove duplicate tweets with the same tweeter, set RemoveDuplicateTweetsWithSameTweeter=true. If you want to remove all duplicate tweets regardless of tweeter, set RemoveAllDuplicateTweets=True
        Dim iTotalItems As Integer
        Dim dDate As DateTime
        Dim iMaxURLs As Integer = 1000000
        Dim sURL(iMaxURLs) As String
        Dim sAuthor(iMaxURLs) As String
        Dim sTitle(iMaxURLs) As String
        Dim iURLPositionInTrie(iMaxURLs) As Integer
        Dim iURLTrieEnd(iMaxURLs) As Integer
        Dim sLine As String
        Dim sData() As String
        Dim srRawDataFile As System.IO.StreamReader
        Dim sTimeSeriesOpenFileName As String
        Dim iErrCount As Integer
        Dim sErrTarget As String
        Dim sTimeSeriesFileName As String
        Dim srTimeSeriesFile As System.IO.StreamWriter

        Dim sTimeSeriesFolder As String = sTargetFolder & "\time series"
        If Not System.IO.Directory.Exists(sTimeSeriesFolder) Then System.IO.Directory.CreateDirectory(sTimeSeriesFolder)

        If bRemoveDuplicateTweetsWithSameTweeter Or bRemoveAllDuplicateTweets Then
            ' sTwitterFile is ByVal, so only the local copy receives the filtered file's name. The
            ' reader below then opens the filtered copy.
            i_MakeFilteredVersionOfTwitterOrTumblrDataFile(sTwitterFile, iTextCol, sLabel, iLabelCol, iAuthorCol, bRemoveDuplicateTweetsWithSameTweeter, bRemoveAllDuplicateTweets, bRemoveHashtagsBeforeDuplicateCheck, bRemoveAtsBeforeDuplicateCheck, bRemoveLinksBeforeDuplicateCheck, frmform)
        End If

        srRawDataFile = New System.IO.StreamReader(sTwitterFile)

        frmform.Text = "Processing " & sTwitterFile
        System.Windows.Forms.Application.DoEvents()
        sLine = srRawDataFile.ReadLine
        If Not sLine Is Nothing Then
            sLine = srRawDataFile.ReadLine
        End If

        Do While sLine IsNot Nothing
            If sLine <> "" Then
                sData = sLine.Split(vbTab)
                ' At least ten fields are required whatever the column arguments are, so rows with
                ' fewer are skipped silently.
                If UBound(sData) >= 9 Then
                    ' Capacity doubles once the source count reaches it, so the trie always has
                    ' room for one more source.
                    If iURLCount = iMaxURLs Then
                        iMaxURLs *= 2
                        ReDim Preserve sURL(iMaxURLs)
                        ReDim Preserve sTitle(iMaxURLs)
                        ReDim Preserve iURLPositionInTrie(iMaxURLs)
                        ReDim Preserve iURLTrieEnd(iMaxURLs)
                        ReDim Preserve sAuthor(iMaxURLs)
                    End If
                    ' Label matching here is exact and case-sensitive, unlike the multi-file
                    ' converter's pipe list.
                    If sLabel = "" OrElse sLabel = sData(iLabelCol) Then
                        iURLPos = i_GetTriePositionForString(sData(iURLCol), sURL, iURLPositionInTrie, iURLTrieEnd, iURLCount, False)
                        ' As in the multi-file converter, a position equal to the updated count
                        ' marks a new source, and its first row supplies the label and author.
                        If iURLPos = iURLCount AndAlso sTitle(iURLPos) = "" Then
                            sTitle(iURLPos) = sData(iLabelCol)
                            sAuthor(iURLPos) = sData(iAuthorCol)
                        End If
                        Try
                            If bFilterOutHTMLFromText Then sData(iTextCol) = WebDownload.s_HTMLWithoutTags(sData(iTextCol)).Trim
                        Catch exp As Exception
                            sData(iTextCol) = ""
                        End Try
                        If sData(iTextCol) <> "" Then
                            iTotalItems += 1
                            'Convert date first before making the filename to save it in
                            Try
                                ' DateTime.Parse follows the current culture and throws on text it
                                ' cannot read. That is counted as a row error and the item is not
                                ' written.
                                dDate =
                                    DateTime.Parse(s_StandardiseTwitterDate(sData(iDateCol)))
                                sTimeSeriesFileName =
                                    Format(Year(dDate)) & "." & Format(Month(dDate)) & "." & Format(dDate.Day) & ".xml"
                                If sTimeSeriesOpenFileName <> sTimeSeriesFileName Then
                                    'it's different from the previous time series file name, so:
                                    ' if it's not new, close the previous time series file
                                    If sTimeSeriesOpenFileName <> "" Then
                                        srTimeSeriesFile.Close()
                                        System.Windows.Forms.Application.DoEvents()
                                    End If
                                    ' open a new time series file
                                    srTimeSeriesFile =
                                        New System.IO.StreamWriter(sTimeSeriesFolder & "\" & sTimeSeriesFileName, True, System.Text.Encoding.UTF8)
                                    sTimeSeriesOpenFileName = sTimeSeriesFileName
                                End If
                                ' Citations are fixed at -1 and both info strings are empty, so
                                ' only the plain heading form is written.
                                WriteDataToFeedItemHeading(srTimeSeriesFile, dDate, iTotalItems, iURLPos, -1, "", "")
                                srTimeSeriesFile.WriteLine(sData(iTextCol))
                            Catch ex As Exception
                                iErrCount += 1
                                If sErrTarget = "" Then
                                    sErrTarget = ex.Message & vbCrLf & "At line:" & vbCrLf & sLine
                                End If
                            End Try
                        End If
                    End If
                End If
            End If
            sLine = srRawDataFile.ReadLine
        Loop
        srRawDataFile.Close()
        System.Windows.Forms.Application.DoEvents()

        If sTimeSeriesOpenFileName <> "" Then
            srTimeSeriesFile.Close()
            System.Windows.Forms.Application.DoEvents()
        End If

        Dim iAmpPos As Integer
        ' The index is appended, as in MakeRssIndex, with the same five-column line.
        Dim srOutputWriter As New IO.StreamWriter(sTargetFolder & "\rssindex.txt", True, System.Text.Encoding.UTF8)
        If bTruncateLabelAtFirstAmpersand Then
            For iURLPos = 1 To iURLCount
                'truncating site label at first occurence of & where appropriate
                iAmpPos = sTitle(iURLPos).IndexOf("&")
                If iAmpPos > 0 Then sTitle(iURLPos) = sTitle(iURLPos).Substring(0, iAmpPos)
            Next iURLPos
        End If
        For iURLPos = 1 To iURLCount
            srOutputWriter.WriteLine(iURLPos & vbTab & sURL(iURLPos) & vbTab & "60" & vbTab & sTitle(iURLPos) & vbTab & sAuthor(iURLPos))
        Next iURLPos
        srOutputWriter.Close()
        If iErrCount > 0 Then
            MsgBox(CType(iErrCount, String) & " errors processing file - the first error was" & vbCrLf & sErrTarget, , "ConvertTwitterFilesToMozdehFormat")
        End If
    End Sub

    ''' <summary>
    ''' Chooses the de-duplication mode. Removing all duplicates takes priority over removing
    ''' duplicates per tweeter. The output name is the source name passed through
    ''' s_ChopFileNameExtension plus "_AllFiltered.txt" or "_FilteredByTweeter.txt", and the return
    ''' value is the number of unique rows written, not counting the header.
    ''' </summary>
    Private Function i_MakeFilteredVersionOfTwitterOrTumblrDataFile(ByRef sTwitterDataFile As String, ByVal iTweetCol As Integer, ByRef slabel As String, ByVal iLabelCol As Integer, ByVal iTweeterCol As Integer, ByVal bRemoveDuplicateTweetsWithSameTweeter As Boolean, ByVal bRemoveAllDuplicateTweets As Boolean, ByVal bRemoveHashtagsBeforeDuplicateCheck As Boolean, ByVal bRemoveAtsBeforeDuplicateCheck As Boolean, ByVal bRemoveLinksBeforeDuplicateCheck As Boolean, ByRef frmform As Form) As Integer
        'Creates a duplicate-tweet-filtered version of a Twitter data file
        'sTwitterDataFile is the existing file with duplicates
        'iTweetCol is the column containing the tweet text to check for duplicates of
        'iTweeterCol is the column containing the tweeter name to help check if a duplicate tweet is from the same tweeter.
        'Two tweets are duplicates if they contain the same text
        'This procedure will keep the first tweet found and remove any subsequent tweets with the same text.
        Dim sTargetTwitterDataFile As String
        Dim iUniqueTweetCount As Integer

        If bRemoveAllDuplicateTweets Then
            sTargetTwitterDataFile = s_ChopFileNameExtension(sTwitterDataFile) & "_AllFiltered.txt"
            iUniqueTweetCount = i_MakeFilteredVersionOfTwitterDataFileRemoveAllDuplicateTweets(sTwitterDataFile, iTweetCol, slabel, iLabelCol, bRemoveHashtagsBeforeDuplicateCheck, bRemoveAtsBeforeDuplicateCheck, bRemoveLinksBeforeDuplicateCheck, sTargetTwitterDataFile, frmform)
        Else
            sTargetTwitterDataFile = s_ChopFileNameExtension(sTwitterDataFile) & "_FilteredByTweeter.txt"
            iUniqueTweetCount = i_MakeFilteredVersionOfTwitterDataFileRemoveDuplicateTweetsWithSameTweeter(sTwitterDataFile, iTweetCol, iTweeterCol, bRemoveHashtagsBeforeDuplicateCheck, bRemoveAtsBeforeDuplicateCheck, bRemoveLinksBeforeDuplicateCheck, sTargetTwitterDataFile, frmform)
        End If

        'return name of modified file
        sTwitterDataFile = sTargetTwitterDataFile

        Return iUniqueTweetCount
    End Function

    ''' <summary>
    ''' Writes the header and then the first occurrence of each distinct tweet text, optionally only
    ''' for one exact label. The arrays start at the source's line count and double when full, and
    ''' an allocation failure stops the whole application via End.
    ''' </summary>
    Private Function i_MakeFilteredVersionOfTwitterDataFileRemoveAllDuplicateTweets(ByRef sSourceTwitterDataFile As String, ByVal iTweetCol As Integer, ByRef slabel As String, ByVal iLabelCol As Integer, ByVal bRemoveHashtagsBeforeDuplicateCheck As Boolean, ByVal bRemoveAtsBeforeDuplicateCheck As Boolean, ByVal bRemoveLinksBeforeDuplicateCheck As Boolean, ByRef sTargetTwitterDataFile As String, ByRef frmform As Form) As Integer
        'Creates a duplicate-tweet-filtered version of a Twitter data file
        'sSourceTwitterDataFile is the existing file with duplicates
        'iTweetCol is the column containing the tweet text to check for duplicates of
        'sTargetTwitterDataFile is the de-duplicated file created by this procedure
        'This procedure will keep the first tweet found and remove any subsequent tweets with the same text.
        Dim iNumberOfLinesInSourceFile As Integer
        Dim saTweetText() As String
        Dim iaPositionInTrie() As Integer
        Dim iaTrieEnd() As Integer
        Dim iuniqueItems As Integer
        Dim iLastUniqueTweetPos As Integer
        Dim sLine As String
        Dim sData() As String
        Dim iLineCount As Integer
        Dim srSourceTwitterDataFile As System.IO.StreamReader
        Dim srTargetTwitterDataFile As System.IO.StreamWriter

        frmform.Text = "Counting lines in file " & sSourceTwitterDataFile
        System.Windows.Forms.Application.DoEvents()
        iNumberOfLinesInSourceFile = i_CountLinesInFile(sSourceTwitterDataFile, False)
        Try
            ReDim saTweetText(iNumberOfLinesInSourceFile)
            ReDim iaPositionInTrie(iNumberOfLinesInSourceFile)
            ReDim iaTrieEnd(iNumberOfLinesInSourceFile)
        Catch ex As Exception
            MsgBox("System error. Can't create storage for " & iNumberOfLinesInSourceFile & " Tweets. Use x64 version of PelneRel if possible if not already using - or a computer with more memory." & vbCrLf & vbCrLf & ex.Message, MsgBoxStyle.Critical, "MakeFilteredVersionOfTwitterDataFileRemoveAllDuplicateTweets")
            End
        End Try
        ' An empty label sets the column to -1. Because OrElse short-circuits, sData(iLabelCol) is
        ' then never read.
        If slabel = "" Then iLabelCol = -1

        srSourceTwitterDataFile = New System.IO.StreamReader(sSourceTwitterDataFile)
        srTargetTwitterDataFile = New System.IO.StreamWriter(sTargetTwitterDataFile, False, System.Text.Encoding.UTF8)
        sLine = srSourceTwitterDataFile.ReadLine
        If Not sLine Is Nothing Then
            srTargetTwitterDataFile.WriteLine(sLine)
            sLine = srSourceTwitterDataFile.ReadLine
        End If
        Do While sLine IsNot Nothing
            ' The arrays are grown before the row is processed, so the trie always has a free
            ' slot.
            If iuniqueItems = iNumberOfLinesInSourceFile Then
                'extend the arrays
                Try
                    iNumberOfLinesInSourceFile *= 2
                    ReDim Preserve saTweetText(iNumberOfLinesInSourceFile)
                    ReDim Preserve iaPositionInTrie(iNumberOfLinesInSourceFile)
                    ReDim Preserve iaTrieEnd(iNumberOfLinesInSourceFile)
                Catch ex As Exception
                    MsgBox("System error. Can't extend storage for " & iNumberOfLinesInSourceFile & " Tweets. Use x64 version of PelneRel if possible if not already using - or a computer with more memory." & vbCrLf & vbCrLf & ex.Message, MsgBoxStyle.Critical, "MakeFilteredVersionOfTwitterDataFileRemoveAllDuplicateTweets")
                    End
                End Try
            End If
            If sLine <> "" Then
                sData = sLine.Split(vbTab)
                iLineCount += 1
                If iLineCount Mod 10000 = 0 Then
                    frmform.Text = "Filtering out duplicates... " & Format(iLineCount / iNumberOfLinesInSourceFile, "0.0%")
                    System.Windows.Forms.Application.DoEvents()
                End If
                ' Rows too short to hold the tweet column are dropped from the output, not copied.
                If UBound(sData) >= iTweetCol Then
                    If iLabelCol < 0 OrElse sData(iLabelCol) = slabel Then
                        ' Removing hashtags, mentions or links changes only the comparison key, so
                        ' texts differing only in those words count as duplicates.
                        If bRemoveAtsBeforeDuplicateCheck Or bRemoveHashtagsBeforeDuplicateCheck Or bRemoveLinksBeforeDuplicateCheck Then RemoveHashTagsAtsLinksFromTweet(sData(iTweetCol), bRemoveAtsBeforeDuplicateCheck, bRemoveHashtagsBeforeDuplicateCheck, bRemoveLinksBeforeDuplicateCheck)
                        i_GetTriePositionForString(sData(iTweetCol), saTweetText, iaPositionInTrie, iaTrieEnd, iuniqueItems, False)
                        ' The trie count rises only when the text is new. A rise means this is the
                        ' first occurrence, and that row is kept.
                        If iuniqueItems > iLastUniqueTweetPos Then
                            iLastUniqueTweetPos = iuniqueItems
                            ' The original line is written, so hashtags, mentions and links
                            ' removed for the comparison stay in the output.
                            srTargetTwitterDataFile.WriteLine(sLine)
                        End If
                    End If
                End If
            End If
            sLine = srSourceTwitterDataFile.ReadLine
        Loop
        srSourceTwitterDataFile.Close()
        srTargetTwitterDataFile.Close()
        System.Windows.Forms.Application.DoEvents()
        Return iuniqueItems
    End Function

    Private Sub RemoveHashTagsAtsLinksFromTweet(ByRef sTweet As String, ByVal bRemoveAts As Boolean, ByVal bRemoveHashtags As Boolean, ByVal bRemoveLinks As Boolean)
        'removes words that contain @ or # or :// from sTweet
        Dim i As Integer
        Dim sWords() As String
        Dim sNewTweet As String
        Dim bFirstWord As Boolean = True
        ' When the character is missing from the whole tweet, its flag is turned off, so the
        ' per-word test skips that search.
        If bRemoveAts Then
            If sTweet.IndexOf("@") < 0 Then
                'this tweet does not contain an @ character, so flag it to go straight through instead of wasting time
                bRemoveAts = False
            End If
        End If
        If bRemoveHashtags Then
            If sTweet.IndexOf("#") < 0 Then
                bRemoveHashtags = False
            End If
        End If
        ' Only single spaces split words. Runs of spaces produce empty words, which are kept, so
        ' spacing outside removed words is preserved.
        sWords = sTweet.Split(" ")
        For i = 0 To UBound(sWords)
            If (bRemoveHashtags AndAlso sWords(i).IndexOf("#") >= 0) OrElse (bRemoveAts AndAlso sWords(i).IndexOf("@") >= 0) OrElse (bRemoveLinks AndAlso sWords(i).IndexOf("://") >= 0) Then
                'remove this word
            Else
                If bFirstWord Then
                    sNewTweet = sWords(i)
                    bFirstWord = False
                Else
                    sNewTweet += " " & sWords(i)
                End If
            End If
        Next i
        If bFirstWord Then
            'every word was removed so return empty string
            sTweet = ""
        Else
            sTweet = sNewTweet
        End If
    End Sub

    ''' <summary>
    ''' Like the all-duplicates filter, but the key is the tweet text joined to the tweeter name, so
    ''' the same text from different tweeters is kept. There is no label filter, and capacity starts
    ''' at 100000 and doubles.
    ''' </summary>
    Private Function i_MakeFilteredVersionOfTwitterDataFileRemoveDuplicateTweetsWithSameTweeter(ByRef sSourceTwitterDataFile As String, ByVal iTweetCol As Integer, ByVal iTweeterCol As Integer, ByVal bRemoveHashtagsBeforeDuplicateCheck As Boolean, ByVal bRemoveAtsBeforeDuplicateCheck As Boolean, ByVal bRemoveLinksBeforeDuplicateCheck As Boolean, ByRef sTargetTwitterDataFile As String, ByRef frmform As Form) As Integer
        'Creates a duplicate-tweet-filtered version of a Twitter data file
        'sSourceTwitterDataFile is the existing file with duplicates
        'iTweetCol is the column containing the tweet text to check for duplicates of
        'iTweeterCol is the column containing the tweeter name to help check if a duplicate tweet is from the same tweeter.
        'sTargetTwitterDataFile is the de-duplicated file created by this procedure
        'Two tweets are duplicates if they contain the same text and have the same tweeter exact string match i.e. up to the caller to convert them all to upper or lower case if they want to
        'This procedure will keep the first tweet found and remove any subsequent tweets with the same text and the same tweeter.
        Dim iNumberOfLinesInSourceFile As Integer
        Dim saTweetText() As String
        Dim iaPositionInTrie() As Integer
        Dim iaTrieEnd() As Integer
        Dim iuniqueItems As Integer
        Dim iLastUniqueTweetPos As Integer
        Dim sLine As String
        Dim sData() As String
        Dim iEnoughColumns As Integer
        Dim srSourceTwitterDataFile As System.IO.StreamReader
        Dim srTargetTwitterDataFile As System.IO.StreamWriter
        iNumberOfLinesInSourceFile = 100000
        ReDim saTweetText(iNumberOfLinesInSourceFile)
        ReDim iaPositionInTrie(iNumberOfLinesInSourceFile)
        ReDim iaTrieEnd(iNumberOfLinesInSourceFile)
        ' A row must reach the higher of the two column indexes, or it is dropped from the output.
        If iTweetCol > iTweeterCol Then iEnoughColumns = iTweetCol Else iEnoughColumns = iTweeterCol
        srSourceTwitterDataFile = New System.IO.StreamReader(sSourceTwitterDataFile)
        srTargetTwitterDataFile = New System.IO.StreamWriter(sTargetTwitterDataFile, False, System.Text.Encoding.UTF8)
        sLine = srSourceTwitterDataFile.ReadLine
        If Not sLine Is Nothing Then
            srTargetTwitterDataFile.WriteLine(sLine)
            sLine = srSourceTwitterDataFile.ReadLine
        End If
        Do While sLine IsNot Nothing
            If iuniqueItems = iNumberOfLinesInSourceFile Then
                'extend the array, because this is only needed when we're dealing with a big file
                Try
                    iNumberOfLinesInSourceFile *= 2
                    ReDim Preserve saTweetText(iNumberOfLinesInSourceFile)
                    ReDim Preserve iaPositionInTrie(iNumberOfLinesInSourceFile)
                    ReDim Preserve iaTrieEnd(iNumberOfLinesInSourceFile)
                Catch ex As Exception
                    MsgBox("System error. Can't extend storage for " & iNumberOfLinesInSourceFile & " Tweets. Use x64 version of PelneRel if not already using - or a computer with more memory." & vbCrLf & vbCrLf & ex.Message, MsgBoxStyle.Critical, "MakeFilteredVersionOfTwitterDataFileRemoveDuplicateTweetsWithSameTweeter")
                    End
                End Try
            End If
            If sLine <> "" Then
                sData = sLine.Split(vbTab)
                If UBound(sData) >= iEnoughColumns Then
                    'found columns containing the tweet text and the tweeter name
                    If bRemoveAtsBeforeDuplicateCheck Or bRemoveHashtagsBeforeDuplicateCheck Or bRemoveLinksBeforeDuplicateCheck Then RemoveHashTagsAtsLinksFromTweet(sData(iTweetCol), bRemoveAtsBeforeDuplicateCheck, bRemoveHashtagsBeforeDuplicateCheck, bRemoveLinksBeforeDuplicateCheck)
                    ' Text and tweeter are concatenated without a separator to form one trie key.
                    ' Tweeter comparison is exact, so case differences count as different
                    ' tweeters.
                    i_GetTriePositionForString(sData(iTweetCol) & sData(iTweeterCol), saTweetText, iaPositionInTrie, iaTrieEnd, iuniqueItems, False)
                    If iuniqueItems > iLastUniqueTweetPos Then
                        iLastUniqueTweetPos = iuniqueItems
                        srTargetTwitterDataFile.WriteLine(sLine)
                    End If
                End If
            End If
            sLine = srSourceTwitterDataFile.ReadLine
        Loop
        srSourceTwitterDataFile.Close()
        srTargetTwitterDataFile.Close()
        System.Windows.Forms.Application.DoEvents()
        Return iuniqueItems

    End Function

    ''' <summary>
    ''' Reorders date text so DateTime.Parse can read it. "05/22/2013" becomes "2013 May 22
    ''' 00:00:00", and "Tue Feb 08 18:19:04 +0000 2011" becomes "2011 Feb 08 18:19:04". Any other
    ''' shape is returned unchanged.
    ''' </summary>
    Public Function s_StandardiseTwitterDate(ByVal sDate As String) As String
        'Converts Twitter dates from strings of the form "Sat, 04 Oct 2008 18:53:46 +0000" to "2008 Oct 04 18:53:46"
        Dim sResults() As String
        If sDate.IndexOf(" ") < 0 Then
            'this is a simple date with only "/" separators
            If sDate.IndexOf("/") > 0 Then
                Dim sData() As String
                sData = sDate.Split("/")
                ' A slash date is read as month/day/year and needs exactly three parts. Anything
                ' else is returned as given.
                If UBound(sData) <> 2 Then
                    Return sDate
                End If
                Return sData(2) & " " & s_ConvertNumberToMonth(sData(0)) & " " & sData(1) & " 00:00:00"
            Else
                Return sDate
            End If
        End If
        sResults = sDate.Split(" ")
        ' Only six space-separated fields are reordered. They are taken as field 5, then fields 1
        ' to 3, and the time zone field 4 is dropped.
        If UBound(sResults) <> 5 Then
            Return sDate
        End If
        Return sResults(5) & " " & sResults(1) & " " & sResults(2) & " " & sResults(3)
    End Function

    ''' <summary>
    ''' Only the two-digit forms "01" to "12" are recognised. Anything else, including "1", maps to
    ''' "Jan".
    ''' </summary>
    Private Function s_ConvertNumberToMonth(ByRef sNumber As String) As String
        'Converts a two-digit month number to 3 letter format - 01 to Jan, etc
        Select Case sNumber
            Case "01"
                Return "Jan"
            Case "02"
                Return "Feb"
            Case "03"
                Return "Mar"
            Case "04"
                Return "Apr"
            Case "05"
                Return "May"
            Case "06"
                Return "Jun"
            Case "07"
                Return "Jul"
            Case "08"
                Return "Aug"
            Case "09"
                Return "Sep"
            Case "10"
                Return "Oct"
            Case "11"
                Return "Nov"
            Case "12"
                Return "Dec"
        End Select
        Return "Jan"
    End Function

    Private Sub WriteDataToFeedItemHeading(ByRef swOutput As System.IO.StreamWriter, ByVal dDate As DateTime, ByVal iItemID As Integer, ByVal iFeedID As Integer, ByVal iCitations As Integer, ByRef sInfo1 As String, ByRef sInfo2 As String)
        'just a procedure to make it easier to write a Mozdeh item heading to an open text file
        swOutput.WriteLine(s_MakeFeedItemHeading(dDate, iItemID, iFeedID, iCitations, sInfo1, sInfo2))
    End Sub

    ''' <summary>
    ''' Builds an item heading. For item 12 of feed 3 on 8 February 2011 at 18:19:04, with 5
    ''' citations and no info, the result is "&lt;!--itemstart 12 3 08/02/2011
    ''' 18:19:04--&gt;&lt;--Cites 5--&gt;". The info tag, joining both strings with "|", is appended
    ''' when either string is non-empty.
    ''' </summary>
    Public Function s_MakeFeedItemHeading(ByRef dDate As DateTime, ByRef iItemID As Integer, ByRef iFeedID As Integer, ByVal iCitations As Integer, ByRef sInfo1 As String, ByRef sInfo2 As String) As String
        'just gives the text to use for a Mozdeh time series item heading
        If sInfo1 <> "" OrElse sInfo2 <> "" Then
            If iCitations >= 0 Then
                Return "<!--itemstart " & Format(iItemID) & " " & Format(iFeedID) & " " & s_MozdehDateTime(dDate) & "--><--Cites " & iCitations & "--><!--Info " & sInfo1 & "|" & sInfo2 & "-->"
            Else
                Return "<!--itemstart " & Format(iItemID) & " " & Format(iFeedID) & " " & s_MozdehDateTime(dDate) & "--><!--Info " & sInfo1 & "|" & sInfo2 & "-->"
            End If
        Else
            If iCitations >= 0 Then
                Return "<!--itemstart " & Format(iItemID) & " " & Format(iFeedID) & " " & s_MozdehDateTime(dDate) & "--><--Cites " & iCitations & "-->"
            Else
                Return "<!--itemstart " & Format(iItemID) & " " & Format(iFeedID) & " " & s_MozdehDateTime(dDate) & "-->"
            End If
        End If
    End Function

    ''' <summary>
    ''' Day and month are padded to two digits and the year is not padded, so the text is the same
    ''' under every culture setting.
    ''' </summary>
    Public Function s_MozdehDateTime(ByVal dDate As DateTime) As String
        'return a string of the form DD/MM/YYYY HH:MM:SS
        Return Format(dDate.Day, "00") & "/" & Format(dDate.Month, "00") & "/" & dDate.Year & " " & Format(dDate.Hour, "00") & ":" & Format(dDate.Minute, "00") & ":" & Format(dDate.Second, "00")
    End Function

    ''' <summary>
    ''' Same layout as s_MakeFeedItemHeading, except that the date comes from FormatDateTime's
    ''' GeneralDate, which follows the current culture.
    ''' </summary>
    Public Function s_MakeFeedItemHeading_old(ByRef dDate As DateTime, ByRef iItemID As Integer, ByRef iFeedID As Integer, ByVal iCitations As Integer, ByRef sInfo1 As String, ByRef sInfo2 As String) As String
        'just gives the text to use for a Mozdeh time series item heading
        If sInfo1 <> "" OrElse sInfo2 <> "" Then
            If iCitations >= 0 Then
                Return "<!--itemstart " & Format(iItemID) & " " & Format(iFeedID) & " " & FormatDateTime(dDate, DateFormat.GeneralDate) & "--><--Cites " & iCitations & "--><!--Info " & sInfo1 & "|" & sInfo2 & "-->"
            Else
                Return "<!--itemstart " & Format(iItemID) & " " & Format(iFeedID) & " " & FormatDateTime(dDate, DateFormat.GeneralDate) & "--><!--Info " & sInfo1 & "|" & sInfo2 & "-->"
            End If
        Else
            If iCitations >= 0 Then
                Return "<!--itemstart " & Format(iItemID) & " " & Format(iFeedID) & " " & FormatDateTime(dDate, DateFormat.GeneralDate) & "--><--Cites " & iCitations & "-->"
            Else
                Return "<!--itemstart " & Format(iItemID) & " " & Format(iFeedID) & " " & FormatDateTime(dDate, DateFormat.GeneralDate) & "-->"
            End If
        End If
    End Function

    'DOWNLOADING
    '-----------
    Public Sub DownloadRandomTweets(ByVal sSaveFile As String, ByVal sLanguageCode As String, ByRef frmForm As Form)
        'Gets a sample of tweets in the language specified
        Dim user_id As String = ""
        Dim screen_name As String = ""
        Dim oauth_consumer_key As String = ""
        Dim oauth_token As String = ""
        Dim oauth_consumer_secret As String = ""
        Dim oauth_token_secret As String = ""
        ' Credentials are obtained first, and the results file is opened for appending with a
        ' heading written on every call, even when the file already holds data.
        AuthorizeUser(oauth_consumer_key, oauth_consumer_secret, oauth_token, oauth_token_secret, user_id, screen_name)
        Dim srSaveFile As IO.StreamWriter = New IO.StreamWriter(sSaveFile, True)
        PrintTwitterResultsHeading(srSaveFile)
        s_DownloadRandomTweets(oauth_token, oauth_token_secret, oauth_consumer_key, oauth_consumer_secret, sLanguageCode, srSaveFile, frmForm)
    End Sub

    'DATA CONVERSION
    '---------------
    Public Sub ConvertBibliometricDataToMallet(ByVal sBibliometricFolder As String, ByVal iIDCol As Integer, ByVal iLabelCol As Integer, ByVal sTextCols As String, ByVal sTextColsMustBeNonEmpty As String, ByVal iTruncateAbstractAtCopyrightStatementCol As Integer, ByVal iTitleCol As Integer, ByRef sOutputFile As String, ByRef frmform As Form)
        'Mallet needs a file of ID, label and text, so this makes it for a collection of search outputs in the specified folder
        Dim sLine As String
        Dim sData() As String
        Dim sTwitterFiles() As String
        Dim sText As String
        Dim iItemCount As Integer
        Dim iTextCols() As Integer
        Dim iTextColsMustBeNonEmpty() As Integer
        Dim iColCount As Integer
        Dim iItemCounter As Integer
        Dim srOutputFile As System.IO.StreamWriter
        Dim iColCountMustBeNonEmpty As Integer
        Dim srRawDataFile As System.IO.StreamReader

        ' The column numbers given here start at 1 and are changed to 0-based indexes. Text column
        ' lists get the same shift through the offset of -1 below.
        iIDCol -= 1
        iLabelCol -= 1
        iTitleCol -= 1
        iTruncateAbstractAtCopyrightStatementCol -= 1
        ' For example, "3, 5" becomes indexes 2 and 4, stored in slots 1 and 2 with a count of 2.
        MakeListOfNumbersInText(sTextCols, ",", -1, iTextCols, iColCount)
        MakeListOfNumbersInText(sTextColsMustBeNonEmpty, ",", -1, iTextColsMustBeNonEmpty, iColCountMustBeNonEmpty)
        ' Every .txt file in the folder is read in the order GetFiles returns, and all rows go to
        ' a single output file.
        sTwitterFiles = System.IO.Directory.GetFiles(sBibliometricFolder, "*.txt")
        srOutputFile = New System.IO.StreamWriter(sOutputFile)

        For iItemCounter = 0 To UBound(sTwitterFiles)

            srRawDataFile = New System.IO.StreamReader(sTwitterFiles(iItemCounter))
            frmform.Text = "File " & CType(iItemCounter + 1, String) & " of " & CType(UBound(sTwitterFiles) + 1, String) & ". Copying to Mallet format: " & sTwitterFiles(iItemCounter)
            System.Windows.Forms.Application.DoEvents()
            sLine = srRawDataFile.ReadLine
            ' The first line of each file is taken as a header and skipped.
            If Not sLine Is Nothing Then sLine = srRawDataFile.ReadLine
            Do While sLine IsNot Nothing
                If sLine <> "" Then
                    'split line into fields
                    sData = sLine.Split(vbTab)
                    ' The item counter counts every non-empty row, including short rows that are
                    ' skipped below, and drives progress only.
                    iItemCount += 1
                    If iItemCount Mod 100000 = 0 Then
                        frmform.Text = "Copying to Mallet format... " & Format(iItemCount)
                        System.Windows.Forms.Application.DoEvents()
                    End If

                    ' Rows with fewer than ten fields are skipped, whatever columns were chosen.
                    If UBound(sData) >= 9 Then
                        RemoveForeignVersionOfTitle(sData, iTitleCol)
                        ' The abstract clean-up runs only when the adjusted index is above 0, that
                        ' is, when the given column number is 2 or more.
                        If iTruncateAbstractAtCopyrightStatementCol > 0 Then
                            RemoveAbstractCopyrightStatement(sData, iTruncateAbstractAtCopyrightStatementCol)
                            CleanKeywordsFromAbstract(sData, iTruncateAbstractAtCopyrightStatementCol)
                        End If
                        ' Columns are joined with ". ", and any " | " inside them also becomes ".
                        ' ". A row whose required columns hold fewer than ten characters yields ""
                        ' and is not written.
                        sText = s_JoinColumns(sData, iTextCols, iColCount, ". ", iTextColsMustBeNonEmpty, iColCountMustBeNonEmpty)
                        sText = sText.Replace(" | ", ". ")
                        If sText <> "" Then
                            ' Output is ID, label and text, separated by tabs. One Replace pass
                            ' halves runs of spaces, so three spaces become two.
                            srOutputFile.WriteLine(sData(iIDCol) & vbTab & sData(iLabelCol) & vbTab & sText.Replace("  ", " ").Trim)
                        End If
                    End If
                End If
                sLine = srRawDataFile.ReadLine
            Loop
            srRawDataFile.Close()
            System.Windows.Forms.Application.DoEvents()
        Next iItemCounter
        srOutputFile.Close()
    End Sub

    ''' <summary>
    ''' Keeps only the text before the last " | " in the title. For example, "Title A | Titre A"
    ''' becomes "Title A". A separator at position 0 leaves the title whole.
    ''' </summary>
    Private Sub RemoveForeignVersionOfTitle(ByRef sData() As String, ByVal iTitleCol As Integer)
        Dim iPos As Integer
        iPos = sData(iTitleCol).LastIndexOf(" | ")
        If iPos > 0 Then
            Try
                sData(iTitleCol) = sData(iTitleCol).Substring(0, iPos)
            Catch ex As Exception
                'ignore error
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Converts every .txt file in a folder, in sorted order, into day files and an appended source
    ''' index. Every row becomes its own source, because a running line number is appended to its
    ''' URL. Text is joined from several columns, and dates can be rounded to the year or month.
    ''' </summary>
    Public Sub ConvertBibliometricFilesToMozdehFormatUTF8(ByVal sBibliometricFolder As String, ByVal sLabel As String, ByVal iURLCol As Integer, ByVal iLabelCol As Integer, ByVal iAuthorCol As Integer, ByVal sTextCols As String, ByVal sTextColsMustBeNonEmpty As String, ByVal iDateCol As Integer, ByVal iCitedByCol As Integer, ByVal iDateAggregationLevel As Integer, ByVal sTargetFolder As String, ByVal bRemoveDuplicateTweetsWithSameTweeter As Boolean, ByVal bRemoveAllDuplicateTweets As Boolean, ByVal bTruncateLabelAtFirstAmpersand As Boolean, ByVal bRemoveHashtagsBeforeDuplicateCheck As Boolean, ByVal bRemoveAtsBeforeDuplicateCheck As Boolean, ByVal bRemoveLinksBeforeDuplicateCheck As Boolean, ByVal iTruncateAbstractAtCopyrightStatementCol As Integer, ByVal bFilterOutHTMLFromText As Boolean, ByRef frmform As Form, Optional bMakeURLsDifferent As Boolean = False)
        Dim iURLCount As Integer
        Dim iLoadedURLCount As Integer
        Dim iURLpos As Integer
        Dim iItemID As Integer
        Dim iItemCounter As Integer
        Dim dDate As DateTime
        Dim sURL() As String
        Dim sAuthor() As String
        Dim sTitle() As String
        Dim iURLPositionInTrie() As Integer
        Dim iURLTrieEnd() As Integer
        Dim iErrCount As Integer
        Dim iLineNumber As Integer
        Dim iLineCount As Integer
        Dim iCitations As Integer
        Dim sLine As String
        Dim sData() As String
        Dim sTimeSeriesOpenFileName As String
        Dim sTimeSeriesFileNew As String
        Dim sTwitterFiles() As String
        Dim sErrTarget As String
        Dim srTimeSeriesFile As IO.StreamWriter
        Dim iTextCols() As Integer
        Dim iTextColsMustBeNonEmpty() As Integer
        Dim iTextColCount As Integer
        Dim iTextColMustBeNonEmptyCount As Integer
        Dim sText As String
        ' Text columns are not part of this height check, because s_JoinColumns skips indexes past
        ' the end of the row.
        Dim iExtractHeight As Integer = Math.Max(iURLCol, Math.Max(iLabelCol, Math.Max(iAuthorCol, Math.Max(iDateCol, iCitedByCol)))) 'added this to deal with some reduced files having only several columns
        Dim sTimeSeriesFolder As String
        Dim sRawDataFolder As String

        ' Only the text column lists are shifted from 1-based to 0-based. The single-column
        ' arguments are used as passed.
        MakeListOfNumbersInText(sTextCols, ",", -1, iTextCols, iTextColCount)
        MakeListOfNumbersInText(sTextColsMustBeNonEmpty, ",", -1, iTextColsMustBeNonEmpty, iTextColMustBeNonEmptyCount)

        ' creates a sub-folders called "raw data" and "time series" in target folder
        sTimeSeriesFolder = sTargetFolder & "\time series"
        sRawDataFolder = sTargetFolder & "\raw data"

        iTruncateAbstractAtCopyrightStatementCol -= 1

        If Not System.IO.Directory.Exists(sTimeSeriesFolder) Then System.IO.Directory.CreateDirectory(sTimeSeriesFolder)
        If Not System.IO.Directory.Exists(sRawDataFolder) Then System.IO.Directory.CreateDirectory(sRawDataFolder)

        sTwitterFiles = System.IO.Directory.GetFiles(sBibliometricFolder, "*.txt")
        QuickSortStrings(sTwitterFiles, 0, UBound(sTwitterFiles), 0)

        For iItemCounter = 0 To UBound(sTwitterFiles)
            If iURLCount = 0 Then
                'first sheet in collection of sheets
                If iLineCount < 1 Then iLineCount = i_CountLinesInFile(sTwitterFiles(iItemCounter), False)
                ' Initial capacity is the first file's line count plus two, and it doubles when
                ' full.
                iURLCount = iLineCount + 2
                ReDim sURL(iURLCount)
                ReDim sAuthor(iURLCount)
                ReDim sTitle(iURLCount)
                ReDim iURLPositionInTrie(iURLCount)
                ReDim iURLTrieEnd(iURLCount)
            End If
            'open file
            'for each line
            Dim srRawDataFile As New System.IO.StreamReader(sTwitterFiles(iItemCounter))
            frmform.Text = "Adding to index: " & sTwitterFiles(iItemCounter)
            System.Windows.Forms.Application.DoEvents()
            sLine = srRawDataFile.ReadLine
            If Not sLine Is Nothing Then sLine = srRawDataFile.ReadLine
            Do While sLine IsNot Nothing
                If sLine <> "" Then
                    'split line into fields
                    sData = sLine.Split(vbTab)
                    iLineNumber += 1
                    If iLineNumber Mod 100000 = 0 Then
                        frmform.Text = "Copying to Mozdeh format... " & Format(iLineNumber / iLineCount, "0.0%")
                        System.Windows.Forms.Application.DoEvents()
                    End If
                    If UBound(sData) >= iExtractHeight Then
                        If iLoadedURLCount = iURLCount Then
                            iURLCount *= 2
                            ReDim Preserve sURL(iURLCount)
                            ReDim Preserve sTitle(iURLCount)
                            ReDim Preserve iURLPositionInTrie(iURLCount)
                            ReDim Preserve iURLTrieEnd(iURLCount)
                            ReDim Preserve sAuthor(iURLCount)
                        End If
                        If sLabel = "" OrElse sLabel = sData(iLabelCol) Then
                            'make the URL unique with the line number, counted on across files, then add it to the trie
                            sData(iURLCol) = sData(iURLCol) & "#" & iLineNumber
                            ' The line number suffix makes every URL distinct, so each kept row
                            ' adds a new trie entry and gets its own position.
                            iURLpos = i_GetTriePositionForString(sData(iURLCol), sURL, iURLPositionInTrie, iURLTrieEnd, iLoadedURLCount, False)
                            If iURLpos = iLoadedURLCount AndAlso sTitle(iURLpos) = "" Then
                                sTitle(iURLpos) = sData(iLabelCol)
                                sAuthor(iURLpos) = sData(iAuthorCol)
                            End If

                            If iTruncateAbstractAtCopyrightStatementCol > 0 Then
                                RemoveAbstractCopyrightStatement(sData, iTruncateAbstractAtCopyrightStatementCol)
                            End If
                            sText = s_JoinColumns(sData, iTextCols, iTextColCount, " ", iTextColsMustBeNonEmpty, iTextColMustBeNonEmptyCount)
                            If sText <> "" Then
                                'add this item to the index
                                iItemID += 1
                                Try
                                    ' A four-character date is 1 January of that year. Non-numeric
                                    ' text makes Val give 0, the constructor throws, and the row
                                    ' is counted as an error.
                                    If sData(iDateCol).Length = 4 Then
                                        dDate = New System.DateTime(Val(sData(iDateCol)), 1, 1)
                                    Else
                                        ' Level 0 rounds to the first day of the year, level 1 to
                                        ' the first day of the month, and level 2 keeps the text.
                                        ' DateTime.Parse then reads the result under the current
                                        ' culture.
                                        dDate =
                                            DateTime.Parse(s_StandardiseBibliometricDate(sData(iDateCol), iDateAggregationLevel))
                                    End If

                                    ' Rounded dates gather in the day file for the first day of
                                    ' the year or month. For example, level 0 puts everything from
                                    ' 1997 into "1997.1.1.xml".
                                    sTimeSeriesFileNew = Format(Year(dDate)) & "." & Format(Month(dDate)) & "." & Format(dDate.Day) & ".xml"
                                    If sTimeSeriesOpenFileName <> sTimeSeriesFileNew Then
                                        If sTimeSeriesOpenFileName <> "" Then
                                            srTimeSeriesFile.Close()
                                            System.Windows.Forms.Application.DoEvents()
                                        End If
                                        srTimeSeriesFile =
                                            New IO.StreamWriter(sTimeSeriesFolder & "\" & sTimeSeriesFileNew, True, System.Text.Encoding.UTF8)
                                        sTimeSeriesOpenFileName = sTimeSeriesFileNew
                                    End If

                                    iCitations = -1
                                    ' The citation count is read only when the column exists in
                                    ' this row. Otherwise -1 leaves out the citation tag.
                                    If iCitedByCol >= 0 AndAlso iCitedByCol <= UBound(sData) Then
                                        Try
                                            iCitations = Val(sData(iCitedByCol))
                                        Catch
                                        End Try
                                    End If

                                    WriteDataToFeedItemHeading(srTimeSeriesFile, dDate, iItemID, iURLpos, iCitations, "", "")
                                    srTimeSeriesFile.WriteLine(sText)
                                Catch ex As Exception
                                    iErrCount += 1
                                    If sErrTarget = "" Then
                                        sErrTarget = ex.Message & vbCrLf & "At line:" & vbCrLf & sLine
                                    End If
                                End Try
                            End If
                        End If
                    End If
                End If
                sLine = srRawDataFile.ReadLine
            Loop
            srRawDataFile.Close()
            System.Windows.Forms.Application.DoEvents()
            ' As in the tweet converter, the copy raises an exception if the file is already in
            ' the raw data folder.
            System.IO.File.Copy(sTwitterFiles(iItemCounter), sRawDataFolder & "\" & s_FileNameOfFile(sTwitterFiles(iItemCounter)))
        Next iItemCounter
        If sTimeSeriesOpenFileName <> "" Then
            srTimeSeriesFile.Close()
            System.Windows.Forms.Application.DoEvents()
        End If
        MakeRssIndex(sURL, sTitle, sAuthor, iLoadedURLCount, bTruncateLabelAtFirstAmpersand, sTargetFolder)
        If iErrCount > 0 Then
            MsgBox(CStr(iErrCount) & " errors processing file - the first error was" & vbCrLf & sErrTarget, , "ConvertTwitterFilesToMozdehFormat")
        End If
    End Sub

    ''' <summary>
    ''' Replaces each listed heading with a space in the given column, matching exact case, and
    ''' leaves the other columns unchanged.
    ''' </summary>
    Private Sub CleanKeywordsFromAbstract(ByRef sData() As String, ByVal iAbstractCol As Integer)
        'This cleans the abstract field of structured abstract headings such as "BACKGROUND:", "AIMS:", "METHOD:", "RESULTS:", "CONCLUSION:"
        'The headings are removed so that standard lexical mapping techniques will not reveal these, and they should not cause noise.
        Dim s As String

        ' Each check matches the exact text, colon included. "CONCLUSION:" therefore does not
        ' match inside "CONCLUSIONS:", which has its own entry below.
        s = "BACKGROUND:"
        If sData(iAbstractCol).IndexOf(s) >= 0 Then
            sData(iAbstractCol) = sData(iAbstractCol).Replace(s, " ")
        End If

        s = "AIMS:"
        If sData(iAbstractCol).IndexOf(s) >= 0 Then
            sData(iAbstractCol) = sData(iAbstractCol).Replace(s, " ")
        End If

        s = "METHOD:"
        If sData(iAbstractCol).IndexOf(s) >= 0 Then
            sData(iAbstractCol) = sData(iAbstractCol).Replace(s, " ")
        End If

        s = "RESULTS:"
        If sData(iAbstractCol).IndexOf(s) >= 0 Then
            sData(iAbstractCol) = sData(iAbstractCol).Replace(s, " ")
        End If

        s = "CONCLUSION:"
        If sData(iAbstractCol).IndexOf(s) >= 0 Then
            sData(iAbstractCol) = sData(iAbstractCol).Replace(s, " ")
        End If

        s = "Background:"
        If sData(iAbstractCol).IndexOf(s) >= 0 Then
            sData(iAbstractCol) = sData(iAbstractCol).Replace(s, " ")
        End If

        s = "Objective:"
        If sData(iAbstractCol).IndexOf(s) >= 0 Then
            sData(iAbstractCol) = sData(iAbstractCol).Replace(s, " ")
        End If

        s = "Materials and methods:"
        If sData(iAbstractCol).IndexOf(s) >= 0 Then
            sData(iAbstractCol) = sData(iAbstractCol).Replace(s, " ")
        End If

        s = "Results:"
        If sData(iAbstractCol).IndexOf(s) >= 0 Then
            sData(iAbstractCol) = sData(iAbstractCol).Replace(s, " ")
        End If

        s = "Conclusion:"
        If sData(iAbstractCol).IndexOf(s) >= 0 Then
            sData(iAbstractCol) = sData(iAbstractCol).Replace(s, " ")
        End If

        s = "Study Design:"
        If sData(iAbstractCol).IndexOf(s) >= 0 Then
            sData(iAbstractCol) = sData(iAbstractCol).Replace(s, " ")
        End If

        s = "Conclusions:"
        If sData(iAbstractCol).IndexOf(s) >= 0 Then
            sData(iAbstractCol) = sData(iAbstractCol).Replace(s, " ")
        End If

        s = "Purpose:"
        If sData(iAbstractCol).IndexOf(s) >= 0 Then
            sData(iAbstractCol) = sData(iAbstractCol).Replace(s, " ")
        End If

        ' The headings from here to "Originality/value" have no colon, so the words are removed
        ' wherever they appear in that exact case, and any colon after them stays.
        s = "Design/methodology/approach"
        If sData(iAbstractCol).IndexOf(s) >= 0 Then
            sData(iAbstractCol) = sData(iAbstractCol).Replace(s, " ")
        End If

        s = "Findings"
        If sData(iAbstractCol).IndexOf(s) >= 0 Then
            sData(iAbstractCol) = sData(iAbstractCol).Replace(s, " ")
        End If

        s = "Research limitations/implications"
        If sData(iAbstractCol).IndexOf(s) >= 0 Then
            sData(iAbstractCol) = sData(iAbstractCol).Replace(s, " ")
        End If

        s = "Originality/value"
        If sData(iAbstractCol).IndexOf(s) >= 0 Then
            sData(iAbstractCol) = sData(iAbstractCol).Replace(s, " ")
        End If

        s = "OBJECTIVE:"
        If sData(iAbstractCol).IndexOf(s) >= 0 Then
            sData(iAbstractCol) = sData(iAbstractCol).Replace(s, " ")
        End If

        s = "METHODS:"
        If sData(iAbstractCol).IndexOf(s) >= 0 Then
            sData(iAbstractCol) = sData(iAbstractCol).Replace(s, " ")
        End If

        s = "CONCLUSIONS:"
        If sData(iAbstractCol).IndexOf(s) >= 0 Then
            sData(iAbstractCol) = sData(iAbstractCol).Replace(s, " ")
        End If

        s = "Aims:"
        If sData(iAbstractCol).IndexOf(s) >= 0 Then
            sData(iAbstractCol) = sData(iAbstractCol).Replace(s, " ")
        End If

        ' Headings ending in a full stop are removed together with the stop. For example,
        ' "Methods. We" becomes "  We".
        s = "Background."
        If sData(iAbstractCol).IndexOf(s) >= 0 Then
            sData(iAbstractCol) = sData(iAbstractCol).Replace(s, " ")
        End If

        s = "Methods."
        If sData(iAbstractCol).IndexOf(s) >= 0 Then
            sData(iAbstractCol) = sData(iAbstractCol).Replace(s, " ")
        End If

        s = "Results."
        If sData(iAbstractCol).IndexOf(s) >= 0 Then
            sData(iAbstractCol) = sData(iAbstractCol).Replace(s, " ")
        End If

        s = "Conclusions."
        If sData(iAbstractCol).IndexOf(s) >= 0 Then
            sData(iAbstractCol) = sData(iAbstractCol).Replace(s, " ")
        End If

        s = "Main Outcome Measurements:"
        If sData(iAbstractCol).IndexOf(s) >= 0 Then
            sData(iAbstractCol) = sData(iAbstractCol).Replace(s, " ")
        End If

    End Sub
    Private Function s_StandardiseBibliometricDate(ByRef sDate As String, ByVal iAggregationLevel As Integer) As String
        Dim sResults() As String
        Dim iPos As Integer

        '0 = aggregate to year
        '1 = aggregate to month
        '2 = not aggregated - keep original date

        'Scopus dates have the form 1997-10-15
        'other dates may be separated by spaces or by / characters

        'if no aggregation required, return original date format
        If sDate Is Nothing OrElse sDate.Length < 4 Then Return "1901"
        ' Before this point, missing or very short text returns "1901". Level 2 returns the text
        ' unchanged, and levels 0 and 1 rebuild it as year-month-day text.
        If iAggregationLevel = 2 Then Return sDate
        iPos = sDate.IndexOf(" ")
        ' A hyphen is tested first. Such dates are split into parts and finished by the code at
        ' the end, so "1997-10-15" gives "1997-01-01" at level 0 and "1997-10-01" at level 1.
        If sDate.IndexOf("-") >= 0 Then
            'yyyy-mm-dd
            sResults = sDate.Split("-")
        ElseIf iPos > 0 AndAlso sDate.IndexOf("/") > 0 AndAlso sDate.IndexOf(":") > iPos Then
            '05/22/2013 10:39:21 PM
            sResults = sDate.Substring(0, iPos).Split("/")
            ' A month/day/year date with a time, such as "05/22/2013 10:39:21 PM", gives
            ' "2013-01-01" at level 0 and "2013-05-01" at level 1.
            If iAggregationLevel = 0 Then 'year
                Return sResults(2) & "-01-01"
            ElseIf iAggregationLevel = 1 Then 'month
                If UBound(sResults) >= 1 Then
                    Return sResults(2) & "-" & sResults(0) & "-01"
                End If
            End If
        ElseIf iPos >= 0 Then
            'May 30, 2014
            sResults = sDate.Split(" ")
            ' A spaced date such as "May 30, 2014" takes its year from the last word and its month
            ' from the first, so level 1 gives "2014-May-01".
            If iAggregationLevel = 0 Then Return sResults(UBound(sResults)) & "-01-01"
            If iAggregationLevel = 1 Then Return sResults(UBound(sResults)) & "-" & sResults(0) & "-01"
        ElseIf sDate.IndexOf("/") >= 0 Then
            'dd/mm/yyyy
            sResults = sDate.Split("/")
            ' A slash date without a time is read as day/month/year, so "15/10/1997" gives
            ' "1997-10-01" at level 1.
            If iAggregationLevel = 0 Then 'year
                Return sResults(2) & "-01-01"
            ElseIf iAggregationLevel = 1 Then 'month
                If UBound(sResults) >= 1 Then
                    Return sResults(2) & "-" & sResults(1) & "-01"
                End If
            End If
        Else
            ' Any other text keeps its first four characters as the year at every level, so
            ' "19971015" gives "1997-01-01".
            Return sDate.Substring(0, 4) & "-01-01"
        End If
        ' This code finishes the hyphen branch and any other level that fell through. It takes the
        ' year from the first part and the month from the second part when it exists.
        If iAggregationLevel = 0 Then 'year
            Return sResults(0) & "-01-01"
        ElseIf iAggregationLevel = 1 AndAlso UBound(sResults) >= 1 Then 'month
            Return sResults(0) & "-" & sResults(1) & "-01"
        Else
            Return sResults(0) & "-01-01"
        End If
    End Function

    ''' <summary>
    ''' Joins the listed columns in list order with the separator, skipping indexes past the end of
    ''' the row. For example, the list 1, 2 over "id", "Title" and "Abstract" with ". " gives
    ''' "Title. Abstract". If any required column holds fewer than ten characters, the result is "".
    ''' </summary>
    Public Function s_JoinColumns(ByRef sData() As String, ByRef iNumberList() As Integer, ByRef iNumberListCount As Integer, ByVal sSeparator As String, Optional ByRef iNumberListMustBeNonEmpty() As Integer = Nothing, Optional ByRef iNumberListMustBeNonEmptyCount As Integer = -1) As String
        Dim sText As String
        Dim iColCounter As Integer
        Dim bStarted As Boolean
        Dim iMustBeNonEmptyCounter As Integer
        ' With the default count of -1 the loop does not run, so callers that pass no required
        ' list skip this check.
        For iMustBeNonEmptyCounter = 1 To iNumberListMustBeNonEmptyCount
            If sData(iNumberListMustBeNonEmpty(iMustBeNonEmptyCounter)).Length < 10 Then Return ""
        Next iMustBeNonEmptyCounter
        For iColCounter = 1 To iNumberListCount
            If iNumberList(iColCounter) <= UBound(sData) Then
                If bStarted = False Then
                    sText = sData(iNumberList(iColCounter))
                    bStarted = True
                Else
                    sText &= sSeparator & sData(iNumberList(iColCounter))
                End If
            End If
        Next iColCounter
        Return sText
    End Function

    ''' <summary>
    ''' Parses a separated list into slots 1 to iNumberListCount, adding the offset to each. With
    ''' offset -1, "3, 5,,7" gives 2, 4 and 6 with a count of 3. Blank items are skipped, and Val
    ''' turns non-numeric items into 0 plus the offset.
    ''' </summary>
    Public Sub MakeListOfNumbersInText(ByRef sNumberList As String, ByRef sSeparator As String, ByVal iOffset As Integer, ByRef iNumberList() As Integer, ByRef iNumberListCount As Integer)
        'Makes an array of numbers out of sNumberList separated by sSeparator, adding iOffset to each
        Dim sNumbers() As String
        Dim iCounter As Integer
        sNumbers = sNumberList.Split(sSeparator)
        ' The array is sized at the item count plus two, so every item fits from slot 1 upward,
        ' with room to spare.
        ReDim iNumberList(UBound(sNumbers) + 2)
        iNumberListCount = 0
        For iCounter = 0 To UBound(sNumbers)
            If sNumbers(iCounter).Trim <> "" Then
                iNumberListCount += 1
                Try
                    iNumberList(iNumberListCount) = Val(sNumbers(iCounter)) + iOffset
                Catch ex As Exception
                    iNumberListCount -= 1
                End Try
            End If
        Next iCounter
    End Sub

    ''' <summary>
    ''' Downloads each listed user's timeline once. It loads the list in username mode, schedules
    ''' every entry for the same moment so the scheduler runs them in list order, passes the
    ''' date-from and a cap of 100000 pages, and saves entry state at the end. Credentials are
    ''' requested only when at least one username was loaded.
    ''' </summary>
    Public Sub DownloadTimelinesUTF8(ByVal sURLListFile As String, ByVal dDateFrom As Date, ByVal sSaveResultsFile As String, ByVal bReportToRenvevik As Boolean, ByRef frmForm As Search)
        Dim i As Integer
        Dim iTimelineCount As Integer
        Dim wcDownloader As New System.Net.WebClient
        ' The line count includes header and blank lines and is used only as the progress
        ' denominator.
        Dim iLinesInFile As Integer = i_CountLinesInFile(sURLListFile, False)
        Dim bWriteNewFile As Boolean = Not System.IO.File.Exists(sSaveResultsFile)
        Dim bGetAllPagesAvailable As Boolean = True
        Dim oauth_consumer_key As String = ""
        Dim oauth_consumer_secret As String = ""
        Dim oauth_token As String = ""
        Dim oauth_token_secret As String = ""
        Dim user_id As String = ""
        Dim screen_name As String = ""
        Dim srOutputWriter As New System.IO.StreamWriter(sSaveResultsFile, True, System.Text.Encoding.UTF8)
        Dim srLogWriter As New System.IO.StreamWriter(sURLListFile & "_log.txt", True, System.Text.Encoding.UTF8)
        If bWriteNewFile Then
            PrintTwitterResultsHeading(srOutputWriter)
        End If
        LoadURLsToMonitor(sURLListFile, True)
        bgTwitterKeepMonitoring = True
        bgTwitterSilentMode = True
        If igTwitterURLCount = 0 Then
            MsgBox("No URLs in Twitter user file! Lines in file must contain usernames." & vbCrLf & sURLListFile)
            srOutputWriter.Close()
            srLogWriter.Close()
        Else
            AuthorizeUser(oauth_consumer_key, oauth_consumer_secret, oauth_token, oauth_token_secret, user_id, screen_name)
            Dim dScheduledForNextFetch(igTwitterURLCount) As Date
            Dim bGeocode As Boolean
            For i = 1 To igTwitterURLCount
                ' All entries share one start time, so ties resolve to the lowest index. Run-once
                ' rescheduling then moves each fetched entry behind the rest, and the loop ends
                ' once the last index has been fetched.
                dScheduledForNextFetch(i) = Now.AddMilliseconds(1)
            Next i
            bGeocode = False
            If sgTwitterURL(1).IndexOf("geocode=") > 0 Then
                bGeocode = True
            End If
            Do While bgTwitterKeepMonitoring
                iTimelineCount += 1
                ' The counter increases before each scheduler call, including the call that ends
                ' the loop, so it can exceed the number of fetches by one.
                frmForm.sbrStatusBar.Text = iTimelineCount & "/" & iLinesInFile
                System.Windows.Forms.Application.DoEvents()
                If b_SelectNextTwitterUrlAndMonitorIt(oauth_consumer_key, oauth_consumer_secret, oauth_token, oauth_token_secret, user_id, screen_name, dScheduledForNextFetch, bGetAllPagesAvailable, dDateFrom, 100000, True, bReportToRenvevik, srLogWriter, srOutputWriter, sSaveResultsFile, sURLListFile, frmForm) = False Then Exit Do
            Loop
            srOutputWriter.Close()
            srLogWriter.Close()
            SaveMonitoringURLs()
        End If
    End Sub

    ''' <summary>
    ''' Loads the first file's rows into a trie keyed by its match column, keeping the line and its
    ''' value. It then streams the second file and writes each row with a matching key next to the
    ''' stored row, followed by the smaller-magnitude value, or 0 when the signs differ. With the
    ''' same key twice in the first file, the later row wins.
    ''' </summary>
    Public Sub MergePairOfFilesMozdehCowords(ByRef sFile1 As String, ByVal iMatchCol1 As Integer, ByVal iMinCol1 As Integer, ByRef sFile2 As String, ByVal iMatchCol2 As Integer, ByVal iMinCol2 As Integer, ByVal bOnlySavePositiveMin As Boolean, ByRef sMergedFile As String)
        'Merges two files on a matching column, saving the smaller of the two values in the min columns, or zero if their signs differ
        iMatchCol1 -= 1
        iMinCol1 -= 1
        iMatchCol2 -= 1
        iMinCol2 -= 1
        ' Capacity is the first file's line count plus three. The trie can hold at most one entry
        ' per line, so no growth is needed.
        Dim iCount As Integer = i_CountLinesInFile(sFile1, False) + 3
        Dim iPos As Integer
        Dim sData() As String
        Dim sLines(iCount) As String
        Dim sMatch(iCount) As String
        Dim sLine As String
        Dim sngMin, sngValue2 As Single
        Dim sngValue1(iCount) As Single
        Dim iTriePosition(iCount) As Integer
        Dim iTrieEnd(iCount) As Integer
        Dim iMaxCol As Integer = iMatchCol1
        If iMinCol1 > iMatchCol1 Then iMaxCol = iMinCol1
        Dim srReader As New System.IO.StreamReader(sFile1)
        ' iCount is reused as the trie's entry count starting from 0, and slot 0 holds the first
        ' file's header.
        iCount = 0
        sLines(iCount) = srReader.ReadLine
        ' sLine is read only when a header exists. Otherwise it stays Nothing and the first loop
        ' does not run.
        If sLines(iCount) IsNot Nothing Then sLine = srReader.ReadLine
        Dim srWriter As System.IO.StreamWriter
        Do While sLine IsNot Nothing
            If sLine <> "" Then
                sData = sLine.Split(vbTab)
                If UBound(sData) >= iMaxCol Then
                    ' The final argument False is used here, as elsewhere in this module, when new
                    ' keys are added. Storing by the returned position lets a repeated key
                    ' overwrite the earlier row.
                    iPos = i_GetTriePositionForString(sData(iMatchCol1), sMatch, iTriePosition, iTrieEnd, iCount, False)
                    sngValue1(iPos) = CSng(Val(sData(iMinCol1)))
                    sLines(iPos) = sLine
                End If
            End If
            sLine = srReader.ReadLine
        Loop
        srReader.Close()
        System.Windows.Forms.Application.DoEvents()
        srWriter = New System.IO.StreamWriter(sMergedFile)
        srReader = New System.IO.StreamReader(sFile2)
        sLine = srReader.ReadLine
        iMaxCol = iMatchCol2
        If iMinCol2 > iMatchCol2 Then iMaxCol = iMinCol2
        If sLine IsNot Nothing Then
            ' The output header is the first file's header, the second file's header and "Min of 2
            ' values", separated by tabs.
            srWriter.WriteLine(sLines(0) & vbTab & sLine & vbTab & "Min of 2 values")
            sLine = srReader.ReadLine
        End If
        Do While sLine IsNot Nothing
            If sLine <> "" Then
                sData = sLine.Split(vbTab)
                If UBound(sData) >= iMaxCol Then
                    ' The final argument True is used for a lookup, and only a positive position
                    ' is treated as a key present in the first file.
                    iPos = i_GetTriePositionForString(sData(iMatchCol2), sMatch, iTriePosition, iTrieEnd, iCount, True)
                    If iPos > 0 Then
                        sngValue2 = CSng(Val(sData(iMinCol2)))
                        ' A negative product means opposite signs, which gives 0. Otherwise the
                        ' smaller magnitude wins, and ties keep the first file's value. For
                        ' example, 0.8 and 0.5 give 0.50, and -0.3 and 0.6 give 0.00.
                        If sngValue2 * sngValue1(iPos) < 0 Then
                            sngMin = 0
                        Else
                            If Math.Abs(sngValue2) < Math.Abs(sngValue1(iPos)) Then
                                sngMin = sngValue2
                            Else
                                sngMin = sngValue1(iPos)
                            End If
                        End If
                        ' With bOnlySavePositiveMin, only zero results are dropped; negative
                        ' results are still written. Values are written with two decimals.
                        If Not bOnlySavePositiveMin OrElse Math.Abs(sngMin) > 0 Then srWriter.WriteLine(sLines(iPos) & vbTab & sLine & vbTab & Format(sngMin, "0.00"))
                    End If
                End If
            End If
            sLine = srReader.ReadLine
        Loop
        iCount -= 1
        srReader.Close()
        srWriter.Close()
    End Sub

    ''' <summary>
    ''' Pairs files with the same name in two folders by checking every combination, and merges each
    ''' pair into a file named after the first file with "_merged.txt".
    ''' </summary>
    Public Sub MergePairsOfFilesMozdehCowords(ByRef sFolder1 As String, ByVal iMatchCol1 As Integer, ByVal iMinCol1 As Integer, ByRef sFolder2 As String, ByVal iMatchCol2 As Integer, ByVal iMinCol2 As Integer, ByVal bOnlySavePositiveMin As Boolean, ByRef frmForm As Form)
        'merges each file in the first folder with the file of the same name in the second folder
        Dim sFiles1() As String = System.IO.Directory.GetFiles(sFolder1, "*.txt")
        Dim sFiles2() As String = System.IO.Directory.GetFiles(sFolder2, "*.txt")
        Dim i, j As Integer
        For i = 0 To UBound(sFiles1)
            For j = 0 To UBound(sFiles2)
                If s_FileNameOfFile(sFiles1(i)) = s_FileNameOfFile(sFiles2(j)) Then
                    frmForm.Text = i & "/" & s_FileNameOfFile(sFiles1(i))
                    MergePairOfFilesMozdehCowords(sFiles1(i), iMatchCol1, iMinCol1, sFiles2(j), iMatchCol2, iMinCol2, bOnlySavePositiveMin, s_ChopFileNameExtension(sFiles1(i)) & "_merged.txt")
                End If
            Next j
        Next i
    End Sub

    Public Sub GetTweet2UrlsById(ByRef sInFile As String, ByRef sOutFile As String)
        'fetches each tweet whose ID (or URL ending in the ID) is on a line of sInFile and saves the JSON returned
        Dim sRootURL As String = "https://api.twitter.com/2/tweets/"
        Dim sURLEnd As String = "?media.fields=media_key,preview_image_url,type,url"
        Dim oauth_consumer_key As String = ""
        Dim oauth_consumer_secret As String = ""
        Dim oauth_token As String = ""
        Dim oauth_token_secret As String = ""
        Dim user_id As String = ""
        Dim screen_name As String = ""
        AuthorizeUser(oauth_consumer_key, oauth_consumer_secret, oauth_token, oauth_token_secret, user_id, screen_name)
        Dim srInFile As New System.IO.StreamReader(sInFile)
        Dim srOutFile As New System.IO.StreamWriter(sOutFile)
        ' The JSON file is named after the output file via s_ChopFileNameExtension, with
        ' "Json.txt" appended.
        Dim srJsonFile As New System.IO.StreamWriter(s_ChopFileNameExtension(sOutFile) & "Json.txt")
        Dim sLine As String = srInFile.ReadLine
        Dim iPos As Integer
        Dim iResultCount As Integer
        Dim sURL As String
        Dim sJson As String
        Do While sLine IsNot Nothing
            iPos = sLine.LastIndexOf("/")
            ' A slash at position 0 is not treated as a separator, so such a line is used whole.
            ' Lines that end in "/" leave an empty ID and are skipped.
            If iPos > 0 Then sLine = sLine.Substring(iPos + 1)
            If sLine <> "" Then
                sURL = sRootURL & sLine.Trim & sURLEnd
                ' The JSON text and the result count are filled through the helper's parameters,
                ' and the stored credentials are reused for every request.
                RunTwitter2UrlQueryForOnePage(oauth_consumer_key, oauth_consumer_secret, oauth_token, oauth_token_secret, iResultCount, sURL, sJson)
                srJsonFile.WriteLine(sURL)
                srJsonFile.WriteLine(sJson)
                srJsonFile.WriteLine()
            End If
            sLine = srInFile.ReadLine
        Loop
        srInFile.Close()
        srOutFile.Close()
        srJsonFile.Close()
    End Sub
End Module
